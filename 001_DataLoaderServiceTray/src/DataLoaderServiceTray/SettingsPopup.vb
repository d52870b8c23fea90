' Shows a fixed-size, always-on-top settings window with a security token, the program's version
' plus an auto-update switch, and proxy url, port, username and password. The constructor loads an
' embedded font into a shared collection, and once the window is shown CreateControls builds the
' controls from Configuration and MachineInfo values, then asks the web service for its version to
' decide whether to offer a download link. Save copies proxy and auto-update values into
' Configuration, checks a changed token through MachineInfo, and on success refreshes the owning
' StatusPopup and closes. OnPaint draws the background and grey group frames, whose coordinates
' must line up with the control positions.
Imports DataLoaderServiceCore
Imports System.Drawing.Text

Namespace DataLoaderServiceTray
Public Class SettingsPopup

    ''' <summary>
    ''' The form is sized from these two values, and every Me.Width based position below assumes the
    ''' 640 width: the middle is 320 and the right frame edge is 612.
    ''' </summary>
    Public Const POPUP_WIDTH As Integer = 640
    Public Const POPUP_HEIGHT As Integer = 250

#Region "Fonts"
    ''' <summary>
    ''' Shared by all popups so the font is loaded into memory once per process; each instance reads
    ''' its family from here.
    ''' </summary>
    Private Shared _Fonts As PrivateFontCollection = New PrivateFontCollection
    Private Shared _FontBuffer As IntPtr
    ''' <summary>
    ''' Reassigned by every constructor to the first family in the collection, which is the only
    ''' font ever added to it.
    ''' </summary>
    Private Shared _OpenSansFont As FontFamily
