' Lists virtual machines from the database in a dark-themed grid, filtered by cluster, node and
' name, and sends power, checkpoint, console and migration requests for the selected row. Changing
' either combo or the search box rebuilds the query and reloads the grid; the cluster combo also
' writes its choice to frmMain.SelectedClusterID, which is read back when the cluster list is
' first built. Each grid row carries a VMRowData in its Tag, which the cell painter uses for state
' colors and usage bars and which every action reads through SelectedVM. Power and checkpoint
' actions connect over WMI to the VM's recorded node, and power actions and successful migrations
' then reload the grid.
Imports System.Drawing.Drawing2D
Imports System.Management

Public Class frmVMList
    Implements IRefreshable

    ''' <summary>
    ''' Cluster filter in effect for the grid query, where 0 means all clusters. Only the cluster
    ''' combo handler sets it, and it is also handed to the checkpoints dialog.
    ''' </summary>
    Private _selectedClusterID As Integer = 0

    ''' <summary>
    ''' Raw per-row values kept in a grid row's Tag so painting and actions need not parse the
    ''' formatted cell text.
    ''' </summary>
    Private Class VMRowData
        Public Property State As String
        Public Property CPUPct As Double
        Public Property MemGB As Double
        Public Property NodeName As String
        Public Property VMGUID As String
        Public Property VMName As String
        Public Property ClusterID As Integer
    End Class

    ''' <summary>
    ''' Combo entry that pairs an ID with a display name; an ID of 0 marks the "All" entries, and
    ''' every node entry also uses 0.
    ''' </summary>
    Private Class ComboItem
        Public Property ID As Integer
        Public Property Name As String
        Public Sub New(itemId As Integer, itemName As String)
            Me.ID = itemId : Me.Name = itemName
        End Sub
        ''' <summary>
        ''' The ComboBox shows an item's ToString, so this makes the combos display Name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Name
        End Function
    End Class

    ' ── Form Load ─────────────────────────────────────────────────────────────
    Private Sub frmVMList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The order matters: the node list depends on the selected cluster. Setting a combo
        ' selection raises its SelectedIndexChanged handler, which can already load the grid
        ' before RefreshData runs.
        ApplyTheme()
        LoadClusterCombo()
        LoadNodeCombo()
        RefreshData()
    End Sub

    ''' <summary>
    ''' Sets a dark palette for the form and grid. The selection and alternating-row colors match
    ''' the ones CellPainting uses, so custom-drawn cells and default cells look the same.
    ''' </summary>
    Private Sub ApplyTheme()
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlTop.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlActions.BackColor = ColorTranslator.FromHtml("#1A1D23")
        lblTitle.ForeColor = Color.White
        lblClusterLabel.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblNodeLabel.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblCount.ForeColor = ColorTranslator.FromHtml("#555B66")
        lblRefreshed.ForeColor = ColorTranslator.FromHtml("#555B66")
        cboCluster.BackColor = ColorTranslator.FromHtml("#22262F") : cboCluster.ForeColor = Color.White
        cboNode.BackColor = ColorTranslator.FromHtml("#22262F") : cboNode.ForeColor = Color.White
        txtSearch.BackColor = ColorTranslator.FromHtml("#22262F") : txtSearch.ForeColor = Color.White
        dgvVMs.BackgroundColor = ColorTranslator.FromHtml("#1A1D23")
        dgvVMs.GridColor = ColorTranslator.FromHtml("#2A2E38")
        dgvVMs.DefaultCellStyle.BackColor = ColorTranslator.FromHtml("#1A1D23")
        dgvVMs.DefaultCellStyle.ForeColor = Color.White
        dgvVMs.DefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml("#001F2D")
        dgvVMs.DefaultCellStyle.SelectionForeColor = Color.White
        dgvVMs.DefaultCellStyle.Padding = New Padding(8, 4, 8, 4)
        dgvVMs.AlternatingRowsDefaultCellStyle.BackColor = ColorTranslator.FromHtml("#1E2229")
        dgvVMs.AlternatingRowsDefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml("#001F2D")
        dgvVMs.AlternatingRowsDefaultCellStyle.ForeColor = Color.White
        dgvVMs.ColumnHeadersDefaultCellStyle.BackColor = ColorTranslator.FromHtml("#13151A")
        dgvVMs.ColumnHeadersDefaultCellStyle.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        dgvVMs.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 8.5, FontStyle.Bold)
        dgvVMs.ColumnHeadersDefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml("#13151A")
        dgvVMs.ColumnHeadersDefaultCellStyle.Padding = New Padding(8, 0, 0, 0)
        StyleBtn(btnStart, "#00CC66") : StyleBtn(btnStop, "#FF4444") : StyleBtn(btnPause, "#FFB300")
        StyleBtn(btnSave, "#8B95A5") : StyleBtn(btnCheckpoint, "#00D4FF")
        StyleBtn(btnMigrate, "#9B59B6") : StyleBtn(btnConsole, "#00CC66")
    End Sub

    ''' <summary>
    ''' Outline button style: the accent color is used for both the border and the text on a dark
    ''' fill.
    ''' </summary>
    Private Sub StyleBtn(btn As Button, hex As String)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = ColorTranslator.FromHtml(hex)
        btn.FlatAppearance.BorderSize = 1
        btn.BackColor = ColorTranslator.FromHtml("#22262F")
        btn.ForeColor = ColorTranslator.FromHtml(hex)
        btn.Cursor = Cursors.Hand
    End Sub

    ' ── Refresh ───────────────────────────────────────────────────────────────
    Public Sub RefreshData() Implements IRefreshable.RefreshData
        ' Callers of the interface may run after the form has closed; a disposed form has no
        ' controls to reload.
        If Me.IsDisposed Then Return
        ' Cross-thread callers are marshalled onto the UI thread with a blocking Invoke, because
        ' the grid may only be touched there.
        If Me.InvokeRequired Then Me.Invoke(Sub() RefreshData()) : Return
        LoadVMGrid()
    End Sub

    ' ── Load combos ───────────────────────────────────────────────────────────
    Private Sub LoadClusterCombo()
        ' Index 0 is always the "All Clusters" entry (ID 0), followed by one entry per database
        ' row.
        cboCluster.Items.Clear()
        cboCluster.Items.Add(New ComboItem(0, "— All Clusters —"))
        For Each r As DataRow In DatabaseManager.GetAllClusters().Rows
            cboCluster.Items.Add(New ComboItem(CInt(r("ClusterID")), r("ClusterName").ToString()))
        Next
        Dim found = False
        ' Restores the cluster last chosen anywhere in the app. Selecting the item fires
        ' cboCluster_SelectedIndexChanged, which syncs _selectedClusterID, the node list and the
        ' grid.
        If frmMain.SelectedClusterID > 0 Then
            For Each item As Object In cboCluster.Items
                Dim c = TryCast(item, ComboItem)
                If c IsNot Nothing AndAlso c.ID = frmMain.SelectedClusterID Then
                    cboCluster.SelectedItem = item : found = True : Exit For
                End If
            Next
        End If
        ' Falls back to "All Clusters" when no cluster was stored or the stored ID is no longer in
        ' the list.
        If Not found AndAlso cboCluster.Items.Count > 0 Then cboCluster.SelectedIndex = 0
    End Sub

    Private Sub LoadNodeCombo()
        ' Reads the cluster from the combo itself rather than _selectedClusterID, so it works
        ' before the change handler has run.
        Dim ci = TryCast(cboCluster.SelectedItem, ComboItem)
        Dim cid = If(ci IsNot Nothing, ci.ID, 0)
        cboNode.Items.Clear()
        cboNode.Items.Add(New ComboItem(0, "— All Nodes —"))
        ' Under "All Clusters" (cid 0) only the "All Nodes" entry is offered, so node filtering
        ' needs a specific cluster.
        If cid > 0 Then
            For Each r As DataRow In DatabaseManager.GetNodesByCluster(cid).Rows
                ' Node entries all get ID 0, so LoadVMGrid identifies a node by its Name.
                cboNode.Items.Add(New ComboItem(0, r("NodeName").ToString()))
            Next
        End If
        ' Selecting index 0 fires cboNode_SelectedIndexChanged, which reloads the grid.
        If cboNode.Items.Count > 0 Then cboNode.SelectedIndex = 0
    End Sub

    Private Sub cboCluster_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cboCluster.SelectedIndexChanged
        Dim ci = TryCast(cboCluster.SelectedItem, ComboItem)
        ' A missing or non-ComboItem selection counts as all clusters (0).
        _selectedClusterID = If(ci IsNot Nothing, ci.ID, 0)
        ' Shares the choice with the main form so the next time the list opens it starts on the
        ' same cluster.
        frmMain.SelectedClusterID = _selectedClusterID
        ' The node list is rebuilt before the grid reloads, so a node from the previous cluster is
        ' not applied to the new one.
        LoadNodeCombo() : LoadVMGrid()
    End Sub

    Private Sub cboNode_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cboNode.SelectedIndexChanged
        LoadVMGrid()
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) _
        Handles txtSearch.TextChanged
        ' Every keystroke re-runs the database query. There is no delay or minimum length, and an
        ' empty box removes the name filter.
        LoadVMGrid()
    End Sub

    ' ── Load grid ─────────────────────────────────────────────────────────────
    Private Sub LoadVMGrid()
        Try
            ' "WHERE 1=1" in the query lets each filter be appended as " AND ..." whether or not
            ' earlier filters are present. The cluster ID is an Integer, so it is formatted
            ' straight in.
            Dim clusterFilter As String = If(_selectedClusterID > 0,
                                                String.Format(" AND v.ClusterID = {0}", _selectedClusterID), "")
            Dim selectedNode As ComboItem = TryCast(cboNode.SelectedItem, ComboItem)
            Dim nodeFilter As String = ""
            ' "All Nodes" is recognized by its text because every node entry has ID 0.
            If selectedNode IsNot Nothing AndAlso selectedNode.Name <> "— All Nodes —" Then
                ' Single quotes are doubled so a name such as O'Neil becomes O''Neil inside the
                ' SQL literal.
                nodeFilter = String.Format(" AND v.CurrentNodeName = '{0}'", selectedNode.Name.Replace("'", "''"))
            End If
            Dim srch As String = txtSearch.Text.Trim()
            ' Matches the text anywhere in the name. For example, "web" becomes LIKE '%web%',
            ' which also matches "Web01" under the database's collation rules.
            Dim srchFilter As String = If(srch.Length > 0,
                                            String.Format(" AND v.VMName LIKE '%{0}%'", srch.Replace("'", "''")), "")
            ' Nothing is passed as the parameter argument because all filter values are already
            ' embedded in the SQL text.
            Dim dt As DataTable = DatabaseManager.ExecuteQuery(
              "SELECT v.VMGUID, v.VMName, v.State, v.CurrentNodeName," &
              " v.CPUUsagePct, v.MemoryAssignedGB, v.NumCPU," &
              " v.Generation, v.LastUpdated" &
              " FROM VirtualMachines v WHERE 1=1 " &
              clusterFilter & nodeFilter & srchFilter &
              " ORDER BY v.VMName", Nothing)

            ' The grid is cleared and rebuilt on every load, which drops the current row
            ' selection.
            dgvVMs.Rows.Clear()
            For Each row As DataRow In dt.Rows
                ' A NULL state shows as "Unknown", which StateColor paints grey.
                Dim vmState As String = If(IsDBNull(row("State")), "Unknown", row("State").ToString())
                ' NULL usage values become 0, so the bar painter draws an empty bar rather than
                ' failing on a cast.
                Dim cpu As Double = If(IsDBNull(row("CPUUsagePct")), 0.0, CDbl(row("CPUUsagePct")))
                Dim mem As Double = If(IsDBNull(row("MemoryAssignedGB")), 0.0, CDbl(row("MemoryAssignedGB")))
                Dim nodeName As String = If(IsDBNull(row("CurrentNodeName")), "—", row("CurrentNodeName").ToString())
                ' Last-updated time is shown as month/day plus time of day, without the year.
                Dim seen As String = If(IsDBNull(row("LastUpdated")), "—",
                                                CDate(row("LastUpdated")).ToString("MM/dd HH:mm:ss"))
                ' Values are passed in column order: the first column is left empty because
                ' CellPainting draws the state dot there, and the VM GUID goes in the last column.
                Dim idx As Integer = dgvVMs.Rows.Add(
                    "", row("VMName").ToString(), vmState, nodeName,
                    String.Format("{0:F1}%", cpu), String.Format("{0:F1} GB", mem),
                    If(IsDBNull(row("NumCPU")), "—", row("NumCPU").ToString()),
                    If(IsDBNull(row("Generation")), "—", row("Generation").ToString()),
                    seen, row("VMGUID").ToString())
                ' The tag keeps raw values for painting and actions. An unknown node is stored as
                ' an empty string so the actions' node checks can catch it. ClusterID is the
                ' current filter, so it is 0 under "All Clusters"; Migrate looks up the VM's own.
                dgvVMs.Rows(idx).Tag = New VMRowData() With {
                    .State = vmState, .CPUPct = cpu, .MemGB = mem,
                    .NodeName = If(nodeName = "—", "", nodeName),
                    .VMGUID = row("VMGUID").ToString(), .VMName = row("VMName").ToString(),
                    .ClusterID = _selectedClusterID}
            Next
            ' Shows the count of rows returned, which equals the number of rows added to the grid.
            lblCount.Text = String.Format("{0} VM(s)", dt.Rows.Count)
            lblRefreshed.Text = "Refreshed: " & DateTime.Now.ToString("HH:mm:ss")
        Catch ex As Exception
            ' On failure, only the count label reports the error; the grid keeps whatever rows
            ' were added before the exception.
            lblCount.Text = "Error: " & ex.Message
        End Try
    End Sub

    ' ── Custom paint ─────────────────────────────────────────────────────────
    Private Sub dgvVMs_CellPainting(sender As Object,
                                        e As DataGridViewCellPaintingEventArgs) _
        Handles dgvVMs.CellPainting
        ' Header cells (row -1) and rows without a VMRowData are left to the grid's default
        ' painting.
        If e.RowIndex < 0 OrElse dgvVMs.Rows(e.RowIndex).Tag Is Nothing Then Return
        Dim d As VMRowData = CType(dgvVMs.Rows(e.RowIndex).Tag, VMRowData)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' Row background
        Dim rowBg As Color =
            If(e.State.HasFlag(DataGridViewElementStates.Selected),
               ColorTranslator.FromHtml("#001F2D"),
               If(e.RowIndex Mod 2 = 0,
                  ColorTranslator.FromHtml("#1A1D23"),
                  ColorTranslator.FromHtml("#1E2229")))
        ' Every data cell first gets a background matching selection or even/odd row. For example,
        ' unselected row 3 (odd) gets the alternating color.
        Using b As New SolidBrush(rowBg) : g.FillRectangle(b, e.CellBounds) : End Using

        ' Bottom divider
        Using p As New Pen(ColorTranslator.FromHtml("#2A2E38"), 1)
            g.DrawLine(p,
                       e.CellBounds.Left, e.CellBounds.Bottom - 1,
                       e.CellBounds.Right, e.CellBounds.Bottom - 1)
        End Using

        ' Only the four columns below set Handled. Other columns leave it false, so the grid then
        ' paints them with its default styles.
        Select Case dgvVMs.Columns(e.ColumnIndex).Name
            Case "colDot"
                ' State indicator dot
                Using b As New SolidBrush(StateColor(d.State))
                    ' Draws a 10-pixel circle 5 pixels in from the left and centered vertically.
                    ' For a 30-pixel-high cell its top is 15 - 5 = 10 pixels below the cell's top.
                    g.FillEllipse(b, e.CellBounds.Left + 5,
                                  e.CellBounds.Top + e.CellBounds.Height \ 2 - 5, 10, 10)
                End Using
                ' Handled stops the grid drawing the cell's empty text value over the dot.
                e.Handled = True

            Case "colState"
                ' State colored bold text
                Using sf As New StringFormat() With {.LineAlignment = StringAlignment.Center},
                      b As New SolidBrush(StateColor(d.State)), f As New Font("Segoe UI", 8.5, FontStyle.Bold)
                    g.DrawString(d.State, f, b,
                                     New RectangleF(e.CellBounds.X + 8, e.CellBounds.Y,
                                                    e.CellBounds.Width - 8, e.CellBounds.Height), sf)
                End Using
                e.Handled = True

            Case "colCPU"
                PaintBar(g, e.CellBounds, d.CPUPct,
                         String.Format("{0:F1}%", d.CPUPct), ResColor(d.CPUPct))
                e.Handled = True

            Case "colMem"
                ' Memory has no natural maximum, so GB is scaled by 5 and capped at 100. For
                ' example, 8 GB fills 40% of the bar, and 20 GB or more fills all of it, always in
                ' a fixed color.
                PaintBar(g, e.CellBounds, Math.Min(d.MemGB * 5, 100),
                         String.Format("{0:F1} GB", d.MemGB),
                         ColorTranslator.FromHtml("#00D4FF"))
                e.Handled = True
        End Select
    End Sub

    Private Sub PaintBar(g As Graphics, bounds As Rectangle, pct As Double,
                           txt As String, clr As Color)
        ' Layout: the text sits near the top and a 4-pixel bar sits 10 pixels above the bottom,
        ' inset 8 pixels on each side.
        Dim barY As Integer = bounds.Bottom - 10
        Dim barX As Integer = bounds.Left + 8
        Dim barW As Integer = bounds.Width - 16
        ' The percentage is capped at 100 so the fill never passes the track. For example, a
        ' 116-pixel cell gives barW 100, and 42.5% gives CInt(42.5) = 42 pixels, because CInt
        ' rounds halves to even.
        Dim fillW As Integer = CInt(barW * Math.Min(pct, 100) / 100)
        Using sf As New StringFormat() With {.LineAlignment = StringAlignment.Near},
              textBrush As New SolidBrush(Color.White), f As New Font("Segoe UI", 8.5)
            g.DrawString(txt, f, textBrush,
                             New RectangleF(barX, bounds.Top + 8, barW, 20), sf)
        End Using
        Using bg As New SolidBrush(ColorTranslator.FromHtml("#2A2E38"))
            g.FillRectangle(bg, barX, barY, barW, 4)
        End Using
        ' Zero or negative fills are skipped, leaving only the grey track.
        If fillW > 0 Then
            Using fb As New SolidBrush(clr) : g.FillRectangle(fb, barX, barY, fillW, 4) : End Using
        End If
    End Sub

    Private Function StateColor(s As String) As Color
        ' Matching is case-insensitive, and a Nothing state falls through to grey, as does any
        ' state not listed.
        Select Case s?.ToLower()
            Case "running" : Return ColorTranslator.FromHtml("#00CC66")
            Case "stopped" : Return ColorTranslator.FromHtml("#FF4444")
            Case "paused" : Return ColorTranslator.FromHtml("#FFB300")
            Case "saved" : Return ColorTranslator.FromHtml("#00D4FF")
            Case "starting" : Return ColorTranslator.FromHtml("#9B59B6")
            Case Else : Return ColorTranslator.FromHtml("#555B66")
        End Select
    End Function

    Private Function ResColor(pct As Double) As Color
        ' Thresholds for the CPU bar: 90 and above is red, 75 to below 90 amber, anything lower
        ' blue. For example, 80% gives amber.
        If pct >= 90 Then Return ColorTranslator.FromHtml("#FF4444")
        If pct >= 75 Then Return ColorTranslator.FromHtml("#FFB300")
        Return ColorTranslator.FromHtml("#00D4FF")
    End Function

    Private Function SelectedVM() As VMRowData
        ' Uses the first selected row only, and returns Nothing when there is no selection or the
        ' row has no VMRowData tag.
        If dgvVMs.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(dgvVMs.SelectedRows(0).Tag, VMRowData)
    End Function

    Private Sub dgvVMs_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) _
        Handles dgvVMs.CellDoubleClick
        ' A double-click on the header row (index -1) is ignored.
        If e.RowIndex >= 0 Then ShowDetails()
    End Sub

    ' ── Toolbar handlers ──────────────────────────────────────────────────────
    Private Sub btnStart_Click(s As Object, e As EventArgs) Handles btnStart.Click
        PowerAction(SelectedVM(), 2, "Start")
    End Sub
    Private Sub btnStop_Click(s As Object, e As EventArgs) Handles btnStop.Click
        PowerAction(SelectedVM(), 4, "Shut Down")
    End Sub
    Private Sub btnPause_Click(s As Object, e As EventArgs) Handles btnPause.Click
        PowerAction(SelectedVM(), 9, "Pause")
    End Sub
    Private Sub btnSave_Click(s As Object, e As EventArgs) Handles btnSave.Click
        ' The state code is passed with its action name, which is only used in the success
        ' message.
        PowerAction(SelectedVM(), 32769, "Save State")
    End Sub
    Private Sub btnCheckpoint_Click(s As Object, e As EventArgs) Handles btnCheckpoint.Click
        DoCheckpoint(SelectedVM())
    End Sub
    Private Sub btnMigrate_Click(s As Object, e As EventArgs) Handles btnMigrate.Click
        DoMigrate(SelectedVM())
    End Sub
    Private Sub btnConsole_Click(s As Object, e As EventArgs) Handles btnConsole.Click
        ConnectConsole(SelectedVM())
    End Sub
    Private Sub mnuConsole_Click(s As Object, e As EventArgs) Handles mnuConsole.Click
        ConnectConsole(SelectedVM())
    End Sub
    Private Sub mnuViewCheckpoints_Click(s As Object, e As EventArgs) Handles mnuViewCheckpoints.Click
        Dim vm = SelectedVM()
        ' The dialog gets the list's cluster filter, so under "All Clusters" it receives 0.
        If vm Is Nothing Then MsgBox("Select a VM first.", vbExclamation, "Hyper-V This!") : Return
        ' Shown modally and disposed when closed, so the list waits until the dialog finishes.
        Using f As New frmCheckpoints(vm.VMGUID, vm.VMName, vm.NodeName, _selectedClusterID)
            f.ShowDialog(Me)
        End Using
    End Sub

    ' ── Context menu handlers ─────────────────────────────────────────────────
    Private Sub mnuStart_Click(s As Object, e As EventArgs) Handles mnuStart.Click
        PowerAction(SelectedVM(), 2, "Start")
    End Sub
    Private Sub mnuStop_Click(s As Object, e As EventArgs) Handles mnuStop.Click
        PowerAction(SelectedVM(), 4, "Shut Down")
    End Sub
    Private Sub mnuPause_Click(s As Object, e As EventArgs) Handles mnuPause.Click
        PowerAction(SelectedVM(), 9, "Pause")
    End Sub
    Private Sub mnuSave_Click(s As Object, e As EventArgs) Handles mnuSave.Click
        PowerAction(SelectedVM(), 32769, "Save State")
    End Sub
    Private Sub mnuResume_Click(s As Object, e As EventArgs) Handles mnuResume.Click
        ' Resume sends the same state code as Start and differs only in the label shown.
        PowerAction(SelectedVM(), 2, "Resume")
    End Sub
    Private Sub mnuForceOff_Click(s As Object, e As EventArgs) Handles mnuForceOff.Click
        Dim vm = SelectedVM()
        If vm Is Nothing Then Return
        ' Force Off runs only after a Yes answer to this warning, unlike the other power actions.
        If MsgBox(String.Format("Force off '{0}'? May cause data loss.", vm.VMName),
                     vbYesNo Or vbCritical, "Force Off") = vbYes Then PowerAction(vm, 3, "Force Off")
    End Sub
    Private Sub mnuCheckpoint_Click(s As Object, e As EventArgs) Handles mnuCheckpoint.Click
        DoCheckpoint(SelectedVM())
    End Sub
    Private Sub mnuMigrate_Click(s As Object, e As EventArgs) Handles mnuMigrate.Click
        DoMigrate(SelectedVM())
    End Sub
    Private Sub mnuViewMovement_Click(s As Object, e As EventArgs) Handles mnuViewMovement.Click
        Dim vm = SelectedVM()
        If vm IsNot Nothing Then
            Dim f As New frmVMMovementLog(vm.VMGUID, vm.VMName)
            ' Shown modeless, so the log window stays open independently of this form.
            f.Show()
        End If
    End Sub
    Private Sub mnuDetails_Click(s As Object, e As EventArgs) Handles mnuDetails.Click
        ShowDetails()
    End Sub

    ' ── Core actions ──────────────────────────────────────────────────────────
    Private Sub PowerAction(vm As VMRowData, stateCode As Integer, actionName As String)
        If vm Is Nothing Then MsgBox("Select a VM first.", vbExclamation, "Hyper-V This!") : Return
        ' WMI needs a host name. Rows whose node was NULL store an empty NodeName, so they stop
        ' here.
        If String.IsNullOrEmpty(vm.NodeName) Then MsgBox("Node unknown — cannot connect via WMI.", vbExclamation, Nothing) : Return
        Try
            ' Impersonates the current user with encrypted packets. The 30-second timeout limits
            ' how long operations wait.
            Dim opts As New ConnectionOptions() With {
                .Impersonation = ImpersonationLevel.Impersonate,
                .Authentication = AuthenticationLevel.PacketPrivacy,
                .EnablePrivileges = True, .Timeout = TimeSpan.FromSeconds(30)}
            ' The scope path is the node's Hyper-V WMI namespace, for example
            ' \\HOST1\root\virtualization\v2.
            Dim scope As New ManagementScope(
                String.Format("\\{0}\root\virtualization\v2", vm.NodeName), opts)
            scope.Connect()
            ' Shut Down (4) asks the guest to shut down through its shutdown integration
            ' component; every other state goes to RequestStateChange, where 3 is a hard power-off.
            Dim shutDown = stateCode = 4
            Dim method = If(shutDown, "InitiateShutdown", "RequestStateChange")
            Using s As New ManagementObjectSearcher(scope,
                  New ObjectQuery(String.Format(If(shutDown,
                    "SELECT * FROM Msvm_ShutdownComponent WHERE SystemName='{0}'",
                    "SELECT * FROM Msvm_ComputerSystem WHERE Name='{0}'"), vm.VMGUID)))
                ' Only the first matching object is used; Exit For after the message. If nothing
                ' matches, no message appears, but the sleep and reload still run.
                For Each obj As ManagementObject In s.Get()
                    Dim p As ManagementBaseObject = obj.GetMethodParameters(method)
                    ' Both methods take different inputs: shutdown gets a non-forced request with
                    ' a reason text, and RequestStateChange gets the target state code.
                    If shutDown Then p("Force") = False : p("Reason") = "Shut down from Hyper-V This!" Else p("RequestedState") = stateCode
                    Dim r As Integer = CInt(obj.InvokeMethod(method, p, Nothing)("ReturnValue"))
                    ' 0 and 4096 are both reported as started, since 4096 means the change
                    ' continues as a job and its outcome is not awaited here.
                    If r = 0 OrElse r = 4096 Then
                        MsgBox(String.Format("'{0}' — {1} initiated.", vm.VMName, actionName),
                                  vbInformation, "Hyper-V This!")
                    Else
                        MsgBox(String.Format("State change returned code {0}.", r), vbExclamation, "Hyper-V This!")
                    End If : Exit For
                Next
            End Using
            ' Blocks the UI thread for two seconds before reloading, to give the database a chance
            ' to record the new state.
            System.Threading.Thread.Sleep(2000) : LoadVMGrid()
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Hyper-V This!")
        End Try
    End Sub

    Private Sub ConnectConsole(vm As VMRowData)
        If vm Is Nothing Then MsgBox("Select a VM first.", vbExclamation, "Hyper-V This!") : Return
        If String.IsNullOrEmpty(vm.NodeName) Then MsgBox("Node unknown — cannot connect to console.", vbExclamation, "Hyper-V This!") : Return
        Try
            ' The doubled braces in the format produce literal braces. For example, node HV01,
            ' name Web 1 and GUID abc give: HV01 "Web 1" -G {abc}.
            Dim args As String = String.Format("{0} ""{1}"" -G {{{2}}}", vm.NodeName, vm.VMName, vm.VMGUID)
            ' Shell execution lets Windows find vmconnect.exe on the path; any failure to start it
            ' lands in the Catch below.
            Process.Start(New ProcessStartInfo("vmconnect.exe", args) With {.UseShellExecute = True})
        Catch ex As Exception
            MsgBox("Could not launch VM console." & vbCrLf & vbCrLf &
                  "Make sure vmconnect.exe is available (install Hyper-V Management Tools)." & vbCrLf &
                  ex.Message, vbCritical, "Hyper-V This!")
        End Try
    End Sub

    Private Sub DoCheckpoint(vm As VMRowData)
        If vm Is Nothing Then MsgBox("Select a VM first.", vbExclamation, "Hyper-V This!") : Return
        ' The default name combines the VM name with the current date and minute. Cancel returns
        ' an empty string, and that is treated like a blank name below.
        Dim nm As String = InputBox("Checkpoint name:", "Create Checkpoint", $"{vm.VMName} - {DateTime.Now:yyyy-MM-dd HH:mm}")
        If String.IsNullOrWhiteSpace(nm) Then Return
        Try
            ' The node name is used as is here, and any connection failure is caught and shown as
            ' a message.
            Dim opts As New ConnectionOptions() With {.Impersonation = ImpersonationLevel.Impersonate, .EnablePrivileges = True}
            Dim scope As New ManagementScope(String.Format("\\{0}\root\virtualization\v2", vm.NodeName), opts)
            scope.Connect()
            Using svcS As New ManagementObjectSearcher(scope,
                   New ObjectQuery("SELECT * FROM Msvm_VirtualSystemSnapshotService"))
                ' Only the first snapshot service is used (Exit For after one pass). For it,
                ' CreateSnapshot is called once per VM object whose Name equals the GUID.
                For Each svc As ManagementObject In svcS.Get()
                    Using vmS As New ManagementObjectSearcher(scope,
                            New ObjectQuery(String.Format(
                              "SELECT * FROM Msvm_ComputerSystem WHERE Name='{0}'", vm.VMGUID)))
                        For Each vmo As ManagementObject In vmS.Get()
                            Dim p As ManagementBaseObject = svc.GetMethodParameters("CreateSnapshot")
                            ' The VM is passed by its full WMI object path, which the service
                            ' method uses to identify the system.
                            p("AffectedSystem") = vmo.Path.Path
                            p("SnapshotSettings") = ""
                            p("SnapshotType") = 2
                            ' 0 is done and 4096 a started job; any other code is a refusal.
                            Dim r As Integer = CInt(svc.InvokeMethod("CreateSnapshot", p, Nothing)("ReturnValue"))
                            If r = 0 OrElse r = 4096 Then
                                MsgBox(String.Format("Checkpoint initiated for '{0}'.", vm.VMName),
                                      vbInformation, "Hyper-V This!")
                            Else
                                MsgBox(String.Format("Checkpoint returned code {0}.", r), vbExclamation, "Hyper-V This!")
                            End If
                        Next
                    End Using : Exit For
                Next
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Hyper-V This!")
        End Try
    End Sub

    Private Sub DoMigrate(vm As VMRowData)
        If vm Is Nothing Then MsgBox("Select a VM first.", vbExclamation, "Hyper-V This!") : Return
        ' The row's ClusterID is the list's filter (0 under all clusters), so the VM's own cluster
        ' is looked up. The grid reloads only when the dialog returns OK.
        Using f As New frmMigrate(vm.VMGUID, vm.VMName, vm.NodeName, CInt(DatabaseManager.ExecuteScalar(
            "SELECT ClusterID FROM VirtualMachines WHERE VMGUID = @g", New SqlClient.SqlParameter("@g", vm.VMGUID))))
            ' The grid is reloaded only on OK, after a one-second pause on the UI thread.
            If f.ShowDialog(Me) = DialogResult.OK Then
                System.Threading.Thread.Sleep(1000) : LoadVMGrid()
            End If
        End Using
    End Sub

    Private Sub ShowDetails()
        Dim vm = SelectedVM()
        If vm Is Nothing Then Return
        ' Shows only the values cached in the row's tag, so they are as of the last grid load. An
        ' unknown node appears blank here rather than as "—".
        MsgBox(String.Format("VM: {0}", vm.VMName) & vbCrLf &
                  String.Format("State: {0}   Node: {1}", vm.State, vm.NodeName) & vbCrLf &
                  String.Format("CPU: {0:F1}%   Memory: {1:F1} GB", vm.CPUPct, vm.MemGB),
                  vbInformation, "VM Details — Hyper-V This!")
    End Sub

End Class
