Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Runs the stand-in server (stubs/Servers, built by the one build command) on 127.0.0.1 and a free
''' port, registering the token "registered", with DataLoader version 1.0.0 unless told; Url is
''' its TalvoLio prefix.
''' </summary>
Public NotInheritable Class TalvoLioServer
    Implements IDisposable

    Private ReadOnly _Process As Process
    Public ReadOnly Property Url As String

    Public Sub New()
        Me.New("1.0.0")
    End Sub

    Friend Sub New(version As String)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
        Dim servers As String = Path.Combine(root, "stubs", "Servers", "bin", "Debug", "net10.0", "Servers.dll")
        _Process = Process.Start(New ProcessStartInfo("dotnet", $"""{servers}"" --urls http://127.0.0.1:{port} --TalvoLio:Tokens=registered --TalvoLio:Version={version}") With {.UseShellExecute = False})
        Url = $"http://127.0.0.1:{port}/talvolio/"
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New InvalidOperationException("The stand-in server did not start: " & servers)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Process.Kill()
        _Process.WaitForExit()
    End Sub
End Class
