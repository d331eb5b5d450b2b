Imports System.Data.SqlClient

Public Class frmNodeDetail

    ''' <summary>
    ''' The node name and cluster ID together select the node's row and filter its VMs, so the same
    ''' node name in another cluster is never shown.
    ''' </summary>
    Private _nodeName  As String
    Private _clusterID As Integer

    Public Sub New(nodeName As String, clusterID As Integer)
        _nodeName = nodeName
        _clusterID = clusterID
        InitializeComponent()
        Me.Text = $"Node Detail — {nodeName}"
    End Sub

    ''' <summary>
    ''' Each loader catches its own exceptions, so a failed node query still lets the VM grid fill.
    ''' </summary>
    Private Sub frmNodeDetail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        lblNodeName.Text = _nodeName
        LoadFromDatabase()
        LoadVMsOnNode()
    End Sub

    ' ─── Load node details from DB ───────────────────────────────────────────

    Private Sub LoadFromDatabase()
        Try
            Dim dt = DatabaseManager.ExecuteQuery("SELECT n.State, n.CPUUsagePct, n.MemoryTotalGB, n.MemoryUsedGB, n.MemoryFreePct, n.UptimeSeconds, n.OSVersion, n.LastSeen, c.ClusterName FROM Nodes n INNER JOIN Clusters c ON n.ClusterID = c.ClusterID WHERE n.NodeName = @n AND n.ClusterID = @c",
                New SqlParameter("@n", _nodeName),
                New SqlParameter("@c", _clusterID))

            ' If no row matches, the designer's label values stay and no error is shown.
            If dt.Rows.Count = 0 Then Return
            Dim r           = dt.Rows(0)
            Dim state       = r("State").ToString()

            ' Header state
            lblState.Text      = state
            lblState.ForeColor = GetStateColor(state)
            lblCluster.Text    = r("ClusterName").ToString()
            lblOSVersion.Text  = r("OSVersion").ToString()

            ' NULL metrics become zero. An empty bar or a dash for uptime then stands in for
            ' missing data instead of a cast exception.
            Dim cpu         = If(IsDBNull(r("CPUUsagePct")), 0.0, CDbl(r("CPUUsagePct")))
            Dim memUsed     = If(IsDBNull(r("MemoryUsedGB")), 0.0, CDbl(r("MemoryUsedGB")))
            Dim memTotal    = If(IsDBNull(r("MemoryTotalGB")), 0.0, CDbl(r("MemoryTotalGB")))
            Dim memFreePct  = If(IsDBNull(r("MemoryFreePct")), 0.0, CDbl(r("MemoryFreePct")))
            Dim uptime      = If(IsDBNull(r("UptimeSeconds")), 0L, CLng(r("UptimeSeconds")))
            Dim lastSeen    = If(IsDBNull(r("LastSeen")), "—", CDate(r("LastSeen")).ToString("yyyy-MM-dd HH:mm:ss"))

            ' Resource labels
            lblCPU.Text     = $"{cpu:F1}%"
            ' The used percentage comes from MemoryFreePct, not from used divided by total. For
            ' example, 30 free shows 70.0% used even if the GB figures disagree.
            lblMemory.Text  = $"{memUsed:F1} GB used of {memTotal:F1} GB  ({100 - memFreePct:F1}% used)"
            lblUptime.Text  = FormatUptime(uptime)
            lblLastSeen.Text = lastSeen

            ' Progress bars
            pbarCPU.Value  = Math.Min(CInt(cpu), 100)
            pbarCPU.ForeColor = GetResourceColor(cpu)
            ' For example, 12.5% free gives 87.5 used. The bar is set to 88 and is coloured amber.
            Dim memUsedPct  = 100 - memFreePct
            pbarMem.Value   = Math.Min(CInt(memUsedPct), 100)
            pbarMem.ForeColor = GetResourceColor(memUsedPct)

        Catch ex As Exception
            ' Only the state label reports the failure. Labels set before the exception keep their
            ' new values.
            lblState.Text = "Error: " & ex.Message
        End Try
    End Sub

    ' ─── Load VMs on node ────────────────────────────────────────────────────

    Private Sub LoadVMsOnNode()
        Try
            Dim dt = DatabaseManager.ExecuteQuery("SELECT VMName, State, CPUUsagePct, MemoryAssignedGB, NumCPU FROM VirtualMachines WHERE CurrentNodeName = @n AND ClusterID = @c ORDER BY VMName",
                New SqlParameter("@n", _nodeName),
                New SqlParameter("@c", _clusterID))

            ' The grid is cleared first so that Refresh does not append duplicate rows.
            dgvVMs.Rows.Clear()
            For Each r As DataRow In dt.Rows
                Dim cpu = If(IsDBNull(r("CPUUsagePct")), "—", $"{CDbl(r("CPUUsagePct")):F1}%")
                Dim mem = If(IsDBNull(r("MemoryAssignedGB")), "—", $"{CDbl(r("MemoryAssignedGB")):F1} GB")
                ' The argument order (name, state, CPU, memory, CPU count) must match the grid's
                ' column order.
                dgvVMs.Rows.Add(
                    r("VMName").ToString(),
                    r("State").ToString(),
                    cpu,
                    mem,
                    If(IsDBNull(r("NumCPU")), "—", r("NumCPU").ToString()))
            Next
            lblVMCount.Text = $"{dt.Rows.Count} VM(s) on this node"
        Catch ex As Exception
            lblVMCount.Text = "Error: " & ex.Message
        End Try
    End Sub

    ' ─── Buttons ─────────────────────────────────────────────────────────────

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Refresh re-runs both loaders in the same order as Load.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        LoadFromDatabase()
        LoadVMsOnNode()
    End Sub

    ' ─── Helpers ─────────────────────────────────────────────────────────────

    Private Function GetStateColor(state As String) As Color
        ' The null-conditional call sends a Nothing state to Case Else (grey). Lower-casing lets
        ' "Up" or "UP" match.
        Select Case state?.ToLower()
            Case "up"     : Return ColorTranslator.FromHtml("#00CC66")
            Case "down"   : Return ColorTranslator.FromHtml("#FF4444")
            Case "paused" : Return ColorTranslator.FromHtml("#FFB300")
            Case Else     : Return ColorTranslator.FromHtml("#555B66")
        End Select
    End Function

    ''' <summary>
    ''' Thresholds are inclusive. 90 and above is red, 75 up to below 90 is amber, and anything
    ''' lower is cyan. For example, exactly 75.0 is amber.
    ''' </summary>
    Private Function GetResourceColor(pct As Double) As Color
        If pct >= 90 Then Return ColorTranslator.FromHtml("#FF4444")
        If pct >= 75 Then Return ColorTranslator.FromHtml("#FFB300")
        Return ColorTranslator.FromHtml("#00D4FF")
    End Function

    Private Function FormatUptime(seconds As Long) As String
        ' Zero includes a NULL uptime mapped to 0 by the caller, so both show a dash.
        If seconds <= 0 Then Return "—"
        Dim ts = TimeSpan.FromSeconds(seconds)
        ' Whole days come from TotalDays, and hours and minutes are the remainders. For example,
        ' 93784 seconds gives "1d 2h 3m".
        Return $"{CInt(Math.Floor(ts.TotalDays))}d {ts.Hours}h {ts.Minutes}m"
    End Function

End Class
