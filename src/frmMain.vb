' Hosts the main window: a sidebar of navigation buttons that swaps one child form at a time into
' the content panel, plus a status bar and a background poll. Load runs in a fixed order: hide,
' splash and licence, theme, sidebar, database test, poll interval, timer, then the dashboard. A
' thread-pool timer polls every cluster and hands the result to the UI thread, which refreshes the
' status counts and any child form that implements IRefreshable. _activeChildForm is the one child
' shared by navigation, polling, the refresh button and closing.
Imports System.Drawing.Text
Imports System.Threading

Public Class frmMain

    Public Shared SelectedClusterID As Integer = 0  ' 0 = all clusters
    Public Shared SelectedClusterName As String = ""

    Private _navButtons As New List(Of Button)
    Private _activeNavButton As Button = Nothing
    ''' <summary>
    ''' Created only when the database test succeeds, and replaced by RestartPolling, so it stays
    ''' Nothing if that test failed.
    ''' </summary>
    Private _pollTimer As Timer
    ''' <summary>
    ''' Kept at 30000 when the setting is missing or not an integer; LoadPollInterval overwrites it
    ''' otherwise.
    ''' </summary>
    Private _pollIntervalMs As Integer = 30000
    Private _activeChildForm As Form = Nothing
    Private _licence As LicenceInfo = Nothing
    Private _loadStarted As Boolean = False

#Region "Initialisation"

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Mono raises Load again when the ShowInTaskbar toggles recreate the handle.
        If _loadStarted Then Exit Sub
        ' Set before anything else, so a second Load event raised while the code below is still
        ' running returns at once.
        _loadStarted = True
        ' Hide main window until splash closes cleanly
        ShowInTaskbar = False
        ShowInTaskbar = True
        Me.Hide()

        ' Splash screen check
        Using splash As New frmSplash()
            ' Any result other than OK closes the main window from inside its own Load, and
            ' nothing below runs.
            If splash.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                Me.Close()
                Exit Sub
            End If
            ' Read only after the splash accepted, because the window title below depends on it.
            _licence = LicenceManager.LoadLicence()
        End Using

        Me.Show()

        ' Load the .ico for the taskbar and title bar
        Try
            Dim iconPath As String =
                System.IO.Path.Combine(Application.StartupPath, "HyperVThis.ico")
            If System.IO.File.Exists(iconPath) Then
                Me.Icon = New Icon(iconPath)
                ' Toggling again after the icon changes recreates the handle; the Load guard
                ' absorbs the repeat event this raises.
                ShowInTaskbar = False
                ShowInTaskbar = True
            End If
        Catch
        End Try

        ' Apply theme
        ApplyTheme()

        ' Build nav
        BuildNavButtons()

        ' Set window title with licence info
        Me.Text = $"Hyper-V This!  —  {_licence.StatusDisplay}"

        ' Check DB connection
        SetStatus("Connecting to database...", StatusType.Info)
        ' On failure, Load stops before the timer and the dashboard, leaving an empty content
        ' panel. The sidebar is already built, so Settings can still be opened.
        If Not DatabaseManager.TestConnection() Then
            SetStatus("Database connection failed — check Settings.", StatusType.Error)
            MsgBox("Cannot connect to the Hyper-V This! database." & vbCrLf &
                   "Please configure your SQL Server connection in Settings.",
                   MsgBoxStyle.Critical, "Hyper-V This!")
            Exit Sub
        End If

        SetStatus("Ready", StatusType.OK)

        ' Load poll interval from settings
        LoadPollInterval()

        ' Start polling
        StartPolling()

        ' Navigate to dashboard
        NavigateTo("Dashboard")
    End Sub

    Private Sub ApplyTheme()
        ' Sidebar background
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlSidebar.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlTopBar.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlContent.BackColor = ColorTranslator.FromHtml("#1A1D23")
        statusStrip1.BackColor = ColorTranslator.FromHtml("#0D0F13")

        ' App title label colour
        lblAppTitle.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        lblVersion.ForeColor = ColorTranslator.FromHtml("#555B66")
    End Sub

    ''' <summary>
    ''' Converts the seconds setting to milliseconds, so "60" gives 60000 ms. It only takes effect
    ''' when StartPolling next builds a timer.
    ''' </summary>
    Private Sub LoadPollInterval()
        Dim val As String = DatabaseManager.GetSetting("PollIntervalSeconds")
        Dim secs As Integer
        If Integer.TryParse(val, secs) Then _pollIntervalMs = secs * 1000
    End Sub

