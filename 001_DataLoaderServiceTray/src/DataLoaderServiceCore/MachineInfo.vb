Namespace DataLoaderServiceCore

''' <summary>
''' The security token of this DataLoader, stored in the settings file.
''' </summary>
Public NotInheritable Class MachineInfo

    Public Shared Function GetToken() As String
        Return Configuration.Read("Token")
    End Function

    Public Shared Sub SetToken(token As String)
        Configuration.Write("Token", token)
    End Sub

    Public Shared Function HasToken() As Boolean
        Return Not String.IsNullOrEmpty(GetToken())
    End Function

    Public Shared Sub SetTokenValidFlag(valid As Boolean)
        Configuration.Write("TokenValid", valid.ToString())
    End Sub

    ''' <summary>
    ''' Asks the TalvoLio web service whether the stored token belongs to a registered DataLoader;
    ''' False when it says no or cannot be reached.
    ''' </summary>
    Public Shared Function IsTokenValid() As Boolean
        Try
            Dim request As New WebRequests.AdvancedHttpWebRequest(Configuration.WsUrl() & "dataloader/token/" & Uri.EscapeDataString(GetToken()), "GET", "gzip, deflate")
            Configuration.ApplyProxySettings(request.Base)
            Return request.GetResponseAsText().Trim() = "true"
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace
