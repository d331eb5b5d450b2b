' A Windows Forms screen where the user picks one of six reports, a cluster and a date range, then
' views the rows DatabaseManager returns in a read-only grid. RunReport is the single path that
' fetches data, reached from the Run button, from a change of report and from RefreshData. It
' stores the table and its title in _currentData and _currentReportTitle, which both export
' handlers and the RCA panels read later. For the sixth report it also builds a counters bar from
' the rows and a detail panel that follows the grid's selected row. Report numbers in code follow
' the order of the lstReports items.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text

Public Class frmReports
    Implements IRefreshable

    ''' <summary>
    ''' The last fetched report. It is Nothing until the first run and is replaced whenever a Case
    ''' in RunReport assigns it. The grid, both exporters, the counters bar and the detail panel all
    ''' read from it.
    ''' </summary>
    Private _currentData As DataTable = Nothing
    ''' <summary>
    ''' Feeds the preview label, the default export file names and the headings written into
    ''' exported files.
    ''' </summary>
    Private _currentReportTitle As String = ""
    Private Property ShowRCADetail As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The order matters: setting SelectedIndex to 0 raises SelectedIndexChanged, which runs the
    ''' first report. The theme, the cluster list and both dates must already be in place by then.
    ''' </summary>
    Private Sub frmReports_Load(sender As Object, e As EventArgs) Handles Me.Load
        ApplyTheme()
        LoadClusters()
        dtpFrom.Value = Date.Today.AddDays(-30)
        ' The To picker shows today at 23:59:59. RunReport truncates both pickers to midnight and
        ' widens To again itself.
        dtpTo.Value = Date.Today.AddDays(1).AddSeconds(-1)
        lstReports.SelectedIndex = 0
    End Sub

    ' ─────────────────────────────────────────────────────────
    '  THEME
    ' ─────────────────────────────────────────────────────────

    Private Sub ApplyTheme()
        ' Every colour and font is set here in code from hex strings, before any report fills the
        ' grid.
        BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlLeft.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlContent.BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlBottom.BackColor = ColorTranslator.FromHtml("#13151A")

        lblTitle.ForeColor = Color.White
        lblReportTypes.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblClusterLabel.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblFromLabel.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblToLabel.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblPreviewTitle.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        lblRowCount.ForeColor = ColorTranslator.FromHtml("#8B95A5")

        lstReports.BackColor = ColorTranslator.FromHtml("#1A1D23")
        lstReports.ForeColor = Color.White
        lstReports.BorderStyle = BorderStyle.None
        lstReports.Font = New Font("Segoe UI", 10)

        cboCluster.BackColor = ColorTranslator.FromHtml("#22262F")
        cboCluster.ForeColor = Color.White
        cboCluster.FlatStyle = FlatStyle.Flat

        dtpFrom.CalendarMonthBackground = ColorTranslator.FromHtml("#22262F")
        dtpTo.CalendarMonthBackground = ColorTranslator.FromHtml("#22262F")

        StyleButton(btnRun, "#001F2D", "#00D4FF", "#00D4FF")
        StyleButton(btnExportCSV, "#22262F", "#00CC66", "#2A2E38")
        StyleButton(btnExportPDF, "#22262F", "#FFB300", "#2A2E38")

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
        ' Without turning this off, the header BackColor and ForeColor set above are ignored in
        ' favour of the system visual style.
        dgv.EnableHeadersVisualStyles = False
        dgv.RowHeadersVisible = False
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = True
        ' Full-row selection keeps SelectedRows filled, which dgv_SelectionChanged relies on to
        ' find the clicked finding.
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.RowTemplate.Height = 32

        pnlRCAStats.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlRCADetail.BackColor = ColorTranslator.FromHtml("#13151A")
    End Sub

    Private Sub StyleButton(btn As Button, bg As String, fg As String, border As String)
        ' FlatAppearance.BorderColor only takes effect with the Flat style, so the style is set
        ' first.
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderColor = ColorTranslator.FromHtml(border)
        btn.BackColor = ColorTranslator.FromHtml(bg)
        btn.ForeColor = ColorTranslator.FromHtml(fg)
        btn.Cursor = Cursors.Hand
        btn.Font = New Font("Segoe UI", 9)
    End Sub

    ' ─────────────────────────────────────────────────────────
    '  DATA LOADING
    ' ─────────────────────────────────────────────────────────

    Private Sub LoadClusters()
        cboCluster.Items.Clear()
        ' Slot 0 is a synthetic entry whose ID 0 stands for "All Clusters". Real clusters follow
        ' in the order GetAllClusters returns them.
        cboCluster.Items.Add(New ComboItem(0, "All Clusters"))
        Dim dt As DataTable = DatabaseManager.GetAllClusters()
        For Each row As DataRow In dt.Rows
            ' CInt throws if ClusterID is null or not numeric, and the exception leaves the Load
            ' handler.
            cboCluster.Items.Add(New ComboItem(CInt(row("ClusterID")), row("ClusterName").ToString()))
        Next
        cboCluster.SelectedIndex = 0
    End Sub

    Public Sub RefreshData() Implements IRefreshable.RefreshData
        ' Re-runs the selected report with whatever cluster and dates are currently chosen. Does
        ' nothing when no report is selected.
        If lstReports.SelectedIndex >= 0 Then RunReport()
    End Sub

    Private Function SelectedClusterID() As Integer
        ' An empty selection or a non-ComboItem both map to 0, the same ID as "All Clusters".
        Dim item = TryCast(cboCluster.SelectedItem, ComboItem)
        Return If(item Is Nothing, 0, item.ID)
    End Function

    ' ─────────────────────────────────────────────────────────
    '  RUN REPORT
    ' ─────────────────────────────────────────────────────────

    Private Sub btnRun_Click(sender As Object, e As EventArgs) Handles btnRun.Click
        RunReport()
    End Sub

    Private Sub lstReports_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstReports.SelectedIndexChanged
        ' Picking a report runs it at once. Changes to the cluster or the dates wait for Run or a
        ' refresh.
        If lstReports.SelectedIndex >= 0 Then RunReport()
    End Sub

    Private Sub RunReport()
        If lstReports.SelectedIndex < 0 Then Return
        Dim clusterID As Integer = SelectedClusterID()
        ' Both ends are cut to midnight, then To moves to the last second of its day so the whole
        ' To day is included. For example, From 1 Mar 14:00 and To 5 Mar 09:00 becomes 1 Mar
        ' 00:00:00 to 5 Mar 23:59:59.
        Dim fromDate As Date = dtpFrom.Value.Date
        Dim toDate As Date = dtpTo.Value.Date.AddDays(1).AddSeconds(-1)

        ' Because To is pushed to the end of its day, the same day on both pickers passes. Only a
        ' From day after the To day fails, e.g. From 6 Mar 00:00 against To 5 Mar 23:59:59.
        If fromDate > toDate Then
            MsgBox("'From' date must be before 'To' date.", MsgBoxStyle.Exclamation, "Hyper-V This!")
            Return
        End If

        ' The Finally block restores the cursor even when a query throws.
        Cursor = Cursors.WaitCursor
        Try
            ' Each Case sets the title before querying, so a query that throws leaves the new
            ' title beside the previous data. An index above 5 matches no Case and keeps both
            ' unchanged.
            Select Case lstReports.SelectedIndex
                Case 0 : _currentReportTitle = "VM Inventory" : _currentData = DatabaseManager.GetReportVMs(clusterID, fromDate, toDate)
                Case 1 : _currentReportTitle = "Node Summary" : _currentData = DatabaseManager.GetReportNodes(clusterID, fromDate, toDate)
                Case 2 : _currentReportTitle = "CSV Volume Usage" : _currentData = DatabaseManager.GetReportCSV(clusterID, fromDate, toDate)
                Case 3 : _currentReportTitle = "Alert History" : _currentData = DatabaseManager.GetReportAlerts(clusterID, fromDate, toDate)
                Case 4 : _currentReportTitle = "VM Movement History" : _currentData = DatabaseManager.GetReportMovements(clusterID, fromDate, toDate)
                Case 5 : _currentReportTitle = "RCA History" : _currentData = DatabaseManager.GetReportRCAHistory(clusterID, fromDate, toDate) : ShowRCADetail = True
            End Select

            ' PopulateGrid writes the "No data" text for an empty table. The row count below
            ' overwrites it only when rows exist.
            PopulateGrid(_currentData)

            lblPreviewTitle.Text = _currentReportTitle & " — Preview"
            ' An empty report keeps PopulateGrid's "No data for selected range".
            If _currentData.Rows.Count > 0 Then lblRowCount.Text = _currentData.Rows.Count.ToString() & " row(s)"
            ' Exports are enabled only when there are rows; both handlers check again anyway.
            btnExportCSV.Enabled = (_currentData.Rows.Count > 0)
            btnExportPDF.Enabled = (_currentData.Rows.Count > 0)

            ' For the RCA report the grid is shortened to leave room for a 180 px detail panel 8
            ' px below it. With pnlContent 700 px high, the grid becomes 460 px and the panel
            ' starts at dgv.Top + 468.
            Dim isRCA = (lstReports.SelectedIndex = 5)
            pnlRCAStats.Visible = isRCA
            pnlRCADetail.Visible = isRCA
            If isRCA Then
                BuildRCAStatsBar()
                dgv.Height = pnlContent.Height - 240
                pnlRCADetail.Top = dgv.Top + dgv.Height + 8
                pnlRCADetail.Width = pnlContent.Width - 32
                pnlRCADetail.Height = 180
                pnlRCADetail.BackColor = ColorTranslator.FromHtml("#13151A")
                ShowRCADetailHint()
            Else
                ' For other reports the grid stretches to 8 px above the bottom of the content
                ' panel.
                dgv.Height = pnlContent.Height - dgv.Top - 8
            End If
        Catch ex As Exception
            ' The title may already name the failed report, so the previous data is not exported
            ' under it.
            btnExportCSV.Enabled = False : btnExportPDF.Enabled = False
            MsgBox("Error running report: " & ex.Message, MsgBoxStyle.Critical, "Hyper-V This!")
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub PopulateGrid(dt As DataTable)
        ' Unbinding and clearing columns first drops the previous report's columns, since each
        ' report brings its own column set.
        dgv.DataSource = Nothing
        dgv.Columns.Clear()
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            lblRowCount.Text = "No data for selected range"
            Return
        End If
        dgv.DataSource = dt
        For Each col As DataGridViewColumn In dgv.Columns
            col.SortMode = DataGridViewColumnSortMode.Automatic
            col.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            col.Width = 140
        Next
        If dgv.Columns.Count > 0 Then
            dgv.Columns(dgv.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End If
    End Sub

    ' ─────────────────────────────────────────────────────────
    '  EXPORT CSV
    ' ─────────────────────────────────────────────────────────

    Private Sub btnExportCSV_Click(sender As Object, e As EventArgs) Handles btnExportCSV.Click
        ' Reached only with data, because RunReport disables the button for empty results.
        If _currentData Is Nothing OrElse _currentData.Rows.Count = 0 Then Return
        Using sfd As New SaveFileDialog()
            sfd.Title = "Export Report as CSV"
            sfd.Filter = "CSV Files (*.csv)|*.csv"
            ' The default name is the title with spaces and invalid characters turned to
            ' underscores, plus a minute timestamp, e.g. VM_Inventory_<yyyyMMdd_HHmm>.csv.
            sfd.FileName = SafeFileName(_currentReportTitle) & "_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".csv"
            If sfd.ShowDialog() <> DialogResult.OK Then Return
            Try
                Dim sb As New StringBuilder()
                Dim headers As New List(Of String)
                ' Columns and rows are read from the DataTable in their stored order, so sorting
                ' the grid by a header does not change the exported order.
                For Each col As DataColumn In _currentData.Columns
                    headers.Add(QuoteCSV(col.ColumnName))
                Next
                sb.AppendLine(String.Join(",", headers))
                For Each row As DataRow In _currentData.Rows
                    Dim cells As New List(Of String)
                    For Each value As Object In row.ItemArray
                        ' DBNull becomes an empty field. Other values use their ToString under the
                        ' current culture.
                        cells.Add(QuoteCSV(If(IsDBNull(value), "", value.ToString())))
                    Next
                    sb.AppendLine(String.Join(",", cells))
                Next
                ' The whole file is built in memory and written in one call. Encoding.UTF8 writes
                ' a byte-order mark first, and an existing file is overwritten.
                File.WriteAllText(sfd.FileName, sb.ToString(), Encoding.UTF8)
                MsgBox("✔ Exported " & _currentData.Rows.Count & " rows to:" & vbCrLf & sfd.FileName, MsgBoxStyle.Information, "Export Complete")
            Catch ex As Exception
                MsgBox("Export failed: " & ex.Message, MsgBoxStyle.Critical, "Hyper-V This!")
            End Try
        End Using
    End Sub

    Private Function QuoteCSV(value As String) As String
        ' Quotes a field only when it holds a comma, a quote or a line break, and doubles embedded
        ' quotes. For example, He said "hi", ok becomes "He said ""hi"", ok". A Nothing value
        ' would throw here.
        If value.Contains(",") OrElse value.Contains(Chr(34)) OrElse value.Contains(vbCrLf) OrElse value.Contains(vbLf) Then
            Return Chr(34) & value.Replace(Chr(34), Chr(34) & Chr(34)) & Chr(34)
        End If
        Return value
    End Function

    ' ─────────────────────────────────────────────────────────
    '  EXPORT PDF
    ' ─────────────────────────────────────────────────────────

    Private Sub btnExportPDF_Click(sender As Object, e As EventArgs) Handles btnExportPDF.Click
        If _currentData Is Nothing OrElse _currentData.Rows.Count = 0 Then Return
        Using sfd As New SaveFileDialog()
            sfd.Title = "Export Report as PDF"
            sfd.Filter = "PDF Files (*.pdf)|*.pdf"
            sfd.FileName = SafeFileName(_currentReportTitle) & "_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".pdf"
            If sfd.ShowDialog() <> DialogResult.OK Then Return
            Try
                ' Every file write and the browser launch happen inside this call, so any I/O
                ' failure there is reported by the Catch below.
                ExportToPDF(sfd.FileName)
                MsgBox("✔ PDF exported to:" & vbCrLf & sfd.FileName, MsgBoxStyle.Information, "Export Complete")
            Catch ex As Exception
                MsgBox("PDF export failed: " & ex.Message, MsgBoxStyle.Critical, "Hyper-V This!")
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Export via .html (which opens in the browser for printing/printing-to-PDF).
    ''' The chosen .pdf path receives a short note pointing to the .html file.
    ''' </summary>
    Private Sub ExportToPDF(filePath As String)
        ' ── Step 1: Prepare a landscape print document with the page layout ──
        Using pd As New PrintDocument()
            Dim currentPage As Integer = 0
            Dim rowIndex As Integer = 0
            Dim colWidths As Integer() = Nothing
            Dim totalCols As Integer = _currentData.Columns.Count
            Dim totalWidth As Integer = 740
            ReDim colWidths(totalCols - 1)
            Dim baseW As Integer = totalWidth \ totalCols
            For i As Integer = 0 To totalCols - 1
                colWidths(i) = baseW
            Next

            pd.DefaultPageSettings.Landscape = True
            pd.DefaultPageSettings.Margins = New Margins(40, 40, 40, 40)

            AddHandler pd.PrintPage, Sub(sender, e)
                Dim g As Graphics = e.Graphics
                Dim y As Integer = e.MarginBounds.Top
                Dim x As Integer = e.MarginBounds.Left
                Dim w As Integer = e.MarginBounds.Width

                Dim titleFont As New Font("Segoe UI", 14, FontStyle.Bold)
                Dim hdrFont As New Font("Segoe UI", 8, FontStyle.Bold)
                Dim cellFont As New Font("Segoe UI", 7)
                Dim metaFont As New Font("Segoe UI", 7)
                Dim cellTextBrush As New SolidBrush(Color.Black)
                Dim hdrFill As New SolidBrush(Color.FromArgb(40, 40, 60))
                Dim rowFill As New SolidBrush(Color.FromArgb(245, 245, 250))
                Dim hdrTextBrush As New SolidBrush(Color.White)
                Dim rowHeight As Integer = 18
                Dim headerHeight As Integer = 22

                If currentPage = 0 Then
                    g.DrawString("Hyper-V This!  —  " & _currentReportTitle, titleFont, Brushes.Black, x, y)
                    y += 28
                    g.DrawString("Generated: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm") & "   Rows: " & _currentData.Rows.Count.ToString(), metaFont, Brushes.Gray, x, y)
                    y += 20
                End If

                Dim colW As Integer = w \ totalCols
                Dim cx As Integer = x

                g.FillRectangle(hdrFill, x, y, w, headerHeight)
                For c As Integer = 0 To totalCols - 1
                    g.DrawString(_currentData.Columns(c).ColumnName, hdrFont, hdrTextBrush,
                                 New RectangleF(cx + 2, y + 4, colW - 4, headerHeight),
                                 New StringFormat() With {.Trimming = StringTrimming.EllipsisCharacter})
                    cx += colW
                Next
                y += headerHeight

                Dim alt As Boolean = False
                While rowIndex < _currentData.Rows.Count
                    If (y + rowHeight) > e.MarginBounds.Bottom Then
                        e.HasMorePages = True
                        currentPage += 1
                        Exit While
                    End If
                    If alt Then
                        g.FillRectangle(rowFill, x, y, w, rowHeight)
                    End If
                    alt = Not alt
                    cx = x
                    For c As Integer = 0 To totalCols - 1
                        Dim cell As String = If(IsDBNull(_currentData.Rows(rowIndex)(c)), "", _currentData.Rows(rowIndex)(c).ToString())
                        g.DrawString(cell, cellFont, cellTextBrush,
                                     New RectangleF(cx + 2, y + 3, colW - 4, rowHeight),
                                     New StringFormat() With {.Trimming = StringTrimming.EllipsisCharacter})
                        cx += colW
                    Next
                    g.DrawLine(Pens.LightGray, x, y + rowHeight - 1, x + w, y + rowHeight - 1)
                    y += rowHeight
                    rowIndex += 1
                End While

                If rowIndex >= _currentData.Rows.Count Then
                    e.HasMorePages = False
                End If
                titleFont.Dispose() : hdrFont.Dispose() : cellFont.Dispose()
                metaFont.Dispose() : cellTextBrush.Dispose() : hdrFill.Dispose()
                rowFill.Dispose() : hdrTextBrush.Dispose()
            End Sub

            pd.Dispose()
        End Using

        ' ── Step 2: Also write .html alongside (opens in browser for print-to-PDF) ──
        Dim sbHtml As New StringBuilder()
        ' The page is assembled by hand. The title, each header and each cell pass through
        ' HtmlEncode so characters such as < or & show as text instead of markup.
        sbHtml.AppendLine("<!DOCTYPE html><html><head><meta charset='utf-8'>")
        sbHtml.AppendLine("<style>")
        sbHtml.AppendLine("body{font-family:Segoe UI,Arial,sans-serif;font-size:11px;color:#222;margin:20px}")
        sbHtml.AppendLine("h1{font-size:18px;color:#1a1a2e;margin-bottom:4px}")
        sbHtml.AppendLine("p.meta{color:#666;font-size:10px;margin-bottom:12px}")
        sbHtml.AppendLine("table{border-collapse:collapse;width:100%}")
        sbHtml.AppendLine("th{background:#1a1a2e;color:#fff;padding:6px 8px;text-align:left;font-size:10px}")
        sbHtml.AppendLine("td{padding:5px 8px;border-bottom:1px solid #e0e0e0;font-size:10px}")
        sbHtml.AppendLine("tr:nth-child(even){background:#f5f5fa}")
        sbHtml.AppendLine("tr:hover{background:#e8f0ff}")
        sbHtml.AppendLine("@media print{body{margin:0}}")
        sbHtml.AppendLine("</style></head><body>")
        sbHtml.AppendLine("<h1>Hyper-V This! &mdash; " & System.Web.HttpUtility.HtmlEncode(_currentReportTitle) & "</h1>")
        ' The row count and local timestamp match what the CSV export would report for the same
        ' data.
        sbHtml.AppendLine("<p class='meta'>Generated: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm") & " &nbsp;&nbsp; Rows: " & _currentData.Rows.Count.ToString() & "</p>")
        sbHtml.AppendLine("<table><thead><tr>")
        For Each col As DataColumn In _currentData.Columns
            sbHtml.AppendLine("<th>" & System.Web.HttpUtility.HtmlEncode(col.ColumnName) & "</th>")
        Next
        sbHtml.AppendLine("</tr></thead><tbody>")
        For Each row As DataRow In _currentData.Rows
            sbHtml.AppendLine("<tr>")
            For Each value As Object In row.ItemArray
                ' DBNull cells become empty, the same rule the CSV export uses.
                Dim cell As String = If(IsDBNull(value), "", value.ToString())
                sbHtml.AppendLine("<td>" & System.Web.HttpUtility.HtmlEncode(cell) & "</td>")
            Next
            sbHtml.AppendLine("</tr>")
        Next
        sbHtml.AppendLine("</tbody></table></body></html>")
        ' The HTML sits beside the chosen path with only the extension swapped, so Report.pdf
        ' yields Report.html in the same folder. Either file is overwritten if it exists.
        Dim htmlPath As String = IO.Path.ChangeExtension(filePath, ".html")
        File.WriteAllText(htmlPath, sbHtml.ToString(), Encoding.UTF8)

        ' ── Step 3: Write a note to the .pdf path and open the .html ──
        File.WriteAllText(filePath, "Hyper-V This! Report" & Environment.NewLine &
            "Open the .html file in this folder to view and print-to-PDF:" & Environment.NewLine & htmlPath, Encoding.UTF8)
        ' UseShellExecute must be True for a document path to open in its associated program,
        ' which is normally the default browser.
        Process.Start(New ProcessStartInfo(htmlPath) With {.UseShellExecute = True})
    End Sub

    ' ─────────────────────────────────────────────────────────
    '  RCA SUMMARY COUNTERS
    ' ─────────────────────────────────────────────────────────

    Private Sub BuildRCAStatsBar()
        ' Old tiles are removed before the early return, so an empty result shows a blank bar.
        ' This depends on the RCA table having Acknowledged, Severity and Entity columns; a
        ' missing one throws into RunReport's Catch.
        pnlRCAStats.Controls.Clear()
        pnlRCAStats.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlRCAStats.Width = pnlContent.Width - 32
        If _currentData Is Nothing OrElse _currentData.Rows.Count = 0 Then Return

        Dim total As Integer = _currentData.Rows.Count
        ' The matches are exact and case-sensitive: only "Yes" counts as acknowledged and only
        ' "Critical" as critical.
        Dim acked As Integer = _currentData.Rows.Cast(Of DataRow)().Count(Function(r) r("Acknowledged").ToString() = "Yes")
        Dim criticalCount As Integer = _currentData.Rows.Cast(Of DataRow)().Count(Function(r) r("Severity").ToString() = "Critical")
        ' Rows are grouped by Entity and the largest group wins. OrderByDescending is stable, so a
        ' tie goes to the entity seen first. Entities A, B, A give "A (2x)".
        Dim topFinding = _currentData.Rows.Cast(Of DataRow)() _
            .GroupBy(Function(r) r("Entity").ToString()) _
            .OrderByDescending(Function(g) g.Count()).FirstOrDefault()
        Dim topStr As String = If(topFinding IsNot Nothing,
                                  topFinding.Key & " (" & topFinding.Count() & "x)", "—")
        Dim stats As New List(Of (String, String, String)) From {
            ("Total Findings", total.ToString(), "#00D4FF"),
            ("Critical", criticalCount.ToString(), "#FF4444"),
            ("Acknowledged", acked.ToString(), "#00CC66"),
            ("Most Affected", topStr, "#FFB300")
        }
        ' Four tiles, each 200 px wide, are laid left to right. Each has its value at y 4, its
        ' caption at y 28 and a 1 px divider on its right edge, taking 800 px whatever the panel
        ' width.
        Dim sx As Integer = 0
        For Each stat In stats
            Dim w As Integer = 200
            Dim lblVal As New Label()
            lblVal.Text = stat.Item2 : lblVal.Font = New Font("Segoe UI", 16, FontStyle.Bold)
            lblVal.ForeColor = ColorTranslator.FromHtml(stat.Item3)
            lblVal.AutoSize = True : lblVal.Location = New Point(sx + 12, 4)
            Dim lblLabel As New Label()
            lblLabel.Text = stat.Item1 : lblLabel.Font = New Font("Segoe UI", 8)
            lblLabel.ForeColor = ColorTranslator.FromHtml("#555B66")
            lblLabel.AutoSize = True : lblLabel.Location = New Point(sx + 12, 28)
            Dim pnlDiv As New Panel()
            pnlDiv.Size = New Size(1, 44) : pnlDiv.Location = New Point(sx + w - 1, 2)
            pnlDiv.BackColor = ColorTranslator.FromHtml("#2A2E38")
            pnlRCAStats.Controls.AddRange({lblVal, lblLabel, pnlDiv})
            sx += w
        Next
    End Sub

    Private Sub ShowRCADetailHint()
        ' Resets the detail panel to a single hint label until a row is selected.
        pnlRCADetail.Controls.Clear()
        Dim hint As New Label()
        hint.Text = "Select a finding above to view the full narrative and probable cause."
        hint.Font = New Font("Segoe UI", 9)
        hint.ForeColor = ColorTranslator.FromHtml("#555B66")
        hint.AutoSize = True : hint.Location = New Point(12, 12)
        pnlRCADetail.Controls.Add(hint)
    End Sub

    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        ' SelectionChanged also fires while the grid rebinds and for other reports, so anything
        ' but the RCA report with a selected row is ignored.
        If lstReports.SelectedIndex <> 5 OrElse dgv.SelectedRows.Count = 0 Then Return
        If _currentData Is Nothing Then Return
        Try
            ' The grid is bound to the DataTable, so each row's DataBoundItem is a DataRowView.
            ' This maps back to the right DataRow even after the grid is sorted.
            Dim row As DataRow = DirectCast(dgv.SelectedRows(0).DataBoundItem, DataRowView).Row
            pnlRCADetail.Controls.ClearAndDispose()
            Dim lblHeadline As New Label()
            lblHeadline.Text = row("Headline").ToString()
            lblHeadline.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            lblHeadline.ForeColor = Color.White : lblHeadline.AutoSize = True : lblHeadline.Location = New Point(12, 10)
            ' AutoSize with a MaximumSize width of panel width minus 24 wraps long text inside 12
            ' px margins. A height of 0 leaves the height unbounded.
            lblHeadline.MaximumSize = New Size(pnlRCADetail.Width - 24, 0)
            pnlRCADetail.Controls.Add(lblHeadline)
            Dim lblMeta As New Label()
            Dim confStr As String = If(IsDBNull(row("Confidence")), "", row("Confidence").ToString())
            Dim sevStr As String = If(IsDBNull(row("Severity")), "", row("Severity").ToString())
            ' CDate throws on a DBNull Event Time. Any exception, such as a missing column, ends
            ' the method silently with the labels added so far.
            lblMeta.Text = $"Confidence: {confStr}   ·   Severity: {sevStr}   ·   {CDate(row("Event Time")):yyyy-MM-dd HH:mm}"
            lblMeta.Font = New Font("Segoe UI", 8)
            lblMeta.ForeColor = ColorTranslator.FromHtml("#8B95A5") : lblMeta.AutoSize = True
            ' Each element is placed by the previous one's Top plus Height, so a wrapped headline
            ' pushes everything below it down.
            lblMeta.Location = New Point(12, lblHeadline.Top + lblHeadline.Height + 4)
            pnlRCADetail.Controls.Add(lblMeta)
            Dim pnlSep As New Panel()
            pnlSep.Height = 1 : pnlSep.Width = pnlRCADetail.Width - 24
            pnlSep.Location = New Point(12, lblMeta.Top + lblMeta.Height + 6)
            pnlSep.BackColor = ColorTranslator.FromHtml("#2A2E38")
            pnlRCADetail.Controls.Add(pnlSep)
            Dim lblCause As New Label()
            lblCause.Text = If(IsDBNull(row("Probable Cause")), "", row("Probable Cause").ToString())
            lblCause.Font = New Font("Segoe UI", 9) : lblCause.ForeColor = ColorTranslator.FromHtml("#F0F2F5")
            lblCause.Location = New Point(12, pnlSep.Top + pnlSep.Height + 8)
            lblCause.Width = pnlRCADetail.Width - 24 : lblCause.AutoSize = True
            lblCause.MaximumSize = New Size(pnlRCADetail.Width - 24, 0)
            pnlRCADetail.Controls.Add(lblCause)
        Catch
        End Try
    End Sub

    Private Function SafeFileName(name As String) As String
        ' Every character the file system forbids, and every space, becomes an underscore: "CSV
        ' Volume Usage" gives "CSV_Volume_Usage".
        Dim invalid = IO.Path.GetInvalidFileNameChars()
        Dim result = name
        For Each c As Char In invalid
            result = result.Replace(c, "_"c)
        Next
        Return result.Replace(" ", "_")
    End Function

    ''' <summary>
    ''' Carries a cluster ID inside the ComboBox. ToString returns Name, so the list shows the name
    ''' while SelectedClusterID reads the ID.
    ''' </summary>
    Private Class ComboItem
        Public Property ID As Integer
        Public Property Name As String
        Public Sub New(id As Integer, name As String)
            Me.ID = id
            Me.Name = name
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Class
