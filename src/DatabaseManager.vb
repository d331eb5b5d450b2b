' Wraps every SQL Server read and write the application makes behind shared methods grouped by
' table: settings, clusters, nodes, virtual machines, movement history, alerts, RCA findings and
' cluster shared volumes. Every table method builds parameterized SQL and passes it to one of
' three helpers, ExecuteScalar, ExecuteNonQuery or ExecuteQuery. Each helper opens its own
' connection from ConnectionString and closes it before returning, so no connection or transaction
' spans two calls. The Upsert methods send the existence check and the UPDATE or INSERT as one
' batch keyed on cluster plus name or GUID. Report and log queries take 0 or less as the cluster
' ID to mean all clusters.
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Single source of truth for all SQL Server operations.
''' </summary>
Public Class DatabaseManager

#Region "Connection"

    ''' <summary>
    ''' Read on every access, so a string saved through SaveConnectionString takes effect on the
    ''' next connection without a restart. A blank or whitespace setting falls back to a built-in
    ''' local instance that uses Windows authentication.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionString As String
        Get
            Dim cs = My.Settings.DBConnectionString
            ' IsNullOrWhiteSpace rather than a Nothing check, so a setting holding only spaces
            ' also falls back to the default.
            If String.IsNullOrWhiteSpace(cs) Then
                cs = "Server=.\SQLEXPRESS;Database=HyperVThis;" &
                     "Integrated Security=True;TrustServerCertificate=True;"
            End If
            Return cs
        End Get
    End Property

    ''' <summary>
    ''' Persists the string in user settings straight away. Nothing here checks it, so callers can
    ''' run TestConnection first if they need to know it works.
    ''' </summary>
    Public Shared Sub SaveConnectionString(cs As String)
        My.Settings.DBConnectionString = cs
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Returns the connection unopened, and the caller owns and disposes it. Every helper below
    ''' goes through this method, so they all share one connection source.
    ''' </summary>
    Public Shared Function GetConnection() As SqlConnection
        Return New SqlConnection(ConnectionString)
    End Function

    ''' <summary>
    ''' Any failure, whether a bad string, an unreachable server or a refused login, is caught and
    ''' reported only as False, with no detail about the cause. Returning inside Using still closes
    ''' the connection.
    ''' </summary>
    Public Shared Function TestConnection() As Boolean
        Try
            Using cn = New SqlConnection(ConnectionString)
                cn.Open()
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Core Execution Helpers"

    ''' <summary>
    ''' Returns the first column of the first row. The result is Nothing when the query gives no
    ''' rows and DBNull when that cell is NULL, which is why callers check for both.
    ''' </summary>
    Public Shared Function ExecuteScalar(sql As String,
                                         ParamArray params() As SqlParameter) As Object
        Using cn = GetConnection()
            cn.Open()
            Using cmd = New SqlCommand(sql, cn)
                ' A ParamArray can still receive Nothing if a caller passes it explicitly, so the
                ' guard skips AddRange in that case. Each call site builds new SqlParameter
                ' objects, and that matters because a parameter cannot belong to two commands'
                ' collections.
                If params IsNot Nothing Then cmd.Parameters.AddRange(params)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows-affected count the server reports. The table methods below ignore it, so an
    ''' UPDATE that matches no row passes silently.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(sql As String,
                                            ParamArray params() As SqlParameter) As Integer
        Using cn = GetConnection()
            cn.Open()
            Using cmd = New SqlCommand(sql, cn)
                If params IsNot Nothing Then cmd.Parameters.AddRange(params)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Fills a new DataTable and returns it after the connection is closed, so the result stays
    ''' usable after the call. An empty result gives a table with columns but no rows.
    ''' </summary>
    Public Shared Function ExecuteQuery(sql As String,
                                         ParamArray params() As SqlParameter) As DataTable
        Dim dt = New DataTable()
        Using cn = GetConnection()
            cn.Open()
            Using cmd = New SqlCommand(sql, cn)
                If params IsNot Nothing Then cmd.Parameters.AddRange(params)
                Using da = New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

#End Region

#Region "AppSettings"

    ''' <summary>
    ''' Returns "" both for a missing key and for a NULL value, so callers cannot tell those two
    ''' cases apart.
    ''' </summary>
    Public Shared Function GetSetting(key As String) As String
        Dim v = ExecuteScalar("SELECT SettingValue FROM AppSettings WHERE SettingKey = @k",
            {New SqlParameter("@k", key)})
        ' ExecuteScalar gives Nothing when no row matches and DBNull when the column is NULL. Both
        ' fall through to the empty string.
        If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return v.ToString()
        Return ""
    End Function

    ''' <summary>
    ''' Only UPDATEs. If no row holds the key, nothing is written and no error is raised, so the key
    ''' must already exist in AppSettings.
    ''' </summary>
    Public Shared Sub SaveSetting(key As String, value As String)
        ExecuteNonQuery(
            "UPDATE AppSettings SET SettingValue = @v, LastModified = GETDATE() " &
            "WHERE SettingKey = @k",
            {New SqlParameter("@k", key), New SqlParameter("@v", value)})
    End Sub

#End Region

#Region "Clusters"

    ''' <summary>
    ''' Counts active clusters only, while GetAllClusters returns inactive ones too. The two numbers
    ''' can therefore differ.
    ''' </summary>
    Public Shared Function GetClusterCount() As Integer
        Dim v = ExecuteScalar("SELECT COUNT(*) FROM Clusters WHERE IsActive = 1")
        If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return CInt(v)
        Return 0
    End Function

    ''' <summary>
    ''' Returns every cluster whatever its IsActive flag, ordered by name.
    ''' </summary>
    Public Shared Function GetAllClusters() As DataTable
        Return ExecuteQuery(
            "SELECT ClusterID, ClusterName, ClusterFQDN, Description, " &
            "IsActive, LastConnected, LastPollStatus " &
            "FROM Clusters ORDER BY ClusterName")
    End Function

    ''' <summary>
    ''' OUTPUT INSERTED.ClusterID makes the INSERT return the new identity value, which
    ''' ExecuteScalar reads in the same round trip. A Nothing description is stored as "", because a
    ''' parameter whose value is Nothing counts as not supplied and the command would fail.
    ''' </summary>
    Public Shared Function InsertCluster(name As String, fqdn As String,
                                          description As String) As Integer
        Dim v = ExecuteScalar(
            "INSERT INTO Clusters (ClusterName, ClusterFQDN, Description) " &
            "OUTPUT INSERTED.ClusterID VALUES (@n, @f, @d)",
            {New SqlParameter("@n", name), New SqlParameter("@f", fqdn),
             New SqlParameter("@d", If(description, ""))})
        ' Returns 0 when no ID comes back, so callers can treat 0 as "not inserted".
        If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return CInt(v)
        Return 0
    End Function

    ''' <summary>
    ''' LastConnected is stamped with the server's clock on every call, whatever text the status
    ''' holds.
    ''' </summary>
    Public Shared Sub UpdateClusterPollStatus(clusterID As Integer, status As String)
        ExecuteNonQuery(
            "UPDATE Clusters SET LastPollStatus = @s, LastConnected = GETDATE() " &
            "WHERE ClusterID = @id",
            {New SqlParameter("@s", status), New SqlParameter("@id", clusterID)})
    End Sub

    ''' <summary>
    ''' Removes only the Clusters row. Nodes, VMs, volumes and log rows that reference this ID are
    ''' not touched by this statement.
    ''' </summary>
    Public Shared Sub DeleteCluster(clusterID As Integer)
        ExecuteNonQuery("DELETE FROM Clusters WHERE ClusterID = @id",
            {New SqlParameter("@id", clusterID)})
    End Sub

#End Region

#Region "Nodes"

    ''' <summary>
    ''' Returns a cluster's nodes ordered by name. LastSeen is the server time of the node's most
    ''' recent UpsertNode.
    ''' </summary>
    Public Shared Function GetNodesByCluster(clusterID As Integer) As DataTable
        Return ExecuteQuery(
            "SELECT NodeID, NodeName, NodeFQDN, State, CPUUsagePct, " &
            "MemoryTotalGB, MemoryUsedGB, MemoryFreePct, UptimeSeconds, " &
            "OSVersion, LastSeen " &
            "FROM Nodes WHERE ClusterID = @id ORDER BY NodeName",
            {New SqlParameter("@id", clusterID)})
    End Function

    ''' <summary>
    ''' Identifies a node by ClusterID plus NodeName. The same name in two clusters makes two rows,
    ''' and a renamed node makes a new row while the old one stays. Nothing strings become "" or
    ''' "Unknown" for state, because a parameter with a Nothing value would count as not supplied.
    ''' </summary>
    Public Shared Sub UpsertNode(clusterID As Integer, nodeName As String, fqdn As String,
                                  state As String, cpu As Decimal, memTotal As Decimal,
                                  memUsed As Decimal, memFreePct As Decimal,
                                  uptime As Long, osVer As String)
        ExecuteNonQuery(
            "IF EXISTS (SELECT 1 FROM Nodes " &
            "WHERE ClusterID = @cid AND NodeName = @n) " &
            "    UPDATE Nodes SET NodeFQDN=@f, State=@s, CPUUsagePct=@cpu, " &
            "        MemoryTotalGB=@mt, MemoryUsedGB=@mu, MemoryFreePct=@mf, " &
            "        UptimeSeconds=@up, OSVersion=@os, LastSeen=GETDATE() " &
            "    WHERE ClusterID=@cid AND NodeName=@n " &
            "ELSE " &
            "    INSERT INTO Nodes (ClusterID,NodeName,NodeFQDN,State,CPUUsagePct," &
            "        MemoryTotalGB,MemoryUsedGB,MemoryFreePct,UptimeSeconds,OSVersion,LastSeen) " &
            "    VALUES (@cid,@n,@f,@s,@cpu,@mt,@mu,@mf,@up,@os,GETDATE())",
            {New SqlParameter("@cid", clusterID), New SqlParameter("@n", nodeName),
             New SqlParameter("@f", If(fqdn, "")), New SqlParameter("@s", If(state, "Unknown")),
             New SqlParameter("@cpu", cpu), New SqlParameter("@mt", memTotal),
             New SqlParameter("@mu", memUsed), New SqlParameter("@mf", memFreePct),
             New SqlParameter("@up", uptime), New SqlParameter("@os", If(osVer, ""))})
    End Sub

