' Shows and manages the checkpoints of one Hyper-V virtual machine on a given node through WMI.
' The constructor builds the whole window in code. The Load event fills the grid by querying the
' node's virtualization namespace for snapshot settings and keeping those tied to the VM's GUID.
' Restore and Delete read the hidden WMI path of the selected row and pass it to the node's
' snapshot service, and a successful delete reloads the list. All three operations share one
' cached management scope and report progress and results in the status label.
Imports System.Management

Public Class frmCheckpoints

    ''' <summary>
    ''' Matched as a substring against snapshot identifiers and paths, so its case and format have
    ''' to match what WMI returns.
    ''' </summary>
    Private _vmGuid As String
    Private _vmName As String
    Private _nodeName As String
    Private _clusterID As Integer
    ''' <summary>
    ''' Connection cached by GetScope and reused while it stays connected; Nothing until the first
    ''' query.
    ''' </summary>
    Private _scope As ManagementScope = Nothing

    ''' <summary>
    ''' The form is fully built here, before Load fires, so the grid and buttons exist when
    ''' LoadCheckpoints first runs.
    ''' </summary>
    Public Sub New(vmGuid As String, vmName As String, nodeName As String, clusterID As Integer)
        _vmGuid = vmGuid : _vmName = vmName : _nodeName = nodeName : _clusterID = clusterID
        InitForm()
    End Sub

    Private Sub InitForm()
        Me.Text = $"Checkpoints — {_vmName}"
        Me.Size = New Size(780, 520) : MinimumSize = New Size(780, 520)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        BackColor = ColorTranslator.FromHtml("#1A1D23")
        Font = New Font("Segoe UI", 9)

        pnlTop = New Panel With {.Dock = DockStyle.Top, .Height = 70, .BackColor = ColorTranslator.FromHtml("#13151A")}
        Controls.Add(pnlTop)

        lblTitle = New Label With {
            .Text = $"📷  Checkpoints — {_vmName}",
            .Font = New Font("Segoe UI", 13, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True, .Location = New Point(16, 12)}
        pnlTop.Controls.Add(lblTitle)

        lblSub = New Label With {
            .Text = $"Node: {_nodeName}", .Font = New Font("Segoe UI", 9),
            .ForeColor = ColorTranslator.FromHtml("#555B66"), .AutoSize = True, .Location = New Point(18, 42)}
        pnlTop.Controls.Add(lblSub)

        pnlButtons = New Panel With {.Dock = DockStyle.Bottom, .Height = 52, .BackColor = ColorTranslator.FromHtml("#13151A")}
        Controls.Add(pnlButtons)

        btnRefresh = MakeBtn("⟳  Refresh", "#22262F", "#00D4FF", New Point(12, 11))
        btnRestore = MakeBtn("↩  Restore", "#22262F", "#FFB300", New Point(126, 11))
        btnDelete = MakeBtn("🗑  Delete", "#22262F", "#FF4444", New Point(240, 11))
        btnClose = MakeBtn("Close", "#22262F", "#8B95A5", New Point(354, 11))
        For Each b In {btnRefresh, btnRestore, btnDelete, btnClose} : pnlButtons.Controls.Add(b) : Next

        lblStatus = New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 9),
            .ForeColor = ColorTranslator.FromHtml("#8B95A5"), .Location = New Point(470, 18)}
        pnlButtons.Controls.Add(lblStatus)

        Dim pnlGrid As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 8, 12, 8),
            .BackColor = ColorTranslator.FromHtml("#1A1D23")}
        Controls.Add(pnlGrid)

        dgv = New DataGridView With {.Dock = DockStyle.Fill}
        StyleGrid()
        pnlGrid.Controls.Add(dgv)

        ' Loading waits for the Load event, so the first WMI query runs when the form is about to
        ' be shown rather than when it is constructed.
        AddHandler Load, AddressOf frmCheckpoints_Load
        AddHandler btnRefresh.Click, Sub() LoadCheckpoints()
        AddHandler btnRestore.Click, AddressOf DoRestore
        AddHandler btnDelete.Click, AddressOf DoDelete
        AddHandler btnClose.Click, Sub() Me.Close()
    End Sub

    ''' <summary>
    ''' Builds a flat, fixed 108 by 30 button from hex colours; callers place them at x = 12, 126,
    ''' 240 and 354, which is 114 pixels apart, leaving a 6-pixel gap in one row.
    ''' </summary>
    Private Function MakeBtn(text As String, bg As String, fg As String, loc As Point) As Button
        Dim btn As New Button With {.Text = text, .Size = New Size(108, 30), .Location = loc,
            .FlatStyle = FlatStyle.Flat, .BackColor = ColorTranslator.FromHtml(bg),
            .ForeColor = ColorTranslator.FromHtml(fg), .Font = New Font("Segoe UI", 9),
            .Cursor = Cursors.Hand}
        btn.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#2A2E38")
        Return btn
    End Function

    Private Sub StyleGrid()
        dgv.BackgroundColor = ColorTranslator.FromHtml("#1A1D23")
        dgv.GridColor = ColorTranslator.FromHtml("#2A2E38")
        dgv.BorderStyle = BorderStyle.None
        dgv.DefaultCellStyle.BackColor = ColorTranslator.FromHtml("#22262F")
        dgv.DefaultCellStyle.ForeColor = Color.White
        dgv.DefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml("#2A2E38")
        dgv.DefaultCellStyle.SelectionForeColor = Color.White
        dgv.DefaultCellStyle.Font = New Font("Segoe UI", 9)
        dgv.ColumnHeadersDefaultCellStyle.BackColor = ColorTranslator.FromHtml("#13151A")
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        dgv.EnableHeadersVisualStyles = False
        dgv.RowHeadersVisible = False
        ' Read-only, single-select and full-row, so SelectedRows(0) in the restore and delete
        ' handlers refers to one whole checkpoint row.
        dgv.AllowUserToAddRows = False : dgv.AllowUserToDeleteRows = False : dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect : dgv.MultiSelect = False
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.RowTemplate.Height = 36
    End Sub

    Private Sub frmCheckpoints_Load(sender As Object, e As EventArgs)
        LoadCheckpoints()
    End Sub

    ''' <summary>
    ''' Returns the cached scope while it is still connected. Otherwise it connects to the remote
    ''' node's root\virtualization\v2 namespace with impersonation, packet-privacy encryption and a
    ''' 30-second timeout. Connect throws on failure, and each caller's Try turns that into a status
    ''' message.
    ''' </summary>
    Private Function GetScope() As ManagementScope
        If _scope IsNot Nothing AndAlso _scope.IsConnected Then Return _scope
        _scope = New ManagementScope("\\" & _nodeName & "\root\virtualization\v2",
            New ConnectionOptions With {.Impersonation = ImpersonationLevel.Impersonate,
                                         .Authentication = AuthenticationLevel.PacketPrivacy,
                                         .EnablePrivileges = True,
                                         .Timeout = System.TimeSpan.FromSeconds(30)})
        _scope.Connect() : Return _scope
    End Function

    Private Sub LoadCheckpoints()
        ' Columns are rebuilt on every load, so old rows and columns are cleared first; if the
        ' connection fails, the grid stays empty with no columns.
        dgv.Columns.Clear() : dgv.Rows.Clear()
        ' Refresh repaints the form so the loading text appears before the blocking WMI query runs
        ' on the UI thread.
        SetStatus("Loading...", "#00D4FF") : Refresh()
        Try
            Dim scope = GetScope()
            ' The query returns realized and recovery checkpoints of every VM on the node; the
            ' loop below narrows them to this VM.
            Using searcher As New ManagementObjectSearcher(scope,
                New ObjectQuery("SELECT * FROM Msvm_VirtualSystemSettingData WHERE VirtualSystemType = 'Microsoft:Hyper-V:Snapshot:Realized' OR VirtualSystemType = 'Microsoft:Hyper-V:Snapshot:Recovery'"))
                Dim nameCol As New DataGridViewTextBoxColumn With {.Name = "colName", .HeaderText = "Checkpoint Name", .Width = 280, .SortMode = DataGridViewColumnSortMode.NotSortable}
                Dim timeCol As New DataGridViewTextBoxColumn With {.Name = "colTime", .HeaderText = "Created", .Width = 160, .SortMode = DataGridViewColumnSortMode.NotSortable}
                Dim typeCol As New DataGridViewTextBoxColumn With {.Name = "colType", .HeaderText = "Type", .Width = 160, .SortMode = DataGridViewColumnSortMode.NotSortable}
                Dim idCol As New DataGridViewTextBoxColumn With {.Name = "colID", .HeaderText = "ID", .Visible = False}
                dgv.Columns.AddRange({nameCol, timeCol, typeCol, idCol})
                ' With four columns, Count - 2 is index 2, the Type column, which then fills the
                ' width left over. The hidden ID column holds the WMI path that restore and delete
                ' use.
                dgv.Columns(dgv.Columns.Count - 2).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

                Dim count As Integer = 0
                For Each snap As ManagementObject In searcher.Get()
                    ' Filter to this VM via parent/VirtualSystemIdentifier
                    Dim vmLink As String = "" : Try : vmLink = snap("VirtualSystemIdentifier").ToString() : Catch : End Try
                    ' A checkpoint belongs to this VM when its VirtualSystemIdentifier or its own
                    ' WMI path contains the GUID; failing both, the parent property is tried. A
                    ' property that is missing or throws keeps its empty default, so that test
                    ' does not match.
                    If Not vmLink.Contains(_vmGuid) AndAlso Not snap.Path.Path.Contains(_vmGuid) Then
                        ' Also check via parent relationship
                        Dim parentPath As String = "" : Try : parentPath = snap("parent").ToString() : Catch : End Try
                        If Not parentPath.Contains(_vmGuid) Then Continue For
                    End If
                    ' sID keeps the full WMI path, which later identifies the checkpoint to the
                    ' snapshot service.
                    Dim sName As String = "" : Dim sTime As String = "" : Dim sType As String = "" : Dim sID As String = snap.Path.Path
                    Try : sName = snap("ElementName").ToString() : Catch : End Try
                    Try
                        Dim t = snap("CreationTime").ToString()
                        ' CreationTime is a DMTF datetime string; it is converted only when it has
                        ' at least the 14 digits of date and time, otherwise Created stays blank.
                        If t.Length >= 14 Then sTime = ManagementDateTimeConverter.ToDateTime(t).ToString("yyyy-MM-dd HH:mm:ss")
                    Catch
                    End Try
                    ' Any type containing Recovery shows as Recovery; every other type, including
                    ' realized checkpoints, shows as Standard.
                    Try : sType = If(snap("VirtualSystemType").ToString().Contains("Recovery"), "Recovery", "Standard") : Catch : End Try
                    ' Checkpoints without an ElementName are neither shown nor counted, so the
                    ' status count matches the visible rows.
                    If Not String.IsNullOrEmpty(sName) Then
                        dgv.Rows.Add(sName, sTime, sType, sID) : count += 1
                    End If
                Next
                SetStatus($"{count} checkpoint(s) found", If(count > 0, "#00CC66", "#8B95A5"))
            End Using
        Catch ex As Exception
            SetStatus("Error: " & ex.Message, "#FF4444")
        End Try
    End Sub

    Private Sub DoRestore(sender As Object, e As EventArgs)
        If dgv.SelectedRows.Count = 0 Then MsgBox("Select a checkpoint to restore.", MsgBoxStyle.Exclamation, "Hyper-V This!") : Return
        Dim snapName = dgv.SelectedRows(0).Cells("colName").Value.ToString()
        Dim snapID = dgv.SelectedRows(0).Cells("colID").Value.ToString()
        ' Any answer but Yes returns before any WMI call is made.
        If MsgBox($"Restore VM '{_vmName}' to checkpoint '{snapName}'?" & vbCrLf & vbCrLf & "The VM will be reverted to this state. Any changes since this checkpoint will be lost.", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Confirm Restore") <> MsgBoxResult.Yes Then Return
        SetStatus("Restoring...", "#FFB300") : Refresh()
        Try
            Dim scope = GetScope()
            Using svcSearcher As New ManagementObjectSearcher(scope, New ObjectQuery("SELECT * FROM Msvm_VirtualSystemSnapshotService"))
                For Each svc As ManagementObject In svcSearcher.Get()
                    ' Only the first snapshot service instance is used, because the loop exits
                    ' after one call; Snapshot receives the checkpoint's WMI path from the hidden
                    ' ID column.
                    Dim inp = svc.GetMethodParameters("ApplySnapshot")
                    inp("Snapshot") = snapID
                    Dim r = svc.InvokeMethod("ApplySnapshot", inp, Nothing)
                    Dim rv As Integer = CInt(r("ReturnValue"))
                    ' Return code 0 means completed and 4096 means an asynchronous job was
                    ' started; both count as success without waiting for the job to finish.
                    If rv = 0 OrElse rv = 4096 Then SetStatus($"✔ Restored to '{snapName}'", "#00CC66") Else SetStatus($"Restore returned code {rv}", "#FF4444")
                    Exit For
                Next
            End Using
        Catch ex As Exception : SetStatus("Restore failed: " & ex.Message, "#FF4444") : End Try
    End Sub

    Private Sub DoDelete(sender As Object, e As EventArgs)
        If dgv.SelectedRows.Count = 0 Then MsgBox("Select a checkpoint to delete.", MsgBoxStyle.Exclamation, "Hyper-V This!") : Return
        Dim snapName = dgv.SelectedRows(0).Cells("colName").Value.ToString()
        Dim snapID = dgv.SelectedRows(0).Cells("colID").Value.ToString()
        If MsgBox($"Permanently delete checkpoint '{snapName}'?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Confirm Delete") <> MsgBoxResult.Yes Then Return
        SetStatus("Deleting...", "#FF4444") : Refresh()
        Try
            Dim scope = GetScope()
            Using svcSearcher As New ManagementObjectSearcher(scope, New ObjectQuery("SELECT * FROM Msvm_VirtualSystemSnapshotService"))
                For Each svc As ManagementObject In svcSearcher.Get()
                    Dim inp = svc.GetMethodParameters("DestroySnapshot")
                    ' AffectedSnapshot takes the same WMI path string stored in the hidden ID
                    ' column.
                    inp("AffectedSnapshot") = snapID
                    Dim r = svc.InvokeMethod("DestroySnapshot", inp, Nothing)
                    Dim rv As Integer = CInt(r("ReturnValue"))
                    ' On success the grid is reloaded, and the reload's own count message then
                    ' replaces the deletion message.
                    If rv = 0 OrElse rv = 4096 Then SetStatus($"✔ Deleted '{snapName}'", "#00CC66") : LoadCheckpoints() Else SetStatus($"Delete returned code {rv}", "#FF4444")
                    Exit For
                Next
            End Using
        Catch ex As Exception : SetStatus("Delete failed: " & ex.Message, "#FF4444") : End Try
    End Sub

    ''' <summary>
    ''' The colour is a hex string parsed by ColorTranslator.FromHtml, like the rest of the form's
    ''' palette.
    ''' </summary>
    Private Sub SetStatus(msg As String, colour As String)
        lblStatus.Text = msg : lblStatus.ForeColor = ColorTranslator.FromHtml(colour)
    End Sub

End Class
