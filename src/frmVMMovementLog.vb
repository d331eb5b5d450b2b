' Shows a filterable, newest-first list of virtual machine movement records from the VMMovementLog
' table in a grid, and can export it to CSV. On load the form applies its colours, sets a default
' date range, fills the cluster list and calls RefreshData, which runs LoadGrid. Each filter
' control's change handler reruns LoadGrid, so setting those controls in code, as Load and
' btnClear do, can reload the grid several times. LoadGrid stores each row's movement type in the
' row Tag, and the CellPainting handler reads that Tag to colour the icon and type columns.
Imports System.IO
Imports System.Text

Public Class frmVMMovementLog
    Implements IRefreshable

    ' ── Optional init params for per-VM filtering ─────────────────────────
    Private _filterVMGuid As String = ""
    Private _filterVMName As String = ""

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Sets the single-VM filter before the controls exist. Load and LoadGrid read these fields
    ''' later, and a non-empty GUID makes LoadGrid ignore the cluster selection.
    ''' </summary>
    Public Sub New(vmGuid As String, vmName As String)
        _filterVMGuid = vmGuid
        _filterVMName = vmName
        InitializeComponent()
    End Sub

    Private Sub frmVMMovementLog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyTheme()
        ' The cluster picker is hidden in single-VM mode because LoadGrid filters by VMGUID
        ' instead of ClusterID whenever a GUID was supplied.
        If Not String.IsNullOrEmpty(_filterVMName) Then
            lblTitle.Text = $"Movement Log — {_filterVMName}"
            lblClusterLabel.Visible = False
            cboCluster.Visible = False
        End If
        ' The end date is tomorrow, and LoadGrid compares dates inclusively. If today is day D,
        ' the default range covers D-30 through D+1 and includes everything logged today.
        dtpFrom.Value = Date.Today.AddDays(-30)
        dtpTo.Value = Date.Today.AddDays(1)
        LoadClusterCombo()
        RefreshData()
    End Sub

    Private Sub ApplyTheme()
        Me.BackColor = Color.FromArgb(26, 29, 35)
        pnlTop.BackColor = Color.FromArgb(19, 21, 26)
        pnlFilter.BackColor = Color.FromArgb(26, 29, 35)
        lblTitle.ForeColor = Color.White
        lblClusterLabel.ForeColor = Color.FromArgb(139, 149, 165)
        lblFromLabel.ForeColor = Color.FromArgb(139, 149, 165)
        lblToLabel.ForeColor = Color.FromArgb(139, 149, 165)
        lblCount.ForeColor = Color.FromArgb(85, 91, 102)
        lblRefreshed.ForeColor = Color.FromArgb(85, 91, 102)
        cboCluster.BackColor = Color.FromArgb(34, 38, 47)
        cboCluster.ForeColor = Color.White
        txtSearch.BackColor = Color.FromArgb(34, 38, 47)
        txtSearch.ForeColor = Color.White
        dgvMovements.BackgroundColor = Color.FromArgb(26, 29, 35)
        dgvMovements.GridColor = Color.FromArgb(42, 46, 56)
        dgvMovements.DefaultCellStyle.BackColor = Color.FromArgb(26, 29, 35)
        dgvMovements.DefaultCellStyle.ForeColor = Color.White
        dgvMovements.DefaultCellStyle.SelectionBackColor = Color.FromArgb(0, 31, 45)
        dgvMovements.DefaultCellStyle.SelectionForeColor = Color.White
        dgvMovements.DefaultCellStyle.Padding = New Padding(8, 4, 8, 4)
        dgvMovements.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(30, 34, 41)
        dgvMovements.AlternatingRowsDefaultCellStyle.SelectionBackColor = Color.FromArgb(0, 31, 45)
        dgvMovements.AlternatingRowsDefaultCellStyle.ForeColor = Color.White
        dgvMovements.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(19, 21, 26)
        dgvMovements.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(139, 149, 165)
        dgvMovements.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 8.5!, FontStyle.Bold)
        dgvMovements.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(19, 21, 26)
        dgvMovements.ColumnHeadersDefaultCellStyle.Padding = New Padding(8, 0, 0, 0)
        StyleBtn(btnExport, "#00D4FF")
        StyleBtn(btnClear, "#8B95A5")
    End Sub

    Private Sub StyleBtn(btn As Button, hex As String)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = ColorTranslator.FromHtml(hex)
        btn.BackColor = ColorTranslator.FromHtml("#22262F")
        btn.ForeColor = ColorTranslator.FromHtml(hex)
        btn.Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Refreshes the grid for IRefreshable callers. Calls from another thread are sent to the UI
    ''' thread through Invoke and re-enter this method there. A disposed form is skipped.
    ''' </summary>
    Public Sub RefreshData() Implements IRefreshable.RefreshData
        If Me.IsDisposed Then Exit Sub
        If Me.InvokeRequired Then
            Me.Invoke(Sub()
                          RefreshData()
                      End Sub)
            Exit Sub
        End If
        LoadGrid()

    End Sub


    ''' <summary>
    ''' Item ID 0 is the "all clusters" entry. LoadGrid adds a ClusterID filter only for IDs above
    ''' 0. Setting SelectedIndex fires SelectedIndexChanged and so reloads the grid.
    ''' </summary>
    Private Sub LoadClusterCombo()
        cboCluster.Items.Clear()
        cboCluster.Items.Add(New ComboItem(0, "— All Clusters —"))
        For Each row As DataRow In DatabaseManager.GetAllClusters().Rows
            cboCluster.Items.Add(New ComboItem(CInt(row("ClusterID")), row("ClusterName").ToString()))
        Next
        If cboCluster.Items.Count > 0 Then cboCluster.SelectedIndex = 0
    End Sub

    Private Sub cboCluster_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCluster.SelectedIndexChanged
        LoadGrid()
    End Sub
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        LoadGrid()
    End Sub
    Private Sub dtpFrom_ValueChanged(sender As Object, e As EventArgs) Handles dtpFrom.ValueChanged
        LoadGrid()
    End Sub
    Private Sub dtpTo_ValueChanged(sender As Object, e As EventArgs) Handles dtpTo.ValueChanged
        LoadGrid()
    End Sub

    ''' <summary>
    ''' Builds a SQL string from the current filters, replaces the grid rows with the result and
    ''' updates the count and time labels. If the query throws, the error text goes into lblCount.
    ''' Rows.Clear has not run at that point, so the earlier rows stay visible.
    ''' </summary>
    Private Sub LoadGrid()
        Try
            ' WHERE clauses
            Dim scopeWhere = ""
            If Not String.IsNullOrEmpty(_filterVMGuid) Then
                ' Single quotes are doubled so that the VM GUID stays inside the SQL string
                ' literal.
                scopeWhere = $"AND VMGUID = '{_filterVMGuid.Replace("'", "''")}'"
            Else
                Dim sel = TryCast(cboCluster.SelectedItem, ComboItem)
                If sel IsNot Nothing AndAlso sel.ID > 0 Then
                    scopeWhere = $"AND ClusterID = {sel.ID}"
                End If
            End If

            Dim srch = txtSearch.Text.Trim()
            ' Matches the trimmed search text anywhere in VMName. Empty text adds no clause.
            Dim srchWhere = If(srch.Length > 0, $"AND VMName LIKE '%{srch.Replace("'", "''")}%'", "")

            ' "WHERE 1=1" lets each optional clause start with AND. The date filters cast
            ' DetectedAt to a date, so both bounds are whole days, inclusive. TOP 2000 caps the
            ' result, newest first, so the count label never shows more than 2000.
            Dim sql = "SELECT TOP 2000 MovementID, VMName, SourceNodeName, DestNodeName, MovementType, DetectedAt, Notes " &
                   "FROM VMMovementLog WHERE 1=1 " & scopeWhere & srchWhere &
                   $" AND CAST(DetectedAt AS DATE) >= '{dtpFrom.Value:yyyy-MM-dd}'" &
                   $" AND CAST(DetectedAt AS DATE) <= '{dtpTo.Value:yyyy-MM-dd}'" &
                   " ORDER BY DetectedAt DESC"

            Dim dt = DatabaseManager.ExecuteQuery(sql, Nothing)
            dgvMovements.Rows.Clear()

            For Each row As DataRow In dt.Rows
                ' A null MovementType is shown and coloured as "Detected".
                Dim mt = If(IsDBNull(row("MovementType")), "Detected", row("MovementType").ToString())
                Dim dtStr = If(IsDBNull(row("DetectedAt")), "—", CDate(row("DetectedAt")).ToString("yyyy-MM-dd HH:mm:ss"))
                ' The values are added by position, in this order: icon, VM name, source node,
                ' arrow, destination node, movement type, time, notes. The export and the painter
                ' refer to the columns by name.
                Dim idx = dgvMovements.Rows.Add(
                MoveIcon(mt),
                row("VMName").ToString(),
                If(IsDBNull(row("SourceNodeName")), "—", row("SourceNodeName").ToString()),
                "→",
                If(IsDBNull(row("DestNodeName")), "—", row("DestNodeName").ToString()),
                mt,
                dtStr,
                If(IsDBNull(row("Notes")), "", row("Notes").ToString())
            )
                ' The Tag keeps the raw movement type so that CellPainting can choose colours
                ' without reading cell values.
                dgvMovements.Rows(idx).Tag = mt
            Next

            lblCount.Text = $"{dt.Rows.Count} record(s)"
            lblRefreshed.Text = "Refreshed: " & Date.Now.ToString("HH:mm:ss")
        Catch ex As Exception
            lblCount.Text = "Error: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The type is compared case-insensitively, so "LiveMigration" and "livemigration" both give ⚡.
    ''' Null or unknown types fall to Case Else.
    ''' </summary>
    Private Function MoveIcon(mt As String) As String
        Select Case mt?.ToLower()
            Case "livemigration" : Return "⚡"
            Case "quickmigration" : Return "⇄"
            Case "detected" : Return "🔍"
            Case Else : Return "→"
        End Select
    End Function

    ''' <summary>
    ''' Uses the same case-insensitive matching as MoveIcon, so each type's icon and text share one
    ''' colour.
    ''' </summary>
    Private Function MoveColor(mt As String) As Color
        Select Case mt?.ToLower()
            Case "livemigration" : Return ColorTranslator.FromHtml("#9B59B6")
            Case "quickmigration" : Return ColorTranslator.FromHtml("#00D4FF")
            Case "detected" : Return ColorTranslator.FromHtml("#FFB300")
            Case Else : Return ColorTranslator.FromHtml("#8B95A5")
        End Select
    End Function
    ''' <summary>
    ''' Paints every data cell's background and bottom grid line. Only the icon, arrow and type
    ''' columns set Handled, so in all other columns the grid's own painting draws over this work.
    ''' </summary>
    Private Sub dgvMovements_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvMovements.CellPainting
        If e.RowIndex < 0 Then Return

        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' These colours are the same as the selection and alternating row colours set in
        ' ApplyTheme, so custom-painted cells match the default-painted ones.
        Dim bgColor As Color = If(e.State.HasFlag(DataGridViewElementStates.Selected),
                              ColorTranslator.FromHtml("#001F2D"),
                              If(e.RowIndex Mod 2 = 0,
                                 ColorTranslator.FromHtml("#1A1D23"),
                                 ColorTranslator.FromHtml("#1E2229")))
        Using b As New SolidBrush(bgColor)
            g.FillRectangle(b, e.CellBounds)
        End Using

        Using p As New Pen(ColorTranslator.FromHtml("#2A2E38"), 1)
            g.DrawLine(p, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right, e.CellBounds.Bottom - 1)
        End Using

        Dim mt = If(dgvMovements.Rows(e.RowIndex).Tag IsNot Nothing,
                dgvMovements.Rows(e.RowIndex).Tag.ToString(), "")

        Dim ctr As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
        Dim lft As New StringFormat With {.LineAlignment = StringAlignment.Center}

        ' The arrow column always draws a fixed "→" and ignores the cell value. The type column
        ' draws the Tag value 8 pixels in from the left, matching the cell padding set in
        ' ApplyTheme.
        Select Case dgvMovements.Columns(e.ColumnIndex).Name
            Case "colIcon"
                Using b As New SolidBrush(MoveColor(mt)), f As New Font("Segoe UI", 10)
                    g.DrawString(If(e.Value IsNot Nothing, e.Value.ToString(), ""), f, b, New RectangleF(e.CellBounds.X, e.CellBounds.Y, e.CellBounds.Width, e.CellBounds.Height), ctr)
                End Using
                e.Handled = True

            Case "colArrow"
                Using b As New SolidBrush(ColorTranslator.FromHtml("#555B66")), f As New Font("Segoe UI", 10, FontStyle.Bold)
                    g.DrawString("→", f, b, New RectangleF(e.CellBounds.X, e.CellBounds.Y, e.CellBounds.Width, e.CellBounds.Height), ctr)
                End Using
                e.Handled = True

            Case "colMoveType"
                Using b As New SolidBrush(MoveColor(mt)), f As New Font("Segoe UI", 8.5!, FontStyle.Bold)
                    g.DrawString(mt, f, b,
                             New RectangleF(e.CellBounds.X + 8, e.CellBounds.Y, e.CellBounds.Width - 8, e.CellBounds.Height), lft)
                End Using
                e.Handled = True
        End Select
        ctr.Dispose()
        lft.Dispose()
    End Sub

    ''' <summary>
    ''' Exports the rows currently in the grid, so the file reflects the active filters and the
    ''' 2000-row cap. It writes one quoted field per column, in the same order as the header line.
    ''' The icon and arrow columns are left out. A write failure is reported in a message box and no
    ''' file content is written.
    ''' </summary>
    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        Using sfd As New SaveFileDialog()
            sfd.Filter = "CSV Files (*.csv)|*.csv"
            sfd.FileName = $"VMMovements_{Date.Now:yyyyMMdd_HHmm}.csv"
            If sfd.ShowDialog() = DialogResult.OK Then
                Try
                    Dim sb = New StringBuilder()
                    sb.AppendLine("VM Name,Source Node,Destination Node,Move Type,Detected At,Notes")
                    For Each row As DataGridViewRow In dgvMovements.Rows
                        sb.AppendLine(String.Join(",",
                        Q(row.Cells("colVM").Value), Q(row.Cells("colSrc").Value),
                        Q(row.Cells("colDst").Value), Q(row.Cells("colMoveType").Value),
                        Q(row.Cells("colTime").Value), Q(row.Cells("colNotes").Value)))
                    Next
                    File.WriteAllText(sfd.FileName, sb.ToString())
                    MsgBox($"Exported {dgvMovements.Rows.Count} records.", MsgBoxStyle.Information, "Done")

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "Hyper-V This!")
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Wraps a value in double quotes and doubles any embedded quotes, so commas and quotes survive
    ''' CSV parsing. For example, He said "hi" becomes "He said ""hi""". Nothing becomes "".
    ''' </summary>
    Private Function Q(obj As Object) As String
        Dim s = If(obj Is Nothing, "", obj.ToString())
        Return """" & s.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Restores the same defaults that Load sets. LoadGrid is then called directly because a
    ''' control whose value did not change raises no change event.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        dtpFrom.Value = Date.Today.AddDays(-30)
        dtpTo.Value = Date.Today.AddDays(1)
        txtSearch.Text = ""
        If cboCluster.Items.Count > 0 Then cboCluster.SelectedIndex = 0
        LoadGrid()
    End Sub

    ''' <summary>
    ''' Pairs a cluster ID with its display name. ToString returns the name, which is what the combo
    ''' box shows.
    ''' </summary>
    Private Class ComboItem
        Public Property ID As Integer
        Public Property Name As String
        Public Sub New(itemId As Integer, itemName As String)
            Me.ID = itemId : Me.Name = itemName
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Class
