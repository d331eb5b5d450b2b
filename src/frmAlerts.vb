' Shows alert-log rows from DatabaseManager, filtered by cluster, severity and resolved state, and
' lets the user acknowledge selected alerts or all of them. Three private fields hold the filter
' state. Each filter control's change handler updates its field and calls RefreshData, which
' reloads the table, then rebuilds the grid and the summary line. Each grid row keeps its AlertID
' in Tag, which the acknowledge button reads. The cluster choice is read from
' frmMain.SelectedClusterID on load and written back to it on every change.
Imports System.Drawing
Imports System.Windows.Forms

Public Class frmAlerts
    Implements IRefreshable

    ''' <summary>
    ''' Pairs a cluster ID with its display name. The ComboBox shows ToString, so the user sees the
    ''' name while the handler reads the ID. ID 0 marks the "All Clusters" entry.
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

    ''' <summary>
    ''' A value of 0 means no cluster filter. It is passed unchanged to GetAlertLog and
    ''' AcknowledgeAllAlerts.
    ''' </summary>
    Private _selectedClusterID As Integer = 0
    ''' <summary>
    ''' Set to empty when "All Severities" is chosen or nothing is selected; otherwise it holds the
    ''' item text.
    ''' </summary>
    Private _severityFilter As String = ""
    Private _unresolvedOnly As Boolean = True

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' LoadClusters must run before RefreshData so the filter fields already hold the chosen
    ''' cluster. Setting the combo selections inside LoadClusters also fires the change handlers, so
    ''' the data is loaded more than once during Load.
    ''' </summary>
    Private Sub frmAlerts_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyTheme()
        LoadClusters()
        RefreshData()
    End Sub

    Private Sub ApplyTheme()
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlTop.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlContent.BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlButtons.BackColor = ColorTranslator.FromHtml("#13151A")

        lblTitle.ForeColor = Color.White
        lblClusterLabel.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblSeverityLabel.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblSummary.ForeColor = ColorTranslator.FromHtml("#8B95A5")

        ' Both filter combos get the same dark flat styling.
        For Each cbo As ComboBox In {cboCluster, cboSeverity}
            cbo.BackColor = ColorTranslator.FromHtml("#22262F")
            cbo.ForeColor = Color.White
            cbo.FlatStyle = FlatStyle.Flat
        Next

        chkUnresolved.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        chkUnresolved.BackColor = ColorTranslator.FromHtml("#13151A")

        ' Each button shares the same background and border and differs only in its accent text
        ' colour.
        StyleButton(btnRefresh, "#22262F", "#00D4FF", "#2A2E38")
        StyleButton(btnAckSelected, "#22262F", "#FFB300", "#2A2E38")
        StyleButton(btnAckAll, "#22262F", "#FF4444", "#2A2E38")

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
        ' Without this, WinForms ignores the header back colour and fore colour set above.
        dgv.EnableHeadersVisualStyles = False
        dgv.RowHeadersVisible = False
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = True
        ' Whole-row multi-selection fills dgv.SelectedRows, which btnAckSelected_Click iterates.
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = True
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        ' The severity badge uses the cell height minus 16, so a 36-pixel row gives a 20-pixel
        ' badge.
        dgv.RowTemplate.Height = 36
    End Sub

    Private Sub StyleButton(btn As Button, bg As String, fg As String, border As String)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = ColorTranslator.FromHtml(border)
        btn.BackColor = ColorTranslator.FromHtml(bg)
        btn.ForeColor = ColorTranslator.FromHtml(fg)
        btn.Cursor = Cursors.Hand
        btn.Font = New Font("Segoe UI", 9)
    End Sub

    ''' <summary>
    ''' Rebuilds both combos from scratch. The cluster list comes from GetAllClusters, with ID 0
    ''' prepended as "All Clusters".
    ''' </summary>
    Private Sub LoadClusters()
        cboCluster.Items.Clear()
        cboCluster.Items.Add(New ComboItem(0, "All Clusters"))
        Dim dt = DatabaseManager.GetAllClusters()
        For Each row As DataRow In dt.Rows
            cboCluster.Items.Add(New ComboItem(CInt(row("ClusterID")), row("ClusterName").ToString()))
        Next
        Dim selected = False
        ' Tries to restore the cluster chosen elsewhere in the app. If that ID is not in the list,
        ' or none is set, index 0 is used instead.
        If frmMain.SelectedClusterID > 0 Then
            For Each o In cboCluster.Items
                Dim item = TryCast(o, ComboItem)
                If item IsNot Nothing AndAlso item.ID = frmMain.SelectedClusterID Then
                    cboCluster.SelectedItem = o : selected = True : Exit For
                End If
            Next
        End If
        If Not selected Then cboCluster.SelectedIndex = 0

        cboSeverity.Items.Clear()
        cboSeverity.Items.Add("All Severities")
        cboSeverity.Items.Add("Critical")
        cboSeverity.Items.Add("Warning")
        cboSeverity.Items.Add("Info")
        cboSeverity.SelectedIndex = 0
    End Sub

    Private Sub cboCluster_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCluster.SelectedIndexChanged
        Dim item = TryCast(cboCluster.SelectedItem, ComboItem)
        _selectedClusterID = If(item IsNot Nothing, item.ID, 0)
        ' Shares the choice back, so the next LoadClusters (or any other reader of frmMain) starts
        ' on the same cluster.
        frmMain.SelectedClusterID = _selectedClusterID
        RefreshData()
    End Sub

    Private Sub cboSeverity_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSeverity.SelectedIndexChanged
        ' Index 0 ("All Severities") and -1 (no selection) both clear the filter. Otherwise the
        ' literal text, such as "Warning", is passed on.
        _severityFilter = If(cboSeverity.SelectedIndex <= 0, "", cboSeverity.SelectedItem.ToString())
        RefreshData()
    End Sub

    Private Sub chkUnresolved_CheckedChanged(sender As Object, e As EventArgs) Handles chkUnresolved.CheckedChanged
        _unresolvedOnly = chkUnresolved.Checked
        RefreshData()
    End Sub

    ''' <summary>
    ''' If GetAlertLog throws, the grid keeps its previous rows and only the summary label shows the
    ''' error text.
    ''' </summary>
    Public Sub RefreshData() Implements IRefreshable.RefreshData
        Try
            Dim dt = DatabaseManager.GetAlertLog(_unresolvedOnly, _selectedClusterID, _severityFilter)
            BuildGrid(dt)
            UpdateSummary(dt)
        Catch ex As Exception
            lblSummary.Text = "Error: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Counts rows by exact severity with DataTable filter expressions. Rows with any other or a
    ''' null severity count only in the total. For example, five rows (one Critical, three Warning,
    ''' one null) give "5 Alert(s)" with 1, 3 and 0, in red.
    ''' </summary>
    Private Sub UpdateSummary(dt As DataTable)
        Dim total = dt.Rows.Count
        Dim crit = dt.Select("Severity = 'Critical'").Length
        Dim warn = dt.Select("Severity = 'Warning'").Length
        Dim info = dt.Select("Severity = 'Info'").Length
        lblSummary.Text = $"{total} Alert(s)   🔴 {crit} Critical   🟡 {warn} Warning   🔵 {info} Info"
        ' Colour precedence: red if any Critical, else amber if any Warning, else grey.
        lblSummary.ForeColor = If(crit > 0, ColorTranslator.FromHtml("#FF4444"),
                                If(warn > 0, ColorTranslator.FromHtml("#FFB300"),
                                ColorTranslator.FromHtml("#8B95A5")))
    End Sub

    ''' <summary>
    ''' Clears and recreates all six columns on every refresh, so column widths and order reset each
    ''' time.
    ''' </summary>
    Private Sub BuildGrid(dt As DataTable)
        dgv.Columns.Clear()
        dgv.Rows.Clear()
        Dim cSev As New DataGridViewTextBoxColumn() With {.Name = "colSev",
            .HeaderText = "Severity", .Width = 90, .SortMode = DataGridViewColumnSortMode.NotSortable}
        Dim cAlertType As New DataGridViewTextBoxColumn() With {.Name = "colType",
            .HeaderText = "Type", .Width = 130, .SortMode = DataGridViewColumnSortMode.NotSortable}
        Dim cEntity As New DataGridViewTextBoxColumn() With {.Name = "colEntity",
            .HeaderText = "Entity", .Width = 180, .SortMode = DataGridViewColumnSortMode.NotSortable}
        Dim cMsg As New DataGridViewTextBoxColumn() With {.Name = "colMsg",
            .HeaderText = "Message", .Width = 350, .SortMode = DataGridViewColumnSortMode.NotSortable}
        Dim cFired As New DataGridViewTextBoxColumn() With {.Name = "colFired",
            .HeaderText = "Fired", .Width = 140, .SortMode = DataGridViewColumnSortMode.NotSortable}
        Dim cStatus As New DataGridViewTextBoxColumn() With {.Name = "colStatus",
            .HeaderText = "Status", .Width = 100, .SortMode = DataGridViewColumnSortMode.NotSortable}

        dgv.Columns.AddRange({cSev, cAlertType, cEntity, cMsg, cFired, cStatus})
        ' The last column, Status, stretches to fill the remaining width.
        dgv.Columns(dgv.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        For Each r As DataRow In dt.Rows
            ' AlertID is converted without a null check, so every row must carry one. Null values
            ' in the other fields become empty text.
            Dim alertId = CInt(r("AlertID"))
            Dim sev = If(IsDBNull(r("Severity")), "", r("Severity").ToString())
            Dim alertType = If(IsDBNull(r("AlertType")), "", r("AlertType").ToString())
            Dim entity = If(IsDBNull(r("EntityName")), "", r("EntityName").ToString())
            Dim msg = If(IsDBNull(r("Message")), "", r("Message").ToString())
            Dim fired = If(IsDBNull(r("FiredAt")), "", CDate(r("FiredAt")).ToString("yyyy-MM-dd HH:mm:ss"))
            ' Only a non-null true value counts as resolved; a null IsResolved shows as Active.
            Dim resolved = If(Not IsDBNull(r("IsResolved")) AndAlso CBool(r("IsResolved")), "✔ Resolved", "● Active")
            Dim idx = dgv.Rows.Add(sev, alertType, entity, msg, fired, resolved)
            ' The ID has no visible column, so it is kept in the row Tag for acknowledgement.
            dgv.Rows(idx).Tag = alertId
        Next

        ' BuildGrid runs on every refresh. Removing first keeps exactly one subscription, and
        ' removing a handler that was never added does nothing.
        RemoveHandler dgv.CellPainting, AddressOf dgv_CellPainting
        AddHandler dgv.CellPainting, AddressOf dgv_CellPainting
    End Sub

    ''' <summary>
    ''' Replaces the default text in Severity data cells with a tinted badge. Header cells and other
    ''' columns paint normally.
    ''' </summary>
    Private Sub dgv_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        If dgv.Columns(e.ColumnIndex).Name <> "colSev" Then Return

        ' Paints background, borders and selection but not the text, so the badge text is not
        ' drawn over the default text.
        e.Paint(e.ClipBounds, DataGridViewPaintParts.All And
                Not DataGridViewPaintParts.ContentForeground)

        Dim sevText As String = If(e.Value IsNot Nothing, e.Value.ToString(), "")
        Dim c As Color = GetSeverityColor(sevText)
        Const pad As Integer = 6
        ' For a 90×36 cell at (0,0), the badge rectangle is (6, 8, 78, 20).
        Dim rect As New Rectangle(e.CellBounds.X + pad, e.CellBounds.Y + 8,
                                  e.CellBounds.Width - pad * 2, e.CellBounds.Height - 16)
        ' Alpha 40 gives a faint fill and alpha 120 a stronger outline, both in the severity
        ' colour.
        Using bgBrush As New SolidBrush(Color.FromArgb(40, c))
            e.Graphics.FillRectangle(bgBrush, rect)
        End Using
        Using borderPen As New Pen(Color.FromArgb(120, c))
            e.Graphics.DrawRectangle(borderPen, rect)
        End Using
        Using textBrush As New SolidBrush(c),
              sf As New StringFormat() With {
                  .Alignment = StringAlignment.Center,
                  .LineAlignment = StringAlignment.Center},
              f As New Font("Segoe UI", 8, FontStyle.Bold)
            e.Graphics.DrawString(sevText, f,
                                  textBrush, rect, sf)
        End Using
        ' Stops the grid from painting the cell again over the custom drawing.
        e.Handled = True
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        RefreshData()
    End Sub

    ''' <summary>
    ''' Sends one AcknowledgeAlert call per selected row that carries an ID, then refreshes once.
    ''' </summary>
    Private Sub btnAckSelected_Click(sender As Object, e As EventArgs) Handles btnAckSelected.Click
        If dgv.SelectedRows.Count = 0 Then
            MsgBox("Please select one or more alerts to acknowledge.", MsgBoxStyle.Exclamation, "Hyper-V This!")
            Return
        End If
        For Each row As DataGridViewRow In dgv.SelectedRows
            If row.Tag IsNot Nothing Then
                DatabaseManager.AcknowledgeAlert(CInt(row.Tag))
            End If
        Next
        RefreshData()
    End Sub

    Private Sub btnAckAll_Click(sender As Object, e As EventArgs) Handles btnAckAll.Click
        ' The prompt names the cluster only when one is selected; otherwise 0 is passed to
        ' AcknowledgeAllAlerts.
        Dim msg = "Acknowledge ALL active alerts" & If(_selectedClusterID > 0, " for this cluster", "") & "?"
        ' Anything but Yes cancels without touching the database.
        If MsgBox(msg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Hyper-V This!") <> MsgBoxResult.Yes Then Return
        DatabaseManager.AcknowledgeAllAlerts(_selectedClusterID)
        RefreshData()
    End Sub

    Private Sub dgv_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellDoubleClick
        ' A negative row index means the header was double-clicked.
        If e.RowIndex < 0 Then Return
        Dim row = dgv.Rows(e.RowIndex)
        Dim detail = $"Type:    {row.Cells("colType").Value}" & vbCrLf &
                     $"Entity:  {row.Cells("colEntity").Value}" & vbCrLf &
                     $"Fired:   {row.Cells("colFired").Value}" & vbCrLf &
                     $"Status:  {row.Cells("colStatus").Value}" & vbCrLf & vbCrLf &
                     row.Cells("colMsg").Value.ToString()
        MsgBox(detail, MsgBoxStyle.Information, "Alert Detail")
    End Sub

    ''' <summary>
    ''' Matching is exact and case-sensitive, and any other text gets grey. Critical and Warning use
    ''' the same red and amber as the summary label.
    ''' </summary>
    Private Function GetSeverityColor(severity As String) As Color
        Select Case severity
            Case "Critical" : Return ColorTranslator.FromHtml("#FF4444")
            Case "Warning" : Return ColorTranslator.FromHtml("#FFB300")
            Case "Info" : Return ColorTranslator.FromHtml("#00D4FF")
            Case Else : Return ColorTranslator.FromHtml("#8B95A5")
        End Select
    End Function
End Class
