Imports System.Reflection
Imports Dornetor.DataLoader

''' <summary>
''' The tray program's jobs, through its forms as Sub Main starts them, against the stand-in
''' TalvoLio server.
''' </summary>
Public Class TrayTests
    Implements IClassFixture(Of TalvoLioServer), IDisposable

    ''' <summary>
    ''' One server per test class. The fixture builds it once and hands it to every instance of this
    ''' class.
    ''' </summary>
    Private ReadOnly _Server As TalvoLioServer
    ''' <summary>
    ''' The folder where the status window looks for log.xml, beside the settings file.
    ''' </summary>
    Private ReadOnly _Dir As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' The caption and texts of each message box that WithSettings closed during the current test.
    ''' </summary>
    Private ReadOnly _Messages As New List(Of String)

    ''' <summary>
    ''' A new instance is made for each test. Deleting the settings, PID and log files therefore
    ''' starts every test from nothing, and File.Delete does not throw when a file is missing. WsUrl
    ''' is then pointed at the fixture's server.
    ''' </summary>
    Public Sub New(server As TalvoLioServer)
        _Server = server
        For Each file As String In {Configuration.SETTINGS_FILE_PATH, PortableSettings.PORTABLE_PID_FILE_PATH, Path.Combine(_Dir, "log.xml")}
            IO.File.Delete(file)
        Next
        Configuration.Write("WsUrl", _Server.Url)
    End Sub

    ''' <summary>
    ''' A copy is taken with ToList first, because closing a form removes it from OpenForms while
    ''' the loop runs.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
            form.Close()
        Next
    End Sub

    ''' <summary>
    ''' Pumps the message queue every 20 ms for up to 10 s, so forms shown without Application.Run
    ''' still build and redraw. The last check runs once more, so a success that arrives just as
    ''' time runs out still passes.
    ''' </summary>
    Private Shared Sub WaitFor(done As Func(Of Boolean))
        Dim until As Date = Date.Now.AddSeconds(10)
        Do Until done() OrElse Date.Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(done(), "timed out")
    End Sub

    ''' <summary>
    ''' The popup counts as ready once it has any controls. Callers read its private fields only
    ''' after that.
    ''' </summary>
    Private Shared Function OpenStatus() As StatusPopup
        Dim popup As New StatusPopup()
        popup.Show()
        WaitFor(Function() popup.Controls.Count > 0)
        Return popup
    End Function

    ''' <summary>
    ''' Reads a private instance field by reflection. A wrong name makes GetField return Nothing,
    ''' and GetValue then fails.
    ''' </summary>
    Private Shared Function Field(Of T)(owner As Object, name As String) As T
        Return CType(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    ''' <summary>
    ''' Clicks the gear of the status window as the user does. While Settings is open as a dialog, act
    ''' runs once its controls are built, and each message box is closed, its caption and texts kept
    ''' in _Messages. Returns when the dialog has closed, having disposed the forms it saw (Mono's
    ''' finalizer of an undisposed dialog fails on its owner's finalized fonts); a failure in act closes
    ''' Settings and is thrown here.
    ''' </summary>
    Private Sub WithSettings(status As StatusPopup, act As Action(Of SettingsPopup))
        Dim failure As Exception = Nothing
        Dim acted As Boolean = False
        Dim seen As New List(Of Form)
        ' The deadline covers only the wait for Settings to build its buttons. Once act has run,
        ' the deadline is no longer checked.
        Dim until As Date = Date.Now.AddSeconds(20)
        ' The timer's ticks run on the UI thread inside the dialog's modal loop. They are the only
        ' code that runs while the click below waits for the dialog to close.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    ' The message box is matched by the name of its form type.
                    Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                    If box IsNot Nothing Then
                        ' Records the caption followed by every private String field of the box,
                        ' joined with spaces. Tests then look for their text with StartsWith or
                        ' Contains.
                        _Messages.Add(box.Text & " " & String.Join(" ", box.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) f.GetValue(box))))
                        seen.Add(box)
                        box.Close()
                        ' Only one box is handled per tick. Settings is checked again on a later
                        ' tick.
                        Return
                    End If
                    Dim settings As SettingsPopup = Application.OpenForms.OfType(Of SettingsPopup).FirstOrDefault()
                    ' acted ensures act is posted at most once, even though the timer keeps
                    ' ticking.
                    If settings Is Nothing OrElse acted Then Return
                    ' Buttons are taken as the sign that Settings has finished building its
                    ' controls.
                    If settings.Controls.OfType(Of Button).Any() Then
                        acted = True
                        seen.Add(settings)
                        ' Posted rather than run here: Mono fires no tick while a tick is still running,
                        ' so a message box that act opens is closed by a later tick.
                        settings.BeginInvoke(New MethodInvoker(
                            Sub()
                                Try
                                    act(settings)
                                Catch ex As Exception
                                    failure = ex
                                    settings.Close()
                                End Try
                            End Sub))
                    ElseIf Date.Now > until Then
                        ' Setting acted stops further ticks from acting and lets the recorded
                        ' failure, not "did not open", reach the caller.
                        acted = True
                        failure = New TimeoutException("Settings built no controls in 20 s")
                        settings.Close()
                    End If
                End Sub
            timer.Start()
            ' The gear is the only PictureBox with the hand cursor. Single throws when there are
            ' none or several.
            Dim gear As PictureBox = status.Controls.OfType(Of PictureBox).Single(Function(p) p.Cursor Is Cursors.Hand)
            ' OnMouseClick is protected, so it is called by reflection, with a left click at (8,
            ' 8). Settings opens as a dialog, so this call returns only after it has closed.
            GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(gear, {New MouseEventArgs(MouseButtons.Left, 1, 8, 8, 0)})
        End Using
        ' Forms are disposed in the reverse order they were seen, so message boxes raised by act
        ' go before Settings.
        For Each form As Form In Enumerable.Reverse(seen)
            form.Dispose()
        Next
        ' A failure inside act, including a failed assertion, is rethrown here with its message
        ' and kept as the inner exception.
        If failure IsNot Nothing Then Throw New Exception("In Settings: " & failure.Message, failure)
        Assert.True(acted, "Settings did not open")
    End Sub

    ''' <summary>
    ''' Only the direct children of Settings are read, not controls nested inside containers.
    ''' </summary>
    Private Shared Function Texts(settings As SettingsPopup) As String()
        Return settings.Controls.Cast(Of Control).Select(Function(c) c.Text).ToArray()
    End Function

    ''' <summary>
    ''' Finds the button by its exact text and clicks it as the user would. Single throws when the
    ''' text matches no button or several.
    ''' </summary>
    Private Shared Sub Click(settings As SettingsPopup, button As String)
        settings.Controls.OfType(Of Button).Single(Function(b) b.Text = button).PerformClick()
    End Sub

    ''' <summary>
    ''' Writes the ID of the test process itself, so the PID file names a process that is alive.
    ''' </summary>
    Private Sub MakePortableAndRunning()
        Configuration.Write("Portable", "True")
        IO.File.WriteAllText(PortableSettings.PORTABLE_PID_FILE_PATH, Process.GetCurrentProcess().Id.ToString())
    End Sub

    <Fact>
    Public Sub StatusIsStoppedWithoutTheService()
        ' With fresh settings there is no portable flag, and the label reads Stopped.
        Assert.Equal("Stopped", Field(Of Label)(OpenStatus(), "_ServiceStatusValue").Text)
    End Sub

    <Fact>
    Public Sub PortableWithALivePid_ShowsRunningOrTheTokenProblem()
        ' In portable mode with a live PID, the token decides the status. With no token, the label
        ' names the missing token.
        MakePortableAndRunning()
        Assert.Equal("security token not set", Field(Of Label)(OpenStatus(), "_ServiceStatusValue").Text)

        MachineInfo.SetToken("registered")
        Dim status As StatusPopup = OpenStatus()
        Assert.Equal("Running", Field(Of Label)(status, "_ServiceStatusValue").Text)

        MachineInfo.SetToken("unknown")
        ' UpdateServiceStatus re-reads the token and PID without reopening the window. The server
        ' does not know "unknown", so the label gives the token message.
        status.UpdateServiceStatus()
        Assert.Equal("invalid token or no connection", Field(Of Label)(status, "_ServiceStatusValue").Text)

        ' A PID file that does not parse as a number counts as no running process.
        IO.File.WriteAllText(PortableSettings.PORTABLE_PID_FILE_PATH, "not a pid")
        status.UpdateServiceStatus()
        Assert.Equal("Stopped", Field(Of Label)(status, "_ServiceStatusValue").Text)
    End Sub

    <Fact>
    Public Sub RecentlyLoaded_NewestFirstWithIcons_OrNothingYet()
        Dim empty As StatusPopup = OpenStatus()
        Assert.Equal("Nothing happened yet.", Field(Of Label)(empty, "_NoLog").Text)
        Assert.Empty(Field(Of ListBox)(empty, "_LogList").Items)

        ' The entries are written oldest first, and each has a different type and status.
        IO.File.WriteAllText(Path.Combine(_Dir, "log.xml"),
            "<log><entry><type>mysql</type><name>Sales</name><date>2026-12-01T10:00:00</date><status>ok</status><output/></entry>" &
            "<entry><type>unknown</type><name>Stock</name><date>2026-12-02T10:00:00</date><status>failed</status><output>boom</output></entry>" &
            "<entry><type>postgresql</type><name>Payroll</name><date>2026-12-03T10:00:00</date><status>started</status><output/></entry></log>")
        Dim items As Object() = Field(Of ListBox)(OpenStatus(), "_LogList").Items.Cast(Of Object).ToArray()

        ' The list comes out in the reverse order of the file, newest date first. The items are
        ' read late-bound, so Name, Date, Image and Status are resolved at run time.
        Assert.Equal({"Payroll", "Stock", "Sales"}, items.Select(Function(i) CStr(i.Name)))
        Assert.Equal(New Date(2026, 12, 3, 10, 0, 0), CDate(items(0).Date))
        ' The newest entry, a postgresql job, gets a 32 by 32 type icon.
        Assert.Equal({32, 32}, {items(0).Image.Width, items(0).Image.Height})
        Assert.Equal({"started", "failed", "ok"}, items.Select(Function(i) CStr(i.Status)))
        ' Each of the three statuses gets a 16-pixel status icon.
        Assert.Equal({16, 16, 16}, items.Select(Function(i) CInt(i.StatusImage.Width)))
    End Sub

    <Fact>
    Public Sub RecentlyLoaded_AHalfWrittenLogOrAnEntryWithoutTypeOrDate_LeavesTheWindowOpen()
        ' Both versions of the status window read the log the same way.
        For Each open As Func(Of Form) In New Func(Of Form)() {Function() New StatusPopup(), Function() New DataLoaderServiceTray.StatusPopup()}
            Dim logged As Func(Of String, String()) =
                Function(xml)
                    IO.File.WriteAllText(Path.Combine(_Dir, "log.xml"), xml)
                    Dim popup As Form = open()
                    popup.Show()
                    WaitFor(Function() popup.Controls.Count > 0)
                    Return Field(Of ListBox)(popup, "_LogList").Items.Cast(Of Object).Select(Function(i) CStr(i.Name)).ToArray()
                End Function

            ' A log cut off mid-entry is not parsed at all, so even the complete first entry is
            ' dropped. The list stays empty and the window still opens.
            Assert.Empty(logged("<log><entry><type>mysql</type><name>Sales</name><date>2026-12-01T10:00:00</date><status>ok</status></entry><entry><type>odbc</type><name>Half"))
            ' An entry without a type is kept. Entries with no date, or with a date that does not
            ' parse, are dropped.
            Assert.Equal({"NoType"}, logged("<log><entry><name>NoType</name><date>2026-12-02T10:00:00</date><status>ok</status></entry>" &
                "<entry><type>mysql</type><name>NoDate</name><status>ok</status></entry><entry><type>mysql</type><name>BadDate</name><date>yesterday</date><status>ok</status></entry></log>"))
        Next
    End Sub

    <Fact>
    Public Sub Settings_ReadBackAfterAWrite_ProxyAppliedToARequest()
        Configuration.ProxyUrl = "proxy.local"
        Configuration.ProxyPort = "8080"
        Configuration.ProxyUsername = "user"
        Configuration.ProxyPassword = "pass"
        MachineInfo.SetToken("t1")
        ' Writing the token twice leaves one Token= line holding the second value.
        MachineInfo.SetToken("t2")
        Assert.Equal("t2", MachineInfo.GetToken())
        Assert.Equal(1, IO.File.ReadAllLines(Configuration.SETTINGS_FILE_PATH).Count(Function(l) l.StartsWith("Token=")))

        ' The request is only built and never sent, so the host is not contacted.
        Dim request As New WebRequests.AdvancedHttpWebRequest("http://example.invalid/", "GET", "gzip")
        Configuration.ApplyProxySettings(request.Base)
        Dim proxy As Net.WebProxy = CType(request.Base.Proxy, Net.WebProxy)
        ' The host had no scheme and was given http together with the stored port.
        Assert.Equal(New Uri("http://proxy.local:8080/"), proxy.Address)
        Assert.Equal("user", proxy.Credentials.GetCredential(proxy.Address, "Basic").UserName)
        ' "gzip" alone does not contain "deflate", so only GZip is on.
        Assert.Equal(Net.DecompressionMethods.GZip, request.Base.AutomaticDecompression)
    End Sub

    <Fact>
    Public Sub IsTokenValid_FalseWithoutAConnection()
        MachineInfo.SetToken("registered")
        Assert.True(MachineInfo.IsTokenValid())
        ' Nothing listens on port 1 of the loopback address, so the request fails and IsTokenValid
        ' catches the error and returns False.
        Configuration.Write("WsUrl", "http://127.0.0.1:1/talvolio/")
        Assert.False(MachineInfo.IsTokenValid())
    End Sub

    <Fact>
    Public Sub Settings_ShowsTheTokenAndTheServerVersion_UpToDateOrTheDownloadLink()
        MachineInfo.SetToken("registered")
        Dim status As StatusPopup = OpenStatus()
        WithSettings(status,
            Sub(settings)
                ' The first text box holds the stored token.
                Assert.Equal("registered", settings.Controls.OfType(Of TextBox).First().Text)
                Assert.Contains("Your version: 1.0.0.0.", Texts(settings))
                Assert.Contains("Server version: 1.0.0.", Texts(settings))
                Assert.Contains("DataLoader is up-to-date!", Texts(settings))
                Click(settings, "Cancel")
            End Sub)

        ' A second server that reports version 1.2. Settings now offers the download link instead
        ' of the up-to-date text. Leaving the Using block stops that server.
        Using newer As New TalvoLioServer("1.2")
            Configuration.Write("WsUrl", newer.Url)
            WithSettings(status,
                Sub(settings)
                    Assert.Contains("Server version: 1.2.", Texts(settings))
                    Assert.Contains("Download the most recent version.", Texts(settings))
                    Click(settings, "Cancel")
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Settings_ServerUnreachable_VersionUnknownWithTheError()
        ' With the server unreachable, the version is shown as unknown, and the connection error
        ' text, containing "refused", appears among the labels.
        Configuration.Write("WsUrl", "http://127.0.0.1:1/talvolio/")
        WithSettings(OpenStatus(),
            Sub(settings)
                Assert.Contains("Server version is: unknown.", Texts(settings))
                Assert.DoesNotContain("DataLoader is up-to-date!", Texts(settings))
                Assert.Contains(Texts(settings), Function(t) t.Contains("refused"))
                Click(settings, "Cancel")
            End Sub)
    End Sub

    <Fact>
    Public Sub Save_StoresProxyAndAutoUpdate_AnAcceptedTokenIsStoredAndTheStatusRefreshed()
        MakePortableAndRunning()
        Dim status As StatusPopup = OpenStatus()
        Dim closed As Boolean = False
        Dim port As String = New Uri(_Server.Url).Port.ToString()
        WithSettings(status,
            Sub(settings)
                AddHandler settings.FormClosed, Sub() closed = True
                ' The text boxes, in control order, hold the token, the proxy host, the proxy user
                ' and the password. The port is the single NumericUpDown, and auto-update is the
                ' single CheckBox.
                Dim boxes As TextBox() = settings.Controls.OfType(Of TextBox).ToArray()
                boxes(0).Text = "registered"
                boxes(1).Text = "127.0.0.1"
                settings.Controls.OfType(Of NumericUpDown).Single().Value = CDec(port)
                boxes(2).Text = "user"
                boxes(3).Text = "pass"
                settings.Controls.OfType(Of CheckBox).Single().Checked = True
                Click(settings, "Save")
            End Sub)

        ' In portable mode the save shows no message box. The accepted token is stored, TokenValid
        ' is set to True, and the already open status window shows Running.
        Assert.True(closed)
        Assert.Empty(_Messages)
        Assert.Equal({"127.0.0.1", port, "user", "pass"}, {Configuration.ProxyUrl, Configuration.ProxyPort, Configuration.ProxyUsername, Configuration.ProxyPassword})
        Assert.True(Configuration.AutoUpdate)
        Assert.Equal("registered", MachineInfo.GetToken())
        Assert.Equal("True", Configuration.Read("TokenValid"))
        Assert.Equal("Running", Field(Of Label)(status, "_ServiceStatusValue").Text)
    End Sub

    <Fact>
    Public Sub Save_ARefusedTokenGivesTheMessageBox_ThePreviousTokenStaysAndTheWindowStaysOpen()
        MachineInfo.SetToken("registered")
        WithSettings(OpenStatus(),
            Sub(settings)
                ' The server does not know this token, so Save is refused.
                settings.Controls.OfType(Of TextBox).First().Text = "unknown"
                Click(settings, "Save")
                Assert.Contains(_Messages, Function(m) m.StartsWith("The token is not valid"))
                Assert.Equal("registered", MachineInfo.GetToken())
                Assert.True(settings.Visible)
                settings.Close()
            End Sub)
        ' TokenValid was never written, so Read returns its empty default.
        Assert.Equal("", Configuration.Read("TokenValid"))
    End Sub

    <Fact>
    Public Sub Save_AChangedProxyOutsidePortableMode_GivesTheRestartNoticeAndCloses()
        Dim closed As Boolean = False
        WithSettings(OpenStatus(),
            Sub(settings)
                AddHandler settings.FormClosed, Sub() closed = True
                ' Only the proxy user changes. Outside portable mode, Save stores it, shows the
                ' restart notice and closes Settings.
                settings.Controls.OfType(Of TextBox).ToArray()(2).Text = "user"
                Click(settings, "Save")
            End Sub)
        Assert.True(closed)
        Assert.Contains(_Messages, Function(m) m.Contains("You must restart the DataLoader service"))
        Assert.Equal("user", Configuration.ProxyUsername)
    End Sub

    <Fact>
    Public Sub Cancel_ClosesSettingsAndStoresNothing()
        MachineInfo.SetToken("registered")
        Dim before As String = IO.File.ReadAllText(Configuration.SETTINGS_FILE_PATH)
        Dim closed As Boolean = False
        WithSettings(OpenStatus(),
            Sub(settings)
                AddHandler settings.FormClosed, Sub() closed = True
                For Each box As TextBox In settings.Controls.OfType(Of TextBox)
                    box.Text = "changed"
                Next
                settings.Controls.OfType(Of CheckBox).Single().Checked = True
                Click(settings, "Cancel")
            End Sub)
        Assert.True(closed)
        ' The settings file is compared as whole text, so any write, even of unchanged values,
        ' would reorder its lines and fail this test.
        Assert.Equal(before, IO.File.ReadAllText(Configuration.SETTINGS_FILE_PATH))
    End Sub
End Class
