Imports System.IO
Imports System.Net

Namespace DataLoaderServiceCore

''' <summary>
''' The settings of the tray, kept as Key=Value lines in DataLoader.settings beside the executable.
''' </summary>
Public NotInheritable Class Configuration

    ''' <summary>
    ''' Built once per application domain from the executable's folder, so the working directory
    ''' does not matter.
    ''' </summary>
    Public Shared ReadOnly SETTINGS_FILE_PATH As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataLoader.settings")

    ''' <summary>
    ''' Returns the text after the first line that starts with "key=", in file order. A missing file
    ''' or key gives defaultValue. Because only the prefix is tested, the value may itself contain
    ''' "=".
    ''' </summary>
    Friend Shared Function Read(key As String, Optional defaultValue As String = "") As String
        If File.Exists(SETTINGS_FILE_PATH) Then
            For Each line As String In File.ReadAllLines(SETTINGS_FILE_PATH)
                If line.StartsWith(key & "=") Then Return line.Substring(key.Length + 1)
            Next
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Rewrites the whole file. Every line of this key is dropped and a single new line is appended
    ''' at the end, so a key never appears twice. The other lines keep their order.
    ''' </summary>
    Friend Shared Sub Write(key As String, value As String)
        Dim lines As New List(Of String)
        If File.Exists(SETTINGS_FILE_PATH) Then lines.AddRange(File.ReadAllLines(SETTINGS_FILE_PATH).Where(Function(line) Not line.StartsWith(key & "=")))
        lines.Add(key & "=" & value)
        File.WriteAllLines(SETTINGS_FILE_PATH, lines)
    End Sub

    Public Shared Property ProxyUrl As String
        Get
            Return Read("ProxyUrl")
        End Get
        Set(value As String)
            Write("ProxyUrl", value)
        End Set
    End Property

    Public Shared Property ProxyPort As String
        Get
            ' With no stored port, 80 is used.
            Return Read("ProxyPort", "80")
        End Get
        Set(value As String)
            Write("ProxyPort", value)
        End Set
    End Property

    Public Shared Property ProxyUsername As String
        Get
            Return Read("ProxyUsername")
        End Get
        Set(value As String)
            Write("ProxyUsername", value)
        End Set
    End Property

    Public Shared Property ProxyPassword As String
        Get
            Return Read("ProxyPassword")
        End Get
        Set(value As String)
            Write("ProxyPassword", value)
        End Set
    End Property

    Public Shared Property AutoUpdate As Boolean
        Get
            ' Only the exact text "True", as Boolean.ToString writes it, reads as True. Anything
            ' else, missing or not, is False.
            Return Read("AutoUpdate", "False") = "True"
        End Get
        Set(value As Boolean)
            Write("AutoUpdate", value.ToString())
        End Set
    End Property

    ''' <summary>
    ''' The address of the TalvoLio web service, ending with a slash.
    ''' </summary>
    Public Shared Function WsUrl() As String
        Return Read("WsUrl")
    End Function

    ''' <summary>
    ''' Sends the request through the stored proxy, with its credentials when a user is stored.
    ''' </summary>
    Public Shared Sub ApplyProxySettings(request As HttpWebRequest)
        ' With no stored host, the request keeps whatever proxy it already had.
        If String.IsNullOrEmpty(ProxyUrl) Then Return
        Dim proxy As New WebProxy(New UriBuilder(ProxyUrl) With {.Port = CInt(ProxyPort)}.Uri)
        ' Credentials are added only when a user name is stored. The password may then be empty.
        If Not String.IsNullOrEmpty(ProxyUsername) Then proxy.Credentials = New NetworkCredential(ProxyUsername, ProxyPassword)
        request.Proxy = proxy
    End Sub

End Class
End Namespace
