Namespace Dornetor.Exceptions

''' <summary>
''' An Exception that carries a message and the exception that caused it.
''' </summary>
Public Class DornetorException
    Inherits Exception

    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub

End Class
End Namespace
