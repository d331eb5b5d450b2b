' Shows the health of cluster nodes in a grid and lets an operator pause, resume, evacuate or
' inspect the selected node. When the form loads it builds every control in code, fills the
' cluster picker, then loads the grid from the Nodes table. The picker's choice lives in
' _selectedClusterID and frmMain.SelectedClusterID; it filters the grid query and lets
' GetClusterIDForNode skip its lookup. Each grid row carries a NodeRowData in its Tag, which the
' paint handler reads to draw the status dot and the usage bars. Node actions look up the
' cluster's FQDN in the database, act on the cluster over WMI through System.Management, then
' reload the grid.
Imports System.Data.SqlClient
Imports System.Management
Imports System.Threading

Public Class frmClusterNodes
    Inherits Form
    Implements IRefreshable

    ' ── Private class for combo items ───────────────────────────────────────
    Private Class ClusterItem
        ''' <summary>
        ''' Item for the cluster picker; ID 0 is the "All Clusters" entry, which LoadNodeGrid treats
        ''' as no filter.
        ''' </summary>
        Public Property ID As Integer
        Public Property Name As String
        Public Sub New(id As Integer, name As String)
            Me.ID = id : Me.Name = name
        End Sub
        ''' <summary>
        ''' The combo box shows an item's ToString, so overriding it makes the picker display the
        ''' cluster name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ' ── Class for Tag data ───────────────────────────────────────────────────
    Private Class NodeRowData
        ''' <summary>
        ''' Keeps the numbers behind a row unformatted, so the paint handler can size bars without
        ''' parsing the cell text such as "42.5%".
        ''' </summary>
        Public Property State As String
        Public Property CPUPct As Double
        Public Property MemUsedPct As Double
        Public Property MemUsedGB As Double
        Public Property MemTotalGB As Double
    End Class

    ' ── State ────────────────────────────────────────────────────────────────
    Private _selectedClusterID As Integer = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmClusterNodes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set before BuildLayout so that any area the docked panels leave uncovered shows this
        ' background.
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        BuildLayout()
        ' The combo's change handler is attached inside BuildLayout, so the selection made here
        ' already runs ClusterCombo_Changed and loads the grid once; RefreshData then loads it
        ' again.
        LoadClusterCombo()
        RefreshData()
    End Sub

    ''' <summary>
    ''' Callers on other threads are marshalled onto the UI thread with a blocking Invoke before the
    ''' grid is touched; a disposed form is skipped.
    ''' </summary>
    Public Sub RefreshData() Implements IRefreshable.RefreshData
        If Me.IsDisposed Then Return
        If Me.InvokeRequired Then
            Me.Invoke(Sub() RefreshData())
            Return
        End If
        LoadNodeGrid()
    End Sub

    ' ── Layout ───────────────────────────────────────────────────────────────
    Private Sub BuildLayout()
        ' Removes any existing controls, so calling BuildLayout again rebuilds the form instead of
        ' stacking a second copy.
        Me.Controls.Clear()

        ' Header bar
        Dim hdr As New Panel() With {
            .Dock = DockStyle.Top, .Height = 56,
            .BackColor = ColorTranslator.FromHtml("#13151A"),
            .Padding = New Padding(14, 0, 14, 0)
        }
        Dim lblTitle = New Label() With {
            .Text = "Node Health", .Font = New Font("Segoe UI", 13, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True,
            .Location = New Point(16, 15)
        }
        Dim lblCluster = New Label() With {
            .Text = "Cluster:", .Font = New Font("Segoe UI", 9),
            .ForeColor = ColorTranslator.FromHtml("#8B95A5"),
            .AutoSize = True, .Location = New Point(220, 19)
        }
        ' DropDownList style stops typed text, so SelectedItem is always one of the ClusterItem
        ' entries added in LoadClusterCombo.
        _clusterCombo = New ComboBox() With {
            .Location = New Point(276, 15), .Size = New Size(240, 26),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Segoe UI", 9.5),
            .BackColor = ColorTranslator.FromHtml("#22262F"), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler _clusterCombo.SelectedIndexChanged, AddressOf ClusterCombo_Changed

        _lblNodeCount = New Label() With {
            .Text = "", .Font = New Font("Segoe UI", 9),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True, .Location = New Point(540, 19)
        }
        ' The right anchor keeps this label at the same distance from the header's right edge when
        ' the form is resized.
        _lblLastRefresh = New Label() With {
            .Text = "", .Font = New Font("Segoe UI", 8),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True, .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .Location = New Point(750, 20)
        }
        hdr.Controls.AddRange({lblTitle, lblCluster, _clusterCombo, _lblNodeCount, _lblLastRefresh})

        ' Legend row
        Dim legend As New Panel() With {
            .Dock = DockStyle.Top, .Height = 32,
            .BackColor = ColorTranslator.FromHtml("#13151A"),
            .Padding = New Padding(16, 0, 0, 0)
        }
        Dim legendItems As (Text As String, Color As String)() = {
            ("● Up", "#00CC66"), ("● Down", "#FF4444"), ("● Paused", "#FFB300"), ("● Unknown", "#555B66")
        }
        ' The index from Select spaces the labels 80 pixels apart: 16, 96, 176 and 256.
        For Each li In legendItems.Select(Function(p, i) New With {p.Text, p.Color, .Idx = i})
            Dim ll As New Label() With {
                .Text = li.Text, .ForeColor = ColorTranslator.FromHtml(li.Color),
                .Font = New Font("Segoe UI", 8.5), .AutoSize = True,
                .Location = New Point(16 + li.Idx * 80, 8)
            }
            legend.Controls.Add(ll)
        Next

        ' Toolbar
        Dim tb As New Panel() With {
            .Dock = DockStyle.Top, .Height = 42,
            .BackColor = ColorTranslator.FromHtml("#1A1D23"),
            .Padding = New Padding(14, 6, 14, 0)
        }
        Dim btnEvac = MakeToolButton("⇄  Evacuate Node", "#FFB300")
        btnEvac.Location = New Point(14, 6) : AddHandler btnEvac.Click, AddressOf btnEvacuate_Click

        Dim btnPause = MakeToolButton("⏸  Pause Node", "#8B95A5")
        btnPause.Location = New Point(160, 6) : AddHandler btnPause.Click, AddressOf btnPauseNode_Click

        Dim btnResume = MakeToolButton("▶  Resume Node", "#00CC66")
        btnResume.Location = New Point(290, 6) : AddHandler btnResume.Click, AddressOf btnResumeNode_Click

        Dim btnDet = MakeToolButton("🔍  Node Details", "#00D4FF")
        btnDet.Location = New Point(430, 6) : AddHandler btnDet.Click, AddressOf btnDetails_Click

        tb.Controls.AddRange({btnEvac, btnPause, btnResume, btnDet})

        ' ContextMenu
        _contextMenu = New ContextMenuStrip() With {
            .BackColor = ColorTranslator.FromHtml("#22262F"),
            .ForeColor = Color.White, .Font = New Font("Segoe UI", 9)
        }
        ' Each Tag is the key that ContextMenu_Click switches on; the "-" entry becomes a
        ' separator and gets no handler.
        Dim ctxItems As (Text As String, Tag As String)() = {
            ("⇄  Evacuate Node (Live Migrate all VMs)", "Evacuate"),
            ("⏸  Pause Node", "Pause"),
            ("▶  Resume Node", "Resume"),
            ("-", "-"),
            ("🔍  View Node Details", "Details"),
            ("📋  View VMs on this Node", "ViewVMs")
        }
        For Each ci In ctxItems
            If ci.Text = "-" Then
                _contextMenu.Items.Add(New ToolStripSeparator())
            Else
                Dim mi As New ToolStripMenuItem(ci.Text) With {
                    .Tag = ci.Tag, .BackColor = ColorTranslator.FromHtml("#22262F"),
                    .ForeColor = Color.White
                }
                AddHandler mi.Click, AddressOf ContextMenu_Click
                _contextMenu.Items.Add(mi)
            End If
        Next

        ' Grid
        _nodeGrid = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .BackgroundColor = ColorTranslator.FromHtml("#1A1D23"),
            .BorderStyle = BorderStyle.None,
            .GridColor = ColorTranslator.FromHtml("#2A2E38"),
            .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal,
            .RowHeadersVisible = False, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False,
            .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing,
            .ColumnHeadersHeight = 36,
            .Font = New Font("Segoe UI", 9),
            .ContextMenuStrip = _contextMenu,
            .EnableHeadersVisualStyles = False
        }
        ' The 52-pixel height leaves room in each row for a line of text above the bar that
        ' DrawResourceCell paints near the bottom.
        _nodeGrid.RowTemplate.Height = 52
        With _nodeGrid.ColumnHeadersDefaultCellStyle
            .BackColor = ColorTranslator.FromHtml("#13151A")
            .ForeColor = ColorTranslator.FromHtml("#8B95A5")
            .Font = New Font("Segoe UI", 8.5, FontStyle.Bold)
            .SelectionBackColor = ColorTranslator.FromHtml("#13151A")
            .Padding = New Padding(8, 0, 0, 0)
        End With
        With _nodeGrid.DefaultCellStyle
            .BackColor = ColorTranslator.FromHtml("#1A1D23")
            .ForeColor = Color.White
            .SelectionBackColor = ColorTranslator.FromHtml("#001F2D")
            .SelectionForeColor = Color.White
            .Padding = New Padding(8, 4, 8, 4)
        End With
        ' Odd-indexed rows take this style; NodeGrid_CellPainting uses the same pair of colours by
        ' row parity, so painted and unpainted cells line up.
        With _nodeGrid.AlternatingRowsDefaultCellStyle
            .BackColor = ColorTranslator.FromHtml("#1E2229")
            .SelectionBackColor = ColorTranslator.FromHtml("#001F2D")
            .ForeColor = Color.White
        End With

        ' Columns must exist before LoadNodeGrid calls Rows.Add, because the values are matched to
        ' columns by position.
        BuildGridColumns()
        AddHandler _nodeGrid.CellPainting, AddressOf NodeGrid_CellPainting
        AddHandler _nodeGrid.CellDoubleClick, AddressOf NodeGrid_CellDoubleClick
        ' A right-click selects its row, so the context menu acts on the row clicked.
        AddHandler _nodeGrid.CellMouseDown, Sub(s, ev)
                                                If ev.Button = MouseButtons.Right AndAlso ev.RowIndex >= 0 Then
                                                    _nodeGrid.ClearSelection() : _nodeGrid.Rows(ev.RowIndex).Selected = True
                                                End If
                                            End Sub

        ' Docked controls are laid out from the last added to the first, so the header ends up
        ' topmost, followed by the legend and the toolbar, and the grid fills whatever is left.
        Me.Controls.Add(_nodeGrid)
        Me.Controls.Add(tb)
        Me.Controls.Add(legend)
        Me.Controls.Add(hdr)
    End Sub

    ''' <summary>
    ''' The same hex value sets both the text colour and the one-pixel flat border.
    ''' </summary>
    Private Function MakeToolButton(ByVal text As String, ByVal borderHex As String) As Button
        Dim btn As New Button() With {
            .Text = text, .Size = New Size(128, 30),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = ColorTranslator.FromHtml("#22262F"),
            .ForeColor = ColorTranslator.FromHtml(borderHex),
            .Font = New Font("Segoe UI", 8.5),
            .Cursor = Cursors.Hand
        }
        btn.FlatAppearance.BorderColor = ColorTranslator.FromHtml(borderHex)
        btn.FlatAppearance.BorderSize = 1
        Return btn
    End Function

    Private Sub BuildGridColumns()
        ' The order below fixes the cell positions that LoadNodeGrid's Rows.Add depends on: nine
        ' visible columns, then three hidden ones, twelve in all.
        _nodeGrid.Columns.Clear()

        Dim colState As New DataGridViewTextBoxColumn() With {
            .Name = "colState", .HeaderText = "", .DataPropertyName = "State",
            .Width = 24, .MinimumWidth = 24, .Resizable = DataGridViewTriState.False
        }
        _nodeGrid.Columns.Add(colState)

        Dim colName As New DataGridViewTextBoxColumn() With {
            .Name = "colName", .HeaderText = "NODE NAME", .DataPropertyName = "NodeName",
            .Width = 200
        }
        colName.DefaultCellStyle.Font = New Font("Segoe UI", 9.5, FontStyle.Bold)
        _nodeGrid.Columns.Add(colName)

        Dim colCluster As New DataGridViewTextBoxColumn() With {
            .Name = "colCluster", .HeaderText = "CLUSTER", .DataPropertyName = "ClusterName", .Width = 180
        }
        _nodeGrid.Columns.Add(colCluster)

        Dim colStatus As New DataGridViewTextBoxColumn() With {
            .Name = "colStatus", .HeaderText = "STATUS", .DataPropertyName = "State", .Width = 90
        }
        _nodeGrid.Columns.Add(colStatus)

        Dim colCPU As New DataGridViewTextBoxColumn() With {
            .Name = "colCPU", .HeaderText = "CPU USAGE", .DataPropertyName = "CPUUsagePct", .Width = 160
        }
        _nodeGrid.Columns.Add(colCPU)

        Dim colRAM As New DataGridViewTextBoxColumn() With {
            .Name = "colRAM", .HeaderText = "MEMORY", .DataPropertyName = "MemoryUsedGB", .Width = 160
        }
        _nodeGrid.Columns.Add(colRAM)

        Dim colVMs As New DataGridViewTextBoxColumn() With {
            .Name = "colVMs", .HeaderText = "VMs", .DataPropertyName = "VMCount", .Width = 60
        }
        colVMs.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        _nodeGrid.Columns.Add(colVMs)

        Dim colUptime As New DataGridViewTextBoxColumn() With {
            .Name = "colUptime", .HeaderText = "UPTIME", .DataPropertyName = "UptimeSeconds", .Width = 120
        }
        _nodeGrid.Columns.Add(colUptime)

        Dim colOS As New DataGridViewTextBoxColumn() With {
            .Name = "colOS", .HeaderText = "OS VERSION", .DataPropertyName = "OSVersion", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        }
        _nodeGrid.Columns.Add(colOS)

        ' These hidden columns take the last three values in each Rows.Add call: the node ID and
        ' the raw memory total and free percentage.
        For Each n In {"NodeID", "MemoryTotalGB", "MemoryFreePct"}
            Dim nc As New DataGridViewTextBoxColumn() With {.Name = "col" & n, .DataPropertyName = n, .Visible = False}
            _nodeGrid.Columns.Add(nc)
        Next
    End Sub

    ' ── Cluster Combo ─────────────────────────────────────────────────────
    Private Sub LoadClusterCombo()
        ' Index 0 is always the "All Clusters" entry with ID 0, and real clusters follow in the
        ' order GetAllClusters returns them.
        _clusterCombo.Items.Clear()
        _clusterCombo.Items.Add(New ClusterItem(0, "— All Clusters —"))
        Dim dt = DatabaseManager.GetAllClusters()
        For Each r As DataRow In dt.Rows
            _clusterCombo.Items.Add(New ClusterItem(CInt(r("ClusterID")), r("ClusterName").ToString()))
        Next
        Dim selected = False
        ' A cluster chosen earlier on another screen is selected again if it still exists; a stale
        ' ID falls through to "All Clusters".
        If frmMain.SelectedClusterID > 0 Then
            For Each ci In _clusterCombo.Items
                Dim item As ClusterItem = TryCast(ci, ClusterItem)
                If item IsNot Nothing AndAlso item.ID = frmMain.SelectedClusterID Then
                    _clusterCombo.SelectedItem = ci : selected = True : Exit For
                End If
            Next
        End If
        ' Setting SelectedIndex or SelectedItem raises SelectedIndexChanged, and that is what
        ' loads the grid.
        If Not selected AndAlso _clusterCombo.Items.Count > 0 Then _clusterCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Stores the choice both locally and in frmMain.SelectedClusterID, so the next screen that
    ''' reads that value opens on the same cluster.
    ''' </summary>
    Private Sub ClusterCombo_Changed(sender As Object, e As EventArgs)
        Dim sel As ClusterItem = TryCast(_clusterCombo.SelectedItem, ClusterItem)
        If sel IsNot Nothing Then
            _selectedClusterID = sel.ID
            frmMain.SelectedClusterID = sel.ID
            LoadNodeGrid()
        End If
    End Sub

    ' ── Grid Load ─────────────────────────────────────────────────────────
    Private Sub LoadNodeGrid()
        Try
            ' The ID is an Integer, so it can only insert digits into the SQL; 0 leaves the clause
            ' empty and every cluster is listed.
            Dim clusterFilter As String = If(_selectedClusterID > 0,
                $"AND n.ClusterID = {_selectedClusterID}", "")
            ' VMCount counts the VMs whose CurrentNodeName equals this node's name within the same
            ' cluster, so two nodes with the same name in different clusters are counted apart.
            Dim dt = DatabaseManager.ExecuteQuery(
                "SELECT n.NodeID, n.NodeName, c.ClusterName, n.State, " &
                "n.CPUUsagePct, n.MemoryTotalGB, n.MemoryUsedGB, n.MemoryFreePct, " &
                "n.UptimeSeconds, n.OSVersion, n.LastSeen, " &
                "(SELECT COUNT(*) FROM VirtualMachines v  WHERE v.CurrentNodeName = n.NodeName AND v.ClusterID = n.ClusterID) AS VMCount " &
                "FROM Nodes n INNER JOIN Clusters c ON n.ClusterID = c.ClusterID " &
                "WHERE 1=1 " & clusterFilter & " ORDER BY c.ClusterName, n.NodeName", Nothing)

            ' Rows are cleared before the loop, so if a row fails partway through, the grid keeps
            ' only the rows added before the failure.
            _nodeGrid.Rows.Clear()
            For Each r As DataRow In dt.Rows
                ' Null numeric fields become 0; a null uptime then shows as "—" through
                ' FormatUptime.
                Dim uptimeSec As Long = If(IsDBNull(r("UptimeSeconds")), 0L, CLng(r("UptimeSeconds")))
                Dim uptimeStr = FormatUptime(uptimeSec)
                Dim cpuPct As Double = If(IsDBNull(r("CPUUsagePct")), 0.0, CDbl(r("CPUUsagePct")))
                Dim memUsed As Double = If(IsDBNull(r("MemoryUsedGB")), 0.0, CDbl(r("MemoryUsedGB")))
                Dim memTotal As Double = If(IsDBNull(r("MemoryTotalGB")), 0.0, CDbl(r("MemoryTotalGB")))
                Dim memFreePct As Double = If(IsDBNull(r("MemoryFreePct")), 0.0, CDbl(r("MemoryFreePct")))
                Dim osVer As String = r("OSVersion").ToString()
                Dim vmCount As Integer = If(IsDBNull(r("VMCount")), 0, CInt(r("VMCount")))

                Dim rowIdx = _nodeGrid.Rows.Add(
                    "",                                           ' 0 State dot (painted)
                    r("NodeName").ToString(), r("ClusterName").ToString(), r("State").ToString(),
                    $"{cpuPct:F1}%",                              ' 4 CPU text
                    $"{memUsed:F1} / {memTotal:F1} GB",           ' 5 Memory text
                    vmCount.ToString(),                           ' 6 VMCount
                    uptimeStr,                                    ' 7 Uptime
                    osVer,                                        ' 8 OS
                    r("NodeID").ToString(),                       ' 9 hidden NodeID
                    $"{memTotal:F1}", $"{memFreePct:F1}"          ' 10,11 raw mem
                )

                ' MemUsedPct comes from the free percentage rather than from used over total: 30%
                ' free gives 70, and a null free value gives 0 free and so a full 100% bar.
                _nodeGrid.Rows(rowIdx).Tag = New NodeRowData() With {
                    .State = r("State").ToString(),
                    .CPUPct = cpuPct,
                    .MemUsedPct = Math.Max(0.0, 100.0 - memFreePct),
                    .MemUsedGB = memUsed,
                    .MemTotalGB = memTotal
                }
            Next

            Dim total = _nodeGrid.Rows.Count
            ' The match is case-sensitive, so only a state of exactly "Up" counts as online, while
            ' GetStateColor accepts any case.
            Dim online = _nodeGrid.Rows.Cast(Of DataGridViewRow)().Count(
                Function(rw) rw.Tag IsNot Nothing AndAlso CType(rw.Tag, NodeRowData).State = "Up")
            _lblNodeCount.Text = $"{online} of {total} node(s) online"
            _lblLastRefresh.Text = "Refreshed: " & DateTime.Now.ToString("HH:mm:ss")

        Catch ex As Exception
            ' Errors go into the node-count label instead of a dialog; the last-refresh label
            ' keeps its previous time.
            _lblNodeCount.Text = "Error loading nodes: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Example: 93784 seconds is 1 day, 2 h, 3 m, 4 s, which gives "1d 2h 3m"; 3700 gives "1h 1m";
    ''' 59 gives "0m"; 0 or less gives "—".
    ''' </summary>
    Private Function FormatUptime(ByVal seconds As Long) As String
        If seconds <= 0 Then Return "—"
        Dim ts = TimeSpan.FromSeconds(seconds)
        ' TotalDays is floored for the day count because ts.Hours holds only the part left over
        ' after whole days.
        If ts.TotalDays >= 1 Then
            Return $"{CInt(Math.Floor(ts.TotalDays))}d {ts.Hours}h {ts.Minutes}m"
        ElseIf ts.TotalHours >= 1 Then
            Return $"{ts.Hours}h {ts.Minutes}m"
        Else
            Return $"{ts.Minutes}m"
        End If
    End Function

    ' ── Painting ─────────────────────────────────────────────────────────
    Private Sub NodeGrid_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs)
        ' Header cells and rows without NodeRowData are left to the grid's default painting.
        If e.RowIndex < 0 OrElse _nodeGrid.Rows(e.RowIndex).Tag Is Nothing Then Return
        Dim nd = CType(_nodeGrid.Rows(e.RowIndex).Tag, NodeRowData)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Background
        Dim bgColor = If(e.State.HasFlag(DataGridViewElementStates.Selected),
            ColorTranslator.FromHtml("#001F2D"),
            If(e.RowIndex Mod 2 = 0,
               ColorTranslator.FromHtml("#1A1D23"),
               ColorTranslator.FromHtml("#1E2229")))
        ' Background and bottom border are drawn for every cell of a data row; in columns the
        ' Select below does not handle, Handled stays False and the grid then paints the cell
        ' itself.
        Using br As New SolidBrush(bgColor)
            g.FillRectangle(br, e.CellBounds)
        End Using

        ' Bottom border
        Using p As New Pen(ColorTranslator.FromHtml("#2A2E38"), 1)
            g.DrawLine(p, e.CellBounds.Left, e.CellBounds.Bottom - 1,
                e.CellBounds.Right, e.CellBounds.Bottom - 1)
        End Using

        ' Each handled case sets Handled so the grid does not draw the cell's text over the custom
        ' drawing.
        Select Case _nodeGrid.Columns(e.ColumnIndex).Name

            Case "colState"
                Dim stateColor = GetStateColor(nd.State)
                Using br As New SolidBrush(stateColor)
                    ' A 10-pixel dot, 4 pixels in from the left and centred vertically: Height \ 2
                    ' - 5 puts half of the dot above the midline.
                    g.FillEllipse(br, e.CellBounds.Left + 4, e.CellBounds.Top + e.CellBounds.Height \ 2 - 5, 10, 10)
                End Using
                e.Handled = True

            ' The bar colour follows the same value it displays, using GetResourceColor's 75 and
            ' 90 thresholds.
            Case "colCPU"
                Dim cpuText = $"{nd.CPUPct:F1}%"
                Dim barColor = GetResourceColor(nd.CPUPct)
                DrawResourceCell(g, e.CellBounds, nd.CPUPct, cpuText, barColor)
                e.Handled = True

            Case "colRAM"
                Dim memText = $"{nd.MemUsedGB:F1}/{nd.MemTotalGB:F1} GB"
                Dim barColor = GetResourceColor(nd.MemUsedPct)
                DrawResourceCell(g, e.CellBounds, nd.MemUsedPct, memText, barColor)
                e.Handled = True

            Case "colStatus"
                Dim stateColor = GetStateColor(nd.State)
                Using textBrush As New SolidBrush(stateColor), f As New Font("Segoe UI", 8.5, FontStyle.Bold), fmt As New StringFormat() With {
                        .Alignment = StringAlignment.Near,
                        .LineAlignment = StringAlignment.Center
                    }
                    g.DrawString(nd.State, f, textBrush,
                        New RectangleF(e.CellBounds.X + 8, e.CellBounds.Y,
                                       e.CellBounds.Width - 8, e.CellBounds.Height), fmt)
                End Using
                e.Handled = True

        End Select
    End Sub

    Private Sub DrawResourceCell(ByVal g As Graphics, ByVal bounds As Rectangle,
        ByVal pct As Double, ByVal text As String, ByVal barColor As Color)
        ' In a 52-pixel row the 6-pixel bar starts 38 pixels below the cell top, leaving 8 pixels
        ' under it; the text is drawn 8 pixels below the top.
        Dim barH = 6 : Dim barY = bounds.Top + bounds.Height - barH - 8
        Dim barX = bounds.Left + 8
        Dim barW = bounds.Width - 16
        ' Example: a 160-pixel cell gives barW 144, so 50% fills 72 pixels; 120% is capped at 100
        ' and fills 144.
        Dim fillW = CInt(barW * Math.Min(pct, 100) / 100.0)

        ' Text
        Using br As New SolidBrush(Color.White), f As New Font("Segoe UI", 8.5), fmt As New StringFormat() With {
                .Alignment = StringAlignment.Near,
                .LineAlignment = StringAlignment.Near
            }
            g.DrawString(text, f, br,
                New RectangleF(barX, bounds.Top + 8, barW, 20), fmt)
        End Using

        Using br As New SolidBrush(ColorTranslator.FromHtml("#2A2E38"))
            g.FillRectangle(br, barX, barY, barW, barH)
        End Using
        ' A zero or negative percentage gives fillW of 0 or less, so only the grey track is drawn.
        If fillW > 0 Then
            Using br As New SolidBrush(barColor)
                g.FillRectangle(br, barX, barY, fillW, barH)
            End Using
        End If
    End Sub

    Private Function GetStateColor(ByVal state As String) As Color
        ' The match ignores case, and a null state falls to Case Else through the ?. operator;
        ' "joining" has a colour but no legend entry.
        Select Case state?.ToLower()
            Case "up" : Return ColorTranslator.FromHtml("#00CC66")
            Case "down" : Return ColorTranslator.FromHtml("#FF4444")
            Case "paused" : Return ColorTranslator.FromHtml("#FFB300")
            Case "joining" : Return ColorTranslator.FromHtml("#00D4FF")
            Case Else : Return ColorTranslator.FromHtml("#555B66")
        End Select
    End Function

    ''' <summary>
    ''' 90 and above takes the first colour, 75 up to just under 90 the second, and anything lower,
    ''' negatives included, the third.
    ''' </summary>
    Private Function GetResourceColor(ByVal pct As Double) As Color
        If pct >= 90 Then Return ColorTranslator.FromHtml("#FF4444")
        If pct >= 75 Then Return ColorTranslator.FromHtml("#FFB300")
        Return ColorTranslator.FromHtml("#00D4FF")
    End Function

    ' ── Actions ──────────────────────────────────────────────────────────
    Private Function GetSelectedNodeName() As String
        ' MultiSelect is off, so there is at most one selected row; the name comes from the
        ' visible colName cell.
        If _nodeGrid.SelectedRows.Count = 0 Then Return Nothing
        Return _nodeGrid.SelectedRows(0).Cells("colName").Value?.ToString()
    End Function

    Private Function GetSelectedNodeData() As NodeRowData
        If _nodeGrid.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(_nodeGrid.SelectedRows(0).Tag, NodeRowData)
    End Function

    ''' <summary>
    ''' The toolbar buttons and the context menu share this handler, so both ask for confirmation
    ''' the same way.
    ''' </summary>
    Private Sub btnEvacuate_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim nodeName = GetSelectedNodeName()
        If nodeName Is Nothing Then
            MsgBox("Please select a node first.", vbExclamation) : Return
        End If
        Dim r = MsgBox($"Live migrate ALL VMs off '{nodeName}'?" &
            vbCrLf & "This will initiate Live Migration for each running VM.",
            vbQuestion + vbYesNo, "Evacuate Node")
        If r = vbYes Then EvacuateNode(nodeName)
    End Sub

    Private Sub btnPauseNode_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim nodeName = GetSelectedNodeName()
        If nodeName Is Nothing Then
            MsgBox("Please select a node first.", vbExclamation) : Return
        End If
        Dim r = MsgBox($"Pause cluster node '{nodeName}'?" & vbCrLf &
                       "No new workloads will be placed on this node.",
                       vbQuestion + vbYesNo, "Pause Node")
        ' Only an exact Yes goes on; any other answer leaves the node untouched.
        If r = vbYes Then SetClusterNodeState(nodeName, "Pause")
    End Sub

    ''' <summary>
    ''' Unlike Pause and Evacuate, Resume runs without a confirmation prompt.
    ''' </summary>
    Private Sub btnResumeNode_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim nodeName = GetSelectedNodeName()
        If nodeName Is Nothing Then
            MsgBox("Please select a node first.", vbExclamation) : Return
        End If
        SetClusterNodeState(nodeName, "Resume")
    End Sub

    Private Sub btnDetails_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim nodeName = GetSelectedNodeName()
        If nodeName Is Nothing Then
            MsgBox("Please select a node first.", vbExclamation) : Return
        End If
        ShowNodeDetails(nodeName)
    End Sub

    Private Sub ContextMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The menu passes its own sender on to the button handlers, which ignore sender and read
        ' the selected row.
        Dim mi = TryCast(sender, ToolStripMenuItem)
        If mi Is Nothing Then Return
        ' These actions work on the selected row, which the right-click that opened the menu
        ' selected.
        Select Case mi.Tag?.ToString()
            Case "Evacuate" : btnEvacuate_Click(sender, e)
            Case "Pause" : btnPauseNode_Click(sender, e)
            Case "Resume" : btnResumeNode_Click(sender, e)
            Case "Details" : btnDetails_Click(sender, e)
            ' Shows a message with the node name but neither changes screen nor applies a filter.
            Case "ViewVMs"
                Dim nodeName = GetSelectedNodeName()
                If nodeName IsNot Nothing Then
                    MsgBox($"Navigate to VM List and filter by node: {nodeName}", vbInformation, "Hyper-V This!")
                End If
        End Select
    End Sub

    Private Sub NodeGrid_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' A negative RowIndex means the header was double-clicked; a null cell value becomes
        ' Nothing, which ShowNodeDetails ignores.
        If e.RowIndex < 0 Then Return
        ShowNodeDetails(_nodeGrid.Rows(e.RowIndex).Cells("colName").Value?.ToString())
    End Sub

    ' ── Node Evacuation (Live Migration all VMs off node) ────────────────
    Private Sub EvacuateNode(ByVal nodeName As String)
        Try
            ' With no cluster found the ID is 0, GetClusterFQDN then returns an empty string, and
            ' the check below stops before any WMI connection.
            Dim clusterID = GetClusterIDForNode(nodeName)
            Dim clusterFQDN = GetClusterFQDN(clusterID)
            If String.IsNullOrEmpty(clusterFQDN) Then
                MsgBox("Could not determine cluster FQDN for this node.", vbExclamation) : Return
            End If

            ' Get all running VMs on this node, migrate them via cluster service
            Dim nodeScope As New ManagementScope(
                "\\" & nodeName & "\root\virtualization\v2",
                New ConnectionOptions() With {
                    .Impersonation = ImpersonationLevel.Impersonate,
                    .EnablePrivileges = True
                })
            ' The VM list is read from the node itself, while the migrations below are sent to the
            ' cluster name.
            nodeScope.Connect()

            ' The machines go to the cluster's other Up nodes in turn, chosen as frmMigrate does.
            Dim targets = DatabaseManager.GetNodesByCluster(clusterID).Rows.Cast(Of DataRow)().
                Where(Function(r) r("NodeName").ToString() <> nodeName AndAlso r("State").ToString() = "Up").
                Select(Function(r) r("NodeName").ToString()).ToList()
            ' Targets come from the State column stored in the database, excluding the node being
            ' emptied, so a node the database lists as Up is chosen even if it has since gone
            ' down.
            If targets.Count = 0 Then
                MsgBox($"No other node of this cluster is Up to take the VMs of '{nodeName}'.", vbExclamation) : Return
            End If

            ' vmCount and failed.Count together count the calls made so far, and their sum picks
            ' the next target in rotation.
            Dim vmCount = 0
            Dim failed As New List(Of String)
            ' EnabledState 2 is Enabled in the CIM standard these WMI classes follow; the Caption
            ' filter leaves out the host's own entry in Msvm_ComputerSystem.
            Using searcher As New ManagementObjectSearcher(nodeScope,
                New ObjectQuery("SELECT Name, ElementName FROM Msvm_ComputerSystem WHERE Caption='Virtual Machine' AND EnabledState=2"))
                For Each vm As ManagementObject In searcher.Get()
                    ' A failure for one machine is noted so the rest are still tried, and that
                    ' machine is not added to vmCount but named in the message below.
                    Try
                        ' Use cluster-aware live migration
                        Dim clScope As New ManagementScope(
                            $"\\{clusterFQDN}\root\virtualization\v2")
                        clScope.Connect()

                        Using cSearcher As New ManagementObjectSearcher(
                            clScope, New ObjectQuery("SELECT * FROM Msvm_VirtualSystemMigrationService"))
                            For Each migSvc As ManagementObject In cSearcher.Get()
                                Dim mp = migSvc.GetMethodParameters("MigrateVirtualSystemToHost")
                                mp("ComputerSystem") = vm.Path.Path
                                ' Round robin over targets: with targets A and B, the first call
                                ' goes to A, the second to B, the third to A, and a failed call
                                ' still moves the rotation on.
                                mp("DestinationHost") = targets((vmCount + failed.Count) Mod targets.Count)
                                Dim rc = CInt(migSvc.InvokeMethod("MigrateVirtualSystemToHost", mp, Nothing)("ReturnValue"))
                                ' This counts each call that returned 0 (done) or 4096 (job
                                ' started), once per migration service instance found, so the
                                ' total is migrations initiated, not completed.
                                If rc = 0 OrElse rc = 4096 Then vmCount += 1 Else failed.Add($"{vm("ElementName")} (code {rc})")
                            Next
                        End Using
                    Catch ex As Exception
                        ' A failure here names the machine once, even if some migration calls for
                        ' it had already been made.
                        failed.Add($"{vm("ElementName")} ({ex.Message})")
                    End Try
                Next
            End Using

            ' The icon becomes a warning when any machine is listed as not moved, and the grid is
            ' reloaded in either case.
            MsgBox($"Evacuation initiated for {vmCount} VM(s) on '{nodeName}'." & vbCrLf &
                   If(failed.Count > 0, "Not moved: " & String.Join(", ", failed) & vbCrLf, "") &
                   "Migration status will update on next poll.", If(failed.Count > 0, vbExclamation, vbInformation), "Evacuate Node")
            LoadNodeGrid()

        Catch ex As Exception
            MsgBox("Evacuation error: " & ex.Message, vbCritical, "Hyper-V This!")
        End Try
    End Sub

    Private Sub SetClusterNodeState(ByVal nodeName As String, ByVal action As String)
        Try
            Dim clusterID = GetClusterIDForNode(nodeName)
            Dim clusterFQDN = GetClusterFQDN(clusterID)
            ' Connects to the cluster's MSCluster namespace through the cluster FQDN, not to the
            ' node itself.
            Dim scope As New ManagementScope("\\" & clusterFQDN & "\root\MSCluster",
                New ConnectionOptions() With {.Impersonation = ImpersonationLevel.Impersonate, .EnablePrivileges = True})
            scope.Connect()

            ' Backslashes are doubled before quotes are escaped so the added backslashes are not
            ' doubled again: a'b becomes a\'b inside the WQL string.
            Dim safeName As String = nodeName.Replace("\", "\\").Replace("'", "\'")
            Using s As New ManagementObjectSearcher(scope,
                New ObjectQuery($"SELECT * FROM MSCluster_Node WHERE Name='{safeName}'"))
                For Each node As ManagementObject In s.Get()
                    If action = "Pause" Then
                        node.InvokeMethod("Pause", Nothing)
                    ElseIf action = "Resume" Then
                        node.InvokeMethod("Resume", Nothing)
                    End If
                Next
            End Using

            ' The alert is written even when no MSCluster_Node matched the name, or when the
            ' action was neither Pause nor Resume.
            DatabaseManager.InsertAlert(clusterID, "Info", "NodeAction", nodeName,
                                         $"Node '{nodeName}' {action} initiated by operator.")
            ' Blocks the UI thread for 1.5 seconds before the grid is read again.
            Thread.Sleep(1500)
            LoadNodeGrid()

        Catch ex As Exception
            MsgBox($"Could not {action} node: " & ex.Message, vbCritical, "Hyper-V This!")
        End Try
    End Sub

    Private Sub ShowNodeDetails(ByVal nodeName As String)
        If String.IsNullOrEmpty(nodeName) Then Return
        ' The Using block disposes the modal dialog once it closes.
        Using dlg As New frmNodeDetail(nodeName, GetClusterIDForNode(nodeName))
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Function GetClusterIDForNode(ByVal nodeName As String) As Integer
        ' When one cluster is chosen, every node in the grid belongs to it, so no query is needed;
        ' under "All Clusters" the name is looked up instead.
        If _selectedClusterID > 0 Then Return _selectedClusterID
        Dim val = DatabaseManager.ExecuteScalar(
            "SELECT TOP 1 ClusterID FROM Nodes WHERE NodeName = @n",
            New SqlParameter("@n", nodeName))
        ' No row or a null value gives 0, which the callers treat as no cluster; if the same name
        ' exists in several clusters, TOP 1 returns whichever row the server returns first.
        Return If(val Is Nothing OrElse IsDBNull(val), 0, CInt(val))
    End Function

    Private Function GetClusterFQDN(ByVal clusterID As Integer) As String
        ' ID 0 is the "no cluster" result of GetClusterIDForNode and returns an empty string
        ' without querying.
        If clusterID = 0 Then Return ""
        Dim val = DatabaseManager.ExecuteScalar(
            "SELECT ClusterFQDN FROM Clusters WHERE ClusterID = @id",
            New SqlParameter("@id", clusterID))
        Return If(val Is Nothing OrElse IsDBNull(val), "", val.ToString())
    End Function

End Class
