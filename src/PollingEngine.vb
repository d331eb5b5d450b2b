' Polls every active cluster over WMI and writes node, VM and shared-volume data through
' DatabaseManager. PollAllClusters walks the cluster table and, for each cluster, runs PollCluster
' (nodes, then VMs, then shared volumes) before handing the cluster to AnomalyEngine and
' SmartAlertEngine and recording the poll status. Every WMI query goes through BuildScope, which
' opens a new connection on each call. Node polling rethrows, so a failure there marks the whole
' cluster as failed, while most VM and volume errors are logged and swallowed so the rest of the
' poll continues. Progress and errors are appended to one shared debug log file.
Imports System.Management
Imports System.IO

Public Class PollingEngine

    ''' <summary>
    ''' The log file sits under the user's roaming application-data folder, and every instance
    ''' shares this one path.
    ''' </summary>
    Private Shared ReadOnly LogPath As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                     "HyperVThis", "poll_debug.log")

    ''' <summary>
    ''' Appends one timestamped line, creating the folder first if needed. Every exception is
    ''' swallowed, so a locked or unwritable log never interrupts a poll.
    ''' </summary>
    Private Shared Sub WriteLog(msg As String)
        Try
            Dim dir = Path.GetDirectoryName(LogPath)
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            File.AppendAllText(LogPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  {msg}{Environment.NewLine}")
        Catch
        End Try
    End Sub

    Public Sub PollAllClusters()
        ' The account is logged because the WMI connections below carry no explicit credentials
        ' and run as this process's identity.
        WriteLog($"=== PollAllClusters started. Running as: {Environment.UserDomainName}\{Environment.UserName} ===")

        ' Rows with IsActive false are skipped. Each active cluster has its own Try, so a failure
        ' on one is recorded and the loop moves on to the next.
        Dim clusters As DataTable = DatabaseManager.GetAllClusters()
        For Each row As DataRow In clusters.Rows
            If CBool(row("IsActive")) Then
                Dim clusterID As Integer = CInt(row("ClusterID"))
                Dim clusterFQDN As String = row("ClusterFQDN").ToString()
                Dim clusterName As String = row("ClusterName").ToString()
                WriteLog($"Polling cluster: {clusterFQDN}")
                Try
                    PollCluster(clusterID, clusterFQDN)
                    ' The metric and alert engines run only after PollCluster returns without
                    ' throwing; a failed poll skips them and goes straight to the Catch.
                    AnomalyEngine.RecordMetrics(clusterID)
                    SmartAlertEngine.RunSmartAlerts(clusterID, clusterName)
                    DatabaseManager.UpdateClusterPollStatus(clusterID, "OK")
                    WriteLog($"Cluster OK: {clusterFQDN}")
                Catch ex As Exception
                    ' The inner exception's message, when present, is appended so that the stored
                    ' status and the alert carry both texts.
                    Dim msg As String = ex.Message
                    If ex.InnerException IsNot Nothing Then msg &= " | Inner: " & ex.InnerException.Message
                    WriteLog($"POLL ERROR for {clusterFQDN}: {msg}")
                    ' The full error text replaces "OK" as the cluster's poll status, and a
                    ' Critical PollFailure alert is inserted on every failed poll.
                    DatabaseManager.UpdateClusterPollStatus(clusterID, msg)
                    DatabaseManager.InsertAlert(clusterID, "Critical", "PollFailure", clusterFQDN,
                                               $"Polling failed: {msg}")
                End Try
            End If
        Next
        WriteLog("=== PollAllClusters done ===")
    End Sub

    ''' <summary>
    ''' The order matters: PollVMs and PollCSVVolumes take their node list from
    ''' DatabaseManager.GetNodesByCluster, so nodes are upserted first. An exception from PollNodes
    ''' stops the later steps.
    ''' </summary>
    Private Sub PollCluster(clusterID As Integer, clusterFQDN As String)
        WriteLog($"PollCluster start: {clusterFQDN}")
        WriteLog("Step 1: PollNodes")
        PollNodes(clusterID, clusterFQDN)
        WriteLog("Step 2: PollVMs")
        PollVMs(clusterID, clusterFQDN)
        WriteLog("Step 3: PollCSVVolumes")
        PollCSVVolumes(clusterID, clusterFQDN)
        WriteLog($"PollCluster done: {clusterFQDN}")
    End Sub

    ' ── Nodes ──────────────────────────────────────────────────────────────────

    Private Sub PollNodes(clusterID As Integer, fqdn As String)
        WriteLog("PollNodes: getting cluster scope")
        ' The connection is made outside the Try, so a connect failure propagates to
        ' PollAllClusters without the exception logging below.
        Dim scope = GetClusterScope(fqdn)
        WriteLog("PollNodes: scope OK, running MSCluster_Node query")
        Try
            Using searcher As New ManagementObjectSearcher(scope,
                    New ObjectQuery("SELECT Name, State FROM MSCluster_Node"))
                WriteLog("PollNodes: calling searcher.Get()")
                Dim results As ManagementObjectCollection = searcher.Get()
                WriteLog("PollNodes: got " & results.Count.ToString() & " nodes")
                For Each obj As ManagementObject In results
                    Dim nodeName As String = If(obj("Name") Is Nothing, "", obj("Name").ToString())
                    Dim rawState As Object = Nothing
                    ' State is read under its own guard, and a null or unreadable value becomes
                    ' -1, which GetNodeState maps to "Up".
                    Try : rawState = obj("State") : Catch : End Try
                    Dim stateVal As Integer = If(rawState Is Nothing, -1, CInt(rawState))
                    Dim state As String = GetNodeState(stateVal)
                    WriteLog($"PollNodes: node={nodeName} rawState={If(rawState Is Nothing, "NULL", rawState.ToString())} mapped={state}")

                    Dim cpu As Decimal = 0, memGB As Decimal = 0, memUsed As Decimal = 0, memPct As Decimal = 0
                    Dim uptime As Long = 0, osVer As String = ""
                    ' A metric failure for one node is swallowed, and the node is still upserted
                    ' with zero metrics and an empty OS version.
                    Try : GetNodeMetrics(nodeName, cpu, memGB, memUsed, memPct, uptime, osVer) : Catch : End Try

                    ' The node FQDN is the node name plus the cluster FQDN without its first
                    ' label, so node HV01 in cluster clus1.example.lan gives HV01.example.lan. A
                    ' cluster name with no dots yields "HV01.".
                    DatabaseManager.UpsertNode(clusterID, nodeName, nodeName & "." & StringExtensions.Join(fqdn.Split(".".ToCharArray()).Skip(1), "."),
                                               state, cpu, memGB, memUsed, memPct, uptime, osVer)
                    ' A mapped "Down" is alerted (and e-mailed) by SmartAlertEngine.CheckNodeDown,
                    ' at most once in 30 minutes.
                Next
            End Using
        Catch ex As Exception
            WriteLog($"PollNodes EXCEPTION ({ex.GetType().Name}): {ex.Message}")
            If ex.InnerException IsNot Nothing Then WriteLog("PollNodes InnerException: " & ex.InnerException.Message)
            ' The exception is rethrown so that PollCluster aborts and PollAllClusters records the
            ' cluster as failed.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Fills the ByRef outputs from three root\cimv2 queries on the node itself. Any exception
    ''' escapes to the caller, which keeps whatever values were assigned before the failure.
    ''' </summary>
    Private Sub GetNodeMetrics(nodeName As String,
                               ByRef cpu As Decimal, ByRef memTotalGB As Decimal,
                               ByRef memUsedGB As Decimal, ByRef memFreePct As Decimal,
                               ByRef uptimeSecs As Long, ByRef osVer As String)
        Dim scope = GetHostScope(nodeName)

        ' CPU load
        Using cpuSearcher As New ManagementObjectSearcher(scope,
                New ObjectQuery("SELECT LoadPercentage FROM Win32_Processor"))
            ' CPU is the mean LoadPercentage over all processor instances, rounded to one decimal.
            ' A null load counts as 0 but still adds to the count, so two sockets reading 40 and
            ' null give 20.0.
            Dim total As Decimal = 0 : Dim count As Integer = 0
            For Each o As ManagementObject In cpuSearcher.Get()
                total += CDec(If(o("LoadPercentage"), 0)) : count += 1
            Next
            cpu = If(count > 0, Math.Round(total / count, 1), 0)
        End Using

        ' Memory + OS version
        Using memSearcher As New ManagementObjectSearcher(scope,
                New ObjectQuery("SELECT TotalVisibleMemorySize, FreePhysicalMemory, OSArchitecture, Version FROM Win32_OperatingSystem"))
            For Each o As ManagementObject In memSearcher.Get()
                ' WMI reports these sizes in KB, and dividing by 1048576 gives GB. For example,
                ' 16777216 KB total and 4194304 KB free give 16.0 GB total, 4.0 free, 12.0 used
                ' and 25.0 percent free.
                Dim totalKB As Long = CLng(If(o("TotalVisibleMemorySize"), 0))
                Dim freeKB As Long = CLng(If(o("FreePhysicalMemory"), 0))
                memTotalGB = Math.Round(CDec(totalKB) / 1048576, 1)
                Dim freeGB As Decimal = Math.Round(CDec(freeKB) / 1048576, 1)
                memUsedGB = Math.Round(memTotalGB - freeGB, 1)
                ' This is the free share, not the used share, and a zero total yields 0 instead of
                ' dividing by zero.
                memFreePct = If(memTotalGB > 0, Math.Round((freeGB / memTotalGB) * 100, 1), 0)
                osVer = If(o("Version") Is Nothing, "", o("Version").ToString())
            Next
        End Using

        ' Uptime
        Using uptimeSearcher As New ManagementObjectSearcher(scope,
                New ObjectQuery("SELECT LastBootUpTime FROM Win32_OperatingSystem"))
            For Each o As ManagementObject In uptimeSearcher.Get()
                Dim bootStr As String = If(o("LastBootUpTime") Is Nothing, "", o("LastBootUpTime").ToString())
                ' LastBootUpTime is a DMTF datetime string. Shorter values are skipped, and a
                ' string the converter rejects leaves uptimeSecs at its incoming value.
                If bootStr.Length >= 14 Then
                    Try
                        Dim boot As DateTime = ManagementDateTimeConverter.ToDateTime(bootStr)
                        ' The converter yields local time, so the boot time is subtracted from
                        ' DateTime.Now rather than from UTC.
                        uptimeSecs = CLng((DateTime.Now - boot).TotalSeconds)
                    Catch : End Try
                End If
            Next
        End Using
    End Sub

    ' ── VMs ────────────────────────────────────────────────────────────────────
    Private Sub PollVMs(clusterID As Integer, clusterFQDN As String)
        ' The node list comes from the database, not WMI, and only nodes whose stored State is
        ' exactly "Up" are queried.
        Dim nodes As DataTable = DatabaseManager.GetNodesByCluster(clusterID)
        WriteLog("PollVMs: found " & nodes.Rows.Count.ToString() & " nodes in DB for cluster " & clusterID.ToString())

        For Each nodeRow As DataRow In nodes.Rows
            Dim nodeName As String = nodeRow("NodeName").ToString()
            Dim nodeState As String = nodeRow("State").ToString()
            WriteLog($"PollVMs: node={nodeName} state={nodeState}")
            If nodeState <> "Up" Then
                WriteLog($"PollVMs: skipping node {nodeName} (state is not Up)")
                Continue For
            End If

            ' A failure on one node is logged and swallowed, so the remaining nodes are still
            ' polled and the cluster is not marked as failed.
            Try
                PollVMsOnNode(clusterID, nodeName)
            Catch ex As Exception
                WriteLog($"PollVMs: FAILED on node {nodeName} ({ex.GetType().Name}): {ex.Message}")
                If ex.InnerException IsNot Nothing Then
                    WriteLog($"PollVMs: InnerException: {ex.InnerException.Message}")
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Queries Hyper-V directly on one node for its VMs. Any exception outside the guarded CPU and
    ''' memory lookups aborts the rest of this node's VMs.
    ''' </summary>
    Private Sub PollVMsOnNode(clusterID As Integer, nodeName As String)
        WriteLog("PollVMsOnNode: connecting to " & nodeName & " via root\virtualization\v2")
        Dim scope = GetHyperVScope(nodeName)
        WriteLog("PollVMsOnNode: scope OK, querying Msvm_ComputerSystem")

        Using searcher As New ManagementObjectSearcher(scope,
                New ObjectQuery("SELECT * FROM Msvm_ComputerSystem WHERE Caption = 'Virtual Machine'"))
            Dim results As ManagementObjectCollection = searcher.Get()
            WriteLog("PollVMsOnNode: got " & results.Count.ToString() & " VMs on " & nodeName)

            For Each vm As ManagementObject In results
                Dim vmGuid As String = If(vm("Name") Is Nothing, "", vm("Name").ToString())
                Dim vmName As String = If(vm("ElementName") Is Nothing, "", vm("ElementName").ToString())
                ' A null EnabledState becomes 0, which GetVMState maps to "Unknown".
                Dim vmStateVal As Integer = CInt(If(vm("EnabledState"), 0))
                Dim vmState As String = GetVMState(vmStateVal)

                Dim cpuPct As Decimal = 0
                Dim memGB As Decimal = 0
                ' numCPU stays 1 when no processor row with a load value comes back; otherwise it
                ' ends as the number of such rows.
                Dim numCPU As Integer = 1

                ' VMs without a Name GUID are neither logged nor upserted.
                If Not String.IsNullOrEmpty(vmGuid) Then
                    ' CPU from Msvm_Processor by SystemName = VM GUID
                    Try
                        ' Single quotes in the GUID are escaped with a backslash for the WQL
                        ' string literal.
                        Using ps As New ManagementObjectSearcher(scope,
                                New ObjectQuery("SELECT LoadPercentage FROM Msvm_Processor WHERE SystemName='" & vmGuid.Replace("'", "\'") & "'"))
                            Dim loadTotal As Decimal = 0, loadCount As Integer = 0
                            For Each po As ManagementObject In ps.Get()
                                Dim lv = po("LoadPercentage")
                                ' In this single-line If, every statement after Then is
                                ' conditional, so a row with a null load changes neither the total
                                ' nor the count.
                                If lv IsNot Nothing Then loadTotal += CDec(lv) : loadCount += 1 : numCPU = loadCount
                            Next
                            ' For example, loads of 30, 50 and 70 give a cpuPct of 50.0 and a
                            ' numCPU of 3.
                            If loadCount > 0 Then cpuPct = Math.Round(loadTotal / loadCount, 1)
                        End Using
                    Catch : End Try

                    ' RAM from Msvm_MemorySettingData (VirtualQuantity = MB)
                    Try
                        ' The LIKE pattern matches memory settings whose InstanceID starts with
                        ' "Microsoft:" and contains the GUID anywhere after it.
                        Using ms As New ManagementObjectSearcher(scope,
                                New ObjectQuery("SELECT VirtualQuantity FROM Msvm_MemorySettingData WHERE InstanceID LIKE 'Microsoft:%" & vmGuid.Replace("'", "\'") & "%'"))
                            For Each mo As ManagementObject In ms.Get()
                                Dim mb = mo("VirtualQuantity")
                                If mb IsNot Nothing Then
                                    ' VirtualQuantity is in MB, so 4096 becomes 4.00 GB. Only the
                                    ' first returned row is read, because of the Exit For below.
                                    memGB = Math.Round(CDec(CLng(mb)) / 1024, 2)
                                End If
                                Exit For
                            Next
                        End Using
                    Catch : End Try

                    WriteLog("PollVMsOnNode: VM=" & vmName & " GUID=" & vmGuid & " State=" & vmState &
                             " CPU=" & cpuPct.ToString() & "% Mem=" & memGB.ToString() & "GB")

                    ' Detect VM on a different node than recorded in DB
                    Dim prevNode As String = DatabaseManager.GetCurrentNodeForVM(vmGuid, clusterID)
                    ' The stored node is read before UpsertVM, which then receives the current
                    ' node. A VM seen on a node other than the recorded one gets a movement log
                    ' entry and an Info VMMove alert, while a VM with no stored node raises
                    ' nothing.
                    If Not String.IsNullOrEmpty(prevNode) AndAlso prevNode <> nodeName Then
                        DatabaseManager.LogVMMovement(clusterID, vmGuid, vmName, prevNode, nodeName,
                                                      "Detected", "Detected by polling engine")
                        DatabaseManager.InsertAlert(clusterID, "Info", "VMMove", vmName,
                                                   $"VM '{vmName}' moved from '{prevNode}' to '{nodeName}'.")
                    End If

                    DatabaseManager.UpsertVM(clusterID, vmGuid, vmName, nodeName, vmState, cpuPct, memGB, numCPU, 2)
                End If
            Next
        End Using
    End Sub

    ' ── CSV Volumes ────────────────────────────────────────────────────────────

    Private Sub PollCSVVolumes(clusterID As Integer, fqdn As String)
        WriteLog("PollCSVVolumes: start for " & fqdn)
        ' As in PollNodes, a connection failure here propagates and fails the cluster; errors
        ' after connecting are only logged.
        Dim scope = GetClusterScope(fqdn)
        Try
            Using volSearcher As New ManagementObjectSearcher(scope,
                    New ObjectQuery("SELECT * FROM MSCluster_ClusterSharedVolume"))
                Dim results As ManagementObjectCollection = volSearcher.Get()
                WriteLog("PollCSVVolumes: got " & results.Count.ToString() & " volumes")

                For Each obj As ManagementObject In results
                    Dim volPath As String = ""
                    Dim volName As String = ""
                    ' Name is the volume path used for the disk lookup, and an empty or unreadable
                    ' Name leaves it as "".
                    Try : volPath = If(obj("Name") Is Nothing, "", obj("Name").ToString()) : Catch : End Try
                    Try
                        Dim fn = If(obj("VolumeFriendlyName") Is Nothing, "", obj("VolumeFriendlyName").ToString()).Trim()
                        ' With no friendly name, the last path segment is used, so
                        ' C:\ClusterStorage\Volume1\ becomes Volume1. If anything throws, the raw
                        ' path becomes the name.
                        volName = If(Not String.IsNullOrEmpty(fn), fn, IO.Path.GetFileName(volPath.TrimEnd("\"c)))
                    Catch
                        volName = volPath
                    End Try

                    ' State defaults to "Online": a null State gives -1, which is not mapped, and
                    ' a failed cast leaves the default in place.
                    Dim stateVal As Integer = 0
                    Dim state As String = "Online"
                    Try
                        stateVal = CInt(If(obj("State"), -1))
                        If stateVal >= 0 Then state = GetCSVState(stateVal)
                    Catch
                    End Try
                    WriteLog("PollCSVVolumes: volName=" & volName & " volPath=" & volPath & " state=" & state)

                    ' CSV disk info — try each node until one works
                    Dim totalGB As Decimal = 0, usedGB As Decimal = 0
                    Dim freeGB As Decimal = 0, freePct As Decimal = 0
                    Dim ownerNode As String = ""
                    ' The node list is read from the database again for each volume.
                    Dim nodes As DataTable = DatabaseManager.GetNodesByCluster(clusterID)
                    ' Nodes are tried in table order, and the first one reporting a capacity above
                    ' zero wins and is stored as the owner. If none does, the volume is saved with
                    ' zero sizes and an empty owner.
                    For Each nodeRow As DataRow In nodes.Rows
                        Dim candidateNode As String = nodeRow("NodeName").ToString()
                        Try
                            Dim cTotal As Decimal = 0, cUsed As Decimal = 0
                            Dim cFree As Decimal = 0, cFreePct As Decimal = 0
                            GetCSVDiskSpace(candidateNode, volPath, cTotal, cUsed, cFree, cFreePct)
                            If cTotal > 0 Then
                                totalGB = cTotal : usedGB = cUsed : freeGB = cFree : freePct = cFreePct
                                ownerNode = candidateNode
                                WriteLog("PollCSVVolumes: disk on " & candidateNode & " total=" & totalGB.ToString() & "GB free=" & freePct.ToString() & "%")
                                Exit For
                            End If
                        Catch ex As Exception
                            WriteLog("PollCSVVolumes: disk failed on " & candidateNode & ": " & ex.Message)
                        End Try
                    Next

                    DatabaseManager.UpsertCSV(clusterID, volName, volPath, ownerNode, state,
                                              totalGB, usedGB, freeGB, freePct)

                    ' Nothing here checks for an earlier alert, so a Critical CSVOffline alert is
                    ' inserted on every poll while the volume stays Failed or Offline.
                    If state = "Failed" OrElse state = "Offline" Then
                        DatabaseManager.InsertAlert(clusterID, "Critical", "CSVOffline", volName,
                                                   $"CSV volume '{volName}' is {state}.")
                    End If
                Next
            End Using
        Catch ex As Exception
            WriteLog("PollCSVVolumes: FAILED (" & ex.GetType().Name & "): " & ex.Message)
            If ex.InnerException IsNot Nothing Then WriteLog("PollCSVVolumes: InnerException: " & ex.InnerException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the volume on one node through Win32_Volume by exact Name. If nothing matches, the
    ''' ByRef outputs keep their incoming values, and the caller treats that as a miss because the
    ''' total stays 0.
    ''' </summary>
    Private Sub GetCSVDiskSpace(nodeName As String, volPath As String,
                                ByRef totalGB As Decimal, ByRef usedGB As Decimal,
                                ByRef freeGB As Decimal, ByRef freePct As Decimal)
        Dim scope = GetHostScope(nodeName)
        Dim search As String = volPath
        ' Win32_Volume names for folder mount points end in a backslash, so one is added before
        ' matching.
        If Not search.EndsWith("\") Then search &= "\"
        ' Backslashes are doubled for the WQL string literal, so C:\ClusterStorage\Volume1\
        ' becomes C:\\ClusterStorage\\Volume1\\.
        Dim escaped As String = search.Replace("\", "\\").Replace("'", "\'")

        Using s As New ManagementObjectSearcher(scope,
                New ObjectQuery("SELECT * FROM Win32_Volume WHERE Name = '" & escaped & "'"))
            For Each o As ManagementObject In s.Get()
                Dim cap As ULong = CULng(If(o("Capacity"), 0UL))
                Dim fre As ULong = CULng(If(o("FreeSpace"), 0UL))
                ' Sizes are in bytes and are divided by 1073741824 to give GB, so 1099511627776
                ' bytes gives 1024.00 GB. Sizes are rounded to two decimals and the free percent
                ' to one.
                totalGB = Math.Round(CDec(cap) / 1073741824, 2)
                freeGB = Math.Round(CDec(fre) / 1073741824, 2)
                usedGB = Math.Round(totalGB - freeGB, 2)
                freePct = If(totalGB > 0, Math.Round((freeGB / totalGB) * 100, 1), 0)
                Exit For
            Next
        End Using
    End Sub

    ' ── WMI Scope helpers ─────────────────────────────────────────────────────

    Private Function GetClusterScope(fqdn As String) As ManagementScope
        Return BuildScope(fqdn, "root\MSCluster")
    End Function

    Private Function GetHostScope(nodeName As String) As ManagementScope
        Return BuildScope(nodeName, "root\cimv2")
    End Function

    Private Function GetHyperVScope(nodeName As String) As ManagementScope
        Return BuildScope(nodeName, "root\virtualization\v2")
    End Function

    ''' <summary>
    ''' Builds \\host\namespace and connects at once, so an unreachable host or an access error
    ''' throws here rather than at the first query. Each call opens a new connection and nothing is
    ''' cached, and packet privacy and a 30-second timeout apply to every scope.
    ''' </summary>
    Private Function BuildScope(host As String, ns As String) As ManagementScope
        Dim scopePath As String = "\\" & host & "\" & ns
        WriteLog("BuildScope attempting: " & scopePath)
        Dim opts As New ConnectionOptions() With {
            .Impersonation = ImpersonationLevel.Impersonate,
            .Authentication = AuthenticationLevel.PacketPrivacy,
            .EnablePrivileges = True,
            .Timeout = TimeSpan.FromSeconds(30)
        }
        Dim scope As New ManagementScope(scopePath, opts)
        scope.Connect()
        WriteLog("BuildScope OK: " & scopePath)
        Return scope
    End Function

    ' ── State mappers ─────────────────────────────────────────────────────────

    Private Function GetNodeState(state As Integer) As String
        Select Case state
            Case 0 : Return "Up"
            Case 1 : Return "Down"
            Case 2 : Return "Paused"
            Case 3 : Return "Joining"
            Case 128 : Return "Up"
            ' Any value other than 1, 2 or 3 maps to "Up", including 128 and the -1 that PollNodes
            ' uses for a missing state.
            Case Else : Return "Up"
        End Select
    End Function

    ''' <summary>
    ''' Unlisted values, including the 0 used for a null EnabledState, map to "Unknown". Several
    ''' codes share a name, such as 2 and 32776 for "Running".
    ''' </summary>
    Private Function GetVMState(state As Integer) As String
        Select Case state
            Case 2 : Return "Running"
            Case 3 : Return "Stopped"
            Case 4 : Return "Stopping"
            Case 6 : Return "Offline"
            Case 9 : Return "Paused"
            Case 10 : Return "Starting"
            Case 32768 : Return "Paused"
            Case 32769 : Return "Saved"
            Case 32770 : Return "Stopping"
            Case 32771 : Return "Saving"
            Case 32772 : Return "Starting"
            Case 32773 : Return "Resuming"
            Case 32774 : Return "FastSaved"
            Case 32776 : Return "Running"
            Case Else : Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Only "Failed" and "Offline" trigger the CSVOffline alert in PollCSVVolumes; "Redirected" and
    ''' "Unknown" do not.
    ''' </summary>
    Private Function GetCSVState(state As Integer) As String
        Select Case state
            Case 1 : Return "Online"
            Case 2 : Return "Offline"
            Case 3 : Return "Failed"
            Case 4 : Return "Redirected"
            Case Else : Return "Unknown"
        End Select
    End Function

End Class