#End Region

#Region "Navigation"

    Private Sub BuildNavButtons()
        ' Each entry is {caption, icon, tag}; only the caption and the tag are used below, and the
        ' tag is the key NavigateTo switches on.
        Dim navItems As String()() = {
            New String() {"Dashboard", "⬛", "Dashboard"},
            New String() {"Clusters", "🔗", "Clusters"},
            New String() {"Nodes", "🖥", "Nodes"},
            New String() {"Virtual Machines", "💾", "VMs"},
            New String() {"VM Movement Log", "📋", "VMMovement"},
            New String() {"CSV Volumes", "💿", "CSV"},
            New String() {"Alerts", "🔔", "Alerts"},
            New String() {"Root Cause Analysis", "🔍", "RCA"},
            New String() {"Reports", "📊", "Reports"},
            New String() {"Ask AI", "✦", "AskAI"},
            New String() {"Settings", "⚙", "Settings"}
        }

        ' Buttons are 44 px tall and stacked 48 px apart from y = 20, so the eleventh sits at 500
        ' and the loop leaves yPos at 548.
        Dim yPos As Integer = 20
        ' Clearing both lists lets a rebuild run without leaving duplicate buttons or stale
        ' handlers behind.
        pnlSidebar.Controls.Clear()
        _navButtons.Clear()

        For Each item In navItems
            Dim btn As New Button()
            btn.Text = "  " & item(0)
            btn.Tag = item(2)
            btn.Width = pnlSidebar.Width - 10
            btn.Height = 44
            btn.Left = 5
            btn.Top = yPos
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
            btn.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml("#22262F")
            ' Alpha 34 of 255 over the accent colour gives a faint tint while the button is
            ' pressed.
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(&H22, ColorTranslator.FromHtml("#00D4FF"))
            btn.BackColor = Color.Transparent
            btn.ForeColor = ColorTranslator.FromHtml("#8B95A5")
            btn.Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)
            btn.TextAlign = ContentAlignment.MiddleLeft
            btn.Cursor = Cursors.Hand
            btn.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            AddHandler btn.Click, AddressOf NavButton_Click

            pnlSidebar.Controls.Add(btn)
            _navButtons.Add(btn)
            yPos += 48
        Next

        Dim sep As New Label()
        sep.Width = pnlSidebar.Width - 20
        sep.Height = 1
        sep.Left = 10
        ' 548 - 5 = 543 places the separator at the bottom edge of the last button.
        sep.Top = yPos - 5
        sep.BackColor = ColorTranslator.FromHtml("#2A2E38")
        pnlSidebar.Controls.Add(sep)
    End Sub

    Private Sub NavButton_Click(sender As Object, e As EventArgs)
        Dim btn = DirectCast(sender, Button)
        NavigateTo(btn.Tag.ToString())
    End Sub

    ''' <summary>
    ''' Highlights the button whose tag matches and resets every other one; a tag with no match
    ''' leaves them all unhighlighted.
    ''' </summary>
    Private Sub SetActiveNavButton(tag As String)
        For Each btn In _navButtons
            If btn.Tag.ToString() = tag Then
                btn.BackColor = ColorTranslator.FromHtml("#001F2D")
                btn.ForeColor = ColorTranslator.FromHtml("#00D4FF")
                btn.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
                _activeNavButton = btn
            Else
                btn.BackColor = Color.Transparent
                btn.ForeColor = ColorTranslator.FromHtml("#8B95A5")
                btn.Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)
            End If
        Next
    End Sub

    Public Sub NavigateTo(tag As String)
        ' The highlight moves before the licence checks, so a refused view still shows its button
        ' as active while the previous child form stays loaded.
        SetActiveNavButton(tag)
        Dim form As Form = Nothing
        Select Case tag
            Case "Dashboard" : form = New frmDashboard()
            Case "Clusters" : form = New frmClusters()
            Case "Nodes" : form = New frmClusterNodes()
            Case "VMs" : form = New frmVMList()
            Case "VMMovement"
                If Not LicenceManager.IsVMMovementAllowed() Then
                    ShowUpgradePrompt("VM Movement Tracking", "Pro or Enterprise")
                    Exit Sub
                End If
                form = New frmVMMovementLog()
            Case "CSV" : form = New frmCSVHealth()
            Case "Alerts" : form = New frmAlerts()
            Case "Reports"
                If Not LicenceManager.IsReportsAllowed() Then
                    ShowUpgradePrompt("Reports", "Pro or Enterprise")
                    Exit Sub
                End If
                form = New frmReports()
            Case "AskAI" : form = New frmAskAI()
            Case "RCA" : form = New frmRCA()
            Case "Settings" : form = New frmSettings()
        End Select

        ' An unknown tag leaves form as Nothing, and the current view and page title stay as they
        ' are.
        If form IsNot Nothing Then
            LoadChildForm(form)
            ' "VMMovement" becomes "VM Movement" here; "VMs" stays whole.
            lblPageTitle.Text = tag.Replace("VMM", "VM M").Trim()
        End If
    End Sub

    ''' <summary>
    ''' Only one child form lives at a time: the previous one is closed and disposed before the new
    ''' one takes its place.
    ''' </summary>
    Private Sub LoadChildForm(frm As Form)
        If _activeChildForm IsNot Nothing Then
            _activeChildForm.Close()
            _activeChildForm.Dispose()
        End If

        _activeChildForm = frm
        ' A top-level form cannot be added as a child control, so it is turned into a borderless
        ' control filling the panel.
        frm.TopLevel = False
        frm.FormBorderStyle = FormBorderStyle.None
        frm.Dock = DockStyle.Fill
        frm.Parent = pnlContent
        If Me.Icon IsNot Nothing Then frm.Icon = Me.Icon

        pnlContent.Controls.Clear()
        pnlContent.Controls.Add(frm)
        frm.BringToFront()
        frm.Show()
    End Sub