#End Region

#Region "VirtualMachines"

    ''' <summary>
    ''' Returns the VM rows for one cluster by name. CurrentNodeName holds whatever the most recent
    ''' UpsertVM wrote.
    ''' </summary>
    Public Shared Function GetVMsByCluster(clusterID As Integer) As DataTable
        Return ExecuteQuery(
            "SELECT v.VMID, v.VMGUID, v.VMName, v.CurrentNodeName, v.State, " &
            "v.CPUUsagePct, v.MemoryAssignedGB, v.NumCPU, v.Generation, v.LastUpdated " &
            "FROM VirtualMachines v WHERE v.ClusterID = @id " &
            "ORDER BY v.VMName",
            {New SqlParameter("@id", clusterID)})
    End Function

    ''' <summary>
    ''' Returns "" both when the VM is unknown in that cluster and when its node column is NULL. A
    ''' caller comparing this to a freshly polled node name sees "" versus the name for a VM it has
    ''' never stored.
    ''' </summary>
    Public Shared Function GetCurrentNodeForVM(vmGuid As String, clusterID As Integer) As String
        Dim v = ExecuteScalar(
            "SELECT CurrentNodeName FROM VirtualMachines " &
            "WHERE VMGUID = @g AND ClusterID = @c",
            {New SqlParameter("@g", vmGuid), New SqlParameter("@c", clusterID)})
        If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return v.ToString()
        Return ""
    End Function

    ''' <summary>
    ''' Keyed on VMGUID plus ClusterID, so a VM that is renamed updates the same row. Every call
    ''' overwrites CurrentNodeName, so any earlier value must be read, for example with
    ''' GetCurrentNodeForVM, before this call.
    ''' </summary>
    Public Shared Sub UpsertVM(clusterID As Integer, vmGuid As String, vmName As String,
                                nodeName As String, state As String, cpu As Decimal,
                                memGB As Decimal, numCPU As Integer, gen As Integer)
        ExecuteNonQuery(
            "IF EXISTS (SELECT 1 FROM VirtualMachines " &
            "WHERE VMGUID=@g AND ClusterID=@c) " &
            "    UPDATE VirtualMachines SET VMName=@n, CurrentNodeName=@nd, State=@s, " &
            "        CPUUsagePct=@cpu, MemoryAssignedGB=@m, NumCPU=@nc, Generation=@ge, " &
            "        LastUpdated=GETDATE() " &
            "    WHERE VMGUID=@g AND ClusterID=@c " &
            "ELSE " &
            "    INSERT INTO VirtualMachines (ClusterID,VMGUID,VMName,CurrentNodeName," &
            "        State,CPUUsagePct,MemoryAssignedGB,NumCPU,Generation,LastUpdated) " &
            "    VALUES (@c,@g,@n,@nd,@s,@cpu,@m,@nc,@ge,GETDATE())",
            {New SqlParameter("@c", clusterID), New SqlParameter("@g", vmGuid),
             New SqlParameter("@n", vmName), New SqlParameter("@nd", If(nodeName, "")),
             New SqlParameter("@s", If(state, "Unknown")), New SqlParameter("@cpu", cpu),
             New SqlParameter("@m", memGB), New SqlParameter("@nc", numCPU),
             New SqlParameter("@ge", gen)})
    End Sub

    ''' <summary>
    ''' Appends one history row every time, with no duplicate check. A missing move type is recorded
    ''' as "Detected", and missing node names and notes as "".
    ''' </summary>
    Public Shared Sub LogVMMovement(clusterID As Integer, vmGuid As String, vmName As String,
                                     srcNode As String, dstNode As String,
                                     moveType As String, Optional notes As String = "")
        ExecuteNonQuery(
            "INSERT INTO VMMovementLog (ClusterID,VMGUID,VMName,SourceNodeName," &
            "    DestNodeName,MovementType,Notes) " &
            "VALUES (@c,@g,@n,@s,@d,@t,@nt)",
            {New SqlParameter("@c", clusterID), New SqlParameter("@g", vmGuid),
             New SqlParameter("@n", vmName), New SqlParameter("@s", If(srcNode, "")),
             New SqlParameter("@d", If(dstNode, "")), New SqlParameter("@t", If(moveType, "Detected")),
             New SqlParameter("@nt", If(notes, ""))})
    End Sub

    ''' <summary>
    ''' topN is written straight into the SQL text as an integer, because TOP here takes it as a
    ''' literal. The default returns the 500 newest rows.
    ''' </summary>
    Public Shared Function GetVMMovementLog(Optional clusterID As Integer = 0,
                                             Optional topN As Integer = 500) As DataTable
        ' With clusterID 0 or less, "WHERE 1=1" keeps the statement's shape the same and the
        ' parameter list is empty. Any positive ID adds the filter and its @c parameter together.
        Dim where = If(clusterID > 0, "WHERE ClusterID = @c", "WHERE 1=1")
        Return ExecuteQuery(
            $"SELECT TOP {topN} MovementID, VMName, SourceNodeName, DestNodeName, " &
            "MovementType, DetectedAt, Notes FROM VMMovementLog " & where &
            " ORDER BY DetectedAt DESC",
            If(clusterID > 0, {New SqlParameter("@c", clusterID)}, New SqlParameter() {}))
    End Function

