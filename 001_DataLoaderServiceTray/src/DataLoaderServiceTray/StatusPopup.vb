' Shows a small status window for the DataLoader service: whether it runs, whether its security
' token is usable, and a list of recently loaded sources read from a log XML file next to the
' executable. The constructor sets up the form and loads an embedded font. The first Shown event
' builds the controls and fills them through UpdateServiceStatus and UpdateLog.
' UpdateServiceStatus writes into labels created there, so it must not run before the form has
' been shown. Each log entry becomes a LogListItem, which paints its own row in the owner-drawn
' list.
Imports System.ServiceProcess.ServiceController

Imports DataLoaderServiceCore

Namespace DataLoaderServiceTray
Public Class StatusPopup
    Public Const POPUP_WIDTH As Integer = 400

    Public Const POPUP_HEIGHT As Integer = 380

    ''' <summary>
    ''' Unmanaged copy of the embedded font bytes; a PrivateFontCollection font added from memory
    ''' reads this block while in use, so it is kept for the life of the class rather than freed
    ''' after loading.
    ''' </summary>
    Private Shared _FontBuffer As IntPtr
    Private Shared _OpenSansFont As FontFamily
    Private Shared _Fonts As New Drawing.Text.PrivateFontCollection
    Private _ServiceStatusValue As Label
    Private _SecurityTokenValue As Label
    Private _LogList As ListBox

    Private _NoLog As Label

    ''' <summary>
    ''' Set to True only while ClearLog or Quit has a message box open.
    ''' </summary>
    Private _InDialog As Boolean = False
    Private _IsServiceRunning As Boolean = False

    ''' <summary>
    ''' The log is looked up beside the running assembly, not in the working directory, so it is
    ''' found however the tray app was started.
    ''' </summary>
    Private _LogFilePath As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & "\log.xml"

    Public Sub New()
        ' Applies process-wide, so any HTTPS calls made later in this process negotiate the TLS
        ' version the operating system allows.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.SystemDefault

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        ShowInTaskbar = True
        TopMost = False

        Size = New Size(POPUP_WIDTH, POPUP_HEIGHT)
        Text = String.Empty

        ControlBox = True
        MaximizeBox = False

        ShowIcon = False

        Dim fontData As Byte() = My.Resources.OpenSans_Regular
        ' The font bytes are copied into unmanaged memory because AddMemoryFont takes a pointer
        ' and length, not a managed array.
        _FontBuffer = Runtime.InteropServices.Marshal.AllocCoTaskMem(fontData.Length)
        Runtime.InteropServices.Marshal.Copy(fontData, 0, _FontBuffer, fontData.Length)
        _Fonts.AddMemoryFont(_FontBuffer, fontData.Length)
        _OpenSansFont = _Fonts.Families(0)
    End Sub

    ''' <summary>
    ''' &amp;H84 is WM_NCHITTEST. Skipping the base call leaves the message result at zero, so
    ''' Windows finds no caption or border under the cursor and the form cannot be dragged or
    ''' resized. Child controls do their own hit testing and still take clicks.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg <> &H84 Then
            MyBase.WndProc(m)
        End If
    End Sub

    ''' <summary>
    ''' Builds the controls on the Shown event rather than in the constructor, then fills them.
    ''' Positions match the bands drawn in OnPaint: header up to y=40, status row 41–72, caption
    ''' 72–100, list from 101.
    ''' </summary>
    Private Sub CreateControls(sender As Object, e As EventArgs) Handles Me.Shown
        Dim logo As PictureBox = New PictureBox
        logo.Top = 12
        logo.Left = 12
        logo.Height = 16
        logo.Width = 120
        logo.SizeMode = PictureBoxSizeMode.StretchImage
        logo.BackColor = Color.Transparent
        logo.Image = My.Resources.DataLoaderLogo
        Me.Controls.Add(logo)

        Dim settingsIcon As PictureBox = New PictureBox
        settingsIcon.Width = 16
        settingsIcon.Height = 16
        settingsIcon.Top = 12
        ' Right-aligned with a 12 px margin plus 16 px for the window frame: 400 - 12 - 16 - 16 =
        ' 356.
        settingsIcon.Left = Me.Width - 12 - settingsIcon.Width - 16
        settingsIcon.BackColor = Color.Transparent
        settingsIcon.Cursor = Cursors.Hand
        settingsIcon.Image = My.Resources.SettingsIcon
        AddHandler settingsIcon.MouseEnter, Sub(sender2 As Object, e2 As EventArgs) settingsIcon.Image = My.Resources.SettingsIconHover
        AddHandler settingsIcon.MouseLeave, Sub(sender2 As Object, e2 As EventArgs) settingsIcon.Image = My.Resources.SettingsIcon
        AddHandler settingsIcon.MouseClick, Sub(sender2 As Object, e2 As MouseEventArgs)
                                                  OpenSettings()
                                              End Sub
        Me.Controls.Add(settingsIcon)

        Dim serviceStatusLabel As Label = New Label
        serviceStatusLabel.Text = "Service status"
        serviceStatusLabel.BackColor = Color.Transparent
        serviceStatusLabel.Font = New Font(_OpenSansFont, 12, FontStyle.Bold, GraphicsUnit.Pixel)
        serviceStatusLabel.ForeColor = Color.FromArgb(16, 16, 16)
        serviceStatusLabel.Width = 100
        serviceStatusLabel.Top = 48
        serviceStatusLabel.Left = logo.Left
        Me.Controls.Add(serviceStatusLabel)

        _ServiceStatusValue = New Label
        _ServiceStatusValue.Text = "-"
        _ServiceStatusValue.BackColor = Color.Transparent
        _ServiceStatusValue.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        _ServiceStatusValue.ForeColor = Color.FromArgb(16, 16, 16)
        _ServiceStatusValue.Width = 200
        _ServiceStatusValue.Top = serviceStatusLabel.Top
        ' Value column starts 20 px past the 100 px caption: 120.
        _ServiceStatusValue.Left = serviceStatusLabel.Width + 20
        Me.Controls.Add(_ServiceStatusValue)

        Dim logLabel As Label = New Label
        logLabel.Text = "Recently loaded"
        logLabel.BackColor = Color.Transparent
        logLabel.Font = New Font(_OpenSansFont, 11, FontStyle.Bold, GraphicsUnit.Pixel)
        logLabel.ForeColor = Color.FromArgb(160, 160, 160)
        logLabel.Width = 300
        logLabel.Top = 80
        logLabel.Left = logo.Left
        Me.Controls.Add(logLabel)

        _LogList = New ListBox
        _LogList.Top = 101
        _LogList.Left = 0
        _LogList.Width = Me.Width - 16
        _LogList.IntegralHeight = True
        ' 380 - 101 - 20 = 259 px requested; IntegralHeight lets the list trim this to whole rows.
        _LogList.Height = Me.Height - _LogList.Top - 20
        _LogList.BorderStyle = BorderStyle.None
        _LogList.BackColor = Color.White
        _LogList.SelectionMode = SelectionMode.None
        ' Rows are painted by LogListItem.DrawItem. The guard skips the index -1 that DrawItem can
        ' report for an empty list.
        _LogList.DrawMode = DrawMode.OwnerDrawFixed
        AddHandler _LogList.DrawItem, Sub(s As Object, ev As DrawItemEventArgs)
                                          If (_LogList.Items.Count > 0 AndAlso ev.Index > -1) Then
                                              Dim item As LogListItem = _LogList.Items(ev.Index)
                                              item.DrawItem(ev)
                                          End If
                                      End Sub
        _LogList.ItemHeight = 40
        Me.Controls.Add(_LogList)

        UpdateServiceStatus()
        UpdateLog()
    End Sub

    ''' <summary>
    ''' Paints the whole background white, then the header separator, a light gray band behind the
    ''' status row and two lines framing the "Recently loaded" caption.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.FillRectangle(Brushes.White, 0, 0, Width, Height)
        e.Graphics.DrawLine(New Pen(Color.FromArgb(192, 192, 192)), New Point(0, 40), New Point(Width, 40))

        e.Graphics.FillRectangle(New SolidBrush(Color.FromArgb(250, 250, 250)), 0, 41, Width, 31)

        e.Graphics.DrawLine(New Pen(Color.FromArgb(192, 192, 192)), New Point(0, 72), New Point(Width, 72))
        e.Graphics.DrawLine(New Pen(Color.FromArgb(192, 192, 192)), New Point(0, 100), New Point(Width, 100))
    End Sub

    ''' <summary>
    ''' Decides if the service is running, then shows one of four states. When it is not running,
    ''' the state is Stopped and the token is not checked. When it is running, a missing token shows
    ''' before an invalid one, and Running shows only if both checks pass.
    ''' </summary>
    Public Sub UpdateServiceStatus()
        Dim isServiceRunning As Boolean = False
        ' In portable mode the service runs as a plain process whose ID is stored in a file.
        ' Unreadable or non-numeric text, or an exited process, throws and leaves the status as
        ' stopped.
        If (PortableSettings.IsPortable()) Then
            If IO.File.Exists(PortableSettings.PORTABLE_PID_FILE_PATH) Then
                Try
                    ' GetProcessById throws an argument exception if the process is not running
                    Process.GetProcessById(CInt(IO.File.ReadAllText(PortableSettings.PORTABLE_PID_FILE_PATH)))
                    isServiceRunning = True
                Catch ex As Exception

                End Try
            End If
        Else
            Try
                ' The service name gets a "64" suffix in a 64-bit process, e.g.
                ' "DataLoaderService64". A service that is not installed throws and is reported as
                ' stopped.
                Using ctrl As New ServiceProcess.ServiceController("DataLoaderService" & If(Environment.Is64BitProcess, "64", ""))
                    isServiceRunning = (ctrl.Status = ServiceProcess.ServiceControllerStatus.Running)
                End Using
            Catch ex As Exception
            End Try
        End If

        ' Kept so other code can read the last result without querying the service again.
        _IsServiceRunning = isServiceRunning
        If Not isServiceRunning Then
            _ServiceStatusValue.Text = "Stopped"
            _ServiceStatusValue.ForeColor = Color.Red
        Else
            _ServiceStatusValue.Text = "Running"
            _ServiceStatusValue.ForeColor = Color.Green

            If Not MachineInfo.HasToken() Then
                _ServiceStatusValue.Text = "security token not set"
                _ServiceStatusValue.ForeColor = Color.Orange
            ElseIf Not MachineInfo.IsTokenValid() Then
                _ServiceStatusValue.Text = "invalid token or no connection"
                _ServiceStatusValue.ForeColor = Color.Orange
            End If
        End If
    End Sub


    ''' <summary>
    ''' Deletes the log file after confirmation; a failed delete only shows an error. In either case
    ''' the window is reactivated and the list reloaded, which shows the placeholder once the file
    ''' is gone.
    ''' </summary>
    Private Sub ClearLog()
        _InDialog = True
        If (MsgBox("Do you want to clear the current log?", MsgBoxStyle.OkCancel, "Clear the log") = MsgBoxResult.Ok) Then
            Try
                If IO.File.Exists(_LogFilePath) Then
                    IO.File.Delete(_LogFilePath)
                End If
            Catch ex As Exception
                MsgBox("An error occurred - the log file could not be deleted.", MsgBoxStyle.Critical, "Error")
            End Try
        End If
        _InDialog = False
        Activate()
        UpdateLog()
    End Sub

    Private Sub OpenSettings()
        ' Passes this form to the settings dialog. The dialog is modal and disposed right after it
        ' closes, then focus returns here.
        Dim sp = New SettingsPopup(Me)
        sp.StartPosition = FormStartPosition.CenterScreen
        sp.ShowDialog()
        sp.Dispose()
        Activate()
    End Sub

    Private Sub Quit()
        _InDialog = True
        ' Exiting ends only the tray application; the service keeps running, as the prompt tells
        ' the user.
        If (MessageBox.Show(Me, "Closing this tray application will not stop the DataLoader service. Are you sure you still want to close this application?", "Quit", MessageBoxButtons.OKCancel) = DialogResult.OK) Then
            Application.Exit()
        End If
        _InDialog = False
        Activate()
    End Sub

    Private Sub UpdateLog()
        ' Rebuilds from scratch each time. The old placeholder label is removed first, so repeated
        ' calls do not stack copies.
        _LogList.Items.Clear()

        If _NoLog IsNot Nothing Then Me.Controls.Remove(_NoLog)

        If Not IO.File.Exists(_LogFilePath) Then
            ' The placeholder is sized and placed exactly over the hidden list, centring its text
            ' in the same area.
            _NoLog = New Label
            _NoLog.Text = "Nothing happened yet."
            _NoLog.BackColor = Color.Transparent
            _NoLog.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
            _NoLog.ForeColor = Color.FromArgb(128, 128, 128)
            _NoLog.Width = _LogList.Width
            _NoLog.Height = _LogList.Height
            _NoLog.TextAlign = ContentAlignment.MiddleCenter
            _NoLog.Top = _LogList.Top
            _NoLog.Left = _LogList.Left
            Me.Controls.Add(_NoLog)

            _LogList.Hide()

            Return
        End If

        ' The XML is read in file order and reversed, so the last entry written is shown at the
        ' top. Each entry has "type", "name", "date", "status" and "output" children. A log that the
        ' service is still writing, or a malformed one, shows no entries until the next refresh.
        Dim doc As Xml.Linq.XDocument
        Try
            doc = Xml.Linq.XDocument.Load(_LogFilePath)
        Catch ex As Exception
            ' On a load failure the list stays visible but empty.
            _LogList.Show()
            Return
        End Try
        For Each e As Xml.Linq.XElement In doc.Root.Elements.Reverse
            Dim img As Image = Nothing
            ' CStr of a missing element gives Nothing, which matches no case and takes the ODBC
            ' icon. "mongodb" and "mongodbshell" share one icon.
            Select Case CStr(e.Element("type"))
                Case "access"
                    img = My.Resources.Access
                Case "cassandra"
                    img = My.Resources.Cassandra
                Case "ldap"
                    img = My.Resources.LDAP
                Case "mariadb"
                    img = My.Resources.MariaDB
                Case "mongodb", "mongodbshell"
                    img = My.Resources.MongoDB
                Case "mysql"
                    img = My.Resources.MySQL
                Case "odbc"
                    img = My.Resources.ODBC
                Case "oracle"
                    img = My.Resources.Oracle
                Case "sqlserver"
                    img = My.Resources.SQLServer
                Case "postgresql"
                    img = My.Resources.Postgres
                ' Unknown or missing types get the ODBC icon.
                Case Else
                    img = My.Resources.ODBC
            End Select

            ' The elements are converted to String and Date through XElement's conversion
            ' operators. An entry whose "date" is missing or not valid XML dateTime text is left out.
            Try
                _LogList.Items.Add(New LogListItem(img, e.Element("name"), e.Element("date"), e.Element("status"), e.Element("output")))
            Catch ex As Exception
            End Try
        Next
        _LogList.Show()
    End Sub

    ''' <summary>
    ''' One log entry plus the icons chosen for it. It draws itself into a 40 px row of the
    ''' owner-drawn list.
    ''' </summary>
    Private Class LogListItem
        Public Property Image As Image
        Public Property Name As String
        Public Property [Date] As Date
        Public Property Status As String
        Public Property OutputLog As String

        Public Property StatusImage As Image

        Private Const PADDING As Integer = 6

        Private Const NAME_FONT_SIZE As Integer = 12
        Private Const DATE_FONT_SIZE As Integer = 10

        Public Sub New(pImage As Image, pName As String, pDate As Date, pStatus As String, pOutputLog As String)
            Image = pImage
            Name = pName
            [Date] = pDate
            Status = pStatus
            OutputLog = pOutputLog

            ' Only "started" and "ok" get their own icons. Any other status text, including none,
            ' is shown as an error.
            If Status = "started" Then
                StatusImage = My.Resources.StatusStarted
            ElseIf Status = "ok" Then
                StatusImage = My.Resources.StatusOK
            Else
                StatusImage = My.Resources.StatusError
            End If
        End Sub

        ''' <summary>
        ''' Source icon on the left, name and date stacked in the middle, status icon at the right
        ''' edge, and a gray line on the row's bottom pixel. With a 16 px status icon in a 40 px
        ''' row, the icon top is (40 - 16) / 2 = 12.
        ''' </summary>
        Public Sub DrawItem(e As DrawItemEventArgs)
            e.Graphics.DrawImage(Image, e.Bounds.X + PADDING + 2, e.Bounds.Y + PADDING, Image.Size.Width, Image.Size.Height)
            ' The text column starts after padding, icon, padding and 2 px, e.g. x + 38 for a 24
            ' px icon. Its width leaves room for the status icon and three paddings. Because of
            ' NoWrap, long names are clipped instead of wrapping into the date line.
            Dim nameBounds As Rectangle = New Rectangle(e.Bounds.X + PADDING + Image.Size.Width + PADDING + 2, e.Bounds.Y + PADDING, e.Bounds.Width - PADDING - Image.Size.Width - PADDING - StatusImage.Size.Width - PADDING, 16)
            ' The date line sits 2 px under the 16 px name box, 24 px below the row top.
            Dim dateBounds As Rectangle = New Rectangle(e.Bounds.X + PADDING + Image.Size.Width + PADDING + 2, e.Bounds.Y + PADDING + nameBounds.Height + 2, e.Bounds.Width - PADDING - Image.Size.Width - PADDING - StatusImage.Size.Width - PADDING, NAME_FONT_SIZE)
            e.Graphics.DrawString(Name,
                                     New Font(_OpenSansFont, NAME_FONT_SIZE, FontStyle.Regular, GraphicsUnit.Pixel), New SolidBrush(Color.FromArgb(16, 16, 16)),
                                     nameBounds, New StringFormat(StringFormatFlags.NoWrap))
            ' Short date and time formats follow the current culture.
            e.Graphics.DrawString([Date].ToShortDateString & " " & [Date].ToShortTimeString,
                                     New Font(_OpenSansFont, DATE_FONT_SIZE, FontStyle.Regular, GraphicsUnit.Pixel), New SolidBrush(Color.FromArgb(160, 160, 160)),
                                     dateBounds, New StringFormat(StringFormatFlags.NoWrap))

            e.Graphics.DrawImage(StatusImage, e.Bounds.X + e.Bounds.Width - PADDING - StatusImage.Width, e.Bounds.Y + CInt((e.Bounds.Height - StatusImage.Width) / 2), StatusImage.Width, StatusImage.Height)

            e.Graphics.DrawLine(New Pen(Color.FromArgb(192, 192, 192)), New Point(e.Bounds.X, e.Bounds.Y + e.Bounds.Height - 1), New Point(e.Bounds.X + e.Bounds.Width, e.Bounds.Y + e.Bounds.Height - 1))
        End Sub
    End Class
End Class
End Namespace