#End Region

#Region "Polling"

    Private Sub StartPolling()
        ' The first poll fires 5 seconds after start, then every _pollIntervalMs; with 60000 that
        ' gives 5 s, 65 s, 125 s and so on.
        _pollTimer = New Timer(AddressOf PollCallback, Nothing,
                               TimeSpan.FromSeconds(5), TimeSpan.FromMilliseconds(_pollIntervalMs))
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. The timer does not wait for a previous call to finish, so a
    ''' poll slower than the interval can overlap the next one.
    ''' </summary>
    Private Sub PollCallback(state As Object)
        Try
            Dim engine As New PollingEngine()
            engine.PollAllClusters()

            ' Invoke blocks this thread until the UI thread has updated the labels and refreshed
            ' the active view.
            Me.Invoke(Sub()
                          UpdateStatusBar()
                          lblLastPoll.Text = "Last poll: " & DateTime.Now.ToString("HH:mm:ss")

                          ' Refresh current view if it supports it
                          If _activeChildForm IsNot Nothing AndAlso TypeOf _activeChildForm Is IRefreshable Then
                              DirectCast(_activeChildForm, IRefreshable).RefreshData()
                          End If
                      End Sub)
        Catch ex As Exception
            ' Errors are reported in the status bar instead of leaving the pool thread, where an
            ' unhandled exception would end the process. Once the window has closed that Invoke
            ' throws as well, and the error is dropped.
            Try
                Me.Invoke(Sub() SetStatus("Poll error: " & ex.Message, StatusType.Error))
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the old timer first, so only one timer ever calls PollCallback. The new interval is
    ''' read again and the first tick comes 5 seconds later.
    ''' </summary>
    Public Sub RestartPolling()
        If _pollTimer IsNot Nothing Then _pollTimer.Dispose()
        LoadPollInterval()
        StartPolling()
    End Sub


    Public Sub SetStatus(message As String, sType As StatusType)
        ' Calls from the poll thread are marshalled to the UI thread and re-enter this method
        ' there.
        If Me.InvokeRequired Then
            Me.Invoke(Sub() SetStatus(message, sType))
            Exit Sub
        End If
        lblStatus.Text = message
        ' Only the dot colour tells the types apart; the glyph is the same for all four.
        Select Case sType
            Case StatusType.OK
                lblStatusDot.ForeColor = ColorTranslator.FromHtml("#00CC66")
                lblStatusDot.Text = "●"
            Case StatusType.Info
                lblStatusDot.ForeColor = ColorTranslator.FromHtml("#00D4FF")
                lblStatusDot.Text = "●"
            Case StatusType.Warning
                lblStatusDot.ForeColor = ColorTranslator.FromHtml("#FFB300")
                lblStatusDot.Text = "●"
            Case StatusType.Error
                lblStatusDot.ForeColor = ColorTranslator.FromHtml("#FF4444")
                lblStatusDot.Text = "●"
        End Select
    End Sub

    ''' <summary>
    ''' Queries the database on the UI thread because it is only called from inside Invoke.
    ''' </summary>
    Private Sub UpdateStatusBar()
        Dim clusterCount = DatabaseManager.GetClusterCount()
        Dim alertCount = DatabaseManager.GetActiveAlertCount()
        lblClusterCount.Text = $"Clusters: {clusterCount}"
        ' With 3 active alerts the label reads "⚠ 3 Alert(s)" in amber; with 0 it reads "No
        ' Alerts" in grey.
        lblAlertCount.Text = If(alertCount > 0, $"⚠ {alertCount} Alert(s)", "No Alerts")
        lblAlertCount.ForeColor = If(alertCount > 0,
            ColorTranslator.FromHtml("#FFB300"),
            ColorTranslator.FromHtml("#555B66"))
    End Sub

    Enum StatusType
        OK
        Info
        Warning
        ''' <summary>
        ''' Brackets let the keyword Error serve as a member name.
        ''' </summary>
        [Error]
    End Enum

