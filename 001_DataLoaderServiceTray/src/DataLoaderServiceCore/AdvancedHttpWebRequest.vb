Imports System.IO
Imports System.Net

Namespace WebRequests

''' <summary>
''' An HttpWebRequest that asks for the given encodings, undoes them and reads the answer as text.
''' </summary>
Public Class AdvancedHttpWebRequest

    ''' <summary>
    ''' The wrapped request, exposed so callers can change it, for example by setting its proxy,
    ''' before GetResponseAsText sends it.
    ''' </summary>
    Public ReadOnly Property Base As HttpWebRequest

    Public Sub New(url As String, method As String, acceptEncoding As String)
        Base = CType(WebRequest.Create(url), HttpWebRequest)
        Base.Method = method
        ' Contains is a substring test, so "gzip, deflate" turns on both decoders. Each flag is
        ' ORed in, which keeps any flag already set.
        If acceptEncoding.Contains("gzip") Then Base.AutomaticDecompression = Base.AutomaticDecompression Or DecompressionMethods.GZip
        If acceptEncoding.Contains("deflate") Then Base.AutomaticDecompression = Base.AutomaticDecompression Or DecompressionMethods.Deflate
    End Sub

    Public Function GetResponseAsText() As String
        ' Disposing the response closes the connection. The reader decodes with StreamReader's
        ' default UTF-8 detection, not the charset of the response.
        Using response As WebResponse = Base.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

End Class
End Namespace