#End Region

    ''' <summary>
    ''' The status window that opened this popup; it is refreshed only after a save in which nothing
    ''' failed.
    ''' </summary>
    Private _StatusPopup As StatusPopup

    ''' <summary>
    ''' The protocol assignment is process-wide and replaces whatever protocols were set before, so
    ''' every later web request in the tray program uses TLS 1.2 only.
    ''' </summary>
    Public Sub New(pStatusPopup As StatusPopup)
        ' Needed for recent certificate
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        ' This call is required by the designer.
        InitializeComponent()

        _StatusPopup = pStatusPopup

        ' Border, control box and size are fixed here, before the window is shown, so the Shown
        ' handler can place controls against the final Me.Width.
        Me.ShowInTaskbar = True
        Me.TopMost = True
        Me.Size = New System.Drawing.Size(POPUP_WIDTH, POPUP_HEIGHT)
        Me.Text = "Settings"

        Me.ControlBox = False
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        ' AddMemoryFont needs this memory to stay allocated while any font from the collection is
        ' in use. The pointer is therefore kept in a shared field, filled by the first popup only,
        ' and never released here.
        If _FontBuffer = IntPtr.Zero Then
            Dim fontArray() As Byte = My.Resources.OpenSans_Regular
            _FontBuffer = Runtime.InteropServices.Marshal.AllocCoTaskMem(fontArray.Length)
            Runtime.InteropServices.Marshal.Copy(fontArray, 0, _FontBuffer, fontArray.Length)
            _Fonts.AddMemoryFont(_FontBuffer, fontArray.Length)
        End If
        ' Runs for every instance, not only the first, so a later popup still gets a valid family
        ' from the font loaded earlier.
        _OpenSansFont = _Fonts.Families(0)
    End Sub

    ''' <summary>
    ''' Every hit test on the form itself is swallowed, leaving m.Result at zero, which Windows
    ''' reads as HTNOWHERE; the title bar and border then ignore the mouse, so the window can't be
    ''' dragged or resized. Child controls are separate windows and answer their own hit tests.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_NCHITTEST As Integer = &H84
        Select Case m.Msg
            Case WM_NCHITTEST
                Return
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    ''' <summary>
    ''' Runs on Shown, so the controls and the version request only exist once the window is on
    ''' screen. The version request is synchronous on the UI thread, so the window waits on it
    ''' before it responds.
    ''' </summary>
    Private Sub CreateControls(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown

        ' Token label
        Dim tokenLabel As New Label()
        tokenLabel.Text = "Security token"
        tokenLabel.BackColor = Color.Transparent
        ' Sizes are in pixels, so text keeps a 12 pixel height regardless of the display's DPI
        ' setting.
        tokenLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        tokenLabel.ForeColor = Color.FromArgb(16, 16, 16)
        tokenLabel.Width = 200
        tokenLabel.Height = 18
        tokenLabel.Top = 6
        tokenLabel.Left = 30
        Me.Controls.Add(tokenLabel)

        ' Token input
        Dim tokenInput As New TextBox()
        tokenInput.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        tokenInput.ForeColor = Color.FromArgb(16, 16, 16)
        tokenInput.Width = 280
        tokenInput.Top = 28
        tokenInput.Left = 20
        ' Prefilled with the stored token; the save handler compares against a fresh read of it to
        ' decide whether validation is needed.
        tokenInput.Text = MachineInfo.GetToken()
        Me.Controls.Add(tokenInput)


        ' Version label
        Dim versionLabel As New Label()
        versionLabel.Text = "Version"
        versionLabel.BackColor = Color.Transparent
        versionLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        versionLabel.ForeColor = Color.FromArgb(16, 16, 16)
        versionLabel.Width = 200
        versionLabel.Height = 18
        versionLabel.Top = 76
        versionLabel.Left = 30
        Me.Controls.Add(versionLabel)

        ' Current version
        Dim currentLabel As New Label()
        ' The version comes from the file version of the running assembly; the same value is
        ' parsed again for the server comparison below.
        currentLabel.Text = "Your version: " & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion.ToString() & "."
        currentLabel.BackColor = Color.Transparent
        currentLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        currentLabel.ForeColor = Color.FromArgb(32, 32, 32)
        currentLabel.Width = 190
        currentLabel.Height = 18
        currentLabel.Top = 96
        currentLabel.Left = 20
        Me.Controls.Add(currentLabel)

        Dim autoUpdateEnableInput As New CheckBox()
        ' The checkbox state is written back on save but is not part of the change test that
        ' triggers the restart notice.
        autoUpdateEnableInput.Checked = Configuration.AutoUpdate
        autoUpdateEnableInput.Text = "auto-update"
        autoUpdateEnableInput.Appearance = Windows.Forms.Appearance.Normal
        autoUpdateEnableInput.BackColor = Color.Transparent
        autoUpdateEnableInput.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        autoUpdateEnableInput.ForeColor = Color.FromArgb(32, 32, 32)
        autoUpdateEnableInput.Width = 100
        autoUpdateEnableInput.Height = 18
        autoUpdateEnableInput.Top = 96
        autoUpdateEnableInput.Left = 210
        Me.Controls.Add(autoUpdateEnableInput)

        ' Server version
        Dim compatibilityLabel As New Label()
        ' Shows a dash until the server request below fills it in or the catch block marks it
        ' unknown.
        compatibilityLabel.Text = "Server version: -"
        compatibilityLabel.BackColor = Color.Transparent
        compatibilityLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        compatibilityLabel.ForeColor = Color.FromArgb(32, 32, 32)
        compatibilityLabel.Width = 200
        compatibilityLabel.Height = 18
        compatibilityLabel.Top = 114
        compatibilityLabel.Left = 20
        Me.Controls.Add(compatibilityLabel)

        ' UpdateLabel
        Dim updateLabel As New Label()
        updateLabel.BackColor = Color.Transparent
        updateLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        updateLabel.ForeColor = Color.FromArgb(32, 32, 32)
        updateLabel.Width = 250
        updateLabel.Height = 18
        updateLabel.Top = 134
        updateLabel.Left = 20
        Me.Controls.Add(updateLabel)

        ' Proxy label
        Dim proxyLabel As New Label()
        proxyLabel.Text = "Proxy settings"
        proxyLabel.BackColor = Color.Transparent
        proxyLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        proxyLabel.ForeColor = Color.FromArgb(16, 16, 16)
        proxyLabel.Width = 200
        proxyLabel.Height = 18
        proxyLabel.Top = 6
        ' With a width of 640 the proxy heading starts at 320 + 30 = 350, just past the gap left
        ' in the right frame's top line.
        proxyLabel.Left = Me.Width / 2 + 30
        Me.Controls.Add(proxyLabel)


        ' Proxy URL
        Dim proxyUrlLabel As New Label()
        proxyUrlLabel.Text = "Url"
        proxyUrlLabel.BackColor = Color.Transparent
        proxyUrlLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        proxyUrlLabel.ForeColor = Color.FromArgb(16, 16, 16)
        proxyUrlLabel.Width = 70
        proxyUrlLabel.Height = 18
        proxyUrlLabel.Top = 32
        proxyUrlLabel.Left = Me.Width / 2 + 5
        Me.Controls.Add(proxyUrlLabel)

        ' Proxy url input
        Dim proxyUrlInput As New TextBox()
        proxyUrlInput.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        proxyUrlInput.ForeColor = Color.FromArgb(16, 16, 16)
        proxyUrlInput.Width = 205
        proxyUrlInput.Top = 28
        ' Inputs start at 320 + 80 = 400 and are 205 wide, ending at 605, inside the frame edge
        ' drawn at 612.
        proxyUrlInput.Left = Me.Width / 2 + 80
        proxyUrlInput.Text = Configuration.ProxyUrl
        Me.Controls.Add(proxyUrlInput)

        ' Proxy Port
        Dim proxyPortLabel As New Label()
        proxyPortLabel.Text = "Port"
        proxyPortLabel.BackColor = Color.Transparent
        proxyPortLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        proxyPortLabel.ForeColor = Color.FromArgb(16, 16, 16)
        proxyPortLabel.Width = 70
        proxyPortLabel.Height = 18
        proxyPortLabel.Top = 64
        proxyPortLabel.Left = Me.Width / 2 + 5
        Me.Controls.Add(proxyPortLabel)

        ' Proxy port input
        Dim proxyPortInput As New NumericUpDown()
        proxyPortInput.DecimalPlaces = 0
        proxyPortInput.Increment = 1
        proxyPortInput.Maximum = 65535
        proxyPortInput.Minimum = 1
        ' Value 80 holds only until the Text assignment below replaces it with the configured
        ' port; the range keeps entries between 1 and 65535.
        proxyPortInput.Value = 80
        proxyPortInput.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        proxyPortInput.ForeColor = Color.FromArgb(16, 16, 16)
        proxyPortInput.Width = 60
        proxyPortInput.Top = 60
        proxyPortInput.Left = Me.Width / 2 + 80
        proxyPortInput.Text = Configuration.ProxyPort
        Me.Controls.Add(proxyPortInput)

        ' Proxy Username
        Dim proxyUsernameLabel As New Label()
        proxyUsernameLabel.Text = "Username"
        proxyUsernameLabel.BackColor = Color.Transparent
        proxyUsernameLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        proxyUsernameLabel.ForeColor = Color.FromArgb(16, 16, 16)
        proxyUsernameLabel.Width = 70
        proxyUsernameLabel.Height = 18
        proxyUsernameLabel.Top = 96
        proxyUsernameLabel.Left = Me.Width / 2 + 5
        Me.Controls.Add(proxyUsernameLabel)

        ' Proxy Username input
        Dim proxyUsernameInput As New TextBox()
        proxyUsernameInput.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        proxyUsernameInput.ForeColor = Color.FromArgb(16, 16, 16)
        proxyUsernameInput.Width = 205
        proxyUsernameInput.Top = 92
        proxyUsernameInput.Left = Me.Width / 2 + 80
        proxyUsernameInput.Text = Configuration.ProxyUsername
        Me.Controls.Add(proxyUsernameInput)

        ' Proxy Password
        Dim proxyPasswordLabel As New Label()
        proxyPasswordLabel.Text = "Password"
        proxyPasswordLabel.BackColor = Color.Transparent
        proxyPasswordLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        proxyPasswordLabel.ForeColor = Color.FromArgb(16, 16, 16)
        proxyPasswordLabel.Width = 70
        proxyPasswordLabel.Height = 18
        proxyPasswordLabel.Top = 128
        proxyPasswordLabel.Left = Me.Width / 2 + 5
        Me.Controls.Add(proxyPasswordLabel)

        ' Password input
        Dim proxyPasswordInput As New TextBox()
        proxyPasswordInput.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        proxyPasswordInput.ForeColor = Color.FromArgb(16, 16, 16)
        proxyPasswordInput.Width = 205
        proxyPasswordInput.Top = 124
        proxyPasswordInput.Left = Me.Width / 2 + 80
        proxyPasswordInput.Text = Configuration.ProxyPassword
        Me.Controls.Add(proxyPasswordInput)

        ' Update button
        Dim updateButton As Button = New Button()
        updateButton.Text = "Save"
        updateButton.Font = New Font(_OpenSansFont, 12, FontStyle.Bold, GraphicsUnit.Pixel)
        updateButton.Width = 75
        updateButton.Height = 28
        updateButton.Top = 175
        ' With a width of 640 the button sits at 640 - 28 - 75 = 537, so its right edge lines up
        ' with the right frame line at 612.
        updateButton.Left = Me.Width - 28 - updateButton.Width
        updateButton.FlatStyle = Windows.Forms.FlatStyle.Flat
        updateButton.BackColor = Color.FromArgb(181, 18, 51)
        updateButton.ForeColor = Color.FromArgb(232, 232, 232)
        AddHandler updateButton.Click, Sub(o, args)
                                           ' The proxy fields are compared before they are
                                           ' overwritten below, since after the assignments every
                                           ' comparison would match.
                                           Dim settingsChanged As Boolean = False
                                           If (Configuration.ProxyUrl <> proxyUrlInput.Text) Then
                                               settingsChanged = True
                                           End If
                                           If (Configuration.ProxyPort <> proxyPortInput.Text) Then
                                               settingsChanged = True
                                           End If
                                           If (Configuration.ProxyUsername <> proxyUsernameInput.Text) Then
                                               settingsChanged = True
                                           End If
                                           If (Configuration.ProxyPassword <> proxyPasswordInput.Text) Then
                                               settingsChanged = True
                                           End If

                                           ' Proxy and auto-update values are written before the
                                           ' token is checked, so they stay saved even when the
                                           ' token is rejected and the form stays open.
                                           Configuration.ProxyUrl = proxyUrlInput.Text
                                           Configuration.ProxyPort = CStr(proxyPortInput.Value)
                                           Configuration.ProxyUsername = proxyUsernameInput.Text
                                           Configuration.ProxyPassword = proxyPasswordInput.Text
                                           Configuration.AutoUpdate = autoUpdateEnableInput.Checked

                                           Dim allOk As Boolean = True
                                           ' Update token
                                           Dim currentToken As String = MachineInfo.GetToken()
                                           If tokenInput.Text <> currentToken Then
                                               ' IsTokenValid takes no argument, so the new token
                                               ' has to be stored first for it to be the one
                                               ' checked.
                                               MachineInfo.SetToken(tokenInput.Text)
                                               updateButton.Text = "Saving..."
                                               updateButton.Enabled = False
                                               If (MachineInfo.IsTokenValid()) Then
                                                   MachineInfo.SetTokenValidFlag(True)
                                               Else
                                                   MessageBox.Show("The token you entered does not match a registered DataLoader." & Environment.NewLine & Environment.NewLine &
                                                                   "If you are creating a DataLoader in TalvoLio, you will need to save it first so that it is registered in the system." & Environment.NewLine & Environment.NewLine & "Alternatively, this could mean we were not able to establish a connection to TalvoLio.", "The token is not valid")
                                                   allOk = False
                                                   ' Puts the previous token back so a rejected entry
                                                   ' doesn't replace the working one; allOk stays False
                                                   ' and the window stays open for another try.
                                                   MachineInfo.SetToken(currentToken)
                                               End If
                                               updateButton.Text = "Update"
                                               updateButton.Enabled = True
                                           End If

                                           ' Reached with allOk True either when the token was
                                           ' unchanged or when it passed validation.
                                           If allOk Then
                                               Me._StatusPopup.UpdateServiceStatus()
                                               ' The restart notice appears only when a proxy field
                                               ' changed and PortableSettings.IsPortable() returns
                                               ' False.
                                               If (settingsChanged AndAlso PortableSettings.IsPortable() = False) Then
                                                   MessageBox.Show("You must restart the DataLoader service (in your Windows services) for the new proxy settings to take effect.")
                                               End If
                                               Me.Close()
                                           End If
                                       End Sub
        Me.Controls.Add(updateButton)

        Dim cancelButton As Button = New Button()
        cancelButton.Text = "Cancel"
        cancelButton.Font = New Font(_OpenSansFont, 12, FontStyle.Bold, GraphicsUnit.Pixel)
        cancelButton.Width = 75
        cancelButton.Height = 28
        cancelButton.Top = 175
        ' Sits left of Save with a 12 pixel gap: 640 - 28 - 75 - 75 - 12 = 450.
        cancelButton.Left = Me.Width - 28 - cancelButton.Width - updateButton.Width - 12
        cancelButton.FlatStyle = Windows.Forms.FlatStyle.Flat
        cancelButton.BackColor = Color.FromArgb(232, 232, 232)
        cancelButton.ForeColor = Color.FromArgb(64, 64, 64)
        AddHandler cancelButton.Click, Sub(o, args) Me.Close()
        Me.Controls.Add(cancelButton)

        Try
            ' The request goes out with the proxy settings already stored in Configuration, not
            ' any unsaved edits in the form.
            Dim request As New WebRequests.AdvancedHttpWebRequest(Configuration.WsUrl() & "dataloader/version", "GET", "gzip, deflate")
            Configuration.ApplyProxySettings(request.Base)
            Dim result As String = request.GetResponseAsText()
            ' Surrounding double quotes are trimmed, so a body of "1.2.3" is shown as 1.2.3.
            compatibilityLabel.Text = "Server version: " & result.Trim(""""c) & "."
            Dim mineVersion As New Version(System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion.ToString())
            Dim serverVersion As New Version(result.Trim(""""c))
            ' Version compares component by component as numbers, so 1.10.0 counts as newer than
            ' 1.9.0, which a string comparison would get wrong.
            If serverVersion > mineVersion Then
                updateLabel.Text = "Download the most recent version."
                updateLabel.ForeColor = Color.Blue
                updateLabel.Cursor = Cursors.Hand
                ' The link is only wired when the server reports a newer version; the download
                ' address is built from the same service base url.
                AddHandler updateLabel.Click, Sub(o, args) System.Diagnostics.Process.Start(Configuration.WsUrl() & "File/Internal/Downloads/DataLoaderServiceSetup.zip")
            Else
                updateLabel.Text = "DataLoader is up-to-date!"
            End If
        Catch ex As Exception
            compatibilityLabel.Text = "Server version is: unknown."
            ' The exception message is shown in a smaller 9 pixel font, since it can be much
            ' longer than the status texts.
            updateLabel.Font = New Font(_OpenSansFont, 9, FontStyle.Regular, GraphicsUnit.Pixel)
            updateLabel.Text = ex.Message
        End Try
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' The whole form is painted white, and the labels' transparent backgrounds let this white
        ' show through behind their text.
        e.Graphics.FillRectangle(Brushes.White, 0, 0, Me.Width, Me.Height)

        ' With a width of 640, mid is 320, so the left frames end at 306 and the right frame
        ' begins at 320.
        Dim mid As Integer = CInt(Me.Width / 2)
        ' Each top edge is drawn in two pieces with a gap, here from 24 to 115, where the group's
        ' heading label sits over the line.
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(115, 12), New Point(mid - 14, 12))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 12), New Point(24, 12))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 12), New Point(12, 60))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 60), New Point(mid - 14, 60))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(mid - 14, 12), New Point(mid - 14, 60))

        ' The version frame's top gap runs from 24 to 80, leaving room for the shorter Version
        ' heading at left 30.
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(80, 82), New Point(mid - 14, 82))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 82), New Point(24, 82))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 82), New Point(12, 160))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 160), New Point(mid - 14, 160))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(mid - 14, 82), New Point(mid - 14, 160))

        ' The right frame spans 12 to 160 vertically, covering all four proxy rows, with its
        ' heading gap between mid + 24 and mid + 115.
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(mid + 115, 12), New Point(Me.Width - 28, 12))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(mid + 0, 12), New Point(mid + 24, 12))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(mid + 0, 12), New Point(mid + 0, 160))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(mid + 0, 160), New Point(Me.Width - 28, 160))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(Me.Width - 28, 12), New Point(Me.Width - 28, 160))
    End Sub
End Class
End Namespace
