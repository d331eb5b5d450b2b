' Builds root-cause findings for one cluster by correlating rows from the movement, metric, alert,
' VM and CSV tables with anomalies from AnomalyEngine. AnalyseCluster runs four scenario passes in
' a fixed order. Each pass queries recent trigger events and hands each one to a Build method.
' That method gathers related rows in time windows around the event, builds a timeline sorted by
' time, picks a cause from an ordered rule chain and fills the headline, narrative, cause and
' confidence. Every finding is saved, but only unacknowledged ones are returned; a failing builder
' yields Nothing and that finding is dropped.
Imports System.Data.SqlClient
Imports System.Text

Public Class RCAEngine

    ' ── How far back (in minutes) from a trigger event to look for correlated signals ──
    Private Const LOOKBACK_MINUTES As Integer = 30

    ' ── Minimum baseline period for no-spike scenarios ──
    Private Const BASELINE_DAYS As Integer = 7

#Region " Public Entry Point "

    ''' <summary>Run all RCA passes for a cluster. Returns the findings that are not yet acknowledged.</summary>
    Public Shared Function AnalyseCluster(clusterID As Integer) As List(Of RCAFinding)
        ' Holds only the unacknowledged findings, while allFindings collects every finding from
        ' all four passes.
        Dim findings As New List(Of RCAFinding)
        Try
            Dim allFindings As New List(Of RCAFinding)
            ' The order of these four calls fixes the order of the returned list: migrations, node
            ' downs, CSV space, then anomalies.
            allFindings.AddRange(AnalyseRecentMigrations(clusterID))
            allFindings.AddRange(AnalyseNodeDownEvents(clusterID))
            allFindings.AddRange(AnalyseCSVSpaceLoss(clusterID))
            allFindings.AddRange(AnalyseAnomalySpikes(clusterID))
            For Each f In allFindings
                ' Saving happens before the acknowledgement check, so acknowledged findings are
                ' still persisted. The check is keyed on cluster, scenario name, entity and
                ' EventTime, so EventTime must come out the same on repeated runs for an
                ' acknowledgement to keep hiding a finding.
                DatabaseManager.SaveRCAFinding(f)
                If Not DatabaseManager.IsRCAFindingAcknowledged(
                        f.ClusterID, f.Scenario.ToString(), f.EntityName, f.EventTime) Then
                    findings.Add(f)
                End If
            Next
        Catch ex As Exception

        End Try
        ' If anything above throws, the findings filtered so far are still returned rather than an
        ' empty list.
        Return findings
    End Function

    ''' <summary>Run RCA for a specific migration by MovementID.</summary>
    Public Shared Function AnalyseMigration(clusterID As Integer, movementID As Integer) As RCAFinding
        Try
            ' Reads every column because BuildMigrationRCA looks columns up by name from this row.
            Dim rows = DatabaseManager.ExecuteQuery(
                "SELECT * FROM VMMovementLog WHERE MovementID = @id",
                New SqlParameter("@id", movementID))
            ' An unknown MovementID gives Nothing, as does a failing builder; this path neither
            ' saves the finding nor checks acknowledgement.
            If rows.Rows.Count = 0 Then Return Nothing
            Return BuildMigrationRCA(clusterID, rows.Rows(0))
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " Scenario 1: VM Migration "

    Private Shared Function AnalyseRecentMigrations(clusterID As Integer) As List(Of RCAFinding)
        Dim findings As New List(Of RCAFinding)
        Try
            ' The seven-day window is measured from the database server clock (GETDATE), and rows
            ' come newest first, so findings keep that order.
            Dim migrations = DatabaseManager.ExecuteQuery(
                "SELECT * FROM VMMovementLog " &
                "WHERE ClusterID = @c AND DetectedAt > DATEADD(day, -7, GETDATE()) " &
                "ORDER BY DetectedAt DESC",
                New SqlParameter("@c", clusterID))
            For Each row As DataRow In migrations.Rows
                Dim f = BuildMigrationRCA(clusterID, row)
                ' Rows whose builder failed come back as Nothing and are skipped, so one bad row
                ' does not stop the others.
                If f IsNot Nothing Then findings.Add(f)
            Next
        Catch ex As Exception
        End Try
        Return findings
    End Function

    Private Shared Function BuildMigrationRCA(clusterID As Integer, row As DataRow) As RCAFinding
        Try
            Dim vmName = row("VMName").ToString()
            ' A missing source node becomes an empty string, and every later query then filters on
            ' NodeName or SourceNodeName equal to "".
            Dim srcNode = If(IsDBNull(row("SourceNodeName")), "", row("SourceNodeName").ToString())
            Dim dstNode = If(IsDBNull(row("DestNodeName")), "", row("DestNodeName").ToString())
            ' DetectedAt is not null-checked; a DBNull here makes CDate throw, and the Catch turns
            ' the whole finding into Nothing.
            Dim migTime = CDate(row("DetectedAt"))
            ' Defaults to "Detected", so the manual-migration branch below is chosen only when the
            ' column holds exactly "Migration".
            Dim movType = If(IsDBNull(row("MovementType")), "Detected", row("MovementType").ToString())

            Dim f As New RCAFinding With {
                .Scenario = RCAScenario.VMMigration,
                .EntityName = vmName,
                .ClusterID = clusterID,
                .EventTime = migTime
            }

            ' Timeline anchored to source node metrics
            Dim timeline As New List(Of RCATimelineEntry)
            Dim signals As New List(Of String)
            Dim narrative As New StringBuilder

            ' Takes at most the ten newest samples from the lookback window ending at the
            ' migration time; they set peakCpu and peakMem and become NodeMetric timeline entries.
            Dim srcMetrics = DatabaseManager.ExecuteQuery(
                "SELECT TOP 10 CPUUsagePct, MemoryUsedPct, VMCount, RecordedAt " &
                "FROM NodeMetricsHistory " &
                "WHERE ClusterID = @c AND NodeName = @n " &
                "AND RecordedAt BETWEEN DATEADD(minute, -@lb, @t) AND @t " &
                "ORDER BY RecordedAt DESC",
                New SqlParameter() {
                    New SqlParameter("@c",  clusterID),
                    New SqlParameter("@n",  srcNode),
                    New SqlParameter("@lb", LOOKBACK_MINUTES),
                    New SqlParameter("@t",  migTime)
                })

            Dim baselineAvgCpu As Decimal = 0
            Dim baselineAvgMem As Decimal = 0
            ' The baseline covers seven days before the migration but stops one hour short of it,
            ' so the 30-minute lookback samples never feed into the average they are compared
            ' against.
            Dim baselineRows = DatabaseManager.ExecuteQuery(
                "SELECT AVG(CPUUsagePct) AS AvgCPU, AVG(MemoryUsedPct) AS AvgMem " &
                "FROM NodeMetricsHistory " &
                "WHERE ClusterID = @c AND NodeName = @n " &
                "AND RecordedAt BETWEEN DATEADD(day, -@days, @t) AND DATEADD(hour, -1, @t)",
                New SqlParameter() {
                    New SqlParameter("@c",    clusterID),
                    New SqlParameter("@n",    srcNode),
                    New SqlParameter("@days", BASELINE_DAYS),
                    New SqlParameter("@t",    migTime)
                })
            ' AVG over no matching rows still returns one row with NULLs, so both guards are
            ' needed; a baseline left at 0 stands for "no baseline" and switches off the ratio
            ' branches and the baseline sentence.
            If baselineRows.Rows.Count > 0 Then
                If Not IsDBNull(baselineRows.Rows(0)("AvgCPU")) Then _
                    baselineAvgCpu = CDec(baselineRows.Rows(0)("AvgCPU"))
                If Not IsDBNull(baselineRows.Rows(0)("AvgMem")) Then _
                    baselineAvgMem = CDec(baselineRows.Rows(0)("AvgMem"))
            End If

            Dim peakCpu As Decimal = 0
            Dim peakMem As Decimal = 0
            For Each mRow As DataRow In srcMetrics.Rows
                ' Null samples read as 0, and since the peaks start at 0 they can never raise a
                ' peak.
                Dim cpu = If(IsDBNull(mRow("CPUUsagePct")), 0D, CDec(mRow("CPUUsagePct")))
                Dim mem = If(IsDBNull(mRow("MemoryUsedPct")), 0D, CDec(mRow("MemoryUsedPct")))
                If cpu > peakCpu Then peakCpu = cpu
                If mem > peakMem Then peakMem = mem
                ' Marks a sample Warning when CPU is above 85 or memory above 90; for example CPU
                ' 86 with memory 50 is Warning, and CPU 80 with memory 90 stays Info.
                timeline.Add(New RCATimelineEntry With {
                    .EntryTime = CDate(mRow("RecordedAt")),
                    .EventType = "NodeMetric",
                    .Description = $"{srcNode} — CPU: {cpu:F0}% | Memory: {mem:F0}%",
                    .Severity = If(cpu > 85 OrElse mem > 90, "Warning", "Info")
                })
            Next

            ' Stamped at the migration time; the final stable sort keeps it after samples taken at
            ' or before that moment.
            timeline.Add(New RCATimelineEntry With {
                .EntryTime = migTime,
                .EventType = "Migration",
                .Description = $"VM '{vmName}' moved from {srcNode} to {dstNode}",
                .Severity = "Info"
            })

            ' Alerts on the source node in the same lookback window; each one adds a timeline
            ' entry with its own severity text.
            Dim alerts = DatabaseManager.ExecuteQuery(
                "SELECT AlertType, Message, FiredAt, Severity FROM AlertLog " &
                "WHERE ClusterID = @c AND EntityName = @n " &
                "AND FiredAt BETWEEN DATEADD(minute, -@lb, @t) AND @t " &
                "ORDER BY FiredAt DESC",
                New SqlParameter() {
                    New SqlParameter("@c",  clusterID),
                    New SqlParameter("@n",  srcNode),
                    New SqlParameter("@lb", LOOKBACK_MINUTES),
                    New SqlParameter("@t",  migTime)
                })
            For Each aRow As DataRow In alerts.Rows
                timeline.Add(New RCATimelineEntry With {
                    .EntryTime = CDate(aRow("FiredAt")),
                    .EventType = "Alert",
                    .Description = aRow("Message").ToString(),
                    .Severity = aRow("Severity").ToString()
                })
                signals.Add($"alert '{aRow("AlertType")}' fired on {srcNode}")
            Next

            ' Other VMs leaving the same source node within ten minutes either side; a migration
            ' at 10:30 matches 10:20 to 10:40. Filtering out this VM's name keeps it out of the
            ' count.
            Dim concurrentMigs = DatabaseManager.ExecuteQuery(
                "SELECT VMName, DetectedAt FROM VMMovementLog " &
                "WHERE ClusterID = @c AND SourceNodeName = @n " &
                "AND DetectedAt BETWEEN DATEADD(minute, -10, @t) AND DATEADD(minute, 10, @t) " &
                "AND VMName <> @vm",
                New SqlParameter() {
                    New SqlParameter("@c",  clusterID),
                    New SqlParameter("@n",  srcNode),
                    New SqlParameter("@t",  migTime),
                    New SqlParameter("@vm", vmName)
                })
            If concurrentMigs.Rows.Count > 0 Then
                Dim otherNames As New List(Of String)
                For Each r As DataRow In concurrentMigs.Rows
                    otherNames.Add(r("VMName").ToString())
                    ' Only the first three names are listed, but the description uses the full row
                    ' count; five other VMs print as "5 other VM(s) ... a, b, c".
                    If otherNames.Count >= 3 Then Exit For
                Next
                Dim otherStr = String.Join(", ", otherNames)
                timeline.Add(New RCATimelineEntry With {
                    .EntryTime = migTime,
                    .EventType = "ConcurrentMigration",
                    .Description = $"{concurrentMigs.Rows.Count} other VM(s) also moved from {srcNode}: {otherStr}",
                    .Severity = "Warning"
                })
                ' The +1 counts the VM being analysed along with the others.
                signals.Add($"{concurrentMigs.Rows.Count + 1} VMs migrated from {srcNode} simultaneously — likely cluster failover or drain")
            End If

            ' A NodeDown alert on the source node from 15 minutes before to 5 minutes after the
            ' migration marks it as failover; only the first returned row supplies the timeline
            ' time.
            Dim nodeDownRows = DatabaseManager.ExecuteQuery(
                "SELECT FiredAt, Message FROM AlertLog " &
                "WHERE ClusterID = @c AND AlertType = 'NodeDown' AND EntityName = @n " &
                "AND FiredAt BETWEEN DATEADD(minute, -15, @t) AND DATEADD(minute, 5, @t)",
                New SqlParameter() {
                    New SqlParameter("@c", clusterID),
                    New SqlParameter("@n", srcNode),
                    New SqlParameter("@t", migTime)
                })
            Dim isNodeDownEvent = nodeDownRows.Rows.Count > 0
            If isNodeDownEvent Then
                timeline.Add(New RCATimelineEntry With {
                    .EntryTime = CDate(nodeDownRows.Rows(0)("FiredAt")),
                    .EventType = "NodeDown",
                    .Description = $"Node {srcNode} went offline",
                    .Severity = "Critical"
                })
                signals.Add($"node {srcNode} went offline — cluster automatically migrated VMs")
            End If

            ' The branches below are checked in order and the first match wins: node down,
            ' concurrent moves with pressure, concurrent moves alone, CPU ratio, memory ratio,
            ' manual, then the Low fallback. Moving a branch changes which cause wins when several
            ' hold.
            Dim confidence = "Medium"
            Dim cause As String = ""

            If isNodeDownEvent Then
                cause = $"Node {srcNode} went offline, triggering automatic cluster failover migration."
                confidence = "High"
                f.Severity = RCASeverity.Critical

            ElseIf concurrentMigs.Rows.Count > 0 AndAlso
               (peakCpu > 85 OrElse peakMem > 85) Then
                cause = $"High resource pressure on {srcNode} (CPU: {peakCpu:F0}%, Mem: {peakMem:F0}%) " &
                        $"likely triggered cluster load-balancing, moving multiple VMs simultaneously."
                confidence = "High"
                f.Severity = RCASeverity.Warning

            ElseIf concurrentMigs.Rows.Count > 0 Then
                cause = $"Multiple VMs migrated from {srcNode} simultaneously, suggesting a planned drain or cluster maintenance event."
                confidence = "Medium"
                f.Severity = RCASeverity.Info

            ElseIf peakCpu > 85 AndAlso baselineAvgCpu > 0 Then
                ' Peak 92 against a baseline of 40 gives 2.3, printed as "2.3x above the 7-day
                ' average of 40%".
                Dim multiple = Math.Round(peakCpu / baselineAvgCpu, 1)
                cause = $"CPU pressure on {srcNode} reached {peakCpu:F0}% ({multiple}x above the 7-day average of {baselineAvgCpu:F0}%) in the {LOOKBACK_MINUTES} minutes before migration."
                confidence = "High"
                f.Severity = RCASeverity.Warning

            ElseIf peakMem > 85 AndAlso baselineAvgMem > 0 Then
                Dim multiple = Math.Round(peakMem / baselineAvgMem, 1)
                cause = $"Memory pressure on {srcNode} reached {peakMem:F0}% ({multiple}x above the 7-day average of {baselineAvgMem:F0}%) in the {LOOKBACK_MINUTES} minutes before migration."
                confidence = "High"
                f.Severity = RCASeverity.Warning

            ElseIf movType = "Migration" Then
                cause = "Migration was initiated manually by an operator via Hyper-V This!."
                confidence = "High"
                f.Severity = RCASeverity.Info

            Else
                cause = "No clear resource trigger identified. The cluster may have performed this migration " &
                        "as part of routine load balancing, or due to a transient condition not captured by polling."
                confidence = "Low"
                f.Severity = RCASeverity.Info
            End If

            narrative.AppendLine($"VM '{vmName}' moved from {srcNode} to {dstNode} at {migTime:yyyy-MM-dd HH:mm:ss}.")
            narrative.AppendLine()
            ' The pressure sentence appears only when a CPU baseline exists; the memory average
            ' can still print 0 if memory samples were all null.
            If baselineAvgCpu > 0 Then
                narrative.AppendLine($"In the {LOOKBACK_MINUTES} minutes before the migration, {srcNode} peaked at {peakCpu:F0}% CPU (7-day avg: {baselineAvgCpu:F0}%) and {peakMem:F0}% memory (7-day avg: {baselineAvgMem:F0}%).")
            End If
            If alerts.Rows.Count > 0 Then
                narrative.AppendLine($"{alerts.Rows.Count} alert(s) were active on {srcNode} before the migration.")
            End If
            ' Same count as the ConcurrentMigration entry, which excludes this VM, unlike the +1
            ' in its signal text.
            If concurrentMigs.Rows.Count > 0 Then
                narrative.AppendLine($"{concurrentMigs.Rows.Count} other VMs migrated from {srcNode} within the same 10-minute window.")
            End If
            narrative.AppendLine()
            narrative.AppendLine($"Probable cause: {cause}")

            f.Headline = $"VM '{vmName}' moved: {srcNode} → {dstNode}"
            f.Narrative = narrative.ToString().Trim()
            f.ProbableCause = cause
            f.Confidence = confidence
            ' LINQ OrderBy is stable, so entries with equal times keep their insertion order:
            ' samples, migration, alerts, concurrent moves, then node down.
            f.Timeline = timeline.OrderBy(Function(entry) entry.EntryTime).ToList()
            Return f

        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " Scenario 2: Node Down "

    ''' <summary>
    ''' Each NodeDown alert row in the last seven days becomes its own finding, so repeated alerts
    ''' for one node give several findings with different event times.
    ''' </summary>
    Private Shared Function AnalyseNodeDownEvents(clusterID As Integer) As List(Of RCAFinding)
        Dim findings As New List(Of RCAFinding)
        Try
            Dim alerts = DatabaseManager.ExecuteQuery(
                "SELECT EntityName, FiredAt, Message FROM AlertLog " &
                "WHERE ClusterID = @c AND AlertType = 'NodeDown' " &
                "AND FiredAt > DATEADD(day, -7, GETDATE()) " &
                "ORDER BY FiredAt DESC",
                New SqlParameter("@c", clusterID))
            For Each row As DataRow In alerts.Rows
                Dim f = BuildNodeDownRCA(clusterID, row)
                If f IsNot Nothing Then findings.Add(f)
            Next
        Catch
        End Try
        Return findings
    End Function

    Private Shared Function BuildNodeDownRCA(clusterID As Integer, row As DataRow) As RCAFinding
        Try
            Dim nodeName = row("EntityName").ToString()
            Dim downAt = CDate(row("FiredAt"))

            ' Starts as Critical; only the no-metrics branch below lowers it to Info.
            Dim f As New RCAFinding With {
                .Scenario = RCAScenario.NodeDown,
                .EntityName = nodeName,
                .ClusterID = clusterID,
                .EventTime = downAt,
                .Severity = RCASeverity.Critical
            }

            Dim timeline As New List(Of RCATimelineEntry)
            Dim narrative As New StringBuilder

            ' Sorted oldest first with no TOP limit, so cpuTrend and memTrend hold every sample in
            ' the lookback window in time order, which the memRising tail check relies on.
            Dim preMetrics = DatabaseManager.ExecuteQuery(
                "SELECT CPUUsagePct, MemoryUsedPct, RecordedAt FROM NodeMetricsHistory " &
                "WHERE ClusterID = @c AND NodeName = @n " &
                "AND RecordedAt BETWEEN DATEADD(minute, -@lb, @t) AND @t " &
                "ORDER BY RecordedAt ASC",
                New SqlParameter() {
                    New SqlParameter("@c",  clusterID),
                    New SqlParameter("@n",  nodeName),
                    New SqlParameter("@lb", LOOKBACK_MINUTES),
                    New SqlParameter("@t",  downAt)
                })

            Dim peakCpu As Decimal = 0
            Dim peakMem As Decimal = 0
            Dim cpuTrend As New List(Of Decimal)
            Dim memTrend As New List(Of Decimal)

            For Each mRow As DataRow In preMetrics.Rows
                Dim cpu = If(IsDBNull(mRow("CPUUsagePct")), 0D, CDec(mRow("CPUUsagePct")))
                Dim mem = If(IsDBNull(mRow("MemoryUsedPct")), 0D, CDec(mRow("MemoryUsedPct")))
                If cpu > peakCpu Then peakCpu = cpu
                If mem > peakMem Then peakMem = mem
                cpuTrend.Add(cpu)
                memTrend.Add(mem)
                ' Uses three levels: above 90 is Critical, above 75 is Warning, otherwise Info,
                ' judged on either metric.
                timeline.Add(New RCATimelineEntry With {
                    .EntryTime = CDate(mRow("RecordedAt")),
                    .EventType = "NodeMetric",
                    .Description = $"{nodeName} — CPU: {cpu:F0}% | Memory: {mem:F0}%",
                    .Severity = If(cpu > 90 OrElse mem > 90, "Critical",
                                  If(cpu > 75 OrElse mem > 75, "Warning", "Info"))
                })
            Next

            ' Sorted ascending, so Rows(0) is the earliest move off the node in the 20 minutes
            ' before it went down; the first cause branch measures its lead time from that row.
            Dim prevMigrations = DatabaseManager.ExecuteQuery(
                "SELECT VMName, DetectedAt, DestNodeName FROM VMMovementLog " &
                "WHERE ClusterID = @c AND SourceNodeName = @n " &
                "AND DetectedAt BETWEEN DATEADD(minute, -20, @t) AND @t " &
                "ORDER BY DetectedAt ASC",
                New SqlParameter() {
                    New SqlParameter("@c",  clusterID),
                    New SqlParameter("@n",  nodeName),
                    New SqlParameter("@t",  downAt)
                })
            For Each mRow As DataRow In prevMigrations.Rows
                timeline.Add(New RCATimelineEntry With {
                    .EntryTime = CDate(mRow("DetectedAt")),
                    .EventType = "PreCrashMigration",
                    .Description = $"VM '{mRow("VMName")}' migrated away to {mRow("DestNodeName")} before node went down",
                    .Severity = "Warning"
                })
            Next

            ' The VMs on the node at downAt: those still recorded there and those that moved off it
            ' (failed over) since.
            Dim affectedVMs = DatabaseManager.ExecuteQuery(
                "SELECT VMName FROM VirtualMachines WHERE ClusterID = @c AND CurrentNodeName = @n " &
                "UNION SELECT VMName FROM VMMovementLog WHERE ClusterID = @c AND SourceNodeName = @n AND DetectedAt >= @t",
                New SqlParameter() {New SqlParameter("@c", clusterID), New SqlParameter("@n", nodeName), New SqlParameter("@t", downAt)})

            ' UNION removes duplicate names, so a VM that is both recorded on the node and in the
            ' movement log after downAt is counted once in this count, the narrative and the
            ' headline.
            timeline.Add(New RCATimelineEntry With {
                .EntryTime = downAt,
                .EventType = "NodeDown",
                .Description = $"Node {nodeName} went offline — {affectedVMs.Rows.Count} VM(s) affected",
                .Severity = "Critical"
            })

            ' True only when the last three samples rise strictly and the newest is above 80; 70,
            ' 78, 84 gives True, while 70, 84, 84 or 60, 70, 79 gives False.
            Dim memRising = False
            If memTrend.Count >= 3 Then
                Dim tail = memTrend.Skip(memTrend.Count - 3).ToList()
                memRising = tail(2) > tail(1) AndAlso tail(1) > tail(0) AndAlso tail(2) > 80
            End If

            Dim cause As String
            Dim confidence As String
            ' Branches are tried in order and the first match wins. With migrations at 10:12 and
            ' 10:20 and the node down at 10:30, the lead time is 10:30 minus 10:12, printed as 18
            ' minutes.
            If prevMigrations.Rows.Count > 0 AndAlso peakMem > 85 Then
                cause = $"Memory pressure climbed to {peakMem:F0}% before {nodeName} went offline. " &
                        $"The cluster began migrating VMs away {(downAt - CDate(prevMigrations.Rows(0)("DetectedAt"))).TotalMinutes:F0} minutes before failure, " &
                        $"suggesting the cluster detected instability before complete loss of connectivity."
                confidence = "High"
            ElseIf memRising AndAlso peakMem > 90 Then
                cause = $"Memory usage was trending upward in the {LOOKBACK_MINUTES} minutes before {nodeName} went offline, " &
                        $"reaching {peakMem:F0}%. This pattern is consistent with an out-of-memory condition or runaway process."
                confidence = "High"
            ElseIf peakCpu > 95 Then
                cause = $"CPU usage reached {peakCpu:F0}% on {nodeName} before it went offline. " &
                        $"Sustained 100% CPU can cause the cluster heartbeat to be missed, triggering a node-down event."
                confidence = "Medium"
            ElseIf preMetrics.Rows.Count = 0 Then
                cause = "No metric history was captured in the 30 minutes before this migration. " &
                        "This typically means the migration happened between poll cycles or shortly after the app started. " &
                        "Check the VM Movement Log for the exact timestamp and compare against Failover Cluster Manager event logs."
                confidence = "Low"
                ' Lowers the finding from the default Critical because no evidence was captured.
                f.Severity = RCASeverity.Info
            Else
                cause = $"No resource pressure was detected before {nodeName} went offline. " &
                        $"The cause is likely a network issue, hardware failure, or OS-level crash not visible through WMI polling."
                confidence = "Medium"
            End If

            narrative.AppendLine($"Node '{nodeName}' went offline at {downAt:yyyy-MM-dd HH:mm:ss}.")
            narrative.AppendLine($"{affectedVMs.Rows.Count} VM(s) were running on this node at the time.")
            If prevMigrations.Rows.Count > 0 Then
                narrative.AppendLine($"{prevMigrations.Rows.Count} VM(s) migrated away before the node went fully offline.")
            End If
            narrative.AppendLine()
            narrative.AppendLine($"Probable cause: {cause}")

            f.Headline = $"Node '{nodeName}' went offline — {affectedVMs.Rows.Count} VMs affected"
            f.Narrative = narrative.ToString().Trim()
            f.ProbableCause = cause
            f.Confidence = confidence
            f.Timeline = timeline.OrderBy(Function(entry) entry.EntryTime).ToList()
            Return f

        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " Scenario 3: CSV Space Loss "

    ''' <summary>
    ''' Grouping by volume gives one finding per volume, dated by its earliest low-space alert in
    ''' the last seven days, which keeps EventTime stable while that alert stays in the window.
    ''' </summary>
    Private Shared Function AnalyseCSVSpaceLoss(clusterID As Integer) As List(Of RCAFinding)
        Dim findings As New List(Of RCAFinding)
        Try
            Dim alerts = DatabaseManager.ExecuteQuery(
                "SELECT DISTINCT EntityName, MIN(FiredAt) AS FirstAlert FROM AlertLog " &
                "WHERE ClusterID = @c AND AlertType IN ('CSVLowSpace','CSVCriticalSpace') " &
                "AND FiredAt > DATEADD(day, -7, GETDATE()) " &
                "GROUP BY EntityName",
                New SqlParameter("@c", clusterID))
            For Each row As DataRow In alerts.Rows
                Dim volName = row("EntityName").ToString()
                Dim alertTime = CDate(row("FirstAlert"))
                Dim f = BuildCSVRCA(clusterID, volName, alertTime)
                If f IsNot Nothing Then findings.Add(f)
            Next
        Catch
        End Try
        Return findings
    End Function

    Private Shared Function BuildCSVRCA(clusterID As Integer,
                                        volName As String,
                                        alertTime As Date) As RCAFinding
        Try
            Dim f As New RCAFinding With {
                .Scenario = RCAScenario.CSVSpaceLoss,
                .EntityName = volName,
                .ClusterID = clusterID,
                .EventTime = alertTime,
                .Severity = RCASeverity.Warning
            }

            Dim narrative As New StringBuilder
            Dim timeline As New List(Of RCATimelineEntry)

            ' Reads the current volume state rather than its state at alertTime; if no row
            ' matches, the zeros and an empty owner node below are used.
            Dim csvRows = DatabaseManager.ExecuteQuery(
                "SELECT FreeSizeGB, TotalSizeGB, FreeSpacePct, OwnerNodeName " &
                "FROM CSVVolumes " &
                "WHERE ClusterID = @c AND VolumeName = @v",
                New SqlParameter() {
                    New SqlParameter("@c", clusterID),
                    New SqlParameter("@v", volName)
                })

            Dim freeGB As Decimal = 0
            Dim totalGB As Decimal = 0
            Dim freePct As Decimal = 0
            Dim ownerNode As String = ""

            If csvRows.Rows.Count > 0 Then
                ' The inner If returns either 0 or the column value as Object, and CDec converts
                ' whichever it gets.
                freeGB = CDec(If(IsDBNull(csvRows.Rows(0)("FreeSizeGB")), 0, csvRows.Rows(0)("FreeSizeGB")))
                totalGB = CDec(If(IsDBNull(csvRows.Rows(0)("TotalSizeGB")), 0, csvRows.Rows(0)("TotalSizeGB")))
                freePct = CDec(If(IsDBNull(csvRows.Rows(0)("FreeSpacePct")), 0, csvRows.Rows(0)("FreeSpacePct")))
                ownerNode = If(IsDBNull(csvRows.Rows(0)("OwnerNodeName")), "", csvRows.Rows(0)("OwnerNodeName").ToString())
            End If

            ' A missing volume row leaves freePct at 0, which also makes the finding Critical
            ' here.
            If freePct < 5 Then f.Severity = RCASeverity.Critical

            ' Counts VMs on the owner node now; a Nothing result from ExecuteScalar falls back to
            ' 0 through the If.
            Dim currentVMCount = CInt(If(DatabaseManager.ExecuteScalar(
                "SELECT COUNT(*) FROM VirtualMachines WHERE ClusterID = @c AND CurrentNodeName = @n",
                New SqlParameter() {New SqlParameter("@c", clusterID), New SqlParameter("@n", ownerNode)}), 0))

            ' Casting to INT makes SQL Server average in integers, so samples of 4 and 5 average
            ' to 4; the window runs from seven days ago to one day ago, skipping the last day.
            Dim baselineAvg = DatabaseManager.ExecuteScalar(
                "SELECT AVG(CAST(VMCount AS INT)) FROM NodeMetricsHistory " &
                "WHERE ClusterID = @c AND NodeName = @n " &
                "AND RecordedAt BETWEEN DATEADD(day, -7, GETDATE()) AND DATEADD(day, -1, GETDATE())",
                New SqlParameter() {New SqlParameter("@c", clusterID), New SqlParameter("@n", ownerNode)})
            ' AVG over no rows is NULL, which reads as a baseline of 0.
            Dim baselineVMCount = If(IsDBNull(baselineAvg), 0, CInt(If(baselineAvg, 0)))

            timeline.Add(New RCATimelineEntry With {
                .EntryTime = alertTime,
                .EventType = "CSVAlert",
                .Description = $"CSV '{volName}' dropped below threshold — {freeGB:F1} GB free ({freePct:F1}%)",
                .Severity = If(freePct < 5, "Critical", "Warning")
            })

            ' Inbound moves to the owner node in the last seven days; each adds an
            ' InboundMigration entry and supports the first two cause branches.
            Dim recentMigs = DatabaseManager.ExecuteQuery(
                "SELECT VMName, DetectedAt FROM VMMovementLog " &
                "WHERE ClusterID = @c AND DestNodeName = @n " &
                "AND DetectedAt > DATEADD(day, -7, GETDATE()) " &
                "ORDER BY DetectedAt DESC",
                New SqlParameter() {New SqlParameter("@c", clusterID), New SqlParameter("@n", ownerNode)})
            For Each mRow As DataRow In recentMigs.Rows
                timeline.Add(New RCATimelineEntry With {
                    .EntryTime = CDate(mRow("DetectedAt")),
                    .EventType = "InboundMigration",
                    .Description = $"VM '{mRow("VMName")}' migrated TO {ownerNode} (adding VM data to this CSV)",
                    .Severity = "Info"
                })
            Next

            ' Current 12 against a baseline of 9 gives 3; a shrinking node gives a negative
            ' number, which skips the growth branch and the growth sentence.
            Dim vmGrowth = currentVMCount - baselineVMCount
            Dim cause As String
            Dim confidence As String

            ' First match wins: growth plus inbound moves is High, inbound moves alone is Medium,
            ' and with neither, free space below 5% is Low but Critical.
            If vmGrowth > 0 AndAlso recentMigs.Rows.Count > 0 Then
                cause = $"VM count on {ownerNode} increased by {vmGrowth} in the past 7 days " &
                        $"({recentMigs.Rows.Count} VM(s) migrated in). Additional VM data, " &
                        $"checkpoints, or memory dumps on the CSV are likely responsible for the space consumption."
                confidence = "High"
            ElseIf recentMigs.Rows.Count > 0 Then
                cause = $"{recentMigs.Rows.Count} VM(s) have migrated to {ownerNode} recently. " &
                        $"VM storage including checkpoints and swap files may have accelerated space consumption on '{volName}'."
                confidence = "Medium"
            ElseIf freePct < 5 Then
                cause = $"CSV '{volName}' is critically low at {freeGB:F1} GB free ({freePct:F1}%). " &
                        $"No clear trigger identified — check for VM checkpoint accumulation, large log files, " &
                        $"or runaway VM disk growth on {ownerNode}."
                confidence = "Low"
                ' Already Critical from the freePct check above; setting it again keeps this
                ' branch Critical on its own.
                f.Severity = RCASeverity.Critical
            Else
                cause = $"Gradual space consumption on '{volName}'. " &
                        $"Normal VM growth, checkpoints, or application logs may be responsible. " &
                        $"Monitor the rate of change over the next 24 hours."
                confidence = "Low"
            End If

            narrative.AppendLine($"CSV volume '{volName}' on {ownerNode} is {freePct:F1}% free ({freeGB:F1} GB of {totalGB:F1} GB remaining).")
            If vmGrowth > 0 Then
                narrative.AppendLine($"VM count on {ownerNode} has increased by {vmGrowth} over the past 7 days.")
            End If
            If recentMigs.Rows.Count > 0 Then
                narrative.AppendLine($"{recentMigs.Rows.Count} VM migration(s) to this node in the past 7 days may have contributed to space consumption.")
            End If
            narrative.AppendLine()
            narrative.AppendLine($"Probable cause: {cause}")

            f.Headline = $"CSV '{volName}' low space: {freeGB:F1} GB free ({freePct:F1}%)"
            f.Narrative = narrative.ToString().Trim()
            f.ProbableCause = cause
            f.Confidence = confidence
            f.Timeline = timeline.OrderBy(Function(entry) entry.EntryTime).ToList()
            Return f

        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " Scenario 4: Anomaly Spikes "

    ''' <summary>
    ''' Only anomalies whose severity text is exactly "Critical" become findings; any others from
    ''' AnomalyEngine are ignored.
    ''' </summary>
    Private Shared Function AnalyseAnomalySpikes(clusterID As Integer) As List(Of RCAFinding)
        Dim findings As New List(Of RCAFinding)
        Try
            Dim anomalies = AnomalyEngine.DetectAnomalies(clusterID)
            For Each a As AnomalyResult In anomalies.Where(Function(x) x.Severity = "Critical")
                Dim f = BuildAnomalyRCA(clusterID, a)
                If f IsNot Nothing Then findings.Add(f)
            Next
        Catch
        End Try
        Return findings
    End Function

    Private Shared Function BuildAnomalyRCA(clusterID As Integer, anomaly As AnomalyResult) As RCAFinding
        Try
            ' The event is the anomaly's first alert in the last seven days, so repeated analyses of
            ' a persisting anomaly give the same finding; without an alert yet it is now.
            Dim firstAlert = DatabaseManager.ExecuteScalar(
                "SELECT MIN(FiredAt) FROM AlertLog WHERE ClusterID = @c AND AlertType = @t AND EntityName = @n " &
                "AND FiredAt > DATEADD(day, -7, GETDATE())",
                New SqlParameter("@c", clusterID), New SqlParameter("@t", "Anomaly_" & anomaly.AnomalyType),
                New SqlParameter("@n", anomaly.NodeName))
            ' MIN over no rows gives DBNull, and a Nothing scalar is also handled; both fall back
            ' to the local clock, while the SQL windows use the database server clock.
            Dim f As New RCAFinding With {
                .Scenario = RCAScenario.AnomalySpike,
                .EntityName = anomaly.NodeName,
                .ClusterID = clusterID,
                .EventTime = If(IsDBNull(firstAlert) OrElse firstAlert Is Nothing, DateTime.Now, CDate(firstAlert)),
                .Severity = RCASeverity.Warning
            }

            Dim narrative As New StringBuilder
            Dim timeline As New List(Of RCATimelineEntry)

            ' Moves into or out of the node in the last six hours from database time, newest
            ' first.
            Dim recentMigs = DatabaseManager.ExecuteQuery(
                "SELECT VMName, DetectedAt, SourceNodeName, DestNodeName FROM VMMovementLog " &
                "WHERE ClusterID = @c AND (SourceNodeName = @n OR DestNodeName = @n) " &
                "AND DetectedAt > DATEADD(hour, -6, GETDATE()) " &
                "ORDER BY DetectedAt DESC",
                New SqlParameter() {New SqlParameter("@c", clusterID), New SqlParameter("@n", anomaly.NodeName)})
            For Each mRow As DataRow In recentMigs.Rows
                ' A move counts as an arrival only when DestNodeName exactly matches the node
                ' name; every other row reads as a departure.
                Dim direction = If(mRow("DestNodeName").ToString() = anomaly.NodeName, "arrived on", "departed from")
                timeline.Add(New RCATimelineEntry With {
                    .EntryTime = CDate(mRow("DetectedAt")),
                    .EventType = "Migration",
                    .Description = $"VM '{mRow("VMName")}' {direction} {anomaly.NodeName}",
                    .Severity = "Info"
                })
            Next

            ' Stamped with the current time rather than EventTime, so after sorting it is normally
            ' the last entry.
            timeline.Add(New RCATimelineEntry With {
                .EntryTime = DateTime.Now,
                .EventType = "Anomaly",
                .Description = anomaly.Message,
                .Severity = "Critical"
            })

            Dim cause As String
            Dim confidence = "Medium"
            Dim incomingCount = 0
            ' Counts arrivals only; departures appear in the timeline but do not feed the cause.
            For Each mRow As DataRow In recentMigs.Rows
                If mRow("DestNodeName").ToString() = anomaly.NodeName Then incomingCount += 1
            Next

            ' Matched as exact strings; any other anomaly type reuses the anomaly message as its
            ' cause and keeps Medium confidence.
            Select Case anomaly.AnomalyType
                Case "CPUSpike"
                    If incomingCount > 0 Then
                        cause = $"{incomingCount} VM(s) migrated to {anomaly.NodeName} in the last 6 hours, " &
                                $"increasing its workload. CPU at {anomaly.CurrentValue:F0}% vs 7-day average of {anomaly.BaselineValue:F0}%."
                        confidence = "High"
                    Else
                        ' The ratio is current over baseline; 90% against a 45% baseline prints as
                        ' "2.0x above baseline".
                        cause = $"CPU spike to {anomaly.CurrentValue:F0}% on {anomaly.NodeName} " &
                                $"({anomaly.CurrentValue / anomaly.BaselineValue:F1}x above baseline). " &
                                $"Check for a runaway process, backup job, or sudden application load increase on the hosted VMs."
                        confidence = "Medium"
                    End If
                Case "MemorySpike"
                    If incomingCount > 0 Then
                        cause = $"{incomingCount} VM(s) migrated to {anomaly.NodeName} recently, increasing memory demand. " &
                                $"Memory at {anomaly.CurrentValue:F0}% vs baseline of {anomaly.BaselineValue:F0}%."
                        confidence = "High"
                    Else
                        cause = $"Memory usage at {anomaly.CurrentValue:F0}% on {anomaly.NodeName} is " &
                                $"{anomaly.CurrentValue / anomaly.BaselineValue:F1}x above the 7-day average. " &
                                $"Check for memory leaks in hosted VMs or dynamic memory misconfiguration."
                        confidence = "Medium"
                    End If
                Case Else
                    cause = anomaly.Message
            End Select

            narrative.AppendLine(anomaly.Message)
            If recentMigs.Rows.Count > 0 Then
                narrative.AppendLine($"{recentMigs.Rows.Count} VM migration(s) involving {anomaly.NodeName} in the past 6 hours.")
            End If
            narrative.AppendLine()
            narrative.AppendLine($"Probable cause: {cause}")

            ' Node name and anomaly type make up the headline; the entity key is the node name, so
            ' two types on one node differ only by EventTime for acknowledgement.
            f.Headline = $"Anomaly on {anomaly.NodeName}: {anomaly.AnomalyType}"
            f.Narrative = narrative.ToString().Trim()
            f.ProbableCause = cause
            f.Confidence = confidence
            f.Timeline = timeline.OrderBy(Function(entry) entry.EntryTime).ToList()
            Return f

        Catch
            Return Nothing
        End Try
    End Function

#End Region

End Class