#End Region

#Region "Reports"

    ''' <summary>
    ''' BETWEEN includes both ends. If dateTo is a midnight value, rows stamped later that same day
    ''' fall outside the range, so callers wanting whole days must pass the end of the day.
    ''' LastUpdated comes from the server's GETDATE().
    ''' </summary>
    Public Shared Function GetReportVMs(clusterID As Integer,
                                         dateFrom As Date, dateTo As Date) As DataTable
        ' The WHERE text and the parameter list grow in step, so every placeholder added to the
        ' SQL has a matching parameter.
        Dim sb = New System.Text.StringBuilder(
            "WHERE v.LastUpdated BETWEEN @df AND @dt ")
        Dim prms As New List(Of SqlParameter) From {
            New SqlParameter("@df", dateFrom), New SqlParameter("@dt", dateTo)}
        ' Positive IDs narrow the report to one cluster, while 0 or less leaves every cluster in.
        If clusterID > 0 Then
            sb.Append("AND v.ClusterID = @c ")
            prms.Add(New SqlParameter("@c", clusterID))
        End If
        Return ExecuteQuery(
            "SELECT c.ClusterName, v.VMName, v.CurrentNodeName, v.State, " &
            "v.CPUUsagePct, v.MemoryAssignedGB, v.NumCPU, v.Generation, v.LastUpdated " &
            "FROM VirtualMachines v JOIN Clusters c ON c.ClusterID = v.ClusterID " &
            sb.ToString() & "ORDER BY c.ClusterName, v.VMName", prms.ToArray())
    End Function

    ''' <summary>
    ''' Same filtering rules as GetReportVMs, applied to node LastSeen stamps. The inner JOIN drops
    ''' nodes whose ClusterID has no Clusters row.
    ''' </summary>
    Public Shared Function GetReportNodes(clusterID As Integer,
                                          dateFrom As Date, dateTo As Date) As DataTable
        Dim sb = New System.Text.StringBuilder(
            "WHERE n.LastSeen BETWEEN @df AND @dt ")
        Dim prms As New List(Of SqlParameter) From {
            New SqlParameter("@df", dateFrom), New SqlParameter("@dt", dateTo)}
        If clusterID > 0 Then
            sb.Append("AND n.ClusterID = @c ")
            prms.Add(New SqlParameter("@c", clusterID))
        End If
        Return ExecuteQuery(
            "SELECT c.ClusterName, n.NodeName, n.State, n.CPUUsagePct, " &
            "n.MemoryTotalGB, n.MemoryUsedGB, n.MemoryFreePct, n.UptimeSeconds, " &
            "n.OSVersion, n.LastSeen " &
            "FROM Nodes n JOIN Clusters c ON c.ClusterID = n.ClusterID " &
            sb.ToString() & "ORDER BY c.ClusterName, n.NodeName", prms.ToArray())
    End Function

    ''' <summary>
    ''' Reports cluster shared volumes, filtered on their LastUpdated stamp with the same inclusive
    ''' range and optional cluster filter as the other reports.
    ''' </summary>
    Public Shared Function GetReportCSV(clusterID As Integer,
                                         dateFrom As Date, dateTo As Date) As DataTable
        Dim sb = New System.Text.StringBuilder(
            "WHERE v.LastUpdated BETWEEN @df AND @dt ")
        Dim prms As New List(Of SqlParameter) From {
            New SqlParameter("@df", dateFrom), New SqlParameter("@dt", dateTo)}
        If clusterID > 0 Then
            sb.Append("AND v.ClusterID = @c ")
            prms.Add(New SqlParameter("@c", clusterID))
        End If
        Return ExecuteQuery(
            "SELECT c.ClusterName, v.VolumeName, v.OwnerNodeName, v.State, " &
            "v.TotalSizeGB, v.UsedSizeGB, v.FreeSizeGB, v.FreeSpacePct, v.LastUpdated " &
            "FROM CSVVolumes v JOIN Clusters c ON c.ClusterID = v.ClusterID " &
            sb.ToString() & "ORDER BY c.ClusterName, v.VolumeName", prms.ToArray())
    End Function

    ''' <summary>
    ''' Filters on FiredAt and lists the newest alerts first. It returns resolved and unresolved
    ''' alerts alike.
    ''' </summary>
    Public Shared Function GetReportAlerts(clusterID As Integer,
                                            dateFrom As Date, dateTo As Date) As DataTable
        Dim sb = New System.Text.StringBuilder(
            "WHERE a.FiredAt BETWEEN @df AND @dt ")
        Dim prms As New List(Of SqlParameter) From {
            New SqlParameter("@df", dateFrom), New SqlParameter("@dt", dateTo)}
        If clusterID > 0 Then
            sb.Append("AND a.ClusterID = @c ")
            prms.Add(New SqlParameter("@c", clusterID))
        End If
        Return ExecuteQuery(
            "SELECT c.ClusterName, a.Severity, a.AlertType, a.EntityName, " &
            "a.Message, a.FiredAt, a.AcknowledgedAt, a.IsResolved " &
            "FROM AlertLog a JOIN Clusters c ON c.ClusterID = a.ClusterID " &
            sb.ToString() & "ORDER BY a.FiredAt DESC", prms.ToArray())
    End Function

    ''' <summary>
    ''' Filters on DetectedAt and lists the newest movements first. The join adds the cluster name
    ''' that the plain movement log leaves out.
    ''' </summary>
    Public Shared Function GetReportMovements(clusterID As Integer,
                                               dateFrom As Date, dateTo As Date) As DataTable
        Dim sb = New System.Text.StringBuilder(
            "WHERE m.DetectedAt BETWEEN @df AND @dt ")
        Dim prms As New List(Of SqlParameter) From {
            New SqlParameter("@df", dateFrom), New SqlParameter("@dt", dateTo)}
        If clusterID > 0 Then
            sb.Append("AND m.ClusterID = @c ")
            prms.Add(New SqlParameter("@c", clusterID))
        End If
        Return ExecuteQuery(
            "SELECT c.ClusterName, m.VMName, m.SourceNodeName, m.DestNodeName, " &
            "m.MovementType, m.DetectedAt, m.Notes " &
            "FROM VMMovementLog m JOIN Clusters c ON c.ClusterID = m.ClusterID " &
            sb.ToString() & "ORDER BY m.DetectedAt DESC", prms.ToArray())
    End Function

#End Region

#Region "AlertLog"

    ''' <summary>
    ''' Counts unresolved alerts across all clusters. Acknowledging an alert also resolves it, so
    ''' acknowledged alerts drop out of this count.
    ''' </summary>
    Public Shared Function GetActiveAlertCount() As Integer
        Dim v = ExecuteScalar("SELECT COUNT(*) FROM AlertLog WHERE IsResolved = 0")
        If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return CInt(v)
        Return 0
    End Function

    ''' <summary>
    ''' Severity, alertType and message are passed as given, and only entityName is coalesced to "".
    ''' Passing Nothing for the others makes the parameter count as not supplied.
    ''' </summary>
    Public Shared Sub InsertAlert(clusterID As Integer, severity As String,
                                   alertType As String, entityName As String, message As String)
        ExecuteNonQuery(
            "INSERT INTO AlertLog (ClusterID,Severity,AlertType,EntityName,Message) " &
            "VALUES (@c,@sv,@at,@en,@m)",
            {New SqlParameter("@c", clusterID), New SqlParameter("@sv", severity),
             New SqlParameter("@at", alertType), New SqlParameter("@en", If(entityName, "")),
             New SqlParameter("@m", message)})
    End Sub

    ''' <summary>
    ''' Each active filter adds its own AND clause and parameter, and "WHERE 1=1" lets them stack in
    ''' any combination. TOP 1000 caps the result at the newest thousand.
    ''' </summary>
    Public Shared Function GetAlertLog(Optional onlyUnresolved As Boolean = False,
                                        Optional clusterID As Integer = 0,
                                        Optional severity As String = "") As DataTable
        ' Starting with "WHERE 1=1 " means every later clause can begin with AND, whichever
        ' filters are on.
        Dim sb = New System.Text.StringBuilder("WHERE 1=1 ")
        Dim prms As New List(Of SqlParameter)
        If onlyUnresolved Then sb.Append("AND IsResolved = 0 ")
        If clusterID > 0 Then
            sb.Append("AND ClusterID = @c ")
            prms.Add(New SqlParameter("@c", clusterID))
        End If
        ' Nothing or "" for severity means no severity filter, not a match on empty severity.
        If Not String.IsNullOrEmpty(severity) Then
            sb.Append("AND Severity = @sv ")
            prms.Add(New SqlParameter("@sv", severity))
        End If
        Return ExecuteQuery(
            "SELECT TOP 1000 AlertID, ClusterID, Severity, AlertType, " &
            "EntityName, Message, FiredAt, AcknowledgedAt, IsResolved " &
            "FROM AlertLog " & sb.ToString() & "ORDER BY FiredAt DESC", prms.ToArray())
    End Function

    ''' <summary>
    ''' Acknowledging also sets IsResolved. AcknowledgedBy records SQL Server's SYSTEM_USER, which
    ''' is the database login, whereas the RCA acknowledgements below record the Windows user name
    ''' of the process.
    ''' </summary>
    Public Shared Sub AcknowledgeAlert(alertID As Integer)
        ExecuteNonQuery(
            "UPDATE AlertLog SET AcknowledgedAt=GETDATE(), " &
            "AcknowledgedBy=SYSTEM_USER, IsResolved=1 WHERE AlertID=@id",
            {New SqlParameter("@id", alertID)})
    End Sub

    ''' <summary>
    ''' With clusterID 0 or less, every unresolved alert in every cluster is acknowledged. The
    ''' IsResolved=0 condition leaves the timestamps of alerts acknowledged earlier unchanged.
    ''' </summary>
    Public Shared Sub AcknowledgeAllAlerts(Optional clusterID As Integer = 0)
        If clusterID > 0 Then
            ExecuteNonQuery(
                "UPDATE AlertLog SET AcknowledgedAt=GETDATE(), " &
                "AcknowledgedBy=SYSTEM_USER, IsResolved=1 " &
                "WHERE IsResolved=0 AND ClusterID=@c",
                {New SqlParameter("@c", clusterID)})
        Else
            ExecuteNonQuery(
                "UPDATE AlertLog SET AcknowledgedAt=GETDATE(), " &
                "AcknowledgedBy=SYSTEM_USER, IsResolved=1 WHERE IsResolved=0")
        End If
    End Sub

