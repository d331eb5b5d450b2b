' Builds a cluster monitoring dashboard entirely in code when the form loads, then fills it from
' database queries and the anomaly engine. The load order matters: BuildLayout creates every panel
' and tile field, LoadClusterCombo fills the selector, and RefreshData runs LoadDashboard, which
' rebuilds the tiles, anomaly cards, node health cards and the two feeds. The chosen cluster is
' kept in _selectedClusterID, where 0 means all clusters, and every loader turns it into an SQL
' filter. Changing the combo also writes the ID back to frmMain.SelectedClusterID, so the choice
' is shared with the rest of the program. Each loader catches its own exceptions, so a failing
' section does not stop the sections after it.
Imports System.Drawing.Drawing2D

Partial Public Class frmDashboard
    Implements IRefreshable

    ' ---- State ----
    Private _selectedClusterID As Integer = 0

    ' ---- UI Controls ----
    Private _tilePanel As FlowLayoutPanel
    ''' <summary>
    ''' Container panels that the loaders clear and refill; they are only created in BuildLayout, so
    ''' no loader may run before it.
    ''' </summary>
    Private _nodeHealthPanel As Panel
    Private _alertFeedPanel As Panel
    Private _movementFeedPanel As Panel
    Private _anomalyPanel As Panel
    Private _clusterCombo As ComboBox

    ' Summary tile values
    Private _tileVMRunning As DashboardTile
    ''' <summary>
    ''' Each tile is created once in BuildLayout and afterwards only changed through SetValue in
    ''' LoadTiles.
    ''' </summary>
    Private _tileVMStopped As DashboardTile
    Private _tileNodes As DashboardTile
    Private _tileAlerts As DashboardTile
    Private _tileCSVWarn As DashboardTile
    Private _tileMovements As DashboardTile

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Selecting an item in LoadClusterCombo raises SelectedIndexChanged, which already runs
    ''' LoadDashboard through ClusterCombo_Changed, so on first load the sections are built there
    ''' and again by RefreshData.
    ''' </summary>
    Private Sub frmDashboard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Explicitly set dark background
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        ' BuildLayout must come first because LoadClusterCombo and every loader use the controls
        ' it creates.
        BuildLayout()
        LoadClusterCombo()
        RefreshData()   ' loads data immediately so tab is never blank
    End Sub

    ' =====================================================================
    ' REFRESH
    ' =====================================================================
    Public Sub RefreshData() Implements IRefreshable.RefreshData
        ' Callers of IRefreshable may reach this after the form is closed, and touching controls
        ' of a disposed form would throw.
        If Me.IsDisposed Then Return
        ' When called from a background thread, the call is marshalled to the UI thread and waits
        ' there; the Return stops the body from also running on the calling thread.
        If Me.InvokeRequired Then
            Me.Invoke(Sub() Me.RefreshData()) : Return
        End If
        LoadDashboard()
    End Sub

    ' =====================================================================
    ' LAYOUT CONSTRUCTION
    ' =====================================================================
    Private Sub BuildLayout()
        ' Removes whatever the form already holds, so only the layout built below is shown.
        Controls.Clear()

        ' Top bar with page title + cluster selector
        Dim topBar As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 56,
            .BackColor = ColorTranslator.FromHtml("#13151A"),
            .Padding = New Padding(16, 0, 16, 0)
        }

        ' The title, caption and combo use fixed positions inside the top bar rather than docking,
        ' with the caption at x 300 and the combo just after it at x 356.
        Dim lblTitle As New Label With {
            .Text = "Cluster Dashboard",
            .Font = New Font("Segoe UI", 13, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(16, 16)
        }

        Dim lblClusterLabel As New Label With {
            .Text = "Cluster:",
            .Font = New Font("Segoe UI", 9),
            .ForeColor = ColorTranslator.FromHtml("#8B95A5"),
            .AutoSize = True,
            .Location = New Point(300, 19)
        }

        ' DropDownList stops the user from typing free text, so the selected item is always one of
        ' the ClusterItem entries the handler casts to.
        _clusterCombo = New ComboBox With {
            .Location = New Point(356, 15),
            .Size = New Size(260, 26),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Segoe UI", 9.5F),
            .BackColor = ColorTranslator.FromHtml("#22262F"),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Name = "cboCluster"
        }
        ' The handler is attached before LoadClusterCombo fills the list, so the first selection
        ' made there already triggers a data load.
        AddHandler _clusterCombo.SelectedIndexChanged, AddressOf ClusterCombo_Changed

        topBar.Controls.Add(lblTitle)
        topBar.Controls.Add(lblClusterLabel)
        topBar.Controls.Add(_clusterCombo)

        ' Scrollable content area — Panel with AutoScroll, inner FlowLayoutPanel grows freely
        Dim scrollArea As New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = ColorTranslator.FromHtml("#1A1D23"),
            .Padding = New Padding(16)
        }

        ' Summary tile row
        _tilePanel = New FlowLayoutPanel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Location = New Point(16, 16),
            .Width = Me.ClientSize.Width - 48,  ' set initial width
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BackColor = Color.Transparent
        }

        ' Every tile starts at "0" and keeps that value until LoadTiles succeeds; its colour is
        ' given as an HTML hex string.
        _tileVMRunning = New DashboardTile("VMs Running", "0", "#00CC66", "💻")
        _tileVMStopped = New DashboardTile("VMs Stopped", "0", "#FFB300", "⏹")
        _tileNodes = New DashboardTile("Nodes Online", "0", "#00D4FF", "🖥")
        _tileAlerts = New DashboardTile("Active Alerts", "0", "#FF4444", "🔔")
        _tileCSVWarn = New DashboardTile("CSV Warnings", "0", "#FF8C00", "💿")
        _tileMovements = New DashboardTile("VM Moves Today", "0", "#9B59B6", "🔀")

        ' Tiles are added in this fixed order, and the flow panel wraps them to a new row when the
        ' width is too small.
        For Each tile In {_tileVMRunning, _tileVMStopped, _tileNodes,
                        _tileAlerts, _tileCSVWarn, _tileMovements}
            _tilePanel.Controls.Add(tile)
        Next

        Dim lblAnomalySection As New Label With {
            .Text = "ANOMALY DETECTION",
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True
        }
        ' Grow-and-shrink autosizing lets the panel's height follow the cards that LoadAnomalies
        ' places at absolute positions inside it.
        _anomalyPanel = New Panel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = Color.Transparent
        }

        ' Node health section
        Dim lblNodeHealth As New Label With {
        .Text = "NODE HEALTH",
        .Font = New Font("Segoe UI", 8, FontStyle.Bold),
        .ForeColor = ColorTranslator.FromHtml("#555B66"),
        .AutoSize = True
    }
        ' Sized the same way as the anomaly panel, so its height follows the node cards stacked
        ' inside it.
        _nodeHealthPanel = New Panel With {
    .AutoSize = True,
    .AutoSizeMode = AutoSizeMode.GrowAndShrink,
    .BackColor = Color.Transparent
}

        ' Alerts + movements side by side
        Dim bottomRow As New TableLayoutPanel With {
            .ColumnCount = 2,
            .RowCount = 1,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
        }
        ' Two 50 percent columns split the bottom row evenly between the alert feed and the
        ' movement feed.
        bottomRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        bottomRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        bottomRow.BackColor = Color.Transparent
        ' Width is taken from the form's client width at build time, minus 48, the same as the
        ' tile row.
        bottomRow.Width = Me.ClientSize.Width - 48  ' match content width

        ' The right padding here and the left padding on the movement column leave an 8 px gap on
        ' each side of the column border.
        Dim alertsPanel As New Panel With {
     .AutoSize = True,
     .Padding = New Padding(0, 0, 8, 0)
 }
        Dim lblAlerts As New Label With {
     .Text = "RECENT ALERTS",
     .Font = New Font("Segoe UI", 8, FontStyle.Bold),
     .ForeColor = ColorTranslator.FromHtml("#555B66"),
     .AutoSize = True,
     .Dock = DockStyle.Top
         }
        _alertFeedPanel = New Panel With {
     .Dock = DockStyle.Top,
     .AutoSize = True,
     .AutoSizeMode = AutoSizeMode.GrowAndShrink,
     .BackColor = Color.Transparent
 }

        ' Docking is applied from the last-added control backward, so adding the feed before its
        ' heading puts the heading on top with the feed below it.
        alertsPanel.Controls.Add(_alertFeedPanel)
        alertsPanel.Controls.Add(lblAlerts)

        Dim mvtPanel As New Panel With {
            .AutoSize = True,
            .Padding = New Padding(8, 0, 0, 0)
        }
        Dim lblMvts As New Label With {
            .Text = "RECENT VM MOVEMENTS",
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True,
            .Dock = DockStyle.Top
        }
        _movementFeedPanel = New Panel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = Color.Transparent
        }
        ' Same order as the alert column: the feed is added first so the heading docks above it.
        mvtPanel.Controls.Add(_movementFeedPanel)
        mvtPanel.Controls.Add(lblMvts)

        bottomRow.Controls.Add(alertsPanel, 0, 0)
        bottomRow.Controls.Add(mvtPanel, 1, 0)

        ' Empty fixed-height labels make the vertical gaps between sections in the top-down flow.
        Dim spacerAfterTiles As New Label With {.Height = 12, .AutoSize = False, .Dock = DockStyle.None,
    .BackColor = Color.Transparent}
        Dim spacerAfterAnomalies As New Label With {.Height = 16, .AutoSize = False, .Dock = DockStyle.None,
    .BackColor = Color.Transparent}
        Dim spacerAfterNodeHealth As New Label With {.Height = 16, .AutoSize = False, .Dock = DockStyle.None,
    .BackColor = Color.Transparent}

        ' A top-down, non-wrapping flow stacks the sections in the order they are added; its
        ' height grows with its contents, so only the outer scroll area scrolls. The starting
        ' width of 1000 is replaced by the scroll area's width on each resize.
        Dim content As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.TopDown,
            .Dock = DockStyle.None,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .AutoScroll = False,
            .WrapContents = False,
            .BackColor = Color.Transparent,
            .Width = 1000
        }

        ' This add order is the on-screen order: tiles, anomalies, node health, then the two feeds
        ' side by side.
        content.Controls.Add(_tilePanel)
        content.Controls.Add(spacerAfterTiles)
        content.Controls.Add(lblAnomalySection)
        content.Controls.Add(_anomalyPanel)
        content.Controls.Add(spacerAfterAnomalies)
        content.Controls.Add(lblNodeHealth)
        content.Controls.Add(_nodeHealthPanel)
        content.Controls.Add(spacerAfterNodeHealth)
        content.Controls.Add(bottomRow)

        ' The resize handler below keeps the content 4 px narrower than the scroll area's client
        ' width.
        scrollArea.Controls.Add(content)

        ' Stretch content to match visible scroll area width
        AddHandler scrollArea.Resize, Sub(s, e) content.Width = scrollArea.ClientSize.Width - 4

        ' The fill area is added before the top bar, so the top bar docks first and the scroll
        ' area takes the space left under it.
        Controls.Add(scrollArea)
        Controls.Add(topBar)

    End Sub

    ' =====================================================================
    ' CLUSTER COMBO
    ' =====================================================================
    Private Sub LoadClusterCombo()
        ' Clearing first means repeated calls don't duplicate entries. The ID 0 entry stands for
        ' all clusters and matches the loaders, which add no filter when the ID is 0.
        _clusterCombo.Items.Clear()
        _clusterCombo.Items.Add(New ClusterItem(0, "— All Clusters —"))
        ' One entry is added per cluster row, built from its ClusterID and ClusterName.
        Dim dt = DatabaseManager.GetAllClusters()
        For Each row As DataRow In dt.Rows
            _clusterCombo.Items.Add(New ClusterItem(CInt(row("ClusterID")), row("ClusterName").ToString()))
        Next

        ' Pre-select the cluster that was chosen from the Clusters tab
        Dim preSelect As Boolean = False
        ' Only a positive shared ID is searched for; the scan compares IDs and skips any item that
        ' is not a ClusterItem.
        If frmMain.SelectedClusterID > 0 Then
            For Each itm As Object In _clusterCombo.Items
                Dim ci = TryCast(itm, ClusterItem)
                If ci IsNot Nothing AndAlso ci.ID = frmMain.SelectedClusterID Then
                    ' Setting SelectedItem raises SelectedIndexChanged, which loads the dashboard
                    ' for this cluster.
                    _clusterCombo.SelectedItem = ci
                    preSelect = True
                    Exit For
                End If
            Next
        End If
        ' Falls back to the all-clusters entry, for example when the shared ID is 5 but no cluster
        ' with ID 5 is left in the list.
        If Not preSelect AndAlso _clusterCombo.Items.Count > 0 Then _clusterCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' SelectedItem is Nothing when the selection is cleared, and then nothing is loaded and both
    ''' IDs keep their old values.
    ''' </summary>
    Private Sub ClusterCombo_Changed(sender As Object, e As EventArgs)
        Dim item = TryCast(_clusterCombo.SelectedItem, ClusterItem)
        If item IsNot Nothing Then
            _selectedClusterID = item.ID
            ' Keep global in sync when user changes the combo directly
            frmMain.SelectedClusterID = item.ID
            ' Called directly rather than through RefreshData because this handler already runs on
            ' the UI thread.
            LoadDashboard()
        End If
    End Sub

    ''' <summary>
    ''' The combo has no DisplayMember, so it shows each entry through ToString, which returns Name.
    ''' </summary>
    Private Class ClusterItem
        Public Property ID As Integer
        Public Property Name As String
        Public Sub New(id As Integer, name As String)
            Me.ID = id : Me.Name = name
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ' =====================================================================
    ' DATA LOADING
    ' =====================================================================
    Private Sub LoadDashboard()
        ' Every section reads _selectedClusterID, so the ID must be set before this runs.
        LoadTiles()
        LoadAnomalies()
        LoadNodeHealth()
        LoadAlertFeed()
        LoadMovementFeed()
    End Sub

    Private Sub LoadTiles()
        Try
            ' The filter is appended after an existing condition, so it starts with AND; an ID of
            ' 3 gives "WHERE State='Running' AND ClusterID = 3", and 0 gives no filter.
            Dim clusterFilter As String = If(_selectedClusterID > 0, $"AND ClusterID = {_selectedClusterID}", "")

            ' If returns 0 when ExecuteScalar gives Nothing, and CInt then converts the count.
            Dim vmRunCount As Integer = CInt(If(DatabaseManager.ExecuteScalar(
                $"SELECT COUNT(*) FROM VirtualMachines WHERE State='Running' {clusterFilter}", Nothing), 0))
            Dim vmStopCount As Integer = CInt(If(DatabaseManager.ExecuteScalar(
                $"SELECT COUNT(*) FROM VirtualMachines WHERE State='Stopped' {clusterFilter}", Nothing), 0))
            Dim nodesOnline As Integer = CInt(If(DatabaseManager.ExecuteScalar(
                $"SELECT COUNT(*) FROM Nodes WHERE State='Up' {clusterFilter}", Nothing), 0))
            ' WHERE 1=1 gives the AND filter something to attach to when no other condition is
            ' needed.
            Dim nodesTotal As Integer = CInt(If(DatabaseManager.ExecuteScalar(
                $"SELECT COUNT(*) FROM Nodes WHERE 1=1 {clusterFilter}", Nothing), 0))
            Dim alertCount As Integer = CInt(If(DatabaseManager.ExecuteScalar(
                $"SELECT COUNT(*) FROM AlertLog WHERE IsResolved=0 {clusterFilter}", Nothing), 0))
            ' A volume counts if it is not Online or has less than 15 percent free, and counts
            ' once if both hold. The parentheses keep the OR together so the cluster filter
            ' applies to both parts.
            Dim csvWarn As Integer = CInt(If(DatabaseManager.ExecuteScalar(
            "SELECT COUNT(*) FROM CSVVolumes WHERE " &
            $"(State<>'Online' OR FreeSpacePct < 15) {clusterFilter}", Nothing), 0))
            ' Only the date part of DetectedAt is compared with the database server's current
            ' date, so only moves since that server's midnight count.
            Dim movCount As Integer = CInt(If(DatabaseManager.ExecuteScalar(
            "SELECT COUNT(*) FROM VMMovementLog WHERE " &
            $"CAST(DetectedAt AS DATE) = CAST(GETDATE() AS DATE) {clusterFilter}", Nothing), 0))

            ' All queries run before any tile is set, so a failure in any query leaves every tile
            ' showing its previous value.
            _tileVMRunning.SetValue(vmRunCount.ToString())
            _tileVMStopped.SetValue(vmStopCount.ToString())
            ' Shows online and total nodes together, for example "3/4".
            _tileNodes.SetValue($"{nodesOnline}/{nodesTotal}")
            _tileAlerts.SetValue(alertCount.ToString())
            _tileCSVWarn.SetValue(csvWarn.ToString())
            _tileMovements.SetValue(movCount.ToString())
        Catch ex As Exception
            ' Suppress tile errors on dashboard
        End Try
    End Sub

    Private Sub LoadAnomalies()
        ' The panel is emptied before the engine is called, so if the engine throws, the catch
        ' below leaves the section blank.
        _anomalyPanel.SuspendLayout()
        _anomalyPanel.Controls.ClearAndDispose()
        Try
            Dim anomalies = AnomalyEngine.GetRecentAnomalies(_selectedClusterID)
            ' ResumeLayout must be called here because the early Return skips the call at the end.
            If anomalies.Count = 0 Then
                Dim ok As New Label With {
                .Text = "✔  No anomalies detected",
                .ForeColor = ColorTranslator.FromHtml("#00CC66"),
                .Font = New Font("Segoe UI", 9),
                .AutoSize = True,
                .Location = New Point(0, 4)
            }
                _anomalyPanel.Controls.Add(ok)
                _anomalyPanel.ResumeLayout(True)
                Return
            End If
            Dim yPos As Integer = 0
            ' At most 8 cards are shown, stacked 6 px apart; with 48 px cards they sit at y 0, 54,
            ' 108 and so on.
            For Each a In anomalies.Take(8)
                Dim card = BuildAnomalyCard(a)
                card.Location = New Point(0, yPos)
                _anomalyPanel.Controls.Add(card)
                yPos += card.Height + 6
            Next
            ' With 11 anomalies, 8 cards are drawn and this label reads "... and 3 more
            ' anomalies", 2 px below the last card's gap.
            If anomalies.Count > 8 Then
                Dim more As New Label With {
                .Text = $"... and {anomalies.Count - 8} more anomalies",
                .ForeColor = ColorTranslator.FromHtml("#8B95A5"),
                .Font = New Font("Segoe UI", 8),
                .AutoSize = True,
                .Location = New Point(0, yPos + 2)
            }
                _anomalyPanel.Controls.Add(more)
            End If
        Catch
        End Try
        ' Runs after both success and a caught failure, balancing the SuspendLayout above.
        _anomalyPanel.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Only the exact string "Critical" gets the red scheme; any other severity, "Warning"
    ''' included, gets amber.
    ''' </summary>
    Private Function BuildAnomalyCard(a As AnomalyResult) As Panel
        Dim severityColor = If(a.Severity = "Critical",
        ColorTranslator.FromHtml("#FF4444"),
        ColorTranslator.FromHtml("#FFB300"))
        Dim bgColor = If(a.Severity = "Critical",
        ColorTranslator.FromHtml("#1F1418"),
        ColorTranslator.FromHtml("#1F1C10"))

        ' Cards have a fixed 900 px width whatever the window size.
        Dim card As New Panel With {.Size = New Size(900, 48), .BackColor = bgColor}

        ' A 3 px strip on the left edge shows the severity colour.
        Dim accent As New Panel With {
        .Size = New Size(3, 48),
        .Location = New Point(0, 0),
        .BackColor = severityColor
    }

        Dim lblIcon As New Label With {
        .Text = GetAnomalyIcon(a.AnomalyType), .Font = New Font("Segoe UI", 11),
        .ForeColor = severityColor, .AutoSize = True, .Location = New Point(14, 13)
    }

        Dim lblMsg As New Label With {
        .Text = a.Message, .Font = New Font("Segoe UI", 9),
        .ForeColor = Color.White, .AutoSize = True, .Location = New Point(52, 8)
    }

        ' The severity and the type label share the second line at y 28; the message is on the
        ' first line.
        Dim lblSev As New Label With {
        .Text = a.Severity.ToUpper(), .Font = New Font("Segoe UI", 7.5, FontStyle.Bold),
        .ForeColor = severityColor, .AutoSize = True, .Location = New Point(52, 28)
    }

        Dim typeLabel As New Label With {
        .Text = GetAnomalyTypeLabel(a.AnomalyType),
        .Font = New Font("Segoe UI", 7.5), .ForeColor = ColorTranslator.FromHtml("#555B66"),
        .AutoSize = True, .Location = New Point(110, 28)
    }

        card.Controls.AddRange({accent, lblIcon, lblMsg, lblSev, typeLabel})

        ' Draws a 1 px border in the severity colour at alpha 60; the minus 1 keeps the right and
        ' bottom edges inside the card so they are not clipped.
        AddHandler card.Paint, Sub(sender As Object, ev As PaintEventArgs)
                                   Dim g As Graphics = ev.Graphics
                                   Using pen As New Pen(Color.FromArgb(60, severityColor), 1)
                                       g.DrawRectangle(pen, New Rectangle(0, 0, card.Width - 1, card.Height - 1))
                                   End Using
                               End Sub
        Return card
    End Function

    ''' <summary>
    ''' Type names match case-sensitively, and any unknown type gets the generic warning icon.
    ''' </summary>
    Private Function GetAnomalyIcon(aType As String) As String
        Select Case aType
            Case "CPUSpike" : Return "⚡"
            Case "MemorySpike" : Return "🧠"
            Case "VMCountHigh", "VMCountLow" : Return "🖥"
            Case "CSVCriticalSpace", "CSVLowSpace" : Return "💿"
            Case Else : Return "⚠"
        End Select
    End Function

    ''' <summary>
    ''' Same matching as GetAnomalyIcon, with "Anomaly" for unknown types.
    ''' </summary>
    Private Function GetAnomalyTypeLabel(aType As String) As String
        Select Case aType
            Case "CPUSpike" : Return "CPU anomaly"
            Case "MemorySpike" : Return "Memory anomaly"
            Case "VMCountHigh" : Return "VM count — above normal"
            Case "VMCountLow" : Return "VM count — below normal"
            Case "CSVCriticalSpace" : Return "Critical disk space"
            Case "CSVLowSpace" : Return "Low disk space"
            Case Else : Return "Anomaly"
        End Select
    End Function

    Private Sub LoadNodeHealth()
        Try
            ' This query has no other condition, so the filter starts with WHERE, and it uses the
            ' n alias because both joined tables have a ClusterID column.
            Dim clusterFilter As String = If(_selectedClusterID > 0, $"WHERE n.ClusterID = {_selectedClusterID}", "")
            ' The inner join leaves out nodes without a matching Clusters row, and rows are sorted
            ' by cluster name, then node name.
            Dim dt = DatabaseManager.ExecuteQuery(
            "SELECT n.NodeName, n.State, n.CPUUsagePct, n.MemoryFreePct, " &
            "n.MemoryTotalGB, n.MemoryUsedGB, c.ClusterName " &
            "FROM Nodes n INNER JOIN Clusters c ON n.ClusterID = c.ClusterID " &
            $"{clusterFilter} " &
            "ORDER BY c.ClusterName, n.NodeName", Nothing)
            ' The query runs before the panel is cleared, so if it fails the previous cards stay
            ' visible.
            _nodeHealthPanel.SuspendLayout()
            _nodeHealthPanel.Controls.ClearAndDispose()
            Dim yPos As Integer = 0
            For Each row As DataRow In dt.Rows
                Dim card = BuildNodeHealthCard(row)
                card.Location = New Point(0, yPos)
                _nodeHealthPanel.Controls.Add(card)
                ' Cards are 72 px high with an 8 px gap, so they sit at y 0, 80, 160 and so on.
                yPos += card.Height + 8
            Next
            ' With no rows only this hint is shown; no cards were added by the loop.
            If dt.Rows.Count = 0 Then
                Dim noData As New Label With {
                .Text = "No nodes discovered yet. Add a cluster and wait for the first poll.",
                .ForeColor = ColorTranslator.FromHtml("#555B66"),
                .Font = New Font("Segoe UI", 9),
                .AutoSize = True,
                .Location = New Point(0, 0)
            }
                _nodeHealthPanel.Controls.Add(noData)
            End If
        Catch ex As Exception
        Finally
            ' Finally makes sure layout resumes even if the query or a card throws.
            _nodeHealthPanel.ResumeLayout(True)
        End Try
    End Sub

    Private Function BuildNodeHealthCard(row As DataRow) As Panel
        ' Null CPU and free-memory values become 0, so a node with a null MemoryFreePct shows 100
        ' percent used memory.
        Dim cpuPct As Double = If(IsDBNull(row("CPUUsagePct")), 0, CDbl(row("CPUUsagePct")))
        Dim memFreePct As Double = If(IsDBNull(row("MemoryFreePct")), 0, CDbl(row("MemoryFreePct")))
        Dim memUsedPct As Double = 100 - memFreePct   ' MemoryFreePct → used = inverse
        Dim name As String = row("NodeName").ToString()
        Dim state As String = row("State").ToString()
        Dim cluster As String = row("ClusterName").ToString()
        ' Memory figures are shown with one decimal, for example 12.345 becomes "12.3", or "?"
        ' when the column is null.
        Dim memUsedGB As String = If(IsDBNull(row("MemoryUsedGB")), "?", $"{CDbl(row("MemoryUsedGB")):F1}")
        Dim memTotalGB As String = If(IsDBNull(row("MemoryTotalGB")), "?", $"{CDbl(row("MemoryTotalGB")):F1}")
        ' State matching ignores case and covers both node and VM state words.
        Dim stateColor = GetStateColor(state)

        Dim card As New Panel With {.Size = New Size(900, 72),
                                .BackColor = ColorTranslator.FromHtml("#22262F"),
                                .Padding = New Padding(14, 10, 14, 10)}

        Dim dot As New Label With {
            .Text = "●", .ForeColor = stateColor, .Font = New Font("Segoe UI", 10),
            .AutoSize = True, .Location = New Point(12, 26)
        }
        Dim lblName As New Label With {
            .Text = name, .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True, .Location = New Point(30, 12)
        }
        Dim lblCluster As New Label With {
            .Text = cluster, .Font = New Font("Segoe UI", 8),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True, .Location = New Point(30, 34)
        }
        Dim lblState As New Label With {
            .Text = state, .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = stateColor, .AutoSize = True, .Location = New Point(200, 26)
        }

        ' CPU bar
        Dim cpuPctInt As Integer = Math.Min(CInt(cpuPct), 100)
        ' The label shows the unrounded percentage with no decimals, while the bar gets the
        ' integer value capped at 100, so a reading of 104.2 shows as "104%" with a full bar.
        Dim lblCPU As New Label With {
        .Text = $"CPU  {cpuPct:F0}%", .Font = New Font("Segoe UI", 8),
        .ForeColor = ColorTranslator.FromHtml("#8B95A5"),
        .AutoSize = True, .Location = New Point(320, 12)
    }
        ' The bar colour comes from the unrounded percentage through the 75 and 90 thresholds in
        ' GetResourceColor.
        Dim cpuBar As New ResourceBar(cpuPctInt, GetResourceColor(cpuPct))
        cpuBar.Location = New Point(320, 32)
        cpuBar.Size = New Size(180, 12)

        ' RAM bar — use used % not free %
        Dim memPctInt As Integer = Math.Min(CInt(memUsedPct), 100)
        ' The label shows GB from MemoryUsedGB and MemoryTotalGB, while the bar uses the
        ' percentage derived from MemoryFreePct; free 30 gives used 70 and a cyan bar, and free 20
        ' gives used 80 and an amber bar.
        Dim lblMem As New Label With {
        .Text = $"RAM  {memUsedGB} / {memTotalGB} GB", .Font = New Font("Segoe UI", 8),
        .ForeColor = ColorTranslator.FromHtml("#8B95A5"),
        .AutoSize = True, .Location = New Point(520, 12)
    }
        Dim memBar As New ResourceBar(memPctInt, GetResourceColor(memUsedPct))
        memBar.Location = New Point(520, 32)
        memBar.Size = New Size(180, 12)

        card.Controls.AddRange({dot, lblName, lblCluster, lblState,
                            lblCPU, cpuBar, lblMem, memBar})

        ' Draws a thin grey border around the card on every repaint.
        AddHandler card.Paint, Sub(s, ev)
                                   Dim g = ev.Graphics
                                   g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                                   Using p As New Pen(ColorTranslator.FromHtml("#2A2E38"), 1)
                                       Dim r As New Rectangle(0, 0, card.Width - 1, card.Height - 1)
                                       g.DrawRectangle(p, r)
                                   End Using
                               End Sub
        Return card
    End Function

    ' ── Recent alerts ────────────────────────────────────────────────────────
    Private Sub LoadAlertFeed()
        ' The feed is cleared before the query, so a failure leaves it empty, since the catch
        ' below does nothing.
        _alertFeedPanel.Controls.ClearAndDispose()
        Try
            Dim clusterFilter As String = If(_selectedClusterID > 0, $"AND ClusterID = {_selectedClusterID}", "")
            ' Only unresolved alerts are shown, at most the 8 newest; the cluster filter follows
            ' IsResolved = 0 and so starts with AND.
            Dim dt = DatabaseManager.ExecuteQuery(
            "SELECT TOP 8 Severity, AlertType, EntityName, Message, FiredAt " &
            "FROM AlertLog WHERE IsResolved = 0 " & clusterFilter &
            " ORDER BY FiredAt DESC", Nothing)

            Dim yPos As Integer = 0
            For Each row As DataRow In dt.Rows
                ' The severity picks both the icon and its colour, and the time is shown as
                ' month/day and 24-hour hour:minute.
                Dim panel = BuildFeedRow(
                GetSeverityIcon(row("Severity").ToString()),
                GetSeverityColor(row("Severity").ToString()),
                row("EntityName").ToString(),
                row("Message").ToString(),
                CDate(row("FiredAt")).ToString("MM/dd HH:mm"))
                panel.Location = New Point(0, yPos)
                _alertFeedPanel.Controls.Add(panel)
                ' Feed rows are 44 px high with a 4 px gap between them.
                yPos += panel.Height + 4
            Next

            If dt.Rows.Count = 0 Then
                Dim noAlerts As New Label With {
                .Text = "✔  No active alerts",
                .ForeColor = ColorTranslator.FromHtml("#00CC66"),
                .Font = New Font("Segoe UI", 9),
                .AutoSize = True,
                .Location = New Point(0, 4)
            }
                _alertFeedPanel.Controls.Add(noAlerts)
            End If
        Catch
        End Try
    End Sub

    ' ── Recent VM movements ───────────────────────────────────────────────────
    Private Sub LoadMovementFeed()
        ' Same pattern as the alert feed: it is cleared first and shows at most the 8 newest
        ' movements.
        _movementFeedPanel.Controls.ClearAndDispose()
        Try
            Dim clusterFilter As String = If(_selectedClusterID > 0, $"AND ClusterID = {_selectedClusterID}", "")
            ' WHERE 1=1 lets the cluster filter start with AND.
            Dim dt = DatabaseManager.ExecuteQuery(
            "SELECT TOP 8 VMName, SourceNodeName, DestNodeName, MovementType, DetectedAt " &
            "FROM VMMovementLog WHERE 1=1 " & clusterFilter &
            " ORDER BY DetectedAt DESC", Nothing)

            Dim yPos As Integer = 0
            For Each row As DataRow In dt.Rows
                ' Builds text such as "A → B  [T]" from the source node, destination node and
                ' movement type; null columns become empty text.
                Dim details As String = $"{row("SourceNodeName")} → {row("DestNodeName")}  [{row("MovementType")}]"
                Dim panel = BuildFeedRow("🔀",
                                         ColorTranslator.FromHtml("#9B59B6"),
                                         row("VMName").ToString(),
                                         details,
                                         CDate(row("DetectedAt")).ToString("MM/dd HH:mm"))
                panel.Location = New Point(0, yPos)
                _movementFeedPanel.Controls.Add(panel)
                yPos += panel.Height + 4
            Next

            If dt.Rows.Count = 0 Then
                Dim lbl As New Label With {
                    .Text = "No VM movements recorded yet",
                    .ForeColor = ColorTranslator.FromHtml("#555B66"),
                    .Font = New Font("Segoe UI", 9),
                    .AutoSize = True,
                    .Location = New Point(0, 4)
                }
                _movementFeedPanel.Controls.Add(lbl)
            End If
        Catch
        End Try
    End Sub

    ' =====================================================================
    ' HELPERS
    ' =====================================================================
    Private Function BuildFeedRow(icon As String, iconColor As Color,
                                   title As String, detail As String,
                                   timestamp As String) As Panel
        ' Rows have a fixed 400 by 44 size, with the timestamp placed at x 310.
        Dim p As New Panel With {.Size = New Size(400, 44),
                                  .BackColor = ColorTranslator.FromHtml("#1E2229")}

        Dim lblIcon As New Label With {
            .Text = icon, .ForeColor = iconColor,
            .Font = New Font("Segoe UI", 9), .AutoSize = True, .Location = New Point(8, 14)
        }
        ' Titles longer than 22 characters are cut to 22 and given an ellipsis, so a 30-character
        ' name shows as 23 characters.
        Dim lblTitle As New Label With {
            .Text = If(title.Length > 22, title.Substring(0, 22) + "…", title),
            .Font = New Font("Segoe UI", 8.5, FontStyle.Bold),
            .ForeColor = Color.White, .AutoSize = True, .Location = New Point(28, 6)
        }
        ' The detail line is cut the same way at 45 characters.
        Dim lblDetail As New Label With {
            .Text = If(detail.Length > 45, detail.Substring(0, 45) + "…", detail),
            .Font = New Font("Segoe UI", 7.5),
            .ForeColor = ColorTranslator.FromHtml("#8B95A5"), .AutoSize = True,
            .Location = New Point(28, 24)
        }
        Dim lblTs As New Label With {
            .Text = timestamp,
            .Font = New Font("Segoe UI", 7.5),
            .ForeColor = ColorTranslator.FromHtml("#555B66"), .AutoSize = True,
            .Location = New Point(310, 16)
        }
        p.Controls.AddRange({lblIcon, lblTitle, lblDetail, lblTs})
        Return p
    End Function

    Private Function GetStateColor(state As String) As Color
        ' Lower-casing makes the match case-insensitive; any state not listed is grey.
        Select Case state.ToLower()
            Case "up", "running", "online" : Return ColorTranslator.FromHtml("#00CC66")
            Case "down", "failed", "offline" : Return ColorTranslator.FromHtml("#FF4444")
            Case "paused", "saved" : Return ColorTranslator.FromHtml("#FFB300")
            Case Else : Return ColorTranslator.FromHtml("#555B66")
        End Select
    End Function

    ''' <summary>
    ''' 90 percent or more is red, 75 up to just under 90 is amber, and anything lower is cyan; for
    ''' example 75.0 is amber and 89.9 is still amber.
    ''' </summary>
    Private Function GetResourceColor(pct As Double) As Color
        If pct >= 90 Then Return ColorTranslator.FromHtml("#FF4444")
        If pct >= 75 Then Return ColorTranslator.FromHtml("#FFB300")
        Return ColorTranslator.FromHtml("#00D4FF")
    End Function

    Private Function GetSeverityColor(sev As String) As Color
        ' Case-insensitive; any severity other than critical or warning, including an empty one,
        ' is blue.
        Select Case sev.ToLower()
            Case "critical" : Return ColorTranslator.FromHtml("#FF4444")
            Case "warning" : Return ColorTranslator.FromHtml("#FFB300")
            Case Else : Return ColorTranslator.FromHtml("#00D4FF")
        End Select
    End Function

    Private Function GetSeverityIcon(sev As String) As String
        ' Uses the same matching as GetSeverityColor, so the icon and its colour always agree.
        Select Case sev.ToLower()
            Case "critical" : Return "🔴"
            Case "warning" : Return "🟡"
            Case Else : Return "🔵"
        End Select
    End Function

End Class
