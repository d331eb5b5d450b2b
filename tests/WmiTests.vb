Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports System.Data.SqlClient

''' <summary>
''' Polling, the connection tests and the node and VM actions against the simulated cluster of the
''' System.Management stand-in. Each test works on its own copy of the example lab (HYPERV_LAB),
''' with the lab's cluster registered and polled once.
''' </summary>
Public Class WmiTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a freshly reset database, its
    ''' own lab copy and HVLAB polled once; _cid holds that cluster's ID.
    ''' </summary>
    Private ReadOnly _cid As Integer = LabCluster()

    Public Sub Dispose() Implements IDisposable.Dispose
        ' LabPath is module state set by the most recent LabCluster; this deletion relies on tests
        ' not running in parallel.
        File.Delete(LabPath)
    End Sub

    Private Function LabVM(name As String) As XElement
        ' Reloads the file on every call so assertions see what an action has just written. Single
        ' throws when the name is missing or duplicated.
        Return XElement.Load(LabPath).Descendants("VM").Single(Function(v) v.@Name = name)
    End Function

    Private Function Db(sql As String) As String
        ' COUNT results come back as text, so assertions compare against "1", "2" and so on.
        Return CStr(DatabaseManager.ExecuteScalar(sql))
    End Function

    ''' <summary>Columns of the first row of a query as text, numbers without trailing zeros.</summary>
    Private Function Vals(sql As String, ParamArray cols() As String) As String()
        Dim r = DatabaseManager.ExecuteQuery(sql, Nothing).Rows(0)
        ' Decimals use "0.##" with the invariant culture, so 312.250 becomes "312.25" and 40.00
        ' becomes "40"; other columns go through CStr.
        Return cols.Select(Function(c) If(TypeOf r(c) Is Decimal, CDec(r(c)).ToString("0.##", Globalization.CultureInfo.InvariantCulture), CStr(r(c)))).ToArray()
    End Function

    ''' <summary>A grid row by the text of one of its cells, selected as the user would.</summary>
    Private Function SelectRow(grid As DataGridView, col As String, text As String) As DataGridViewRow
        ' First throws when no row holds the text. Clearing the selection first leaves this row as
        ' the only selected one.
        Dim row = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells(col).Value) = text)
        grid.ClearSelection()
        row.Selected = True
        Return row
    End Function

    ''' <summary>Runs action answering Yes to its message boxes and OK to other dialogs; returns the messages.</summary>
    Private Function Confirm(action As Action) As List(Of String)
        ' Setting DialogResult closes any other modal form with OK, while message boxes are
        ' answered Yes.
        Return Dialogs(action, Sub(f) f.DialogResult = DialogResult.OK, DialogResult.Yes)
    End Function

    <Fact>
    Public Sub PollNowStoresNodesVMsAndVolumes()
        ' APP01 gets the EnabledState that the Start action also leaves, so the poll has to pick
        ' it up as running on HV02.
        EditLab(Sub(x) x.Descendants("VM").Single(Function(v) v.@Name = "APP01").@EnabledState = "2")
        Dim page = OpenPage("Clusters")
        SelectRow(Ctl(Of DataGridView)(page, "dgvClusters"), "colName", "HVLAB")
        Assert.Contains(Dialogs(Sub() Click(page, "btnPollNow_Click")), Function(t) t.Contains("Poll complete"))
        ' HV02: host 3% plus WEB01, WEB02 and now APP01 (4 vCPUs each at 20, 18 and 0%) over 32
        ' cores; 256 GB with 8 GB for the host and 8 + 8 + 16 GB for the VMs.
        Assert.Equal({"Up", "8", "256", "40", "10.0.20348"},
                     Vals("SELECT * FROM Nodes WHERE NodeName = 'HV02'", "State", "CPUUsagePct", "MemoryTotalGB", "MemoryUsedGB", "OSVersion"))
        ' The uptime must exceed one day, 86400 seconds.
        Assert.True(CLng(Db("SELECT UptimeSeconds FROM Nodes WHERE NodeName = 'HV02'")) > 86400)
        Assert.Equal({"Running", "HV02", "0", "16", "4"},
                     Vals("SELECT * FROM VirtualMachines WHERE VMName = 'APP01'", "State", "CurrentNodeName", "CPUUsagePct", "MemoryAssignedGB", "NumCPU"))
        Assert.Equal({"Online", "1024", "312.25", "HV01"},
                     Vals("SELECT * FROM CSVVolumes WHERE VolumeName = 'CSV-Data'", "State", "TotalSizeGB", "FreeSizeGB", "OwnerNodeName"))
        Dim row = SelectRow(Ctl(Of DataGridView)(page, "dgvClusters"), "colName", "HVLAB")
        ' The grid is refreshed after the poll, so the row is found again and shows 3 nodes, 7 VMs
        ' and status OK.
        Assert.Equal({"3", "7", "OK"}, {row.Cells("colNodes").Value, row.Cells("colVMs").Value, row.Cells("colStatus").Value}.Select(Function(v) CStr(v)))
    End Sub

    <Fact>
    Public Sub PollLogsMoveAndAlertsDownNodeAndOfflineVolume()
        ' Three lab changes feed one poll, and each must yield exactly one log or alert row.
        EditLab(Sub(x)
                    MoveVM(x, "WEB01", "HV01")
                    x.Descendants("Node").Single(Function(n) n.@Name = "HV03").@State = "Down"
                    x.Descendants("Volume").Single(Function(v) v.@FriendlyName = "CSV-Data").@State = "Offline"
                End Sub)
        Poll()
        ' The poll finds WEB01 on a new node and logs it as Detected, not as a Migration.
        Assert.Equal("1", Db("SELECT COUNT(*) FROM VMMovementLog WHERE VMName = 'WEB01' AND SourceNodeName = 'HV02' AND DestNodeName = 'HV01' AND MovementType = 'Detected'"))
        Assert.Equal("HV01", Db("SELECT CurrentNodeName FROM VirtualMachines WHERE VMName = 'WEB01'"))
        Assert.Equal("Down", Db("SELECT State FROM Nodes WHERE NodeName = 'HV03'"))
        Assert.Equal("1", Db("SELECT COUNT(*) FROM AlertLog WHERE AlertType = 'NodeDown' AND EntityName = 'HV03'"))
        Assert.Equal("Offline", Db("SELECT State FROM CSVVolumes WHERE VolumeName = 'CSV-Data'"))
        Assert.Equal("1", Db("SELECT COUNT(*) FROM AlertLog WHERE AlertType = 'CSVOffline' AND EntityName = 'CSV-Data'"))
    End Sub

    <Fact>
    Public Sub PollOfUnreachableClusterRecordsFailure()
        ' GHOST is not in the lab, so connecting fails. The error lands in LastPollStatus and one
        ' PollFailure alert keyed by the FQDN, while HVLAB still polls OK.
        DatabaseManager.InsertCluster("GHOST", "ghost.lab.local", "")
        Poll()
        Assert.Contains("RPC server is unavailable", Db("SELECT LastPollStatus FROM Clusters WHERE ClusterName = 'GHOST'"))
        Assert.Equal("1", Db("SELECT COUNT(*) FROM AlertLog WHERE AlertType = 'PollFailure' AND EntityName = 'ghost.lab.local'"))
        Assert.Equal("OK", Db("SELECT LastPollStatus FROM Clusters WHERE ClusterName = 'HVLAB'"))
    End Sub

    <Fact>
    Public Sub ClustersPageTestsConnection()
        DatabaseManager.InsertCluster("GHOST", "ghost.lab.local", "")
        Dim page = OpenPage("Clusters")
        Dim grid = Ctl(Of DataGridView)(page, "dgvClusters")
        SelectRow(grid, "colName", "HVLAB")
        ' The same button tests whichever row is selected, and the message names the cluster plus
        ' any error text.
        Assert.Contains(Dialogs(Sub() Click(page, "btnTestConn_Click")), Function(t) t.Contains("Connected to 'HVLAB' successfully"))
        SelectRow(grid, "colName", "GHOST")
        Assert.Contains(Dialogs(Sub() Click(page, "btnTestConn_Click")), Function(t) t.Contains("Cannot connect to 'GHOST'") AndAlso t.Contains("RPC server is unavailable"))
    End Sub

    <Fact>
    Public Sub AddClusterDialogTestsConnection()
        Using f As New frmAddCluster()
            f.Show()
            Ctl(Of TextBox)(f, "txtFQDN").Text = "hvlab.lab.local"
            Click(f, "btnTest_Click")
            ' A successful test also fills the cluster name box from the answer.
            Assert.Equal("✔ Connected! Cluster: HVLAB", Ctl(Of Label)(f, "lblTestResult").Text)
            Assert.Equal("HVLAB", Ctl(Of TextBox)(f, "txtClusterName").Text)
            Ctl(Of TextBox)(f, "txtFQDN").Text = "ghost.lab.local"
            Click(f, "btnTest_Click")
            Assert.StartsWith("✘ Cannot reach host. MSCluster: The RPC server is unavailable", Ctl(Of Label)(f, "lblTestResult").Text)
        End Using
    End Sub

    <Fact>
    Public Sub NodesPagePausesAndResumesNode()
        Dim page = OpenPage("Nodes")
        Dim grid = Ctl(Of DataGridView)(page, "_nodeGrid")
        SelectRow(grid, "colName", "HV01")
        Confirm(Sub() Click(page, "btnPauseNode_Click"))
        ' The action writes straight to the lab; the grid only changes after Poll and RefreshData.
        Assert.Equal("Paused", XElement.Load(LabPath).Descendants("Node").Single(Function(n) n.@Name = "HV01").@State)
        Poll() : CType(page, IRefreshable).RefreshData()
        Assert.Equal("Paused", CStr(SelectRow(grid, "colName", "HV01").Cells("colStatus").Value))
        Confirm(Sub() Click(page, "btnResumeNode_Click"))
        Poll() : CType(page, IRefreshable).RefreshData()
        Assert.Equal("Up", CStr(SelectRow(grid, "colName", "HV01").Cells("colStatus").Value))
        ' Each node action logs one NodeAction alert, so pause plus resume gives 2.
        Assert.Equal("2", Db("SELECT COUNT(*) FROM AlertLog WHERE AlertType = 'NodeAction' AND EntityName = 'HV01'"))
    End Sub

    <Fact>
    Public Sub NodesPageEvacuatesNode()
        Dim page = OpenPage("Nodes")
        SelectRow(Ctl(Of DataGridView)(page, "_nodeGrid"), "colName", "HV02")
        ' Two VMs leave HV02 and APP01 stays; after the poll no running VM remains there and two
        ' movements are logged.
        Assert.Contains(Confirm(Sub() Click(page, "btnEvacuate_Click")), Function(t) t.Contains("Evacuation initiated for 2 VM(s)"))
        Assert.Equal({"APP01"}, XElement.Load(LabPath).Descendants("Node").Single(Function(n) n.@Name = "HV02").Elements("VM").Select(Function(v) v.@Name))
        Poll()
        Assert.Equal("0", Db("SELECT COUNT(*) FROM VirtualMachines WHERE CurrentNodeName = 'HV02' AND State = 'Running'"))
        Assert.Equal("2", Db("SELECT COUNT(*) FROM VMMovementLog WHERE SourceNodeName = 'HV02'"))
    End Sub

    <Fact>
    Public Sub NodesMenuEvacuatesTheRightClickedNodeAndNamesVMsLeft()
        ' HV03 has gone down since the last poll, so the VM sent there stays on HV02.
        EditLab(Sub(x) x.Descendants("Node").Single(Function(n) n.@Name = "HV03").@State = "Down")
        Dim page = OpenPage("Nodes")
        Dim grid = Ctl(Of DataGridView)(page, "_nodeGrid")
        SelectRow(grid, "colName", "HV01")
        Dim hv02 = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("colName").Value) = "HV02").Index
        ' HV01 stays selected while a right-click lands on HV02's row, so the menu must act on the
        ' clicked node, not the selection.
        CallPrivate(grid, "OnCellMouseDown", New DataGridViewCellMouseEventArgs(1, hv02, 5, 5, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)))
        Dim item = Ctl(Of ContextMenuStrip)(page, "_contextMenu").Items.OfType(Of ToolStripMenuItem)().Single(Function(i) CStr(i.Tag) = "Evacuate")
        Dim texts = Confirm(Sub() item.PerformClick())
        ' Dialogs records texts in order: first the confirmation, then the result.
        Assert.StartsWith("Live migrate ALL VMs off 'HV02'?", texts(0))
        Assert.Contains("Evacuation initiated for 1 VM(s) on 'HV02'.", texts(1))
        ' WEB02 was bound for HV03, which is down, so it is reported with the host's code while
        ' WEB01 reaches HV01.
        Assert.Contains("Not moved: WEB02 (code 5050)", texts(1))
        Assert.Equal("HV01", LabVM("WEB01").Parent.@Name)
    End Sub

    <Fact>
    Public Sub VMsPagePowerActions()
        Dim page = OpenPage("VMs")
        Dim grid = Ctl(Of DataGridView)(page, "dgvVMs")
        ' Each action: VM, handler, the EnabledState it leaves in the lab.
        For Each a In {("APP01", "btnStart_Click", "2"), ("WEB01", "btnPause_Click", "9"), ("WEB01", "mnuResume_Click", "2"),
                       ("WEB01", "mnuForceOff_Click", "3"), ("WEB01", "btnStart_Click", "2"), ("WEB01", "btnSave_Click", "32769"),
                       ("WEB02", "btnStop_Click", "3")}
            SelectRow(grid, "colName", a.Item1)
            ' Tuple order matters because each action starts from the state the previous one left.
            ' For example, WEB01 is paused before Resume and forced off before Start.
            Assert.Contains(Confirm(Sub() Click(page, a.Item2)), Function(t) t.Contains("initiated"))
            Assert.Equal(a.Item3, LabVM(a.Item1).@EnabledState)
        Next
        Poll() : CType(page, IRefreshable).RefreshData()
        ' After the loop, a poll shows APP01 running, WEB01 saved and WEB02 stopped.
        Assert.Equal({"Running", "Saved", "Stopped"}, {"APP01", "WEB01", "WEB02"}.Select(Function(v) CStr(SelectRow(grid, "colName", v).Cells("colState").Value)))
        ' Shut Down asks the guest, which a paused VM cannot answer: it is refused, not powered off.
        SelectRow(grid, "colName", "APP01")
        Confirm(Sub() Click(page, "btnPause_Click"))
        ' The refusal leaves the VM paused, with EnabledState still "9".
        Assert.Contains(Confirm(Sub() Click(page, "btnStop_Click")), Function(t) t.Contains("State change returned code 32775"))
        Assert.Equal("9", LabVM("APP01").@EnabledState)
    End Sub

    <Fact>
    Public Sub VMsPageCreatesCheckpoint()
        Dim page = OpenPage("VMs")
        SelectRow(Ctl(Of DataGridView)(page, "dgvVMs"), "colName", "DC01")
        Assert.Contains(Confirm(Sub() Click(page, "btnCheckpoint_Click")), Function(t) t.Contains("Checkpoint initiated for 'DC01'"))
        ' The new checkpoint's name starts with the VM name followed by " - (".
        Assert.StartsWith("DC01 - (", LabVM("DC01").Elements("Checkpoint").Single().@Name)
        ' At Hyper-V's 50 checkpoints the host refuses another, and the page says so.
        EditLab(Sub(x) x.Descendants("VM").Single(Function(v) v.@Name = "DC01").Add(Enumerable.Range(1, 49).Select(Function(i) <Checkpoint Id=<%= Guid.NewGuid().ToString() %> Name="old"/>)))
        ' The one new checkpoint plus 49 added ones makes 50, so the next request is refused and
        ' the count stays 50.
        Assert.Contains(Confirm(Sub() Click(page, "btnCheckpoint_Click")), Function(t) t.Contains("Checkpoint returned code 32768"))
        Assert.Equal(50, LabVM("DC01").Elements("Checkpoint").Count())
    End Sub

    <Fact>
    Public Sub CheckpointsDialogListsRestoresAndDeletes()
        ' SQL01 is turned off before the restore; afterwards it holds 32769, which the next poll
        ' reads as Saved.
        EditLab(Sub(x) x.Descendants("VM").Single(Function(v) v.@Name = "SQL01").@EnabledState = "3")
        Dim guid = LabVM("SQL01").@Id
        Using f As New frmCheckpoints(guid, "SQL01", "HV01", _cid)
            f.Show()
            Dim grid = Ctl(Of DataGridView)(f, "dgv")
            Assert.Equal({"SQL01 - before CU update"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("colName").Value)))
            grid.Rows(0).Selected = True
            ' DoRestore and DoDelete are called with sender and empty EventArgs, the same way
            ' Click calls the button handlers.
            Confirm(Sub() Click(f, "DoRestore"))
            Assert.Equal("✔ Restored to 'SQL01 - before CU update'", Ctl(Of Label)(f, "lblStatus").Text)
            Assert.Equal("32769", LabVM("SQL01").@EnabledState)
            Poll()
            Assert.Equal("Saved", Db("SELECT State FROM VirtualMachines WHERE VMName = 'SQL01'"))
            grid.Rows(0).Selected = True
            Confirm(Sub() Click(f, "DoDelete"))
            ' Deleting removes the row from the grid and the element from the lab.
            Assert.Equal(0, grid.Rows.Count)
            Assert.Empty(LabVM("SQL01").Elements("Checkpoint"))
        End Using
    End Sub

    <Fact>
    Public Sub VMsPageMigratesVM()
        ' The cluster lists a VM whose name holds SQL01's before SQL01 itself.
        EditLab(Sub(x) x.Descendants("VM").Single(Function(v) v.@Name = "DC01").@Name = "SQL01-DEV")
        Dim page = OpenPage("VMs")
        ' Moves the cluster filter off its first entry before the VM is selected.
        Ctl(Of ComboBox)(page, "cboCluster").SelectedIndex = 1
        Dim grid = Ctl(Of DataGridView)(page, "dgvVMs")
        ' SelectRow matches the whole cell text, so SQL01-DEV, listed earlier, is passed over.
        SelectRow(grid, "colName", "SQL01")
        Dialogs(Sub() Click(page, "btnMigrate_Click"),
                Sub(f)
                    ' The handler picks HV03 and runs the dialog's own migrate handler, which must
                    ' close the modal dialog.
                    Ctl(Of ComboBox)(f, "cboDestNode").SelectedItem = "HV03"
                    Click(f, "btnMigrate_Click")
                End Sub)
        Assert.Equal("HV03", LabVM("SQL01").Parent.@Name)
        ' The renamed VM is still on HV01, so the move matched SQL01 exactly rather than by
        ' containment.
        Assert.Equal("HV01", LabVM("SQL01-DEV").Parent.@Name)
        ' A user-started move is logged as Migration, unlike the Detected rows a poll writes.
        Assert.Equal("1", Db("SELECT COUNT(*) FROM VMMovementLog WHERE VMName = 'SQL01' AND SourceNodeName = 'HV01' AND DestNodeName = 'HV03' AND MovementType = 'Migration'"))
        Poll() : CType(page, IRefreshable).RefreshData()
        Assert.Equal("HV03", CStr(SelectRow(grid, "colName", "SQL01").Cells("colNode").Value))
    End Sub

End Class