#End Region

#Region "RCA Findings"

    ''' <summary>Check if an RCA finding has already been acknowledged</summary>
    Public Shared Function IsRCAFindingAcknowledged(clusterID As Integer, scenario As String,
                                                     entityName As String, eventTime As DateTime) As Boolean
        ' Matches findings whose EventTime is within five minute boundaries of the given time.
        ' DATEDIFF counts boundaries crossed, so 10:00:59 against 10:05:00 gives 5 and matches
        ' even though they are about four minutes apart, and 10:00:00 against 10:05:59 also gives
        ' 5. The scenario text must match what SaveRCAFinding stored, which is the finding's
        ' Scenario.ToString().
        Try
            Dim count = ExecuteScalar(
                "SELECT COUNT(*) FROM RCAFindings " &
                "WHERE ClusterID = @c AND Scenario = @s AND EntityName = @e " &
                "AND ABS(DATEDIFF(minute, EventTime, @t)) <= 5 " &
                "AND IsAcknowledged = 1",
                {New SqlParameter("@c", clusterID),
                 New SqlParameter("@s", scenario),
                 New SqlParameter("@e", entityName),
                 New SqlParameter("@t", eventTime)})
            ' COUNT(*) always returns a row, and the If guards the Nothing case anyway. Any count
            ' above zero means at least one matching finding is acknowledged.
            Return CInt(If(count, 0)) > 0
        Catch
            ' A database error reads as "not acknowledged", so callers treat the finding as still
            ' open.
            Return False
        End Try
    End Function

    ''' <summary>Persist an RCA finding</summary>
    Public Shared Sub SaveRCAFinding(finding As RCAFinding)
        ' Checks for any finding, acknowledged or not, with the same cluster, scenario and entity
        ' within the five-minute DATEDIFF window. It inserts only when none exists, so repeated
        ' polls of one event store a single row.
        Try
            ' Check if finding already exists (prevent duplicate saves)
            Dim existingCount = ExecuteScalar(
                "SELECT COUNT(*) FROM RCAFindings " &
                "WHERE ClusterID = @c AND Scenario = @s AND EntityName = @e " &
                "AND ABS(DATEDIFF(minute, EventTime, @t)) <= 5",
                {New SqlParameter("@c", finding.ClusterID),
                 New SqlParameter("@s", finding.Scenario.ToString()),
                 New SqlParameter("@e", finding.EntityName),
                 New SqlParameter("@t", finding.EventTime)})

            If CInt(If(existingCount, 0)) > 0 Then
                ' Already exists - don't duplicate
                Return
            End If

            ' New findings start unacknowledged. Scenario and Severity are stored as their
            ' ToString() text, and that is the form the string-based lookup and acknowledge
            ' methods must be given.
            ExecuteNonQuery(
                "INSERT INTO RCAFindings (ClusterID, Scenario, EntityName, EventTime, " &
                "Headline, ProbableCause, Confidence, Severity, Narrative, IsAcknowledged) " &
                "VALUES (@c, @sc, @e, @t, @h, @pc, @conf, @sev, @n, 0)",
                {New SqlParameter("@c", finding.ClusterID),
                 New SqlParameter("@sc", finding.Scenario.ToString()),
                 New SqlParameter("@e", finding.EntityName),
                 New SqlParameter("@t", finding.EventTime),
                 New SqlParameter("@h", finding.Headline),
                 New SqlParameter("@pc", If(finding.ProbableCause, "")),
                 New SqlParameter("@conf", If(finding.Confidence, "")),
                 New SqlParameter("@sev", finding.Severity.ToString()),
                 New SqlParameter("@n", If(finding.Narrative, ""))})
        Catch
            ' Silent fail - DB operations should not crash polling cycle
        End Try
    End Sub

    ''' <summary>Mark an RCA finding as acknowledged</summary>
    Public Shared Sub AcknowledgeRCAFinding(clusterID As Integer, scenario As String,
                                             entityName As String, eventTime As DateTime)
        ' Uses the same five-minute DATEDIFF window as the lookup, so it can mark several stored
        ' findings at once. AcknowledgedBy is the Windows user name of this process.
        Try
            ExecuteNonQuery(
                "UPDATE RCAFindings SET IsAcknowledged = 1, " &
                "AcknowledgedAt = GETDATE(), AcknowledgedBy = @user " &
                "WHERE ClusterID = @c AND Scenario = @s AND EntityName = @e " &
                "AND ABS(DATEDIFF(minute, EventTime, @t)) <= 5",
                {New SqlParameter("@user", Environment.UserName),
                 New SqlParameter("@c", clusterID),
                 New SqlParameter("@s", scenario),
                 New SqlParameter("@e", entityName),
                 New SqlParameter("@t", eventTime)})
        Catch
            ' Silent fail
        End Try
    End Sub

    ''' <summary>Acknowledge all RCA findings for a cluster</summary>
    Public Shared Sub AcknowledgeAllRCAFindings(clusterID As Integer)
        ' With clusterID 0 or less, the extra clause is empty and every unacknowledged finding in
        ' every cluster is marked. The @user parameter is always sent, and @c only when the filter
        ' uses it.
        Try
            Dim where = If(clusterID > 0, "AND ClusterID = @c", "")
            Dim params = If(clusterID > 0,
                {New SqlParameter("@user", Environment.UserName),
                 New SqlParameter("@c", clusterID)},
                {New SqlParameter("@user", Environment.UserName)})

            ExecuteNonQuery(
                "UPDATE RCAFindings SET IsAcknowledged = 1, " &
                "AcknowledgedAt = GETDATE(), AcknowledgedBy = @user " &
                $"WHERE IsAcknowledged = 0 {where}",
                params)
        Catch
            ' Silent fail
        End Try
    End Sub

    ''' <summary>RCA Findings history report</summary>
    Public Shared Function GetReportRCAHistory(clusterID As Integer,
                                                  dateFrom As Date, dateTo As Date) As DataTable
        ' Empty when clusterID is 0 or less, so the interpolated WHERE keeps only the date range.
        ' The @c parameter is added under the same condition, keeping placeholders and parameters
        ' matched.
        Dim clusterFilter = If(clusterID > 0, "AND ClusterID = @c", "")
        Dim params As New List(Of SqlParameter) From {
            New SqlParameter("@from", dateFrom),
            New SqlParameter("@to", dateTo)}
        If clusterID > 0 Then params.Add(New SqlParameter("@c", clusterID))

        ' The aliases become the DataTable column names, so callers see these display headers,
        ' spaces included, instead of the table's column names. IsAcknowledged is turned into Yes
        ' or No text here.
        Return ExecuteQuery(
            "SELECT " &
            "    EventTime AS [Event Time], " &
            "    Scenario AS [Scenario], " &
            "    EntityName AS [Entity], " &
            "    Headline AS [Headline], " &
            "    ProbableCause AS [Probable Cause], " &
            "    Confidence AS [Confidence], " &
            "    Severity AS [Severity], " &
            "    CASE IsAcknowledged WHEN 1 THEN 'Yes' ELSE 'No' END AS [Acknowledged], " &
            "    AcknowledgedBy AS [Ack By], " &
            "    AcknowledgedAt AS [Ack Time], " &
            "    Narrative AS [Full Narrative] " &
            "FROM RCAFindings " &
            $"WHERE EventTime BETWEEN @from AND @to {clusterFilter} " &
            "ORDER BY EventTime DESC",
            params.ToArray())
    End Function

#End Region

#Region "CSV Volumes"

    ''' <summary>
    ''' Returns the current volumes of one cluster, ordered by volume name.
    ''' </summary>
    Public Shared Function GetCSVByCluster(clusterID As Integer) As DataTable
        Return ExecuteQuery(
            "SELECT CSVID, VolumeName, VolumePath, OwnerNodeName, State, " &
            "TotalSizeGB, UsedSizeGB, FreeSizeGB, FreeSpacePct, LastUpdated " &
            "FROM CSVVolumes WHERE ClusterID = @c ORDER BY VolumeName",
            {New SqlParameter("@c", clusterID)})
    End Function

    ''' <summary>
    ''' Keyed on ClusterID plus VolumeName, so a new VolumePath or owner updates the existing row.
    ''' Size and percentage values are stored as given, with no check that used plus free equals
    ''' total. Nothing text becomes "" or "Unknown" for state.
    ''' </summary>
    Public Shared Sub UpsertCSV(clusterID As Integer, volName As String, volPath As String,
                                 ownerNode As String, state As String,
                                 totalGB As Decimal, usedGB As Decimal,
                                 freeGB As Decimal, freePct As Decimal)
        ExecuteNonQuery(
            "IF EXISTS (SELECT 1 FROM CSVVolumes " &
            "WHERE ClusterID=@c AND VolumeName=@n) " &
            "    UPDATE CSVVolumes SET VolumePath=@p, OwnerNodeName=@o, State=@s, " &
            "        TotalSizeGB=@t, UsedSizeGB=@u, FreeSizeGB=@f, FreeSpacePct=@fp, " &
            "        LastUpdated=GETDATE() WHERE ClusterID=@c AND VolumeName=@n " &
            "ELSE " &
            "    INSERT INTO CSVVolumes (ClusterID,VolumeName,VolumePath,OwnerNodeName," &
            "        State,TotalSizeGB,UsedSizeGB,FreeSizeGB,FreeSpacePct,LastUpdated) " &
            "    VALUES (@c,@n,@p,@o,@s,@t,@u,@f,@fp,GETDATE())",
            {New SqlParameter("@c", clusterID), New SqlParameter("@n", volName),
             New SqlParameter("@p", If(volPath, "")), New SqlParameter("@o", If(ownerNode, "")),
             New SqlParameter("@s", If(state, "Unknown")),
             New SqlParameter("@t", totalGB), New SqlParameter("@u", usedGB),
             New SqlParameter("@f", freeGB), New SqlParameter("@fp", freePct)})
    End Sub

#End Region

End Class