#End Region

#Region "Toolbar Buttons"

    Private Sub btnAddCluster_Click(sender As Object, e As EventArgs) Handles btnAddCluster.Click
        Using dlg As New frmAddCluster()
            ' Only a confirmed dialog switches to a fresh Clusters view, which is rebuilt so it
            ' shows the new entry.
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                NavigateTo("Clusters")
                SetStatus("Cluster added successfully.", StatusType.OK)
            End If
        End Using
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        SetStatus("Refreshing...", StatusType.Info)
        ' Runs synchronously on the UI thread, so the status returns to Ready as soon as
        ' RefreshData returns.
        If _activeChildForm IsNot Nothing AndAlso TypeOf _activeChildForm Is IRefreshable Then
            DirectCast(_activeChildForm, IRefreshable).RefreshData()
        End If
        SetStatus("Ready", StatusType.OK)
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Disposing the timer stops future ticks; a callback already running is handled by the
        ' guarded Invoke in PollCallback.
        If _pollTimer IsNot Nothing Then _pollTimer.Dispose()
        If _activeChildForm IsNot Nothing Then _activeChildForm.Dispose()
    End Sub

#End Region

#Region "Upgrade Prompt"

    ''' <summary>
    ''' For example, ("Reports", "Pro or Enterprise") opens with "Reports requires a Pro or
    ''' Enterprise licence."
    ''' </summary>
    Private Sub ShowUpgradePrompt(feature As String, requiredTier As String)
        MsgBox($"{feature} requires a {requiredTier} licence." & vbCrLf & vbCrLf &
               "Visit dravilor.com to upgrade your licence.",
               MsgBoxStyle.Information, "Upgrade Required")
    End Sub

#End Region

End Class
