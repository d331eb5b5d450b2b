''' <summary>
''' Shows storage volumes for one cluster or for all clusters in a read-only grid, with a drawn
''' usage bar per volume and a coloured summary count above it. On load the form styles its
''' controls, fills the cluster combo box and then loads data. Choosing a cluster writes the choice
''' back to frmMain.SelectedClusterID, so that value is shared state between forms, and then
''' triggers a reload. RefreshData gets rows from DatabaseManager and passes them to BuildGrid and
''' UpdateSummary. BuildGrid puts each row's free-space percentage in that row's Tag, and the
''' CellPainting handler reads the Tag to draw the bar.
''' </summary>
Public Class frmCSVHealth
    Implements IRefreshable

    ''' <summary>
    ''' Zero means "all clusters"; only the combo selection handler changes it, and RefreshData
    ''' reads it to pick the query path.
    ''' </summary>
    Private _selectedClusterID As Integer = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' LoadClusters sets a selection, which raises SelectedIndexChanged and sets _selectedClusterID
    ''' before RefreshData runs here.
    ''' </summary>
    Private Sub frmCSVHealth_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyTheme()
        LoadClusters()
        RefreshData()
    End Sub

    Private Sub ApplyTheme()
        BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlTop.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlContent.BackColor = ColorTranslator.FromHtml("#1A1D23")

        lblTitle.ForeColor = Color.White
        lblClusterLabel.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblSummary.ForeColor = ColorTranslator.FromHtml("#8B95A5")

        cboCluster.BackColor = ColorTranslator.FromHtml("#22262F")
        cboCluster.ForeColor = Color.White
        cboCluster.FlatStyle = FlatStyle.Flat

        btnRefresh.FlatStyle = FlatStyle.Flat
        btnRefresh.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#2A2E38")
        btnRefresh.BackColor = ColorTranslator.FromHtml("#22262F")
        btnRefresh.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        btnRefresh.Cursor = Cursors.Hand

        dgv.BackgroundColor = ColorTranslator.FromHtml("#1A1D23")
        dgv.GridColor = ColorTranslator.FromHtml("#2A2E38")
        dgv.BorderStyle = BorderStyle.None
        dgv.DefaultCellStyle.BackColor = ColorTranslator.FromHtml("#22262F")
        dgv.DefaultCellStyle.ForeColor = Color.White
        dgv.DefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml("#2A2E38")
        dgv.DefaultCellStyle.SelectionForeColor = Color.White
        dgv.DefaultCellStyle.Font = New Font("Segoe UI", 9.0!)
        dgv.ColumnHeadersDefaultCellStyle.BackColor = ColorTranslator.FromHtml("#13151A")
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
        dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        dgv.EnableHeadersVisualStyles = False
        dgv.RowHeadersVisible = False
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.RowTemplate.Height = 48
    End Sub

    ''' <summary>
    ''' Index 0 is always the "All Clusters" item with ID 0, and real clusters follow it. If
    ''' frmMain's stored cluster ID matches no item, for example cluster 3 after it was removed,
    ''' index 0 is chosen. The change handler then resets frmMain.SelectedClusterID to 0.
    ''' </summary>
    Private Sub LoadClusters()
        cboCluster.Items.Clear()
        cboCluster.Items.Add(New ComboItem(0, "All Clusters"))
        Dim dt = DatabaseManager.GetAllClusters()
        For Each row As DataRow In dt.Rows
            cboCluster.Items.Add(New ComboItem(CInt(row("ClusterID")), row("ClusterName").ToString()))
        Next

        Dim selected As Boolean = False
        If frmMain.SelectedClusterID > 0 Then
            For Each o In cboCluster.Items
                Dim itm = TryCast(o, ComboItem)
                If itm IsNot Nothing AndAlso itm.ID = frmMain.SelectedClusterID Then
                    cboCluster.SelectedItem = o
                    selected = True
                    Exit For
                End If
            Next
        End If
        If Not selected Then cboCluster.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' A missing or foreign item falls back to 0, so the view drops to all clusters rather than
    ''' failing.
    ''' </summary>
    Private Sub cboCluster_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCluster.SelectedIndexChanged
        Dim item = TryCast(cboCluster.SelectedItem, ComboItem)
        _selectedClusterID = If(item IsNot Nothing, item.ID, 0)
        frmMain.SelectedClusterID = _selectedClusterID
        RefreshData()
    End Sub

    Public Sub RefreshData() Implements IRefreshable.RefreshData
        Try
            ' Load CSV data for the selected cluster (or all clusters)
            Dim dt As DataTable
            ' A positive ID needs one query. Otherwise the per-cluster results are merged into one
            ' table.
            If _selectedClusterID > 0 Then
                dt = DatabaseManager.GetCSVByCluster(_selectedClusterID)
            Else
                dt = New DataTable()
                Dim clusters = DatabaseManager.GetAllClusters()
                For Each row As DataRow In clusters.Rows
                    Dim cid = CInt(row("ClusterID"))
                    Dim subset = DatabaseManager.GetCSVByCluster(cid)
                    ' The first subset that has columns supplies the schema through Clone, which
                    ' copies structure only. Later subsets skip this, and ImportRow copies their
                    ' rows in. With no clusters the table stays empty with no columns.
                    If dt.Columns.Count = 0 AndAlso subset.Columns.Count > 0 Then
                        dt = subset.Clone()
                    End If
                    For Each r As DataRow In subset.Rows
                        dt.ImportRow(r)
                    Next
                Next
            End If

            ' Build grid columns and rows
            BuildGrid(dt)

            ' Update summary label
            UpdateSummary(dt)

        Catch ex As Exception
            ' Any failure in the query, grid or summary steps ends up here as text only, so the
            ' grid may be left partly built.
            lblSummary.Text = "Error loading CSV data: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Precedence: a "Failed" or "Offline" state, or less than 10% free, is critical; otherwise
    ''' less than 20% free is a warning; anything else is healthy. Example: an online volume at 15%
    ''' is a warning, and a failed volume at 80% free is critical. A null FreeSpacePct counts as 0,
    ''' so it is critical.
    ''' </summary>
    Private Sub UpdateSummary(dt As DataTable)
        Dim total As Integer = dt.Rows.Count
        Dim healthy As Integer = 0
        Dim warning As Integer = 0
        Dim critical As Integer = 0

        For Each row As DataRow In dt.Rows
            Dim freePct As Decimal = 0
            If Not IsDBNull(row("FreeSpacePct")) Then freePct = CDec(row("FreeSpacePct"))

            Dim stateVal = If(IsDBNull(row("State")), "", row("State").ToString())
            If stateVal = "Failed" OrElse stateVal = "Offline" OrElse freePct < 10 Then
                critical += 1
            ElseIf freePct < 20 Then
                warning += 1
            Else
                healthy += 1
            End If
        Next

        lblSummary.Text = $"{total} Volume(s)   ✔ {healthy} Healthy   ⚠ {warning} Warning   ✘ {critical} Critical"
        ' Red if any volume is critical, else amber if any is a warning, else green, which
        ' includes a zero-volume result.
        lblSummary.ForeColor = If(critical > 0,
            ColorTranslator.FromHtml("#FF4444"),
            If(warning > 0,
                ColorTranslator.FromHtml("#FFB300"),
                ColorTranslator.FromHtml("#00CC66")))
    End Sub

    ''' <summary>
    ''' Columns are dropped and recreated on every refresh. The name "colBar" must match the check
    ''' in dgv_CellPainting, or no bar is drawn.
    ''' </summary>
    Private Sub BuildGrid(dt As DataTable)
        dgv.Columns.Clear()
        dgv.Rows.Clear()

        Dim colVolume As New DataGridViewTextBoxColumn() With {
            .Name = "colName",
            .HeaderText = "Volume",
            .Width = 220,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }
        Dim colOwner As New DataGridViewTextBoxColumn() With {
            .Name = "colOwner",
            .HeaderText = "Owner Node",
            .Width = 160,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }
        Dim colState As New DataGridViewTextBoxColumn() With {
            .Name = "colState",
            .HeaderText = "State",
            .Width = 100,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }
        Dim colTotal As New DataGridViewTextBoxColumn() With {
            .Name = "colTotal",
            .HeaderText = "Total",
            .Width = 80,
            .SortMode = DataGridViewColumnSortMode.NotSortable,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleRight}
        }
        Dim colFree As New DataGridViewTextBoxColumn() With {
            .Name = "colFree",
            .HeaderText = "Free",
            .Width = 80,
            .SortMode = DataGridViewColumnSortMode.NotSortable,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleRight}
        }
        Dim colBar As New DataGridViewTextBoxColumn() With {
            .Name = "colBar",
            .HeaderText = "Usage",
            .Width = 200,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }
        Dim colUpdated As New DataGridViewTextBoxColumn() With {
            .Name = "colUpdated",
            .HeaderText = "Last Updated",
            .Width = 140,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }

        dgv.Columns.AddRange(colVolume, colOwner, colState, colTotal, colFree, colBar, colUpdated)
        ' The last column, Last Updated, takes up whatever width the fixed columns leave.
        dgv.Columns(dgv.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        For Each row As DataRow In dt.Rows
            Dim volName As String = If(IsDBNull(row("VolumeName")), "", row("VolumeName").ToString())
            Dim owner As String = If(IsDBNull(row("OwnerNodeName")), "", row("OwnerNodeName").ToString())
            ' A null state shows as "Unknown" here, while UpdateSummary treats it as empty text;
            ' neither counts as Failed or Offline.
            Dim state As String = If(IsDBNull(row("State")), "Unknown", row("State").ToString())
            Dim total As Decimal = If(IsDBNull(row("TotalSizeGB")), 0D, CDec(row("TotalSizeGB")))
            Dim free As Decimal = If(IsDBNull(row("FreeSizeGB")), 0D, CDec(row("FreeSizeGB")))
            ' A null percentage becomes 0, which the painter draws as a full red bar reading "100%
            ' used".
            Dim freePct As Decimal = If(IsDBNull(row("FreeSpacePct")), 0D, CDec(row("FreeSpacePct")))
            Dim lastUpdated As String = If(IsDBNull(row("LastUpdated")), "", CDate(row("LastUpdated")).ToString("yyyy-MM-dd HH:mm"))

            ' Sizes of zero or less show a dash. Otherwise Decimal rounding to one place is used,
            ' so 1234.56 becomes "1234.6 GB".
            Dim totalStr As String = If(total > 0, Math.Round(total, 1).ToString() & " GB", "—")
            Dim freeStr As String = If(free > 0, Math.Round(free, 1).ToString() & " GB", "—")

            ' The Usage cell is left empty because its content is painted, not shown as text.
            Dim rowIdx = dgv.Rows.Add(volName, owner, state, totalStr, freeStr, "", lastUpdated)
            ' Store free% in the row's Tag for the bar paint event
            dgv.Rows(rowIdx).Tag = freePct
        Next

        ' Wire up paint event for color bar
        RemoveHandler dgv.CellPainting, AddressOf dgv_CellPainting
        ' Removing the handler first keeps exactly one subscription however many times BuildGrid
        ' runs. Removing a handler that was never added does nothing.
        AddHandler dgv.CellPainting, AddressOf dgv_CellPainting
    End Sub

    Private Sub dgv_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        ' Negative indices are header cells, which keep their default painting.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        If dgv.Columns(e.ColumnIndex).Name <> "colBar" Then Return

        ' Only background and border are painted, so the empty cell text does not draw over the
        ' custom bar.
        e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border)

        Dim freePct As Decimal = 0D
        If dgv.Rows(e.RowIndex).Tag IsNot Nothing Then
            freePct = CDec(dgv.Rows(e.RowIndex).Tag)
        End If

        Dim usedPct = 100D - freePct
        Dim barPad As Integer = 8
        ' The bar sits 8 px in from each side, starts 14 px down and is 18 px tall, which fits
        ' within the 48 px row height set in ApplyTheme.
        Dim barRect As New Rectangle(e.CellBounds.X + barPad, e.CellBounds.Y + 14, e.CellBounds.Width - barPad * 2, 18)

        ' Track
        Using trackBrush As New SolidBrush(ColorTranslator.FromHtml("#13151A"))
            e.Graphics.FillRectangle(trackBrush, barRect)
        End Using

        ' Fill
        Dim fillWidth As Integer = CInt(barRect.Width * usedPct / 100D)
        ' A free percentage of 100 or more gives zero or negative width, and then only the track
        ' is drawn.
        If fillWidth > 0 Then
            ' Same free-space thresholds as UpdateSummary, but State is ignored, so a failed
            ' volume with plenty of space still shows a green bar.
            Dim fillColor As Color = If(freePct < 10, ColorTranslator.FromHtml("#FF4444"),
                                     If(freePct < 20, ColorTranslator.FromHtml("#FFB300"),
                                        ColorTranslator.FromHtml("#00CC66")))
            Using fillBrush As New SolidBrush(fillColor)
                e.Graphics.FillRectangle(fillBrush, New Rectangle(barRect.X, barRect.Y, fillWidth, barRect.Height))
            End Using
        End If

        ' Label
        Dim pctStr As String = If(usedPct > 0, Math.Round(usedPct, 0).ToString() & "% used", "No data")
        ' "No data" appears only when used percent is zero or below, that is when free is at least
        ' 100%.
        Using textBrush As New SolidBrush(Color.White),
              sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center},
              f As New Font("Segoe UI", 8.0!)
            e.Graphics.DrawString(pctStr, f, textBrush, barRect, sf)
        End Using

        ' Marks the cell as fully painted so the grid skips its default rendering.
        e.Handled = True
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        RefreshData()
    End Sub

    ''' <summary>
    ''' The ComboBox shows each item's ToString, so Name is the visible text and ID carries the
    ''' cluster key, with 0 meaning all clusters.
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
