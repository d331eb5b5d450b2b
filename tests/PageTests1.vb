Imports System.Xml.Linq

''' <summary>
''' Jobs 4, 8, 9 and 10 through their pages: Dashboard, CSV Volumes, Alerts and Root Cause Analysis.
''' Each test starts from the example lab (cluster HVLAB) registered and polled by the program.
''' </summary>
Public Class PageTests1

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts from a freshly registered
    ''' and polled lab.
    ''' </summary>
    Public Sub New()
        LabCluster()
    End Sub

    ''' <summary>Changes the lab, then polls.</summary>
    Private Sub Lab(change As Action(Of XElement))
        ' A poll follows every change so the database holds the change before any page opens.
        EditLab(change)
        Poll()
    End Sub

    ''' <summary>WEB01 moves from HV02 to HV01, HV03 goes down and CSV-Data fills up to 30 GB free.</summary>
    Private Sub Events()
        ' These three changes produce a movement, a node-down and a CSV space problem, enough to
        ' fill every dashboard section and the RCA list.
        Lab(Sub(x)
                MoveVM(x, "WEB01", "HV01")
                x...<Node>.Single(Function(n) n.@Name = "HV03").@State = "Down"
                x...<Volume>.Single(Function(v) v.@FriendlyName = "CSV-Data").@FreeGB = "30"
            End Sub)
    End Sub

    ''' <summary>A second cluster: one node, one stopped VM, a volume 3% free, an alert and a move.</summary>
    Private Function AddBeta() As Integer
        ' Beta's volume has 3 GB free of 100 (3%, critical), its one VM is stopped and one move is
        ' logged, so each dashboard tile gets a known share from Beta.
        Dim b = DatabaseManager.InsertCluster("Beta", "beta.lab.local", "")
        DatabaseManager.UpsertNode(b, "B01", "b01.lab.local", "Up", 10D, 64D, 16D, 75D, 3600L, "10.0")
        DatabaseManager.UpsertVM(b, Guid.NewGuid().ToString(), "BVM", "B01", "Stopped", 0D, 4D, 2, 2)
        DatabaseManager.UpsertCSV(b, "BVol", "C:\ClusterStorage\Volume1", "B01", "Online", 100D, 97D, 3D, 3D)
        DatabaseManager.InsertAlert(b, "Warning", "Test", "B01", "beta alert")
        DatabaseManager.LogVMMovement(b, Guid.NewGuid().ToString(), "BVM", "B02", "B01", "Live")
        Return b
    End Function

    ''' <summary>The texts of a control and everything inside it.</summary>
    Private Function Texts(c As Control) As String
        ' The recursion joins a control's text with its children's, separated by "|", so Contains
        ' finds text anywhere in the control tree.
        Return c.Text & "|" & String.Join("|", c.Controls.Cast(Of Control)().Select(Function(x) Texts(x)))
    End Function

    Private Sub Choose(combo As ComboBox, item As String)
        ' The first item whose text matches is chosen; First throws if none matches, which fails
        ' the test.
        combo.SelectedItem = combo.Items.Cast(Of Object)().First(Function(i) i.ToString() = item)
    End Sub

    Private Function Rows(grid As DataGridView, ParamArray cols() As String) As String()
        ' Each row becomes its chosen cells joined by spaces, and the rows are sorted so the
        ' asserts do not depend on grid order.
        Return grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join(" ", cols.Select(Function(c) r.Cells(c).Value))).OrderBy(Function(s) s).ToArray()
    End Function

    Private Function Db(sql As String) As String
        ' Counts come back as strings, such as "1".
        Return CStr(DatabaseManager.ExecuteScalar(sql))
    End Function

    <Fact>
    Public Sub DashboardShowsTheDatabaseAndFiltersByCluster()
        Events()
        AddBeta()
        Dim page = OpenPage("Dashboard")
        ' tiles is a function so the values can be read again after the cluster filter changes.
        ' Each tile holds its number in a _valueLabel label.
        Dim tiles = Function() {"_tileVMRunning", "_tileVMStopped", "_tileNodes", "_tileAlerts", "_tileCSVWarn", "_tileMovements"}.Select(
                        Function(t) Ctl(Of Label)(Ctl(Of Object)(page, t), "_valueLabel").Text)
        Dim sections = Function() {"_anomalyPanel", "_nodeHealthPanel", "_alertFeedPanel", "_movementFeedPanel"}.Select(
                           Function(p) Texts(Ctl(Of Control)(page, p))).ToArray()
        ' Across both clusters: 5 running lab VMs; 2 stopped (APP01 and Beta's VM); 3 of 4 nodes
        ' up, with HV03 down; 6 alerts; 2 volumes short of space; 2 moves.
        Assert.Equal({"5", "2", "3/4", "6", "2", "2"}, tiles())
        Dim s = sections()
        ' CSV-Data has 30 GB free of 1024, which is 2.9%; BVol has 3 of 100, which is 3.0%.
        Assert.Contains("CSV 'CSV-Data': CRITICAL — only 30.0 GB free (2.9%)", s(0))
        Assert.Contains("CSV 'BVol': CRITICAL — only 3.0 GB free (3.0%)", s(0))
        Assert.True({"HV01", "HV03", "Down", "B01", "Beta"}.All(Function(t) s(1).Contains(t)))
        Assert.True({"HV03", "beta alert"}.All(Function(t) s(2).Contains(t)))
        ' A move found by polling is shown as source → destination, tagged Detected.
        Assert.True({"WEB01", "HV02 → HV01  [Detected]", "BVM"}.All(Function(t) s(3).Contains(t)))
        Choose(Ctl(Of ComboBox)(page, "_clusterCombo"), "Beta")
        ' Filtered to Beta: no running VMs, its one stopped VM, 1 of 1 nodes up, and one alert,
        ' one volume and one move.
        Assert.Equal({"0", "1", "1/1", "1", "1", "1"}, tiles())
        s = sections()
        Assert.Contains("BVol", s(0)) : Assert.DoesNotContain("CSV-Data", s(0))
        Assert.Contains("B01", s(1)) : Assert.DoesNotContain("HV01", s(1))
        Assert.Contains("beta alert", s(2)) : Assert.DoesNotContain("HV03", s(2))
        Assert.Contains("BVM", s(3)) : Assert.DoesNotContain("WEB01", s(3))
    End Sub

    <Fact>
    Public Sub CsvPageListsVolumesWithHealthSummary()
        ' With 150 GB free of 1024 (14.6%), CSV-Data drops into the warning band, while CSV-VMs,
        ' at 1180.5 of 2048 (57.6%), stays healthy.
        Lab(Sub(x) x...<Volume>.Single(Function(v) v.@FriendlyName = "CSV-Data").@FreeGB = "150")
        ' BOld is offline with 90% free, so only its state can make it critical. Together with
        ' BVol at 3%, that gives 2 critical volumes.
        DatabaseManager.UpsertCSV(AddBeta(), "BOld", "C:\ClusterStorage\Volume2", "B01", "Offline", 100D, 10D, 90D, 90D)
        Dim page = OpenPage("CSV")
        Dim grid = Ctl(Of DataGridView)(page, "dgv"), summary = Ctl(Of Label)(page, "lblSummary")
        ' Healthy at 20% free or more, warning below, critical below 10% or when offline or failed.
        Assert.Equal("4 Volume(s)   ✔ 1 Healthy   ⚠ 1 Warning   ✘ 2 Critical", summary.Text)
        Assert.Equal({"BOld B01 Offline 100.0 GB 90.0 GB", "BVol B01 Online 100.0 GB 3.0 GB",
                      "CSV-Data HV01 Online 1024.0 GB 150.0 GB", "CSV-VMs HV01 Online 2048.0 GB 1180.5 GB"},
                     Rows(grid, "colName", "colOwner", "colState", "colTotal", "colFree"))
        Choose(Ctl(Of ComboBox)(page, "cboCluster"), "HVLAB")
        ' Filtered to HVLAB only its two volumes remain, so neither critical volume counts.
        Assert.Equal("2 Volume(s)   ✔ 1 Healthy   ⚠ 1 Warning   ✘ 0 Critical", summary.Text)
        Assert.Equal(2, grid.Rows.Count)
    End Sub

    <Fact>
    Public Sub AlertsPageFiltersAcknowledgesAndShowsDetail()
        Events()
        AddBeta()
        Dim page = OpenPage("Alerts")
        Dim grid = Ctl(Of DataGridView)(page, "dgv"), summary = Ctl(Of Label)(page, "lblSummary")
        ' Of the six alerts, the three critical ones are listed below; Beta's alert is one of the
        ' two warnings.
        Assert.Equal("6 Alert(s)   🔴 3 Critical   🟡 2 Warning   🔵 1 Info", summary.Text)
        Ctl(Of ComboBox)(page, "cboSeverity").SelectedItem = "Critical"
        Assert.Equal({"Anomaly_CSVCriticalSpace HV01", "CSVLowSpace CSV-Data", "NodeDown HV03"}, Rows(grid, "colType", "colEntity"))
        Dim row = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("colEntity").Value) = "HV03")
        ' The double-click handler is called for column 0 of HV03's row; Single requires exactly
        ' one detail dialog.
        Dim detail = Dialogs(Sub() CallPrivate(page, "dgv_CellDoubleClick", grid, New DataGridViewCellEventArgs(0, row.Index))).Single()
        Assert.True({"Type:    NodeDown", "Entity:  HV03", "Status:  ● Active"}.All(Function(t) detail.Contains(t)), detail)
        grid.ClearSelection() : row.Selected = True
        ' Acknowledging sets IsResolved on the row's AlertLog entry and removes the row from the
        ' unresolved-only view.
        Click(page, "btnAckSelected_Click")
        Assert.Equal({"Anomaly_CSVCriticalSpace HV01", "CSVLowSpace CSV-Data"}, Rows(grid, "colType", "colEntity"))
        Assert.Equal("1", Db("SELECT COUNT(*) FROM AlertLog WHERE AlertType = 'NodeDown' AND IsResolved = 1"))
        grid.ClearSelection()
        ' With nothing selected the button only shows this prompt.
        Assert.Equal({"Please select one or more alerts to acknowledge."}, Dialogs(Sub() Click(page, "btnAckSelected_Click")))
        Ctl(Of CheckBox)(page, "chkUnresolved").Checked = False
        ' With the unresolved-only box unchecked, the acknowledged alert comes back, marked
        ' Resolved.
        Assert.Equal({"Anomaly_CSVCriticalSpace HV01 ● Active", "CSVLowSpace CSV-Data ● Active", "NodeDown HV03 ✔ Resolved"}, Rows(grid, "colType", "colEntity", "colStatus"))
        Ctl(Of CheckBox)(page, "chkUnresolved").Checked = True
        ' Index 0 moves the severity filter off Critical before Acknowledge All runs.
        Ctl(Of ComboBox)(page, "cboSeverity").SelectedIndex = 0
        Choose(Ctl(Of ComboBox)(page, "cboCluster"), "HVLAB")
        ' Acknowledge All covers only the chosen cluster. After Yes, HVLAB has no rows left and
        ' Beta's alert is the one unresolved entry remaining.
        Assert.Equal({"Acknowledge ALL active alerts for this cluster?"}, Dialogs(Sub() Click(page, "btnAckAll_Click"), answer:=DialogResult.Yes))
        Assert.Equal(0, grid.Rows.Count)
        Assert.Equal("beta alert", Db("SELECT Message FROM AlertLog WHERE IsResolved = 0"))
    End Sub

    <Fact>
    Public Sub RcaPageAnalysesShowsDetailAndAcknowledges()
        Events()
        Dim page = OpenPage("RCA")
        Dim list = Ctl(Of Panel)(page, "_findingsPanel")
        ' Finds the one findings card whose text tree contains the headline, or Nothing;
        ' SingleOrDefault throws if two cards match.
        Dim card = Function(headline As String) list.Controls.OfType(Of Panel)().SingleOrDefault(Function(c) Texts(c).Contains(headline))
        ' Analyse and Acknowledge All are found among the cluster combo's sibling controls,
        ' matched by part of their text.
        Dim button = Function(text As String) Ctl(Of ComboBox)(page, "_clusterCombo").Parent.Controls.OfType(Of Button)().Single(Function(b) b.Text.Contains(text))
        Dim mig = card("VM 'WEB01' moved: HV02 → HV01")
        Assert.NotNull(mig)
        Assert.NotNull(card("HV03"))
        ' OnClick is invoked as a click would invoke it, which fills the detail panel with this
        ' finding.
        CallPrivate(mig, "OnClick", EventArgs.Empty)
        Dim d = Texts(Ctl(Of Panel)(page, "_detailPanel"))
        Assert.True({"PROBABLE CAUSE", "EVENT TIMELINE", "HV02 — CPU: ", "VM 'WEB01' moved from HV02 to HV01"}.All(Function(t) d.Contains(t)), d)
        ' The card's only button acknowledges it: the card is removed and disposed, and the
        ' finding is flagged in RCAFindings.
        mig.Controls.OfType(Of Button)().Single().PerformClick()
        Assert.Null(card("VM 'WEB01'"))
        Assert.True(mig.IsDisposed)
        Assert.Equal("1", Db("SELECT COUNT(*) FROM RCAFindings WHERE EntityName = 'WEB01' AND IsAcknowledged = 1"))
        ' A new migration is polled in, and Analyse must then add a card for it.
        Lab(Sub(x) MoveVM(x, "WEB02", "HV01"))
        button("Analyse").PerformClick()
        Assert.NotNull(card("VM 'WEB02' moved: HV02 → HV01"))
        ' After Acknowledge All the list shows only its empty-state text and no finding is left
        ' unacknowledged.
        button("Acknowledge All").PerformClick()
        Assert.Empty(list.Controls.OfType(Of Panel)())
        Assert.Contains("No recent events to analyse", Texts(list))
        Assert.Equal("0", Db("SELECT COUNT(*) FROM RCAFindings WHERE IsAcknowledged = 0"))
    End Sub

    <Fact>
    Public Sub RcaFindingsHoldAfterFailoverAndOverTime()
        ' HV03 goes down with its VMs still recorded there, then the cluster fails them over while
        ' CSV-Data fills up.
        Lab(Sub(x) x...<Node>.Single(Function(n) n.@Name = "HV03").@State = "Down")
        ' FILE01 and TEST01 are failed over from HV03 only after HV03's outage was polled, yet the
        ' finding still counts the 2 VMs recorded there when it went down.
        Lab(Sub(x)
                MoveVM(x, "FILE01", "HV01") : MoveVM(x, "TEST01", "HV02")
                x...<Volume>.Single(Function(v) v.@FriendlyName = "CSV-Data").@FreeGB = "30"
            End Sub)
        Dim page = OpenPage("RCA")
        Dim list = Ctl(Of Panel)(page, "_findingsPanel")
        Assert.Contains("Node 'HV03' went offline — 2 VMs affected", Texts(list))
        ' The anomaly is acknowledged, then ten minutes pass with it still there.
        list.Controls.OfType(Of Panel)().Single(Function(c) Texts(c).Contains("Anomaly on HV01: CSVCriticalSpace")).
            Controls.OfType(Of Button)().Single().PerformClick()
        ' Both the finding times and the alert times move ten minutes into the past, standing in
        ' for time passing.
        DatabaseManager.ExecuteNonQuery("UPDATE RCAFindings SET EventTime = DATEADD(minute, -10, EventTime)")
        DatabaseManager.ExecuteNonQuery("UPDATE AlertLog SET FiredAt = DATEADD(minute, -10, FiredAt)")
        ' After the refresh the acknowledged anomaly must stay hidden and must not be recorded
        ' again, so exactly one AnomalySpike finding exists.
        CType(page, IRefreshable).RefreshData()
        Assert.DoesNotContain("Anomaly on HV01", Texts(list))
        Assert.Equal("1", Db("SELECT COUNT(*) FROM RCAFindings WHERE Scenario = 'AnomalySpike'"))
    End Sub

    <Fact>
    Public Sub DashboardRefreshFreesOldCardsAndKeepsLayingOut()
        Dim page = OpenPage("Dashboard")
        ' The panels are captured before the refresh so their previous cards can be checked
        ' afterwards.
        Dim panels = {"_anomalyPanel", "_nodeHealthPanel", "_alertFeedPanel", "_movementFeedPanel"}.Select(Function(p) Ctl(Of Control)(page, p)).ToList()
        Dim old = panels.SelectMany(Function(p) p.Controls.Cast(Of Control)()).ToList()
        ' Every old card must be disposed, not merely removed from its panel.
        CType(page, IRefreshable).RefreshData()
        Assert.True(old.All(Function(c) c.IsDisposed))
        ' With no anomalies the panel still lays out: a docked label takes its width.
        Dim probe As New Label With {.Dock = DockStyle.Top}
        panels(0).Controls.Add(probe)
        ' Equal widths show that the panel still applies docking after the refresh.
        Assert.Equal(panels(0).ClientSize.Width, probe.Width)
    End Sub

End Class
