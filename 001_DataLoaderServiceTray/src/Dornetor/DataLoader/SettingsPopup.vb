' A fixed-size settings window edits the security token, the auto-update flag and the proxy
' settings, and shows the local and server versions. The constructor styles the form and loads the
' embedded font once into Shared fields. The Shown handler then builds every control in code,
' wires Save and Cancel, and asks the server for its version on the UI thread. Save writes the
' proxy and auto-update values to Configuration, checks any changed token through MachineInfo, and
' only on success refreshes the StatusPopup and closes. OnPaint draws the gray frames that group
' the controls.
Imports Dornetor.Exceptions

Namespace Dornetor.DataLoader
Public Class SettingsPopup

    ''' <summary>
    ''' Shared across all instances, so the font memory is allocated once per process and is never
    ''' freed by this class.
    ''' </summary>
    Shared _Fonts As New Text.PrivateFontCollection
    Shared _FontBuffer As IntPtr
    Shared _OpenSansFont As FontFamily

    ''' <summary>
    ''' 640 wide. The layout in CreateControls splits it at Width / 2 = 320 into a left column
    ''' (token, version) and a right column (proxy).
    ''' </summary>
    Public Const POPUP_WIDTH As Integer = 640
    Public Const POPUP_HEIGHT As Integer = 250

    ''' <summary>
    ''' Told to refresh its service status after a successful save.
    ''' </summary>
    Dim _StatusPopup As StatusPopup

    Public Sub New(pStatusPopup As StatusPopup)

        ' Cet appel est requis par le Concepteur Windows Form.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        InitializeComponent()
        _StatusPopup = pStatusPopup
        ' Ajoutez tout code d'initialisation après l'appel InitializeComponent().
        Me.ShowInTaskbar = True
        Me.TopMost = True
        Me.Size = New Size(POPUP_WIDTH, POPUP_HEIGHT)
        Me.Text = "Settings"
        ' With no control box there is no title-bar close button, so Save and Cancel are the ways
        ' the form closes itself.
        Me.ControlBox = False
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.FormBorderStyle = FormBorderStyle.FixedSingle

        ' The font bytes are copied into unmanaged memory for AddMemoryFont. The collection and
        ' buffer are Shared, so the first popup adds the one copy that later popups use, and only
        ' Families(0) is used.
        If _FontBuffer = IntPtr.Zero Then
            Dim fontData As Byte() = My.Resources.OpenSans_Regular
            _FontBuffer = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(fontData.Length)
            System.Runtime.InteropServices.Marshal.Copy(fontData, 0, _FontBuffer, fontData.Length)
            _Fonts.AddMemoryFont(_FontBuffer, fontData.Length)
        End If

        ' Runs on every construction, re-reading the family from the Shared collection that the
        ' first popup filled.
        _OpenSansFont = _Fonts.Families(0)

    End Sub

    ''' <summary>
    ''' 0x84 is WM_NCHITTEST. The message is returned without reaching the base handler, so the form
    ''' itself gets no hit-test answer and its title bar and border can't be used to drag it. Child
    ''' controls are separate windows and do their own hit tests.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = &H84 Then Return Else MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Handles Shown, so the controls are built once the form is displayed. By then Me.Width holds
    ''' the 640 set in the constructor, which the right-column positions rely on.
    ''' </summary>
    Private Sub CreateControls(sender As Object, e As System.EventArgs) Handles Me.Shown

        Dim lbTokenLabel As Label = New Label
        lbTokenLabel.Text = "Security token"
        lbTokenLabel.BackColor = Color.Transparent
        lbTokenLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        lbTokenLabel.ForeColor = Color.FromArgb(16, 16, 16)
        lbTokenLabel.Width = 200
        lbTokenLabel.Height = 18
        lbTokenLabel.Top = 6
        lbTokenLabel.Left = 30
        Controls.Add(lbTokenLabel)

        Dim tbToken As TextBox = New TextBox
        tbToken.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        tbToken.ForeColor = Color.FromArgb(16, 16, 16)
        tbToken.Width = 280
        tbToken.Top = 28
        tbToken.Left = 20
        ' Prefilled with the current token. Save compares the box with this value to decide
        ' whether validation is needed.
        tbToken.Text = MachineInfo.GetToken()
        Controls.Add(tbToken)

        Dim lbVersionLabel As Label = New Label
        lbVersionLabel.Text = "Version"
        lbVersionLabel.BackColor = Color.Transparent
        lbVersionLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        lbVersionLabel.ForeColor = Color.FromArgb(16, 16, 16)
        lbVersionLabel.Width = 200
        lbVersionLabel.Height = 18
        lbVersionLabel.Top = 76
        lbVersionLabel.Left = 30
        Controls.Add(lbVersionLabel)

        Dim lbYourVersion As Label = New Label
        lbYourVersion.Text = "Your version: " & System.Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileVersion.ToString() & "."
        lbYourVersion.BackColor = Color.Transparent
        lbYourVersion.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        lbYourVersion.ForeColor = Color.FromArgb(32, 32, 32)
        lbYourVersion.Width = 190
        lbYourVersion.Height = 18
        lbYourVersion.Top = 96
        lbYourVersion.Left = 20
        Controls.Add(lbYourVersion)

        Dim cbAutoUpdate As CheckBox = New CheckBox
        ' Reflects the stored flag. Save copies it back unconditionally.
        cbAutoUpdate.Checked = Configuration.AutoUpdate
        cbAutoUpdate.Text = "auto-update"
        cbAutoUpdate.Appearance = Appearance.Normal
        cbAutoUpdate.BackColor = Color.Transparent
        cbAutoUpdate.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        cbAutoUpdate.ForeColor = Color.FromArgb(32, 32, 32)
        cbAutoUpdate.Width = 100
        cbAutoUpdate.Height = 18
        cbAutoUpdate.Top = 96
        cbAutoUpdate.Left = 210
        Controls.Add(cbAutoUpdate)

        Dim lbServerVersion As Label = New Label
        ' Placeholder text, replaced by the version request at the end of this handler.
        lbServerVersion.Text = "Server version: -"
        lbServerVersion.BackColor = Color.Transparent
        lbServerVersion.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        lbServerVersion.ForeColor = Color.FromArgb(32, 32, 32)
        lbServerVersion.Width = 200
        lbServerVersion.Height = 18
        lbServerVersion.Top = 114
        lbServerVersion.Left = 20
        Controls.Add(lbServerVersion)

        ' Left without text here. The version check fills it with an up-to-date notice, a download
        ' link or an error message.
        Dim lbMessage As Label = New Label
        lbMessage.BackColor = Color.Transparent
        lbMessage.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        lbMessage.ForeColor = Color.FromArgb(32, 32, 32)
        lbMessage.Width = 250
        lbMessage.Height = 18
        lbMessage.Top = 134
        lbMessage.Left = 20
        Controls.Add(lbMessage)

        Dim lbProxyLabel As Label = New Label
        lbProxyLabel.Text = "Proxy settings"
        lbProxyLabel.BackColor = Color.Transparent
        lbProxyLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        lbProxyLabel.ForeColor = Color.FromArgb(16, 16, 16)
        lbProxyLabel.Width = 200
        lbProxyLabel.Height = 18
        lbProxyLabel.Top = 6
        ' Me.Width / 2 is floating division rounded into Left: 640 / 2 + 30 = 350. The right
        ' column is laid out from 320.
        lbProxyLabel.Left = Me.Width / 2 + 30
        Controls.Add(lbProxyLabel)

        Dim lbProxyUrlLabel As Label = New Label
        lbProxyUrlLabel.Text = "Url"
        lbProxyUrlLabel.BackColor = Color.Transparent
        lbProxyUrlLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        lbProxyUrlLabel.ForeColor = Color.FromArgb(16, 16, 16)
        lbProxyUrlLabel.Width = 70
        lbProxyUrlLabel.Height = 18
        lbProxyUrlLabel.Top = 32
        lbProxyUrlLabel.Left = Me.Width / 2 + 5
        Controls.Add(lbProxyUrlLabel)

        Dim tbProxyUrl As TextBox = New TextBox
        tbProxyUrl.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        tbProxyUrl.ForeColor = Color.FromArgb(16, 16, 16)
        tbProxyUrl.Width = 205
        tbProxyUrl.Top = 28
        tbProxyUrl.Left = Me.Width / 2 + 80
        tbProxyUrl.Text = Configuration.ProxyUrl
        Controls.Add(tbProxyUrl)

        Dim lbProxyPortLabel As Label = New Label
        lbProxyPortLabel.Text = "Port"
        lbProxyPortLabel.BackColor = Color.Transparent
        lbProxyPortLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        lbProxyPortLabel.ForeColor = Color.FromArgb(16, 16, 16)
        lbProxyPortLabel.Width = 70
        lbProxyPortLabel.Height = 18
        lbProxyPortLabel.Top = 64
        lbProxyPortLabel.Left = Me.Width / 2 + 5
        Controls.Add(lbProxyPortLabel)

        ' Minimum 1 and Maximum 65535 keep the port in the TCP range. 80 is set first, then the
        ' Text line below shows the configured port instead.
        Dim tbProxyPort As NumericUpDown = New NumericUpDown
        tbProxyPort.DecimalPlaces = 0
        tbProxyPort.Increment = 1
        tbProxyPort.Maximum = 65535
        tbProxyPort.Minimum = 1
        tbProxyPort.Value = 80
        tbProxyPort.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        tbProxyPort.ForeColor = Color.FromArgb(16, 16, 16)
        tbProxyPort.Width = 60
        tbProxyPort.Top = 60
        tbProxyPort.Left = Me.Width / 2 + 80
        tbProxyPort.Text = Configuration.ProxyPort
        Controls.Add(tbProxyPort)

        Dim lbProxyUsernameLabel As Label = New Label
        lbProxyUsernameLabel.Text = "Username"
        lbProxyUsernameLabel.BackColor = Color.Transparent
        lbProxyUsernameLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        lbProxyUsernameLabel.ForeColor = Color.FromArgb(16, 16, 16)
        lbProxyUsernameLabel.Width = 70
        lbProxyUsernameLabel.Height = 18
        lbProxyUsernameLabel.Top = 96
        lbProxyUsernameLabel.Left = Me.Width / 2 + 5
        Controls.Add(lbProxyUsernameLabel)

        Dim tbProxyUsername As TextBox = New TextBox
        tbProxyUsername.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        tbProxyUsername.ForeColor = Color.FromArgb(16, 16, 16)
        tbProxyUsername.Width = 205
        tbProxyUsername.Top = 92
        tbProxyUsername.Left = Me.Width / 2 + 80
        tbProxyUsername.Text = Configuration.ProxyUsername
        Controls.Add(tbProxyUsername)

        Dim lbProxyPasswordLabel As Label = New Label
        lbProxyPasswordLabel.Text = "Password"
        lbProxyPasswordLabel.BackColor = Color.Transparent
        lbProxyPasswordLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        lbProxyPasswordLabel.ForeColor = Color.FromArgb(16, 16, 16)
        lbProxyPasswordLabel.Width = 70
        lbProxyPasswordLabel.Height = 18
        lbProxyPasswordLabel.Top = 128
        lbProxyPasswordLabel.Left = Me.Width / 2 + 5
        Controls.Add(lbProxyPasswordLabel)

        Dim tbProxyPassword As TextBox = New TextBox
        tbProxyPassword.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        tbProxyPassword.ForeColor = Color.FromArgb(16, 16, 16)
        tbProxyPassword.Width = 205
        tbProxyPassword.Top = 124
        tbProxyPassword.Left = Me.Width / 2 + 80
        tbProxyPassword.Text = Configuration.ProxyPassword
        Controls.Add(tbProxyPassword)

        Dim btSave As Button = New Button
        btSave.Text = "Save"
        btSave.Font = New Font(_OpenSansFont, 12, FontStyle.Bold, GraphicsUnit.Pixel)
        btSave.Width = 75
        btSave.Height = 28
        btSave.Top = 175
        ' Right-aligned 28 pixels from the form edge: 640 - 28 - 75 = 537.
        btSave.Left = Me.Width - 28 - btSave.Width
        btSave.FlatStyle = FlatStyle.Flat
        btSave.BackColor = Color.FromArgb(181, 18, 51)
        btSave.ForeColor = Color.FromArgb(232, 232, 232)
        AddHandler btSave.Click,
            Sub()
                ' Computed before the Configuration writes below; after them every field would
                ' compare equal and no change would be detected.
                Dim vHasProxy As Boolean = False

                If Not Configuration.ProxyUrl = tbProxyUrl.Text Then vHasProxy = True
                ' ProxyPort is compared with the box's Text, while the write below uses Value.
                If Not Configuration.ProxyPort = tbProxyPort.Text Then vHasProxy = True
                If Not Configuration.ProxyUsername = tbProxyUsername.Text Then vHasProxy = True
                If Not Configuration.ProxyPassword = tbProxyPassword.Text Then vHasProxy = True

                ' These writes happen before the token check, so they apply even when an invalid
                ' token keeps the form open.
                Configuration.ProxyUrl = tbProxyUrl.Text
                Configuration.ProxyPort = tbProxyPort.Value
                Configuration.ProxyUsername = tbProxyUsername.Text
                Configuration.ProxyPassword = tbProxyPassword.Text
                Configuration.AutoUpdate = cbAutoUpdate.Checked


                'TOKEN
                Dim token As String
                ' Stays True when the token box is unchanged, so an edit to proxy or auto-update
                ' alone goes straight to the close path.
                Dim tokenValid As Boolean = True
                token = MachineInfo.GetToken()
                ' Only an edited token goes through the server check.
                If Not tbToken.Text = token Then
                    ' IsTokenValid takes no argument, so the candidate is stored first and then
                    ' checked.
                    MachineInfo.SetToken(tbToken.Text)
                    btSave.Text = "Saving..."
                    ' Disabled while the check runs so the handler can't be re-entered by another
                    ' click.
                    btSave.Enabled = False
                    If (MachineInfo.IsTokenValid()) Then
                        'On est connecté, le token est valide, on le sauvegarde
                        MachineInfo.SetTokenValidFlag(True)
                    Else
                        'Vérifier connexion
                        MessageBox.Show("The token you entered does not match a registered DataLoader." _
                                        & Environment.NewLine & Environment.NewLine _
                                        & "If you are creating a DataLoader in TalvoLio, you will need to save it first so that it is registered in the system." _
                                        & Environment.NewLine & Environment.NewLine _
                                        & "Alternatively, this could mean we were not able to establish a connection to TalvoLio.",
                                        "The token is not valid")
                        tokenValid = False

                        ' Puts the previous token back so a rejected value is not kept. The form
                        ' stays open for correction.
                        MachineInfo.SetToken(token)
                    End If
                    ' The caption becomes "Update" rather than returning to "Save".
                    btSave.Text = "Update"
                    btSave.Enabled = True
                End If

                ' An invalid token skips the status refresh and the close.
                If tokenValid Then
                    _StatusPopup.UpdateServiceStatus()
                    If vHasProxy Then
                        ' The restart notice appears only when some proxy field changed and
                        ' PortableSettings.IsPortable() is false.
                        If Not PortableSettings.IsPortable() Then MessageBox.Show("You must restart the DataLoader service (in your Windows services) for the new proxy settings to take effect.")
                    End If
                    Me.Close()
                End If

            End Sub
        Controls.Add(btSave)

        Dim btCancel As Button = New Button
        btCancel.Text = "Cancel"
        btCancel.Font = New Font(_OpenSansFont, 12, FontStyle.Bold, GraphicsUnit.Pixel)
        btCancel.Width = 75
        btCancel.Height = 28
        btCancel.Top = 175
        ' Placed left of Save with a 12-pixel gap: 640 - 28 - 75 - 75 - 12 = 450.
        btCancel.Left = Me.Width - 28 - btCancel.Width - btSave.Width - 12
        btCancel.FlatStyle = FlatStyle.Flat
        btCancel.BackColor = Color.FromArgb(232, 232, 232)
        btCancel.ForeColor = Color.FromArgb(64, 64, 64)
        ' Closes without writing anything to Configuration or MachineInfo.
        AddHandler btCancel.Click, Sub() Me.Close()
        Controls.Add(btCancel)


        ' Any failure in this block, whether network, empty body or an unparseable version, ends
        ' in the Catch and is shown in lbMessage instead of stopping the form.
        Try
            Dim request = New WebRequests.AdvancedHttpWebRequest(Configuration.WsUrl & "dataloader/version", "GET", "gzip, deflate")
            ' Uses the stored proxy values, not the ones in the boxes, so edits take effect here
            ' only after Save.
            Configuration.ApplyProxySettings(request.Base)
            Dim responseContent = request.GetResponseAsText()
            ' Turns an empty reply into an exception so it gets the same "unknown" display as a
            ' network error.
            If String.IsNullOrEmpty(responseContent) Then Throw New DornetorException("Empty response from the server.", Nothing)

            lbServerVersion.Text = "Server version: " & responseContent.Trim({Chr(34)}) & "."

            ' The local file version and the trimmed reply are parsed as Version, which throws on
            ' malformed text and so lands in the Catch.
            Dim mineVersion As New Version(FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileVersion.ToString)
            Dim serverVersion As New Version(responseContent.Trim({Chr(34)}))
            If (serverVersion > mineVersion) Then
                lbMessage.Text = "Download the most recent version."
                lbMessage.ForeColor = Color.Blue
                lbMessage.Cursor = Cursors.Hand
                ' Turns the label into a link that opens the setup archive under the service base
                ' URL with the system's default handler.
                AddHandler lbMessage.Click, Sub() Process.Start(Configuration.WsUrl & "File/Internal/Downloads/DataLoaderServiceSetup.zip")
            Else
                lbMessage.Text = "DataLoader is up-to-date!"
            End If
        Catch ee As Exception
            lbServerVersion.Text = "Server version is: unknown."
            ' A smaller 9-pixel font lets more of an exception message fit in the 250 by 18 label.
            lbMessage.Font = New Font(_OpenSansFont, 9, FontStyle.Regular, GraphicsUnit.Pixel)
            lbMessage.Text = ee.Message
        End Try

    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Painted after the base call, so the white fill covers the default background before the
        ' frames are drawn.
        e.Graphics.FillRectangle(Brushes.White, 0, 0, Me.Width, Me.Height)

        ' 640 / 2 = 320. The columns meet here: left frames end at 306 and the right frame starts
        ' at 320.
        Dim vHalfWidth As Integer = Me.Width / 2
        ' Token frame from y 12 to 60. The top edge is broken between x 24 and 115, where the
        ' "Security token" label sits at x 30.
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(115, 12), New Point(vHalfWidth - 14, 12))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 12), New Point(24, 12))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 12), New Point(12, 60))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 60), New Point(vHalfWidth - 14, 60))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(vHalfWidth - 14, 12), New Point(vHalfWidth - 14, 60))

        ' Version frame from y 82 to 160. The gap between x 24 and 80 leaves room for the
        ' "Version" label.
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(80, 82), New Point(vHalfWidth - 14, 82))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 82), New Point(24, 82))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 82), New Point(12, 160))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(12, 160), New Point(vHalfWidth - 14, 160))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(vHalfWidth - 14, 82), New Point(vHalfWidth - 14, 160))

        ' Proxy frame from x 320 to Width - 28 and y 12 to 160. The gap from 344 to 435 frames the
        ' "Proxy settings" label at x 350.
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(vHalfWidth + 115, 12), New Point(Me.Width - 28, 12))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(vHalfWidth + 0, 12), New Point(vHalfWidth + 24, 12))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(vHalfWidth + 0, 12), New Point(vHalfWidth + 0, 160))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(vHalfWidth + 0, 160), New Point(Me.Width - 28, 160))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(220, 220, 220)), New Point(Width - 28, 12), New Point(Width - 28, 160))
    End Sub

End Class
End Namespace
