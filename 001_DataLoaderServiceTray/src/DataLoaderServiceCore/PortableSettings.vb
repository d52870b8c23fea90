Imports System.IO

Namespace DataLoaderServiceCore

''' <summary>
''' A portable install runs the DataLoader as a plain process instead of a Windows service; the
''' settings file tells it with the line Portable=True, and the process writes its ID to the PID file.
''' </summary>
Public NotInheritable Class PortableSettings

    Public Shared ReadOnly PORTABLE_PID_FILE_PATH As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataLoaderService.pid")

    Public Shared Function IsPortable() As Boolean
        Return Configuration.Read("Portable", "False") = "True"
    End Function

End Class
End Namespace
