' Finds unusual conditions on cluster nodes and shared volumes by comparing live readings in the
' Nodes, VirtualMachines and CSVVolumes tables against a rolling baseline kept in
' NodeMetricsHistory, and returns each finding as an AnomalyResult. RecordMetrics builds that
' baseline: each call adds one history row per node and trims that cluster's rows older than 30
' days. The CPU, memory and VM-count checks judge only nodes with at least MIN_BASELINE_SAMPLES
' history rows in the last BASELINE_DAYS days, while the CSV check needs no history.
' DetectAnomalies runs the four checks for one cluster, DetectAllClusters repeats this across
' active clusters, and GetRecentAnomalies picks between them; nothing is stored, so results are
' recomputed on every call.
Imports System.Data.SqlClient

Public Class AnomalyEngine
    Private Const BASELINE_DAYS As Integer = 7
    ''' <summary>
    ''' Fewest history rows a node needs inside the window before the CPU, memory or VM-count checks
    ''' will judge it; each query's HAVING clause enforces it, so a node with fewer rows yields no
    ''' row at all and cannot be flagged.
    ''' </summary>
    Private Const MIN_BASELINE_SAMPLES As Integer = 5

    ''' <summary>
    ''' Run all anomaly checks for a cluster and return all detected anomalies
    ''' </summary>
    Public Shared Function DetectAnomalies(ByVal clusterID As Integer) As List(Of AnomalyResult)
        ' Results are appended in a fixed order: CPU, memory, VM count, then CSV space. Each
        ' detector catches its own errors and returns whatever it had built, so one failing query
        ' gives fewer results instead of stopping the other checks.
        Dim anomalies As New List(Of AnomalyResult)

        Try
            anomalies.AddRange(DetectCPUAnomalies(clusterID))
            anomalies.AddRange(DetectMemoryAnomalies(clusterID))
            anomalies.AddRange(DetectVMCountAnomalies(clusterID))
            anomalies.AddRange(DetectCSVLowSpaceAnomalies(clusterID))
        Catch ex As Exception
            ' Silently handle
        End Try

        Return anomalies
    End Function

    ''' <summary>
    ''' Run anomaly detection for ALL clusters
    ''' </summary>
    Public Shared Function DetectAllClusters() As List(Of AnomalyResult)
        ' Only clusters whose IsActive column is true are checked; an error while reading the
        ' cluster list or converting a row ends the loop, and anomalies already gathered from
        ' earlier clusters are still returned.
        Dim allAnomalies As New List(Of AnomalyResult)

        Try
            Dim clusters As DataTable = DatabaseManager.GetAllClusters()
            For Each row As DataRow In clusters.Rows
                If CBool(row("IsActive")) Then
                    Dim clusterID As Integer = CInt(row("ClusterID"))
                    allAnomalies.AddRange(DetectAnomalies(clusterID))
                End If
            Next
        Catch ex As Exception
        End Try

        Return allAnomalies
    End Function

    ''' <summary>
    ''' Record current node metrics into history table.
    ''' </summary>
    Public Shared Sub RecordMetrics(ByVal clusterID As Integer)
        ' Both statements share one Try, so if the insert throws, the 30-day trim is skipped for
        ' that call. MemoryUsedPct is stored as 100 minus MemoryFreePct, the same form
        ' DetectMemoryAnomalies derives for the live value, so the two compare directly.
        ' RecordedAt is not supplied here, and 30 days of retention outlasts the 7-day window the
        ' detectors read.
        Try
            ' Columns: CPUUsagePct, MemoryUsedPct, MemoryTotalGB, VMCount
            ' VMCount is counted from VirtualMachines
            DatabaseManager.ExecuteNonQuery(
                "INSERT INTO NodeMetricsHistory (ClusterID, NodeName, CPUUsagePct, MemoryUsedPct, MemoryTotalGB, VMCount) " &
                "SELECT n.ClusterID, n.NodeName, n.CPUUsagePct, " &
                "    (100 - n.MemoryFreePct) AS MemoryUsedPct, " &
                "    n.MemoryTotalGB, " &
                "    (SELECT COUNT(*) FROM VirtualMachines v " &
                "     WHERE v.ClusterID = n.ClusterID AND v.CurrentNodeName = n.NodeName) " &
                "FROM Nodes n WHERE n.ClusterID = @c",
                New SqlParameter("@c", clusterID))

            ' Clean up old metrics
            DatabaseManager.ExecuteNonQuery(
                "DELETE FROM NodeMetricsHistory WHERE RecordedAt < DATEADD(day, -30, GETDATE()) AND ClusterID = @c",
                New SqlParameter("@c", clusterID))
        Catch ex As Exception
            ' Table might not exist yet
        End Try
    End Sub

    ' ================================================================
    ' INDIVIDUAL ANOMALY DETECTORS
    ' ================================================================

    ''' <summary>
    ''' Use Nodes.CPUUsagePct as current (not NodeMetricsHistory)
    ''' Compare against historical average from NodeMetricsHistory
    ''' </summary>
    Private Shared Function DetectCPUAnomalies(ByVal clusterID As Integer) As List(Of AnomalyResult)
        ' The inner join drops nodes with no history in the window, and grouping by n.CPUUsagePct
        ' as well as NodeName lets the live reading sit beside the historical AVG in one result
        ' row.
        Dim anomalies As New List(Of AnomalyResult)

        Try
            ' Get current CPU from Nodes table (always fresh)
            Dim dt As DataTable = DatabaseManager.ExecuteQuery(
                "SELECT " &
                "    n.NodeName, " &
                "    n.CPUUsagePct AS CurrentCPU, " &
                "    AVG(h.CPUUsagePct) AS AvgCPU, " &
                "    COUNT(h.HistoryID) AS SampleCount " &
                "FROM Nodes n " &
                "INNER JOIN NodeMetricsHistory h " &
                "    ON h.ClusterID = n.ClusterID AND h.NodeName = n.NodeName " &
                "WHERE n.ClusterID = @c " &
                "    AND h.RecordedAt >= DATEADD(day, -@days, GETDATE()) " &
                "    AND h.CPUUsagePct IS NOT NULL " &
                "GROUP BY n.NodeName, n.CPUUsagePct " &
                "HAVING COUNT(h.HistoryID) >= @min",
                New SqlParameter("@c", clusterID),
                New SqlParameter("@days", BASELINE_DAYS),
                New SqlParameter("@min", MIN_BASELINE_SAMPLES))

            For Each row As DataRow In dt.Rows
                Dim nodeName As String = row("NodeName").ToString()
                ' A NULL live reading counts as 0, which gives a ratio of 0 and therefore no
                ' anomaly.
                Dim currentCPU As Decimal = If(IsDBNull(row("CurrentCPU")), 0, CDec(row("CurrentCPU")))
                Dim avgCPU As Decimal = If(IsDBNull(row("AvgCPU")), 0D, CDec(row("AvgCPU")))

                ' Skip if average is too low (avoid false alerts on idle nodes)
                If avgCPU < 5D Then Continue For

                ' Calculate deviation ratio
                Dim ratio As Decimal = If(avgCPU > 0, currentCPU / avgCPU, 0D)
                ' Stored in percentage points, not as a percent change: a live 50 against an
                ' average of 20 stores 30.0.
                Dim deviationPct As Decimal = Math.Round(currentCPU - avgCPU, 1)

                ' Severity compares the current/average ratio. With an average of 20%, a reading of
                ' 50% gives a ratio of 2.5 (Critical), and 30% gives 1.5 (Warning).
                If ratio >= CPU_CRITICAL_RATIO Then
                    anomalies.Add(New AnomalyResult With {
                        .ClusterID = clusterID,
                        .NodeName = nodeName,
                        .AnomalyType = "CPUSpike",
                        .Severity = "Critical",
                        .CurrentValue = currentCPU,
                        .BaselineValue = Math.Round(avgCPU, 1),
                        .DeviationPct = deviationPct,
                        .Message = $"{nodeName}: CPU at {currentCPU:F0}% — {ratio:F1}x above 7-day average of {avgCPU:F0}%"
                    })
                ElseIf ratio >= CPU_WARNING_RATIO Then
                    ' Between CPU_WARNING_RATIO and CPU_CRITICAL_RATIO the message omits the
                    ' ratio; below the warning ratio nothing is added, including any reading under
                    ' the average.
                    anomalies.Add(New AnomalyResult With {
                        .ClusterID = clusterID,
                        .NodeName = nodeName,
                        .AnomalyType = "CPUSpike",
                        .Severity = "Warning",
                        .CurrentValue = currentCPU,
                        .BaselineValue = Math.Round(avgCPU, 1),
                        .DeviationPct = deviationPct,
                        .Message = $"{nodeName}: CPU at {currentCPU:F0}% — elevated vs 7-day average of {avgCPU:F0}%"
                    })
                End If
            Next
        Catch ex As Exception
        End Try

        Return anomalies
    End Function

    ''' <summary>
    ''' Use Nodes.MemoryFreePct -> MemUsed% = 100 - MemoryFreePct
    ''' </summary>
    Private Shared Function DetectMemoryAnomalies(ByVal clusterID As Integer) As List(Of AnomalyResult)
        Dim anomalies As New List(Of AnomalyResult)

        Try
            ' Same shape as the CPU query, except the live value is derived as 100 minus
            ' MemoryFreePct; grouping by MemoryFreePct keeps that derived column valid next to the
            ' aggregates.
            Dim dt As DataTable = DatabaseManager.ExecuteQuery(
                "SELECT " &
                "    n.NodeName, " &
                "    (100 - n.MemoryFreePct) AS CurrentMemPct, " &
                "    AVG(h.MemoryUsedPct) AS AvgMemPct, " &
                "    COUNT(h.HistoryID) AS SampleCount " &
                "FROM Nodes n " &
                "INNER JOIN NodeMetricsHistory h " &
                "    ON h.ClusterID = n.ClusterID AND h.NodeName = n.NodeName " &
                "WHERE n.ClusterID = @c " &
                "    AND h.RecordedAt >= DATEADD(day, -@days, GETDATE()) " &
                "    AND h.MemoryUsedPct IS NOT NULL " &
                "GROUP BY n.NodeName, n.MemoryFreePct " &
                "HAVING COUNT(h.HistoryID) >= @min",
                New SqlParameter("@c", clusterID),
                New SqlParameter("@days", BASELINE_DAYS),
                New SqlParameter("@min", MIN_BASELINE_SAMPLES))

            For Each row As DataRow In dt.Rows
                Dim nodeName As String = row("NodeName").ToString()
                Dim currentMem As Decimal = If(IsDBNull(row("CurrentMemPct")), 0, CDec(row("CurrentMemPct")))
                Dim avgMem As Decimal = If(IsDBNull(row("AvgMemPct")), 0D, CDec(row("AvgMemPct")))

                ' Nodes averaging under 10% used are skipped. Example: an average of 40 with a
                ' live 60 gives ratio 1.5, a Warning (at least 1.4); a live 80 gives 2.0,
                ' Critical.
                If avgMem < 10D Then Continue For

                Dim ratio As Decimal = If(avgMem > 0, currentMem / avgMem, 0D)
                ' Percentage points again: a live 80 against an average of 40 stores 40.0.
                Dim deviationPct As Decimal = Math.Round(currentMem - avgMem, 1)

                If ratio >= MEM_CRITICAL_RATIO Then
                    anomalies.Add(New AnomalyResult With {
                        .ClusterID = clusterID,
                        .NodeName = nodeName,
                        .AnomalyType = "MemorySpike",
                        .Severity = "Critical",
                        .CurrentValue = Math.Round(currentMem, 1),
                        .BaselineValue = Math.Round(avgMem, 1),
                        .DeviationPct = deviationPct,
                        .Message = $"{nodeName}: Memory at {currentMem:F0}% — {ratio:F1}x above 7-day average of {avgMem:F0}%"
                    })
                ElseIf ratio >= MEM_WARNING_RATIO Then
                    anomalies.Add(New AnomalyResult With {
                        .ClusterID = clusterID,
                        .NodeName = nodeName,
                        .AnomalyType = "MemorySpike",
                        .Severity = "Warning",
                        .CurrentValue = Math.Round(currentMem, 1),
                        .BaselineValue = Math.Round(avgMem, 1),
                        .DeviationPct = deviationPct,
                        .Message = $"{nodeName}: Memory at {currentMem:F0}% — elevated vs 7-day average of {avgMem:F0}%"
                    })
                End If
            Next
        Catch ex As Exception
        End Try

        Return anomalies
    End Function

    ''' <summary>
    ''' Detect VM count anomalies — sudden migration events or in/out patterns
    ''' Use actual VM count from VirtualMachines table, compare against recorded history
    ''' </summary>
    Private Shared Function DetectVMCountAnomalies(ByVal clusterID As Integer) As List(Of AnomalyResult)
        Dim anomalies As New List(Of AnomalyResult)

        ' The live count is a correlated COUNT over VirtualMachines, the same expression
        ' RecordMetrics stores, so live and historical counts are measured alike. VMCount is cast
        ' to DECIMAL before AVG so the average keeps its fraction rather than being averaged as an
        ' integer.
        Try
            ' Get actual VM count from VirtualMachines, compare against historical VMCount
            Dim dt As DataTable = DatabaseManager.ExecuteQuery(
                "SELECT " &
                "    n.NodeName, " &
                "    (SELECT COUNT(*) FROM VirtualMachines v " &
                "     WHERE v.ClusterID = n.ClusterID AND v.CurrentNodeName = n.NodeName) AS CurrentVMs, " &
                "    AVG(CAST(h.VMCount AS DECIMAL)) AS AvgVMs, " &
                "    MAX(h.VMCount) AS MaxVMs, " &
                "    MIN(h.VMCount) AS MinVMs, " &
                "    COUNT(h.HistoryID) AS SampleCount " &
                "FROM Nodes n " &
                "INNER JOIN NodeMetricsHistory h " &
                "    ON h.ClusterID = n.ClusterID AND h.NodeName = n.NodeName " &
                "WHERE n.ClusterID = @c " &
                "    AND h.RecordedAt >= DATEADD(day, -@days, GETDATE()) " &
                "    AND h.VMCount IS NOT NULL " &
                "GROUP BY n.NodeName, n.ClusterID " &
                "HAVING COUNT(h.HistoryID) >= @min",
                New SqlParameter("@c", clusterID),
                New SqlParameter("@days", BASELINE_DAYS),
                New SqlParameter("@min", MIN_BASELINE_SAMPLES))

            For Each row As DataRow In dt.Rows
                Dim nodeName As String = row("NodeName").ToString()
                Dim currentVMs As Integer = If(IsDBNull(row("CurrentVMs")), 0, CInt(row("CurrentVMs")))
                Dim avgVMs As Decimal = If(IsDBNull(row("AvgVMs")), 0D, CDec(row("AvgVMs")))
                Dim maxVMs As Integer = If(IsDBNull(row("MaxVMs")), 0, CInt(row("MaxVMs")))
                Dim minVMs As Integer = If(IsDBNull(row("MinVMs")), 0, CInt(row("MinVMs")))

                ' Node gained a lot of VMs (> compared to max)
                Dim vmCountMargin As Integer = Math.Max(2, CInt(Math.Ceiling(avgVMs * 0.3)))
                ' The margin is 30% of the average rounded up, never under 2 VMs, and is applied
                ' outward from the historical max and min. Example: average 12, max 14, min 10
                ' gives margin ceiling(3.6) = 4, so a high threshold of 18 and a low threshold of
                ' 6; 19 VMs flags VMCountHigh and 5 flags VMCountLow.
                Dim highThreshold As Integer = maxVMs + vmCountMargin
                ' Clamped at 0; because the low comparison is strict less-than and counts are
                ' never negative, a low threshold of 0 can never be crossed.
                Dim lowThreshold As Integer = Math.Max(0, minVMs - vmCountMargin)

                ' Both VM-count outcomes are Warnings only, and a count exactly equal to a
                ' threshold is not flagged. DeviationPct here holds a VM-count difference, live
                ' minus average.
                If currentVMs > highThreshold Then
                    anomalies.Add(New AnomalyResult With {
                        .ClusterID = clusterID,
                        .NodeName = nodeName,
                        .AnomalyType = "VMCountHigh",
                        .Severity = "Warning",
                        .CurrentValue = currentVMs,
                        .BaselineValue = Math.Round(avgVMs, 1),
                        .DeviationPct = currentVMs - avgVMs,
                        .Message = $"{nodeName}: {currentVMs} VMs running — higher than usual (7-day avg: {avgVMs:F0}). Possible migration event."
                    })
                ElseIf currentVMs < lowThreshold AndAlso avgVMs > 1 Then
                    ' The low branch also needs an average above 1 VM, so nodes that usually host
                    ' zero or one VM are never reported as low. DeviationPct is average minus
                    ' live, positive when the node holds fewer VMs than usual.
                    anomalies.Add(New AnomalyResult With {
                        .ClusterID = clusterID,
                        .NodeName = nodeName,
                        .AnomalyType = "VMCountLow",
                        .Severity = "Warning",
                        .CurrentValue = currentVMs,
                        .BaselineValue = Math.Round(avgVMs, 1),
                        .DeviationPct = avgVMs - currentVMs,
                        .Message = $"{nodeName}: Only {currentVMs} VMs running — lower than usual (7-day avg: {avgVMs:F0}). VMs may have migrated away."
                    })
                End If
            Next
        Catch ex As Exception
        End Try

        Return anomalies
    End Function

    ''' <summary>
    ''' Detect CSV volumes with low free space
    ''' </summary>
    Private Shared Function DetectCSVLowSpaceAnomalies(ByVal clusterID As Integer) As List(Of AnomalyResult)
        Dim anomalies As New List(Of AnomalyResult)

        Try
            ' Reads the stored space figures per volume with no history involved; the query leaves
            ' out volumes whose TotalSizeGB is zero or less.
            Dim dt As DataTable = DatabaseManager.ExecuteQuery(
                "SELECT " &
                "    c.VolumeName, " &
                "    c.FreeSizeGB AS CurrentFreeGB, " &
                "    c.TotalSizeGB, " &
                "    c.FreeSpacePct, " &
                "    c.OwnerNodeName " &
                "FROM CSVVolumes c " &
                "WHERE c.ClusterID = @c " &
                "    AND c.TotalSizeGB > 0",
                New SqlParameter("@c", clusterID))

            For Each row As DataRow In dt.Rows
                Dim volumeName As String = row("VolumeName").ToString()
                Dim currentFreeGB As Decimal = If(IsDBNull(row("CurrentFreeGB")), 0, CDec(row("CurrentFreeGB")))
                Dim totalGB As Decimal = If(IsDBNull(row("TotalSizeGB")), 0, CDec(row("TotalSizeGB")))
                ' FreeSpacePct is taken as stored rather than recomputed from free and total GB; a
                ' NULL becomes 0 and so lands in the Critical branch.
                Dim freePct As Decimal = If(IsDBNull(row("FreeSpacePct")), 0, CDec(row("FreeSpacePct")))
                ' A NULL owner gives the result an empty NodeName.
                Dim ownerNode As String = If(IsDBNull(row("OwnerNodeName")), "", row("OwnerNodeName").ToString())

                ' Under 5% free is Critical, 5% up to just under 10% is Warning, and 10% or more
                ' adds nothing; for example 4.2 is Critical and 7.5 is Warning.
                If freePct < 5 Then
                    ' For volume results, BaselineValue carries the total size in GB and
                    ' DeviationPct carries the free percentage itself, unlike the node checks,
                    ' where they hold an average and a difference.
                    anomalies.Add(New AnomalyResult With {
                        .ClusterID = clusterID,
                        .NodeName = ownerNode,
                        .AnomalyType = "CSVCriticalSpace",
                        .Severity = "Critical",
                        .CurrentValue = Math.Round(currentFreeGB, 1),
                        .BaselineValue = totalGB,
                        .DeviationPct = freePct,
                        .Message = $"CSV '{volumeName}': CRITICAL — only {currentFreeGB:F1} GB free ({freePct:F1}%)"
                    })
                ElseIf freePct < 10 Then
                    anomalies.Add(New AnomalyResult With {
                        .ClusterID = clusterID,
                        .NodeName = ownerNode,
                        .AnomalyType = "CSVLowSpace",
                        .Severity = "Warning",
                        .CurrentValue = Math.Round(currentFreeGB, 1),
                        .BaselineValue = totalGB,
                        .DeviationPct = freePct,
                        .Message = $"CSV '{volumeName}': Low space — {currentFreeGB:F1} GB free ({freePct:F1}%)"
                    })
                End If
            Next
        Catch ex As Exception
        End Try

        Return anomalies
    End Function

    ''' <summary>
    ''' Get current anomalies for one cluster, or for all clusters when clusterID is not positive (for dashboard)
    ''' </summary>
    Public Shared Function GetRecentAnomalies(ByVal clusterID As Integer) As List(Of AnomalyResult)
        ' A zero or negative ID means every active cluster; either path runs all the detectors
        ' afresh.
        If clusterID > 0 Then
            Return DetectAnomalies(clusterID)
        Else
            Return DetectAllClusters()
        End If
    End Function

    ' Anomaly thresholds
    Private Const CPU_WARNING_RATIO As Decimal = 1.5D
    ''' <summary>
    ''' Ratios of the live value to the baseline average; reaching a ratio exactly is enough, since
    ''' both checks compare with &gt;=.
    ''' </summary>
    Private Const CPU_CRITICAL_RATIO As Decimal = 2.5D
    Private Const MEM_WARNING_RATIO As Decimal = 1.4D
    Private Const MEM_CRITICAL_RATIO As Decimal = 2.0D
    Private Const CSV_DROP_WARNING_GB As Decimal = 10D
    Private Const CSV_DROP_CRITICAL_GB As Decimal = 25D

End Class
