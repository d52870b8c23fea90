Imports System.Reflection
Imports Dornetor.DataLoader

''' <summary>
''' The tray program's jobs, through its forms as Sub Main starts them, against the stand-in
''' TalvoLio server.
''' </summary>
Public Class TrayTests
    Implements IClassFixture(Of TalvoLioServer), IDisposable

    Private ReadOnly _Server As TalvoLioServer
    Private ReadOnly _Dir As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New(server As TalvoLioServer)
        _Server = server
        For Each file As String In {Configuration.SETTINGS_FILE_PATH, PortableSettings.PORTABLE_PID_FILE_PATH, Path.Combine(_Dir, "log.xml")}
            IO.File.Delete(file)
        Next
        Configuration.Write("WsUrl", _Server.Url)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
            form.Close()
        Next
    End Sub

    Private Shared Sub WaitFor(done As Func(Of Boolean))
        Dim until As Date = Date.Now.AddSeconds(10)
        Do Until done() OrElse Date.Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(done(), "timed out")
    End Sub

    Private Shared Function OpenStatus() As StatusPopup
        Dim popup As New StatusPopup()
        popup.Show()
        WaitFor(Function() popup.Controls.Count > 0)
        Return popup
    End Function

    Private Shared Function Field(Of T)(owner As Object, name As String) As T
        Return CType(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    Private Sub MakePortableAndRunning()
        Configuration.Write("Portable", "True")
        IO.File.WriteAllText(PortableSettings.PORTABLE_PID_FILE_PATH, Process.GetCurrentProcess().Id.ToString())
    End Sub

    <Fact>
    Public Sub T1_StatusIsStoppedWithoutTheService()
        Assert.Equal("Stopped", Field(Of Label)(OpenStatus(), "_ServiceStatusValue").Text)
    End Sub

    <Fact>
    Public Sub T1_PortableWithALivePid_ShowsRunningOrTheTokenProblem()
        MakePortableAndRunning()
        Assert.Equal("security token not set", Field(Of Label)(OpenStatus(), "_ServiceStatusValue").Text)

        MachineInfo.SetToken("registered")
        Dim status As StatusPopup = OpenStatus()
        Assert.Equal("Running", Field(Of Label)(status, "_ServiceStatusValue").Text)

        MachineInfo.SetToken("unknown")
        status.UpdateServiceStatus()
        Assert.Equal("invalid token or no connection", Field(Of Label)(status, "_ServiceStatusValue").Text)

        IO.File.WriteAllText(PortableSettings.PORTABLE_PID_FILE_PATH, "not a pid")
        status.UpdateServiceStatus()
        Assert.Equal("Stopped", Field(Of Label)(status, "_ServiceStatusValue").Text)
    End Sub

    <Fact>
    Public Sub T2_RecentlyLoaded_NewestFirstWithIcons_OrNothingYet()
        Dim empty As StatusPopup = OpenStatus()
        Assert.Equal("Nothing happened yet.", Field(Of Label)(empty, "_NoLog").Text)
        Assert.Empty(Field(Of ListBox)(empty, "_LogList").Items)

        IO.File.WriteAllText(Path.Combine(_Dir, "log.xml"),
            "<log><entry><type>mysql</type><name>Sales</name><date>2026-12-01T10:00:00</date><status>ok</status><output/></entry>" &
            "<entry><type>unknown</type><name>Stock</name><date>2026-12-02T10:00:00</date><status>failed</status><output>boom</output></entry>" &
            "<entry><type>postgresql</type><name>Payroll</name><date>2026-12-03T10:00:00</date><status>started</status><output/></entry></log>")
        Dim items As Object() = Field(Of ListBox)(OpenStatus(), "_LogList").Items.Cast(Of Object).ToArray()

        Assert.Equal({"Payroll", "Stock", "Sales"}, items.Select(Function(i) CStr(i.Name)))
        Assert.Equal(New Date(2026, 12, 3, 10, 0, 0), CDate(items(0).Date))
        Assert.Equal({32, 32}, {items(0).Image.Width, items(0).Image.Height})
        Assert.Equal({"started", "failed", "ok"}, items.Select(Function(i) CStr(i.Status)))
        Assert.Equal({16, 16, 16}, items.Select(Function(i) CInt(i.StatusImage.Width)))
    End Sub

    <Fact>
    Public Sub Settings_ReadBackAfterAWrite_ProxyAppliedToARequest()
        Configuration.ProxyUrl = "proxy.local"
        Configuration.ProxyPort = "8080"
        Configuration.ProxyUsername = "user"
        Configuration.ProxyPassword = "pass"
        MachineInfo.SetToken("t1")
        MachineInfo.SetToken("t2")
        Assert.Equal("t2", MachineInfo.GetToken())
        Assert.Equal(1, IO.File.ReadAllLines(Configuration.SETTINGS_FILE_PATH).Count(Function(l) l.StartsWith("Token=")))

        Dim request As New WebRequests.AdvancedHttpWebRequest("http://example.invalid/", "GET", "gzip")
        Configuration.ApplyProxySettings(request.Base)
        Dim proxy As Net.WebProxy = CType(request.Base.Proxy, Net.WebProxy)
        Assert.Equal(New Uri("http://proxy.local:8080/"), proxy.Address)
        Assert.Equal("user", proxy.Credentials.GetCredential(proxy.Address, "Basic").UserName)
        Assert.Equal(Net.DecompressionMethods.GZip, request.Base.AutomaticDecompression)
    End Sub

    <Fact>
    Public Sub IsTokenValid_FalseWithoutAConnection()
        MachineInfo.SetToken("registered")
        Assert.True(MachineInfo.IsTokenValid())
        Configuration.Write("WsUrl", "http://127.0.0.1:1/talvolio/")
        Assert.False(MachineInfo.IsTokenValid())
    End Sub
End Class
