' Lists registered clusters in a dark-themed grid and offers add, edit, delete, poll and
' connection-test actions on the selected one. LoadGrid is the single path that fills the grid: it
' queries the database, writes display strings into the cells and attaches a ClusterRow to each
' row's Tag. The painting handler and every action button read that Tag rather than the cell text.
' Any action that changes data or overwrites the count label calls LoadGrid again, so the grid and
' label reflect the database afterwards.
Imports System.Drawing.Drawing2D
Imports System.Management

Public Class frmClusters
    Implements IRefreshable

    Public Sub New()
        InitializeComponent()
    End Sub

    ' Inner class holds the data - columns only take strings for display
    Private Class ClusterRow
        Public Property ClusterID As Integer
        Public Property ClusterName As String
        Public Property ClusterFQDN As String
        Public Property PollStatus As String
        Public Property IsActive As Boolean
    End Class

    Private Sub frmClusters_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Theme is applied before the first load so the grid never shows default colours.
        ApplyTheme()
        RefreshData()
    End Sub

    Private Sub ApplyTheme()
        ' The row colours set here must match the ones CellPainting uses to clear a cell's
        ' background, or custom-painted cells would differ from their row.
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlTop.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlActions.BackColor = ColorTranslator.FromHtml("#1A1D23")
        lblTitle.ForeColor = Color.White
        lblCount.ForeColor = ColorTranslator.FromHtml("#555B66")

        dgvClusters.BackgroundColor = ColorTranslator.FromHtml("#1A1D23")
        dgvClusters.GridColor = ColorTranslator.FromHtml("#2A2E38")
        dgvClusters.DefaultCellStyle.BackColor = ColorTranslator.FromHtml("#1A1D23")
        dgvClusters.DefaultCellStyle.ForeColor = Color.White
        dgvClusters.DefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml("#001F2D")
        dgvClusters.DefaultCellStyle.SelectionForeColor = Color.White
        dgvClusters.DefaultCellStyle.Padding = New Padding(8, 4, 8, 4)
        dgvClusters.AlternatingRowsDefaultCellStyle.BackColor = ColorTranslator.FromHtml("#1E2229")
        dgvClusters.AlternatingRowsDefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml("#001F2D")
        dgvClusters.AlternatingRowsDefaultCellStyle.ForeColor = Color.White
        dgvClusters.ColumnHeadersDefaultCellStyle.BackColor = ColorTranslator.FromHtml("#13151A")
        dgvClusters.ColumnHeadersDefaultCellStyle.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        dgvClusters.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
        dgvClusters.ColumnHeadersDefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml("#13151A")
        dgvClusters.ColumnHeadersDefaultCellStyle.Padding = New Padding(8, 0, 0, 0)

        StyleBtn(btnAdd, "#00CC66")
        StyleBtn(btnEdit, "#00D4FF")
        StyleBtn(btnDelete, "#FF4444")
        StyleBtn(btnPollNow, "#FFB300")
        StyleBtn(btnTestConn, "#9B59B6")
    End Sub

    ''' <summary>
    ''' Uses the same hex colour for the border and the text, over a shared dark background.
    ''' </summary>
    Private Sub StyleBtn(btn As Button, hex As String)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = ColorTranslator.FromHtml(hex)
        btn.FlatAppearance.BorderSize = 1
        btn.BackColor = ColorTranslator.FromHtml("#22262F")
        btn.ForeColor = ColorTranslator.FromHtml(hex)
        btn.Cursor = Cursors.Hand
    End Sub

    Public Sub RefreshData() Implements IRefreshable.RefreshData
        ' Can be called from outside the form, so it returns early once the form is disposed.
        If Me.IsDisposed Then Exit Sub
        ' Invoke runs the call synchronously on the UI thread, because grid and label controls may
        ' only be touched there.
        If Me.InvokeRequired Then
            Me.Invoke(Sub() RefreshData())
            Exit Sub
        End If
        LoadGrid()
    End Sub

    Private Sub LoadGrid()
        Try
            ' NodeCount and VMCount come from correlated subqueries, so a cluster with no nodes or
            ' VMs gets 0 rather than dropping out. ISNULL supplies 'Never polled' and active (1)
            ' when those columns are null.
            Dim dt = DatabaseManager.ExecuteQuery(
                "SELECT c.ClusterID, c.ClusterName, c.ClusterFQDN, " &
                "ISNULL(c.Description,'') AS Description, c.LastConnected, " &
                "ISNULL(c.LastPollStatus,'Never polled') AS LastPollStatus, " &
                "ISNULL(c.IsActive,1) AS IsActive, " &
                "(SELECT COUNT(*) FROM Nodes n WHERE n.ClusterID = c.ClusterID) AS NodeCount, " &
                "(SELECT COUNT(*) FROM VirtualMachines v WHERE v.ClusterID = c.ClusterID) AS VMCount " &
                "FROM Clusters c ORDER BY c.ClusterName", Nothing)

            ' Clearing happens only after the query succeeds, so a failed query leaves the
            ' previous rows visible and reports the error in the label.
            dgvClusters.Rows.Clear()

            For Each row As DataRow In dt.Rows
                Dim status As String = row("LastPollStatus").ToString()
                ' A null LastConnected becomes "Never"; otherwise it is shown as month/day/year
                ' with 24-hour time.
                Dim lastPoll As String = If(IsDBNull(row("LastConnected")), "Never",
                    CDate(row("LastConnected")).ToString("MM/dd/yyyy HH:mm"))
                Dim active As Boolean = CBool(row("IsActive"))

                ' The empty first value leaves the dot column's text blank, because CellPainting
                ' draws a dot there instead.
                Dim i = dgvClusters.Rows.Add(
                    "",
                    row("ClusterName").ToString(),
                    row("ClusterFQDN").ToString(),
                    row("Description").ToString(),
                    row("NodeCount").ToString(),
                    row("VMCount").ToString(),
                    status,
                    lastPoll,
                    If(active, "Active", "Disabled"),
                    row("ClusterID").ToString()
                )

                ' Store the full data object in the row's Tag
                dgvClusters.Rows(i).Tag = New ClusterRow With {
                    .ClusterID = CInt(row("ClusterID")),
                    .ClusterName = row("ClusterName").ToString(),
                    .ClusterFQDN = row("ClusterFQDN").ToString(),
                    .PollStatus = status,
                    .IsActive = active
                }
            Next

            lblCount.Text = $"{dt.Rows.Count} cluster(s) registered"
        Catch ex As Exception
            lblCount.Text = "Error loading clusters: " & ex.Message
        End Try
    End Sub

    ' Paint dot and status text in the cell
    Private Sub dgvClusters_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) _
        Handles dgvClusters.CellPainting
        ' A negative RowIndex is the header row, and rows without a Tag have no data to colour, so
        ' both keep the grid's default painting.
        If e.RowIndex < 0 OrElse dgvClusters.Rows(e.RowIndex).Tag Is Nothing Then Exit Sub
        Dim data = DirectCast(dgvClusters.Rows(e.RowIndex).Tag, ClusterRow)

        Dim g = e.Graphics
        ' Anti-aliasing keeps the dot's edge smooth.
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Clear cell background
        Dim bg = If(e.State.HasFlag(DataGridViewElementStates.Selected),
            ColorTranslator.FromHtml("#001F2D"),
            If(e.RowIndex Mod 2 = 0,
                ColorTranslator.FromHtml("#1A1D23"),
                ColorTranslator.FromHtml("#1E2229")))
        Using br As New SolidBrush(bg) : g.FillRectangle(br, e.CellBounds) : End Using

        ' Draw bottom border
        Using pen As New Pen(ColorTranslator.FromHtml("#2A2E38"), 1)
            g.DrawLine(pen, e.CellBounds.Left, e.CellBounds.Bottom - 1,
                       e.CellBounds.Right, e.CellBounds.Bottom - 1)
        End Using

        ' Centres text vertically in the cell; horizontal position comes from the rectangle passed
        ' to DrawString.
        Dim fmt = New StringFormat With {.LineAlignment = StringAlignment.Center}

        ' Only the dot and status columns set Handled. Other columns still get the background and
        ' border drawn above, but the grid then paints them normally.
        Select Case dgvClusters.Columns(e.ColumnIndex).Name
            Case "colDot"
                ' Draw coloured dot
                Dim dotColor = StatusColor(data.PollStatus, data.IsActive)
                Using dot As New SolidBrush(dotColor)
                    ' The 10-pixel dot sits 5 pixels in from the left and is centred vertically.
                    ' For example, a cell at Top 100 with Height 30 gives y = 100 + 15 - 5 = 110,
                    ' so it spans 110 to 120 around the centre line at 115.
                    g.FillEllipse(dot, e.CellBounds.Left + 5,
                                  e.CellBounds.Top + e.CellBounds.Height \ 2 - 5, 10, 10)
                End Using
                e.Handled = True

            Case "colStatus"
                ' Draw status text in its status colour
                Dim txtColor = StatusColor(data.PollStatus, data.IsActive)
                Using txtBrush As New SolidBrush(txtColor), txtFont As New Font("Segoe UI", 8.5F, FontStyle.Bold)
                    ' Draws the status from the Tag rather than the cell value, indented 8 pixels
                    ' to match the cell padding.
                    g.DrawString(data.PollStatus, txtFont,
                                 txtBrush,
                                 New RectangleF(e.CellBounds.X + 8, e.CellBounds.Y,
                                                e.CellBounds.Width - 8, e.CellBounds.Height),
                                 fmt)
                End Using
                e.Handled = True

        End Select
        fmt.Dispose()
    End Sub

    Private Function StatusColor(status As String, active As Boolean) As Color
        ' A disabled cluster is always grey, whatever its last poll status was.
        If Not active Then Return ColorTranslator.FromHtml("#555B66")
        ' The comparison ignores case, so "OK" matches. The 'Never polled' default from LoadGrid
        ' gets its own colour, and any other text, such as an error message, falls to the last
        ' colour.
        Select Case status.ToLower()
            Case "ok" : Return ColorTranslator.FromHtml("#00CC66")
            Case "never polled" : Return ColorTranslator.FromHtml("#FFB300")
            Case Else : Return ColorTranslator.FromHtml("#FF4444")
        End Select
    End Function

    Private Sub dgvClusters_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) _
        Handles dgvClusters.CellDoubleClick
        If e.RowIndex < 0 Then Exit Sub
        EditCluster()
    End Sub

    Private Function SelectedCluster() As ClusterRow
        ' Returns Nothing when no row is selected or the Tag is not a ClusterRow; each action
        ' checks for Nothing and shows a prompt.
        If dgvClusters.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(dgvClusters.SelectedRows(0).Tag, ClusterRow)
    End Function

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' The licence check gets the current number of clusters from a separate query, not from
        ' the rows in the grid.
        If Not LicenceManager.CanAddCluster(DatabaseManager.GetAllClusters().Rows.Count) Then
            Dim licence = LicenceManager.LoadLicence()
            MsgBox("Your " & licence.LicenceType & " licence allows a maximum of " &
                   licence.MaxClusters.ToString() & " cluster(s)." & vbCrLf & vbCrLf &
                   "Upgrade your licence at licence-store.example to add more clusters.",
                   MsgBoxStyle.Exclamation, "Licence Limit Reached")
            Exit Sub
        End If
        Using f As New frmAddCluster()
            If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                ' The first reload shows the new cluster before discovery starts; the second one
                ' picks up what polling wrote.
                LoadGrid()
                lblCount.Text = "Running initial discovery..."
                ' Forces a repaint so the status text appears before polling blocks the UI thread.
                Me.Refresh()
                Try
                    Dim engine As New PollingEngine()
                    engine.PollAllClusters()
                Catch : End Try
                LoadGrid()
            End If
        End Using
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EditCluster()
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim data = SelectedCluster()
        If data Is Nothing Then MsgBox("Please select a cluster first.", MsgBoxStyle.Exclamation, "Hyper-V This!") : Exit Sub
        If MsgBox($"Delete '{data.ClusterName}'?" & vbCrLf &
                  "This removes all associated nodes, VMs, alerts and movement history.",
                  MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Delete Cluster") = MsgBoxResult.Yes Then
            Try
                DatabaseManager.DeleteCluster(data.ClusterID)
                LoadGrid()
            Catch ex As Exception
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Hyper-V This!")
            End Try
        End If
    End Sub

    Private Sub btnPollNow_Click(sender As Object, e As EventArgs) Handles btnPollNow.Click
        Dim data = SelectedCluster()
        If data Is Nothing Then MsgBox("Please select a cluster first.", MsgBoxStyle.Exclamation, "Hyper-V This!") : Exit Sub
        ' This text stays in the label until LoadGrid replaces it after a successful poll.
        lblCount.Text = $"Polling '{data.ClusterName}'..."
        Me.Refresh()
        Try
            Dim engine As New PollingEngine()
            engine.PollAllClusters()
            LoadGrid()
            MsgBox($"Poll complete for '{data.ClusterName}'.", MsgBoxStyle.Information, "Hyper-V This!")
        Catch ex As Exception
            MsgBox("Poll error: " & ex.Message, MsgBoxStyle.Critical, "Hyper-V This!")
        End Try
    End Sub

    Private Sub btnTestConn_Click(sender As Object, e As EventArgs) Handles btnTestConn.Click
        Dim data = SelectedCluster()
        If data Is Nothing Then MsgBox("Please select a cluster first.", MsgBoxStyle.Exclamation, "Hyper-V This!") : Exit Sub
        lblCount.Text = $"Testing '{data.ClusterName}'..."
        Me.Refresh()
        Try
            Dim opts As New ConnectionOptions()
            ' Opens a WMI connection to the cluster namespace on the stored FQDN, with
            ' packet-privacy authentication and a 30-second timeout. Connect throwing is what
            ' marks the test as failed.
            opts.Impersonation = ImpersonationLevel.Impersonate
            opts.Authentication = AuthenticationLevel.PacketPrivacy
            opts.EnablePrivileges = True
            opts.Timeout = TimeSpan.FromSeconds(30)
            Dim s As New ManagementScope("\\" & data.ClusterFQDN & "\root\MSCluster", opts)
            s.Connect()
            MsgBox($"✔ Connected to '{data.ClusterName}' successfully!", MsgBoxStyle.Information, "Hyper-V This!")
        Catch ex As Exception
            MsgBox($"✘ Cannot connect to '{data.ClusterName}':" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Hyper-V This!")
        Finally
            ' Runs on success and on failure, so the count label replaces the "Testing..." text in
            ' both cases.
            LoadGrid()
        End Try
    End Sub

    Private Sub EditCluster()
        Dim data = SelectedCluster()
        If data Is Nothing Then MsgBox("Please select a cluster first.", MsgBoxStyle.Exclamation, "Hyper-V This!") : Exit Sub
        Using f As New frmAddCluster()
            ' Setting EditClusterID before ShowDialog opens the shared add dialog in edit mode for
            ' that cluster; the grid reloads only when the dialog returns OK.
            f.EditClusterID = data.ClusterID
            If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then LoadGrid()
        End Using
    End Sub

End Class
