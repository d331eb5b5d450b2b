''' <summary>
''' The main window behind the licence check (sidebar, status bar, polling timer), the Clusters page
''' with its Add/Edit dialog, and saving the poll interval from Settings.
''' </summary>
Public Class MainTests

    <Fact>
    Public Sub SidebarOpensEveryPageAndGatesTheLicensedOnes()
        ResetDatabase()
        ' The two arrays are parallel: the page name at each index must open the form type at the
        ' same index.
        Dim pages = {"Dashboard", "Clusters", "Nodes", "VMs", "CSV", "Alerts", "RCA", "AskAI", "Settings"}
        Dim types = {GetType(frmDashboard), GetType(frmClusters), GetType(frmClusterNodes), GetType(frmVMList),
                     GetType(frmCSVHealth), GetType(frmAlerts), GetType(frmRCA), GetType(frmAskAI), GetType(frmSettings)}
        For i = 0 To pages.Length - 1
            Assert.IsType(types(i), OpenPage(pages(i)))
        Next
        ' Both pages are licence-gated. With no licence each one shows the licence dialog, and the
        ' content panel must then hold frmSettings, the last page the loop opened, not the gated
        ' page.
        For Each gated In {"VMMovement", "Reports"}
            Dim texts = Dialogs(Sub() Host.NavigateTo(gated))
            Assert.Contains(texts, Function(t) t.Contains("requires a Pro or Enterprise licence"))
            Assert.IsType(Of frmSettings)(Ctl(Of Panel)(Host, "pnlContent").Controls(0))
        Next
    End Sub

    <Fact>
    Public Sub PollingTimerFillsTheStatusBar()
        ResetDatabase()
        UseLabCopy()
        ' A single cluster with one alert gives the status bar counts it can show.
        Dim c = DatabaseManager.InsertCluster("HVLAB", "hvlab.lab.local", "")
        DatabaseManager.InsertAlert(c, "Warning", "Test", "HV01", "Check")
        OpenPage("Clusters")
        Host.RestartPolling()
        Dim lastPoll = Ctl(Of ToolStripLabel)(Host, "lblLastPoll")
        ' The message loop is pumped for up to 30 seconds so the timer and UI updates can run. The
        ' wait ends once the last-poll label changes from its first text, or at the deadline,
        ' after which the asserts fail.
        Dim until = Date.Now.AddSeconds(30)
        While lastPoll.Text = "Last poll: —" AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        ' The closing handler is run directly, as on a user close, before the labels are read.
        CallPrivate(Host, "frmMain_FormClosing", Host, New FormClosingEventArgs(CloseReason.UserClosing, False))
        Assert.Equal("Clusters: 1", Ctl(Of ToolStripLabel)(Host, "lblClusterCount").Text)
        Assert.Equal($"⚠ {DatabaseManager.GetActiveAlertCount()} Alert(s)", Ctl(Of ToolStripLabel)(Host, "lblAlertCount").Text)
        ' Three nodes stored for the cluster show that the poll reached the lab copy.
        Assert.Equal(3, DatabaseManager.GetNodesByCluster(c).Rows.Count)
        ' A poll that ends after the window has closed keeps its error on the pool thread.
        Host.Dispose()
        ' Running the callback on a disposed window must return without throwing to the test
        ' thread.
        CallPrivate(Host, "PollCallback", New Object() {Nothing})
    End Sub

    <Fact>
    Public Sub ClustersPageRefusesAddWithoutLicenceEditsAndDeletes()
        ResetDatabase()
        Dim c = DatabaseManager.InsertCluster("Lab", "lab.local", "")
        ' The node gives the delete something to cascade to; it must be gone along with its
        ' cluster.
        DatabaseManager.UpsertNode(c, "HV01", "hv01.lab.local", "Up", 1, 1, 1, 1, 1, "")
        Dim page = OpenPage("Clusters")
        ' With no licence the cluster limit is 0, so Add is refused even though a cluster already
        ' exists.
        Assert.Contains(Dialogs(Sub() Click(page, "btnAdd_Click")), Function(t) t.Contains("licence allows a maximum of 0"))
        Dim grid = Ctl(Of DataGridView)(page, "dgvClusters")
        grid.Rows(0).Selected = True
        ' The second action fills in the edit form that Edit opens and saves it.
        Dialogs(Sub() Click(page, "btnEdit_Click"),
                Sub(f)
                    Ctl(Of TextBox)(f, "txtClusterName").Text = "Renamed"
                    Click(f, "btnSave_Click")
                End Sub)
        Assert.Equal("Renamed", DatabaseManager.GetAllClusters().Rows(0)("ClusterName"))
        grid.Rows(0).Selected = True
        ' Answering Yes confirms the delete prompt.
        Dialogs(Sub() Click(page, "btnDelete_Click"), answer:=DialogResult.Yes)
        Assert.Equal(0, DatabaseManager.GetAllClusters().Rows.Count)
        Assert.Equal(0, grid.Rows.Count)
        Assert.Equal(0, DatabaseManager.GetNodesByCluster(c).Rows.Count)
    End Sub

    <Fact>
    Public Sub AddClusterDialogRequiresNameAndHostThenSaves()
        ResetDatabase()
        Using dlg As New frmAddCluster()
            dlg.Show()
            ' Validation checks the name first, then the FQDN, and nothing is stored until both
            ' are present.
            Assert.Contains(Dialogs(Sub() Click(dlg, "btnSave_Click")), Function(t) t = "Cluster name is required.")
            Ctl(Of TextBox)(dlg, "txtClusterName").Text = "HVLAB"
            Assert.Contains(Dialogs(Sub() Click(dlg, "btnSave_Click")), Function(t) t = "Cluster FQDN or hostname is required.")
            Assert.Equal(0, DatabaseManager.GetAllClusters().Rows.Count)
            Ctl(Of TextBox)(dlg, "txtFQDN").Text = "hvlab.lab.local"
            Click(dlg, "btnSave_Click")
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
        End Using
        Assert.Equal("hvlab.lab.local", DatabaseManager.GetAllClusters().Rows(0)("ClusterFQDN"))
    End Sub

    <Fact>
    Public Sub SettingsSavesPollIntervalAndRestartsPolling()
        ResetDatabase()
        Dim page = OpenPage("Settings")
        Ctl(Of TextBox)(page, "txtPollInterval").Text = "45"
        Try
            Assert.Contains(Dialogs(Sub() Click(page, "btnSave_Click")), Function(t) t = "Settings saved.")
            Assert.Equal("45", DatabaseManager.GetSetting("PollIntervalSeconds"))
            Assert.Equal(45, AppSettings.PollIntervalSeconds)
            ' The 45 seconds reaches the main window as 45000 ms and a timer object exists, so
            ' saving restarted polling at the new interval.
            Assert.Equal(45000, Ctl(Of Integer)(Host, "_pollIntervalMs"))
            Assert.NotNull(Ctl(Of Object)(Host, "_pollTimer"))
        Finally
            ' Closing stops the polling and the interval goes back to 30 seconds, so later tests
            ' are unaffected.
            CallPrivate(Host, "frmMain_FormClosing", Host, New FormClosingEventArgs(CloseReason.UserClosing, False))
            AppSettings.PollIntervalSeconds = 30
        End Try
    End Sub

End Class
