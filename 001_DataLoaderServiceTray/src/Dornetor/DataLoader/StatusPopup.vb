' Displays the data-loader service's state and its recent load log in a fixed-size form. The
' constructor loads an embedded font into a shared collection, and every label and list row is
' drawn with it. When the form is first shown, CreateControls builds the controls and then calls
' UpdateServiceStatus and UpdateLog. Both of those need _ServiceStatusValue and _LogList to exist,
' so neither can run before Shown. UpdateLog reads log.xml beside the executable and fills an
' owner-drawn list of LogListItem rows, putting the last entries in the file at the top. ClearLog,
' OpenSettings and Quit run modal prompts and then return focus to this form.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Dornetor.DataLoader

Partial Public Class StatusPopup
    Inherits Form

    Public Const POPUP_WIDTH As Integer = 400
    Public Const POPUP_HEIGHT As Integer = 380

    ''' <summary>
    ''' Shared by all instances, so the font family loaded by any constructor is used by every open
    ''' popup.
    ''' </summary>
    Private Shared _Fonts As New System.Drawing.Text.PrivateFontCollection
    Private Shared _FontBuffer As IntPtr
    Private Shared _OpenSansFont As FontFamily

    Private _ServiceStatusValue As Label
    Private _SecurityTokenValue As Label
    Private _LogList As ListBox
    Private _NoLog As Label

    ''' <summary>
    ''' Set to True only while ClearLog or Quit has a modal prompt open.
    ''' </summary>
    Private _InDialog As Boolean = False

    Private _IsServiceRunning As Boolean = False
    ''' <summary>
    ''' Fixed once, when the form is constructed: log.xml in the folder of the running assembly.
    ''' </summary>
    Private _LogFilePath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\log.xml"

    ''' <summary>
    ''' One row of the log list, holding a connector image, a name, a date, a status and the output
    ''' text, and painting itself when the ListBox asks.
    ''' </summary>
    Private Class LogListItem
        Private Const PADDING As Integer = 6
        Private Const NAME_FONT_SIZE As Integer = 12
        Private Const DATE_FONT_SIZE As Integer = 10

        Public Property Image As Image
        Public Property Name As String
        Public Property [Date] As Date
        Public Property Status As String
        Public Property OutputLog As String

        Public Property StatusImage As Image

        Public Sub New(pImage As Image, pName As String, pDate As Date, pStatus As String, pOutputLog As String)
            Me.Image = pImage
            Me.Name = pName
            Me.Date = pDate
            Me.Status = pStatus
            Me.OutputLog = pOutputLog
            ' Only "started" and "ok" get their own icons, so any other status, including Nothing,
            ' shows the error icon.
            If Me.Status = "started" Then
                Me.StatusImage = My.Resources.Resources.StatusStarted
            ElseIf Me.Status = "ok" Then
                Me.StatusImage = My.Resources.Resources.StatusOK
            Else
                Me.StatusImage = My.Resources.Resources.StatusError
            End If
        End Sub

        ''' <summary>
        ''' All positions are measured from e.Bounds, so the same code draws any row, whatever its
        ''' vertical offset in the list.
        ''' </summary>
        Public Sub DrawItem(e As DrawItemEventArgs)
            ' draw image ("connector")
            e.Graphics.DrawImage(Me.Image, e.Bounds.X + PADDING + 2, e.Bounds.Y + PADDING, Me.Image.Size.Width, Me.Image.Size.Height)

            ' draw labels and status icon
            Dim _nameRect As New Rectangle(e.Bounds.X + PADDING + Me.Image.Size.Width + PADDING + 2, e.Bounds.Y + PADDING, e.Bounds.Width - PADDING - Me.Image.Size.Width - PADDING - Me.StatusImage.Size.Width - PADDING, 16)
            ' The date row starts 2 px below the 16 px name row, at Y + 24, and is 12 px tall.
            ' Inside a 40 px item it therefore ends at Y + 36. Its width matches the name row. For
            ' example, with a 384 px row, a 28 px connector and a 16 px status icon, the width is
            ' 384 - 6 - 28 - 6 - 16 - 6 = 322.
            Dim _dateRect As New Rectangle(e.Bounds.X + PADDING + Me.Image.Size.Width + PADDING + 2, e.Bounds.Y + PADDING + _nameRect.Height + 2, e.Bounds.Width - PADDING - Me.Image.Size.Width - PADDING - Me.StatusImage.Size.Width - PADDING, NAME_FONT_SIZE)

            ' NoWrap keeps long names on a single line, clipped to _nameRect, so they cannot spill
            ' into the date row.
            e.Graphics.DrawString(Me.Name, New Font(_OpenSansFont, NAME_FONT_SIZE, FontStyle.Regular, GraphicsUnit.Pixel), New SolidBrush(Color.FromArgb(16, 16, 16)), _nameRect, New StringFormat(StringFormatFlags.NoWrap))
            e.Graphics.DrawString(Me.Date.ToShortDateString & " " & Me.Date.ToShortTimeString, New Font(_OpenSansFont, DATE_FONT_SIZE, FontStyle.Regular, GraphicsUnit.Pixel), New SolidBrush(Color.FromArgb(160, 160, 160)), _dateRect, New StringFormat(StringFormatFlags.NoWrap))
            ' The status icon is right-aligned, with PADDING between it and the row's right edge.
            e.Graphics.DrawImage(Me.StatusImage, e.Bounds.X + e.Bounds.Width - PADDING - Me.StatusImage.Width, e.Bounds.Y + CInt((e.Bounds.Height - Me.StatusImage.Width) / 2), Me.StatusImage.Width, Me.StatusImage.Height)

            ' draw bottom border
            e.Graphics.DrawLine(New Pen(Color.FromArgb(192, 192, 192)), New Point(e.Bounds.X, e.Bounds.Y + e.Bounds.Height - 1), New Point(e.Bounds.X + e.Bounds.Width, e.Bounds.Y + e.Bounds.Height - 1))
        End Sub
    End Class

    ''' <summary>
    ''' Runs before the form is shown and prepares the font that CreateControls and DrawItem depend
    ''' on.
    ''' </summary>
    Public Sub New()
        ' ServicePointManager is process-wide, so this TLS setting applies to every web request
        ' the application makes after this point.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12

        InitializeComponent()

        Me.ShowInTaskbar = True
        Me.TopMost = False
        Me.Size = New Size(POPUP_WIDTH, POPUP_HEIGHT)
        Me.Text = String.Empty
        Me.ControlBox = True
        Me.MaximizeBox = False

        Me.ShowIcon = False

        ' The embedded font bytes are copied to unmanaged memory because AddMemoryFont takes a
        ' pointer and byte count rather than a managed array. Families(0) assumes the resource
        ' holds at least one family.
        Dim _fontMemoryStream() As Byte = My.Resources.Resources.OpenSans_Regular
        _FontBuffer = Marshal.AllocCoTaskMem(_fontMemoryStream.Length)
        Marshal.Copy(_fontMemoryStream, 0, _FontBuffer, _fontMemoryStream.Length)
        _Fonts.AddMemoryFont(_FontBuffer, _fontMemoryStream.Length)
        _OpenSansFont = _Fonts.Families(0)
    End Sub

    ''' <summary>
    ''' Every message other than &amp;H84 goes to the base handler unchanged.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' WM_NCHITTEST messages are not passed to the WndProc base method
        If m.Msg <> &H84 Then
            MyBase.WndProc(m)
        End If
    End Sub

    ''' <summary>
    ''' Runs on Shown, so the layout uses the form's final Width and Height (400 x 380).
    ''' </summary>
    Private Sub CreateControls(sender As Object, e As EventArgs) Handles Me.Shown
        ' height of the header icon is 16px for every screen
        ' total height of header is 40

        ' logo
        Dim settingsIcon As New PictureBox
        settingsIcon.Top = 12
        settingsIcon.Left = 12
        settingsIcon.Height = 16
        settingsIcon.Width = 120
        settingsIcon.SizeMode = PictureBoxSizeMode.StretchImage
        settingsIcon.BackColor = Color.Transparent
        settingsIcon.Image = My.Resources.DataLoaderLogo
        Me.Controls.Add(settingsIcon)

        ' settings button
        Dim settingsButton As New PictureBox
        settingsButton.Width = 16
        settingsButton.Height = 16
        settingsButton.Top = 12
        ' For a 400 px form this gives 400 - 12 - 16 - 16 = 356.
        settingsButton.Left = Me.Width - 12 - settingsButton.Width - 16 ' 12px margin + icon width + 16 px padding
        settingsButton.BackColor = Color.Transparent
        settingsButton.Cursor = Cursors.Hand
        settingsButton.Image = My.Resources.SettingsIcon
        AddHandler settingsButton.MouseEnter,
            Sub()
                settingsButton.Image = My.Resources.SettingsIconHover
            End Sub
        AddHandler settingsButton.MouseLeave,
            Sub()
                settingsButton.Image = My.Resources.SettingsIcon
            End Sub
        AddHandler settingsButton.MouseClick, ( _
            Sub()
                Me.OpenSettings()
            End Sub)
        Me.Controls.Add(settingsButton)

        '
        ' service status
        '
        Dim serviceStatus As New Label
        serviceStatus.Text = "Service status"
        serviceStatus.BackColor = Color.Transparent
        serviceStatus.Font = New Font(_OpenSansFont, 12, FontStyle.Bold, GraphicsUnit.Pixel)
        serviceStatus.ForeColor = Color.FromArgb(16, 16, 16)
        serviceStatus.Width = 100
        serviceStatus.Top = 48
        serviceStatus.Left = settingsIcon.Left
        Me.Controls.Add(serviceStatus)

        _ServiceStatusValue = New Label
        _ServiceStatusValue.Text = "-"
        _ServiceStatusValue.BackColor = Color.Transparent
        _ServiceStatusValue.Font = New Font(_OpenSansFont, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        _ServiceStatusValue.ForeColor = Color.FromArgb(16, 16, 16)
        _ServiceStatusValue.Width = 200
        _ServiceStatusValue.Top = serviceStatus.Top
        ' Placed 20 px to the right of the 100 px caption, at 120, on the same 48 px row that lies
        ' inside the grey band OnPaint draws between 41 and 71.
        _ServiceStatusValue.Left = serviceStatus.Width + 20
        Me.Controls.Add(_ServiceStatusValue)

        '
        ' log
        '
        Dim lastLoadedLogLabel As New Label
        lastLoadedLogLabel.Text = "Recently loaded"
        lastLoadedLogLabel.BackColor = Color.Transparent
        lastLoadedLogLabel.Font = New Font(_OpenSansFont, 11, FontStyle.Bold, GraphicsUnit.Pixel)
        lastLoadedLogLabel.ForeColor = Color.FromArgb(160, 160, 160)
        lastLoadedLogLabel.Width = 300
        lastLoadedLogLabel.Top = 80
        lastLoadedLogLabel.Left = settingsIcon.Left
        Me.Controls.Add(lastLoadedLogLabel)

        _LogList = New ListBox
        ' Starts one pixel below the line OnPaint draws at y = 100, so that line stays visible
        ' above the list.
        _LogList.Top = 101
        _LogList.Left = 0
        _LogList.Width = Me.Width - 16
        _LogList.IntegralHeight = True
        ' 380 - 101 - 20 = 259 px. IntegralHeight then lets the ListBox trim this so that only
        ' whole rows show.
        _LogList.Height = Me.Height - _LogList.Top - 20
        _LogList.BorderStyle = BorderStyle.None
        _LogList.BackColor = Color.White
        _LogList.SelectionMode = SelectionMode.None
        _LogList.DrawMode = DrawMode.OwnerDrawFixed
        AddHandler _LogList.DrawItem, _
            Sub(ByVal s As Object, ByVal ev As DrawItemEventArgs)
                ' The ListBox can raise DrawItem with Index -1, for example when it is empty. That
                ' case draws nothing rather than reading a missing item.
                If _LogList.Items.Count > 0 AndAlso ev.Index > -1 Then
                    Dim logItem As LogListItem = _LogList.Items.Item(ev.Index)
                    logItem.DrawItem(ev)
                End If
            End Sub
        _LogList.ItemHeight = 40
        Me.Controls.Add(_LogList)

        ' These two calls must come after _ServiceStatusValue and _LogList are created above.
        UpdateServiceStatus()
        UpdateLog()
    End Sub

    ''' <summary>
    ''' Paints the fixed bands that the controls sit on: a white header ending at the line at 40, a
    ''' light-grey status band from 41 to 71, then lines at 72 and 100 framing the "Recently loaded"
    ''' caption.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' fill background in white
        e.Graphics.FillRectangle(Brushes.White, 0, 0, Me.Width, Me.Height)

        ' top border
        e.Graphics.DrawLine(New Pen(Color.FromArgb(192, 192, 192)), New Point(0, 40), New Point(Me.Width, 40))

        e.Graphics.FillRectangle(New SolidBrush(Color.FromArgb(250, 250, 250)), 0, 41, Me.Width, 31)

        ' header bottom border
        e.Graphics.DrawLine(New Pen(Color.FromArgb(192, 192, 192)), New Point(0, 72), New Point(Me.Width, 72))

        ' log bottom border
        e.Graphics.DrawLine(New Pen(Color.FromArgb(192, 192, 192)), New Point(0, 100), New Point(Me.Width, 100))
    End Sub

    ''' <summary>
    ''' Works out whether the service is running, stores the result in _IsServiceRunning, and sets
    ''' the status label's text and colour. Any exception while checking is swallowed and counts as
    ''' stopped.
    ''' </summary>
    Public Sub UpdateServiceStatus()

        Dim isRunning As Boolean = False

        If PortableSettings.IsPortable Then
            If File.Exists(PortableSettings.PORTABLE_PID_FILE_PATH) Then
                Try
                    ' The PID file's text is converted implicitly to an integer. GetProcessById
                    ' throws if that conversion fails or if no process has that id, so isRunning
                    ' stays False.
                    Process.GetProcessById(File.ReadAllText(PortableSettings.PORTABLE_PID_FILE_PATH))
                    isRunning = True
                Catch ex As Exception
                End Try
            End If
        Else
            Try
                ' A 64-bit process looks for the service name with "64" appended. A missing
                ' service throws, which is treated as stopped.
                Using dataLoaderService As New System.ServiceProcess.ServiceController("DataLoaderService" + If(Environment.Is64BitProcess, "64", ""))
                    isRunning = dataLoaderService.Status = ServiceProcess.ServiceControllerStatus.Running
                End Using
            Catch ex As Exception
            End Try
        End If

        _IsServiceRunning = isRunning

        If Not isRunning Then
            _ServiceStatusValue.Text = "Stopped"
            _ServiceStatusValue.ForeColor = Color.Red

        Else
            _ServiceStatusValue.Text = "Running"
            _ServiceStatusValue.ForeColor = Color.Green

            ' The token is checked only when the service runs. IsTokenValid is consulted only once
            ' HasToken is true, and either failure overrides the green "Running" with an orange
            ' message.
            If Not MachineInfo.HasToken Then
                _ServiceStatusValue.Text = "security token not set"
                _ServiceStatusValue.ForeColor = Color.Orange
            ElseIf Not MachineInfo.IsTokenValid Then
                _ServiceStatusValue.Text = "invalid token or no connection"
                _ServiceStatusValue.ForeColor = Color.Orange
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation and then deletes the log file. UpdateLog runs whether or not the user
    ''' confirmed, so after a deletion the list is replaced by the empty-log label.
    ''' </summary>
    Private Sub ClearLog()

        _InDialog = True

        If MsgBox("Do you want to clear the current log?", MsgBoxStyle.OkCancel, "Clear the log") = MsgBoxResult.Ok Then
            ' clear log
            Try
                If File.Exists(_LogFilePath) Then
                    File.Delete(_LogFilePath)
                End If
            Catch ex As Exception
                ' A failed delete leaves the file in place, so the refresh that follows still
                ' shows its entries.
                MsgBox("An error occurred - the log file could not be deleted.", MsgBoxStyle.Critical, "Error")
            End Try
        End If

        _InDialog = False
        ' Brings this form back to the front after the message box closes.
        Me.Activate()
        UpdateLog()
    End Sub

    Private Sub OpenSettings()

        ' The popup receives this form as its argument. It is shown modally and disposed as soon
        ' as ShowDialog returns.
        Dim settingsPopup As New SettingsPopup(Me)
        settingsPopup.StartPosition = FormStartPosition.CenterScreen
        settingsPopup.ShowDialog()
        settingsPopup.Dispose()
        Me.Activate()
    End Sub

    ''' <summary>
    ''' Shadows hides any inherited Quit. Confirming calls Application.Exit, which closes this tray
    ''' application's windows but leaves the separately running service alone.
    ''' </summary>
    Private Shadows Sub Quit()

        _InDialog = True
        If MessageBox.Show(Me, "Closing this tray application will not stop the DataLoader service. Are you sure you still want to close this application?", "Quit", MessageBoxButtons.OKCancel) = DialogResult.OK Then
            Application.Exit()
        End If
        _InDialog = False
        Me.Activate()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch on each call, so entries never accumulate between refreshes.
    ''' </summary>
    Private Sub UpdateLog()
        Dim logItem As XElement
        Dim logItemImage As Image

        _LogList.Items.Clear()

        ' remove label if exists
        If _NoLog IsNot Nothing Then
            ' Removing the previous empty-log label first stops repeated calls from stacking
            ' labels on the form.
            Me.Controls.Remove(_NoLog)
        End If

        If Not File.Exists(_LogFilePath) Then
            ' When there is no log file, a label covering the list's bounds takes the list's
            ' place, and the list is hidden.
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
            Exit Sub
        End If

        ' A log that the service is still writing, or a malformed one, shows no entries until the
        ' next refresh.
        Dim logXmlDoc As XDocument
        Try
            logXmlDoc = XDocument.Load(_LogFilePath)
        Catch ex As Exception
            _LogList.Show()
            Exit Sub
        End Try
        ' Reverse puts the elements that appear last in the file at the top of the list. A file
        ' with no elements leaves the list empty.
        For Each logItem In logXmlDoc.Root.Elements.Reverse
            logItemImage = Nothing

            ' An entry without a type child gets the fallback icon.
            Select Case CStr(logItem.Element("type"))
                Case "access"
                    logItemImage = My.Resources.Access
                Case "cassandra"
                    logItemImage = My.Resources.Cassandra
                Case "ldap"
                    logItemImage = My.Resources.LDAP
                Case "mariadb"
                    logItemImage = My.Resources.MariaDB
                ' Several type names share one icon, and unknown types fall through to Case Else.
                Case "mongodb", "mongodbshell", "mongodbshellatlas1"
                    logItemImage = My.Resources.MongoDB
                Case "mysql"
                    logItemImage = My.Resources.MySQL
                Case "odbc"
                    logItemImage = My.Resources.ODBC
                Case "oracle"
                    logItemImage = My.Resources.Oracle
                Case "sqlserver", "azuresynapse1"
                    logItemImage = My.Resources.SQLServer
                Case "postgresql"
                    logItemImage = My.Resources.Postgres
                Case Else
                    logItemImage = My.Resources.ODBC
            End Select


            ' The elements are converted to String and Date. An entry whose date is missing or not
            ' in a form the XElement-to-Date conversion accepts is left out.
            Try
                ' The XElement arguments are converted implicitly. A missing name, status or
                ' output child becomes Nothing, and a missing status shows the error icon.
                _LogList.Items.Add(New LogListItem(logItemImage, logItem.Element("name"), logItem.Element("date"), logItem.Element("status"), logItem.Element("output")))
            Catch ex As Exception
            End Try
        Next
        ' Shown again here because a previous call may have hidden the list when the log file was
        ' absent.
        _LogList.Show()

    End Sub

End Class
End Namespace
