' Runs a fixed sequence of database-driven checks for one cluster and turns new problems into
' AlertLog rows and, when enabled in settings, into email alerts. RunSmartAlerts calls the node,
' VM state, CSV space and anomaly checks in that order. Each check queries current state, counts
' matching AlertLog entries inside a time window, and records and emails only when it finds none.
' The alert row is inserted before the email is attempted, so it suppresses repeats on later
' cycles even if sending fails. Each check catches its own exceptions, so a failure in one does
' not stop the others.
Imports System.IO
Imports System.Data.SqlClient

''' <summary>
''' Automated smart alerting — called after each poll cycle.
''' Fires emails for: Node Down, VM State Change, CSV Low Space, Critical Anomalies.
''' All email sending is silent on failure. All checks deduplicate within 30/60 min windows.
''' </summary>
Public Class SmartAlertEngine

    ''' <summary>
    ''' The debug log lives in an application subfolder under the user's roaming application data
    ''' folder.
    ''' </summary>
    Private Shared ReadOnly LogPath As String = IO.Path.Combine(
        System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData),
        "HyperVThis", "smartalert_debug.log")

    ''' <summary>
    ''' Creates the folder on first use and appends one timestamped line per call; any IO error is
    ''' swallowed so logging cannot interrupt alert processing.
    ''' </summary>
    Private Shared Sub WriteLog(msg As String)
        Try
            Dim dir = IO.Path.GetDirectoryName(LogPath)
            If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
            IO.File.AppendAllText(LogPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & msg & System.Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs once per cluster per poll. Each check reads the database on its own, so the call order
    ''' only sets the order in which alerts are inserted and sent.
    ''' </summary>
    Public Shared Sub RunSmartAlerts(clusterID As Integer, clusterName As String)
        WriteLog($"=== RunSmartAlerts: clusterID={clusterID} name={clusterName} EmailEnabled={My.Settings.EmailAlertsEnabled} ===")
        Try
            CheckNodeDown(clusterID, clusterName)
            CheckVMStateChanges(clusterID, clusterName)
            CheckCSVSpace(clusterID, clusterName)
            CheckAnomalies(clusterID, clusterName)
        Catch ex As Exception
            WriteLog("RunSmartAlerts ERROR: " & ex.Message)
        End Try
        WriteLog("=== RunSmartAlerts done ===")
    End Sub

    Private Shared Sub CheckNodeDown(clusterID As Integer, clusterName As String)
        Try
            ' Only nodes whose State in the Nodes table is exactly 'Down' are considered.
            Dim downNodes = DatabaseManager.ExecuteQuery(
                "SELECT NodeName, State FROM Nodes WHERE ClusterID = @c AND State = 'Down'",
                New SqlParameter("@c", clusterID))
            WriteLog($"CheckNodeDown: {downNodes.Rows.Count} node(s) down")

            For Each row As DataRow In downNodes.Rows
                Dim nodeName = row("NodeName").ToString()
                WriteLog($"CheckNodeDown: checking node {nodeName}")
                ' Only unresolved NodeDown alerts for this node from the last 30 minutes suppress
                ' a new one, so a node that is still down alerts again once its alert is resolved
                ' or 30 minutes pass. A null scalar is treated as zero.
                Dim recentAlertCount = CInt(If(DatabaseManager.ExecuteScalar(
                    "SELECT COUNT(*) FROM AlertLog WHERE ClusterID = @c AND AlertType = 'NodeDown' " &
                    "AND EntityName = @n AND IsResolved = 0 " &
                    "AND FiredAt > DATEADD(minute, -30, GETDATE())",
                    New SqlParameter("@c", clusterID),
                    New SqlParameter("@n", nodeName)), 0))
                WriteLog($"CheckNodeDown: node {nodeName} recentAlertCount={recentAlertCount}")

                If recentAlertCount <= 0 Then
                    ' VMs are matched on their recorded current node, giving a snapshot of what
                    ' the node was hosting when the outage is reported.
                    Dim vmsOnNode = DatabaseManager.ExecuteQuery(
                        "SELECT VMName, State FROM VirtualMachines WHERE ClusterID = @c AND CurrentNodeName = @n",
                        New SqlParameter("@c", clusterID),
                        New SqlParameter("@n", nodeName))

                    Dim sb = New Text.StringBuilder()
                    Dim runningCount = 0
                    For Each vm As DataRow In vmsOnNode.Rows
                        Dim vmSt = vm("State").ToString()
                        sb.AppendLine($"  • {vm("VMName")} ({vmSt})")
                        ' Only an exact "Running" state counts; three VMs with one Running and two
                        ' Off produce "3 VM(s) affected, 1 were running".
                        If vmSt = "Running" Then runningCount += 1
                    Next

                    Dim msg As String = $"Node '{nodeName}' is DOWN."
                    Dim details = ""
                    ' When the node hosts no VMs, the short message is kept and details stays
                    ' empty, so the email has no Details row.
                    If vmsOnNode.Rows.Count > 0 Then
                        msg = $"Node '{nodeName}' is DOWN — {vmsOnNode.Rows.Count} VM(s) affected, {runningCount} were running."
                        details = "VMs on this node at time of failure:" & vbCrLf & sb.ToString()
                    End If

                    ' Inserting before emailing lets the next cycle's duplicate check see this
                    ' alert whatever happens to the email.
                    DatabaseManager.InsertAlert(clusterID, "Critical", "NodeDown", nodeName, msg)
                    WriteLog($"CheckNodeDown: EmailAlertsEnabled={My.Settings.EmailAlertsEnabled} sending email for {nodeName}")
                    If My.Settings.EmailAlertsEnabled Then
                        EmailService.SendAlert(clusterName, "Node Down", msg, "Critical", details)
                        WriteLog("CheckNodeDown: email sent")
                    End If
                End If
            Next
        Catch ex As Exception
            WriteLog("CheckNodeDown ERROR: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub CheckVMStateChanges(clusterID As Integer, clusterName As String)
        Try
            ' Only VMs in Critical, Paused or Saved state whose row was updated within the
            ' look-back window qualify, so a problem row stops alerting once its timestamp ages
            ' out.
            Dim problemVMs = DatabaseManager.ExecuteQuery(
                "SELECT VMName, State, CurrentNodeName FROM VirtualMachines " &
                "WHERE ClusterID = @c AND State IN ('Critical', 'Paused', 'Saved') " &
                "AND LastUpdated > DATEADD(minute, -@poll, GETDATE())",
                New SqlParameter("@c", clusterID),
                New SqlParameter("@poll", Math.Max(My.Settings.PollIntervalSeconds / 60.0 + 2.0, 5.0)))

            For Each row As DataRow In problemVMs.Rows
                Dim vmName = row("VMName").ToString()
                Dim vmState = row("State").ToString()
                Dim node = row("CurrentNodeName").ToString()

                ' Matches on VM name and on the state text appearing in the stored message, so a
                ' move to a different problem state, such as Paused to Saved, alerts within 30
                ' minutes while a repeat of the same state does not. Resolution status is not
                ' checked here.
                Dim recentSameState = CInt(If(DatabaseManager.ExecuteScalar(
                    "SELECT COUNT(*) FROM AlertLog WHERE ClusterID = @c AND AlertType = 'VMStateChange' " &
                    "AND EntityName = @n AND Message LIKE @s AND FiredAt > DATEADD(minute, -30, GETDATE())",
                    New SqlParameter("@c", clusterID),
                    New SqlParameter("@n", vmName),
                    New SqlParameter("@s", "%" & vmState & "%")), 0))

                If recentSameState <= 0 Then
                    ' Only a Critical VM raises a Critical alert; Paused and Saved both map to
                    ' Warning.
                    Dim alertSev = If(vmState = "Critical", "Critical", "Warning")
                    Dim msg = $"VM '{vmName}' on node '{node}' is in state: {vmState}"
                    Dim details = $"VM: {vmName}" & vbCrLf &
                                  $"Node: {node}" & vbCrLf &
                                  $"Current State: {vmState}" & vbCrLf &
                                  $"Detected: {DateTime.Now:yyyy-MM-dd HH:mm:ss}"
                    DatabaseManager.InsertAlert(clusterID, alertSev, "VMStateChange", vmName, msg)
                    If My.Settings.EmailAlertsEnabled Then
                        EmailService.SendAlert(clusterName, "VM State Change", msg, alertSev, details)
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

    Private Shared Sub CheckCSVSpace(clusterID As Integer, clusterName As String)
        Try
            ' TotalSizeGB > 0 also excludes NULL sizes in SQL, so every returned row has a
            ' positive total.
            Dim volumes = DatabaseManager.ExecuteQuery(
                "SELECT VolumeName, FreeSizeGB, TotalSizeGB, FreeSpacePct, OwnerNodeName " &
                "FROM CSVVolumes WHERE ClusterID = @c AND TotalSizeGB > 0",
                New SqlParameter("@c", clusterID))
            WriteLog($"CheckCSVSpace: {volumes.Rows.Count} volume(s) to check")

            For Each row As DataRow In volumes.Rows
                Dim vol = row("VolumeName").ToString()
                ' Null numeric columns fall back to 0, so a null FreeSpacePct counts as 0% free
                ' and is classed Critical.
                Dim freeGB = CDec(If(IsDBNull(row("FreeSizeGB")), 0, row("FreeSizeGB")))
                Dim totalGB = CDec(If(IsDBNull(row("TotalSizeGB")), 0, row("TotalSizeGB")))
                Dim freePct = CDec(If(IsDBNull(row("FreeSpacePct")), 0, row("FreeSpacePct")))
                Dim owner = If(IsDBNull(row("OwnerNodeName")), "", row("OwnerNodeName").ToString())

                Dim severity = ""
                ' The thresholds are strict: 4.9% is Critical, 5.0% to 9.9% is Warning, and 10% or
                ' more skips the volume before any duplicate query runs.
                If freePct < 5 Then
                    severity = "Critical"
                ElseIf freePct < 10 Then
                    severity = "Warning"
                Else
                    Continue For
                End If

                WriteLog($"CheckCSVSpace: vol={vol} freePct={freePct:F1}% severity={severity}")
                ' Keyed only on volume name over 60 minutes, so a Warning volume that drops to
                ' Critical within the hour does not alert again.
                Dim recentAlertCount = CInt(If(DatabaseManager.ExecuteScalar(
                    "SELECT COUNT(*) FROM AlertLog WHERE ClusterID = @c AND AlertType = 'CSVLowSpace' " &
                    "AND EntityName = @n AND FiredAt > DATEADD(minute, -60, GETDATE())",
                    New SqlParameter("@c", clusterID),
                    New SqlParameter("@n", vol)), 0))

                If recentAlertCount <= 0 Then
                    ' Used space is derived rather than stored: a total of 500 with 30.25 free
                    ' gives 469.75, which rounds to 469.8.
                    Dim usedGB = Math.Round(totalGB - freeGB, 1)
                    Dim msg = $"CSV '{vol}' is {freePct:F1}% free — only {freeGB:F1} GB remaining of {totalGB:F1} GB"
                    Dim details = $"Volume: {vol}" & vbCrLf &
                                  $"Owner Node: {owner}" & vbCrLf &
                                  $"Total Size: {totalGB:F1} GB" & vbCrLf &
                                  $"Used: {usedGB:F1} GB" & vbCrLf &
                                  $"Free: {freeGB:F1} GB ({freePct:F1}%)" & vbCrLf &
                                  $"Action required: Free up space or expand the volume."
                    DatabaseManager.InsertAlert(clusterID, severity, "CSVLowSpace", vol, msg)
                    If My.Settings.EmailAlertsEnabled Then
                        EmailService.SendAlert(clusterName, "CSV Volume Low Space", msg, severity, details)
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

    Private Shared Sub CheckAnomalies(clusterID As Integer, clusterName As String)
        Try
            ' AnomalyEngine supplies the candidates; only Critical ones go on to the alert path,
            ' and lower severities are ignored here.
            Dim anomalies = AnomalyEngine.DetectAnomalies(clusterID)
            For Each anomaly In anomalies
                If anomaly.Severity = "Critical" Then
                    ' The alert type is the anomaly type with an Anomaly_ prefix, and duplicates
                    ' are checked per node and type over 60 minutes, so different anomaly types on
                    ' the same node alert independently.
                    Dim recentAlertCount = CInt(If(DatabaseManager.ExecuteScalar(
                        "SELECT COUNT(*) FROM AlertLog WHERE ClusterID = @c AND AlertType = @t AND EntityName = @n " &
                        "AND FiredAt > DATEADD(minute, -60, GETDATE())",
                        New SqlParameter("@c", clusterID),
                        New SqlParameter("@t", "Anomaly_" & anomaly.AnomalyType),
                        New SqlParameter("@n", anomaly.NodeName)), 0))

                    If recentAlertCount <= 0 Then
                        ' Current value, baseline and deviation are each shown to one decimal
                        ' place, and the deviation always carries a leading plus sign.
                        Dim details = $"Node: {anomaly.NodeName}" & vbCrLf &
                                      $"Anomaly Type: {anomaly.AnomalyType}" & vbCrLf &
                                      $"Current Value: {anomaly.CurrentValue:F1}" & vbCrLf &
                                      $"7-Day Baseline: {anomaly.BaselineValue:F1}" & vbCrLf &
                                      $"Deviation: +{anomaly.DeviationPct:F1} above baseline"
                        DatabaseManager.InsertAlert(clusterID, "Critical",
                                                     "Anomaly_" & anomaly.AnomalyType, anomaly.NodeName, anomaly.Message)
                        If My.Settings.EmailAlertsEnabled Then
                            EmailService.SendAlert(clusterName,
                                                    "Anomaly Detected — " & anomaly.AnomalyType,
                                                    anomaly.Message, "Critical", details)
                        End If
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

End Class
