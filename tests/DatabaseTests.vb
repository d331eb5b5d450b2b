Imports System.Data.SqlClient

''' <summary>
''' The program's database calls against the SQL Server stand-in that tests/run.sh starts. (A VM
''' seen on another node is logged as a movement: WmiTests, through the poll.)
''' </summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Every table keyed by ClusterID that Seed puts one row into; the deletion test walks this
    ''' list.
    ''' </summary>
    Private Shared ReadOnly ClusterTables As String() =
        {"Nodes", "VirtualMachines", "CSVVolumes", "AlertLog", "VMMovementLog", "NodeMetricsHistory", "RCAFindings"}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a reset database.
    ''' </summary>
    Public Sub New()
        ResetDatabase()
    End Sub

    ''' <summary>A cluster with one row in every table, put in through the program's own calls.</summary>
    Private Function Seed(name As String) As Integer
        Dim cid = DatabaseManager.InsertCluster(name, name & ".lab.local", "")
        DatabaseManager.UpsertNode(cid, "HV01", "hv01.lab.local", "Up", 10D, 256D, 64D, 75D, 3600L, "10.0.20348")
        DatabaseManager.UpsertVM(cid, Guid.NewGuid().ToString(), name & "-vm", "HV01", "Running", 5D, 4D, 2, 2)
        DatabaseManager.UpsertCSV(cid, "CSV1", "C:\ClusterStorage\Volume1", "HV01", "Online", 100D, 40D, 60D, 60D)
        DatabaseManager.InsertAlert(cid, "Warning", "Test", "HV01", "test alert")
        DatabaseManager.LogVMMovement(cid, Guid.NewGuid().ToString(), name & "-vm", "HV02", "HV01", "Live")
        ' Runs after UpsertNode and is the only seeding call here that can supply the
        ' NodeMetricsHistory row.
        AnomalyEngine.RecordMetrics(cid)
        DatabaseManager.SaveRCAFinding(New RCAFinding With {.ClusterID = cid, .Scenario = RCAScenario.NodeDown,
                                                            .EntityName = "HV01", .EventTime = DateTime.Now, .Headline = "down"})
        Return cid
    End Function

    ''' <summary>
    ''' The table name and where clause are spliced into the SQL text; only values travel as
    ''' parameters, so callers pass fixed literals.
    ''' </summary>
    Private Function Count(table As String, where As String, ParamArray prms() As SqlParameter) As Integer
        Return CInt(DatabaseManager.ExecuteScalar($"SELECT COUNT(*) FROM {table} WHERE {where}", prms))
    End Function

    <Fact>
    Public Sub AddedClusterGetsNewIdAndIsListed()
        ' Beta is added first, yet the grid is expected to list Alpha first, so the listing
        ' follows name, not insertion order.
        Dim first = DatabaseManager.InsertCluster("Beta", "beta.lab.local", "second in the list")
        Dim second = DatabaseManager.InsertCluster("Alpha", "alpha.lab.local", Nothing)
        ' IDs are positive and rise with each insert.
        Assert.True(first > 0 AndAlso second > first)
        Dim grid = Ctl(Of DataGridView)(OpenPage("Clusters"), "dgvClusters")
        Assert.Equal({"Alpha", "Beta"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("colName").Value)))
    End Sub

    <Fact>
    Public Sub UpsertsUpdateInPlace()
        Dim cid = DatabaseManager.InsertCluster("Alpha", "alpha.lab.local", "")
        Dim guid = System.Guid.NewGuid().ToString()
        ' Two passes with the same keys; the second must overwrite the first, writing 55.5 and
        ' 44.5 into the CSV row.
        For Each pct In {10D, 55.5D}
            DatabaseManager.UpsertNode(cid, "HV01", "hv01.lab.local", "Up", pct, 256D, 64D, 75D, 3600L, "10.0")
            DatabaseManager.UpsertVM(cid, guid, "VM1", "HV01", "Running", pct, 4D, 2, 2)
            DatabaseManager.UpsertCSV(cid, "CSV1", "C:\ClusterStorage\Volume1", "HV01", "Online", 100D, pct, 100D - pct, 100D - pct)
        Next
        ' Single() throws if an upsert added a second row instead of updating the first.
        Assert.Equal(55.5D, CDec(DatabaseManager.GetNodesByCluster(cid).Rows.Cast(Of DataRow)().Single()("CPUUsagePct")))
        Assert.Equal(55.5D, CDec(DatabaseManager.GetVMsByCluster(cid).Rows.Cast(Of DataRow)().Single()("CPUUsagePct")))
        Assert.Equal(55.5D, CDec(DatabaseManager.GetCSVByCluster(cid).Rows.Cast(Of DataRow)().Single()("UsedSizeGB")))
    End Sub

    <Fact>
    Public Sub AcknowledgedAlertRecordsWhoAndWhenAndLeavesActiveCount()
        Dim cid = DatabaseManager.InsertCluster("Alpha", "alpha.lab.local", "")
        DatabaseManager.InsertAlert(cid, "Critical", "NodeDown", "HV01", "down")
        DatabaseManager.InsertAlert(cid, "Warning", "CSVLowSpace", "CSV1", "low")
        ' Both new alerts are unacknowledged, so both count as active.
        Assert.Equal(2, DatabaseManager.GetActiveAlertCount())
        ' DataTable.Select finds the NodeDown alert's ID among the logged alerts.
        Dim id = CInt(DatabaseManager.GetAlertLog().Select("AlertType = 'NodeDown'").Single()("AlertID"))
        DatabaseManager.AcknowledgeAlert(id)
        Assert.Equal(1, DatabaseManager.GetActiveAlertCount())
        Dim row = DatabaseManager.ExecuteQuery("SELECT AcknowledgedBy, AcknowledgedAt FROM AlertLog WHERE AlertID = @id", New SqlParameter("@id", id)).Rows(0)
        ' The acknowledger is expected to be the SQL login taken from the connection string.
        Assert.Equal(New SqlConnectionStringBuilder(ConnectionString).UserID, row("AcknowledgedBy"))
        ' A one-minute margin either side allows for clock skew between this machine and the
        ' server.
        Assert.InRange(CDate(row("AcknowledgedAt")), DateTime.Now.AddMinutes(-1), DateTime.Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub RCAFindingIsKeptOnceWithinFiveMinutesAndHiddenOnceAcknowledged()
        Dim cid = DatabaseManager.InsertCluster("Alpha", "alpha.lab.local", "")
        DatabaseManager.LogVMMovement(cid, Guid.NewGuid().ToString(), "VM1", "HV01", "HV02", "Live")
        ' The logged movement makes the analysis report a VM1 finding; its time is the base for
        ' the window checks below.
        Dim f = RCAEngine.AnalyseCluster(cid).Single(Function(x) x.EntityName = "VM1")
        Dim t = f.EventTime
        ' A second analysis of the same movement must not add a row, which the count below
        ' confirms.
        RCAEngine.AnalyseCluster(cid)
        ' Four minutes later is still within five minutes of the saved finding, so it is not
        ' stored again.
        f.EventTime = t.AddMinutes(4) : DatabaseManager.SaveRCAFinding(f)
        Assert.Equal(1, Count("RCAFindings", "EntityName = 'VM1'"))
        ' Seven minutes later falls outside the window, so a second row is stored.
        f.EventTime = t.AddMinutes(7) : DatabaseManager.SaveRCAFinding(f)
        Assert.Equal(2, Count("RCAFindings", "EntityName = 'VM1'"))
        ' Acknowledged by cluster, scenario name, entity and the original time t; afterwards
        ' analysis no longer returns VM1.
        DatabaseManager.AcknowledgeRCAFinding(cid, "VMMigration", "VM1", t)
        Assert.DoesNotContain(RCAEngine.AnalyseCluster(cid), Function(x) x.EntityName = "VM1")
    End Sub

    <Fact>
    Public Sub ReportsFilterByDateRangeAndCluster()
        Seed("Alpha")
        ' c2 is Beta's ID; Alpha's is not needed since cluster 0 is expected to cover both.
        Dim c2 = Seed("Beta"), now = DateTime.Now
        Dim reports = New Func(Of Integer, Date, Date, DataTable)() {
            AddressOf DatabaseManager.GetReportVMs, AddressOf DatabaseManager.GetReportNodes,
            AddressOf DatabaseManager.GetReportCSV, AddressOf DatabaseManager.GetReportAlerts,
            AddressOf DatabaseManager.GetReportMovements, AddressOf DatabaseManager.GetReportRCAHistory}
        ' For every report, cluster 0 over the last hour is expected to return both clusters'
        ' rows, c2 only Beta's, and a window ending a day ago nothing, since every seeded row is
        ' stamped now.
        For Each report In reports
            Assert.Equal(2, report(0, now.AddHours(-1), now.AddHours(1)).Rows.Count)
            Assert.Equal(1, report(c2, now.AddHours(-1), now.AddHours(1)).Rows.Count)
            Assert.Equal(0, report(0, now.AddDays(-2), now.AddDays(-1)).Rows.Count)
        Next
        ' Report rows carry the cluster's name, not just its ID.
        Assert.Equal("Beta", DatabaseManager.GetReportVMs(c2, now.AddHours(-1), now.AddHours(1)).Rows(0)("ClusterName"))
    End Sub

    <Fact>
    Public Sub DeletingClusterRemovesItsRows()
        Dim c1 = Seed("Alpha"), c2 = Seed("Beta")
        DatabaseManager.DeleteCluster(c1)
        For Each t In ClusterTables
            ' For each table, Alpha's rows are gone and Beta's single row remains.
            Assert.Equal({0, 1}, {Count(t, "ClusterID = @c", New SqlParameter("@c", c1)), Count(t, "ClusterID = @c", New SqlParameter("@c", c2))})
        Next
        Assert.Equal(1, DatabaseManager.GetClusterCount())
    End Sub

    <Fact>
    Public Sub SettingsDatabaseTestReportsStandInAndDeadPort()
        Dim page = OpenPage("Settings")
        Try
            Ctl(Of TextBox)(page, "txtConnectionString").Text = ConnectionString
            Click(page, "btnTestDb_Click")
            Assert.StartsWith("✔", Ctl(Of Label)(page, "lblDbResult").Text)
            ' Nothing listens on port 1; Connect Timeout=3 keeps the failure quick.
            Ctl(Of TextBox)(page, "txtConnectionString").Text = "Server=127.0.0.1,1;Database=HyperVThis;User Id=sa;Password=x;Connect Timeout=3;"
            Click(page, "btnTestDb_Click")
            Assert.StartsWith("✘", Ctl(Of Label)(page, "lblDbResult").Text)
        Finally
            DatabaseManager.SaveConnectionString(ConnectionString)
        End Try
    End Sub

    <Fact>
    Public Sub QueryOnMissingTableRaisesSqlExceptionWithMessage()
        Dim ex = Assert.Throws(Of SqlException)(Sub() DatabaseManager.ExecuteQuery("SELECT * FROM NoSuchTable"))
        ' The exception is not wrapped: the server's message naming the table reaches the caller.
        Assert.Contains("Invalid object name 'NoSuchTable'", ex.Message)
    End Sub

End Class
