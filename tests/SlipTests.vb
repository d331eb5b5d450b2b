''' <summary>Issue 8: the Reports detail after a sort, the CSV-space baseline, page titles, Migrate.</summary>
Public Class SlipTests

    ''' <summary>
    ''' Tables are emptied first, so this cluster is the only one and its returned ID owns
    ''' everything the test inserts.
    ''' </summary>
    Private Function AddCluster() As Integer
        ResetDatabase()
        Return DatabaseManager.InsertCluster("Lab", "hvlab.lab.local", "")
    End Function

    <Fact>
    Public Sub ReportDetailFollowsTheSelectedRowAfterSorting()
        Dim c = AddCluster()
        For Each h In {"B finding", "C finding", "A finding"}
            DatabaseManager.SaveRCAFinding(New RCAFinding With {
                .ClusterID = c, .Scenario = RCAScenario.NodeDown, .EntityName = h,
                .EventTime = Date.Now.AddHours(-1), .Headline = h, .Severity = RCASeverity.Warning})
        Next
        Using page As New frmReports()
            page.Show()
            ' Entry 5 of the list loads the findings report into dgv; the row count then confirms
            ' all three saved findings are shown.
            Ctl(Of ListBox)(page, "lstReports").SelectedIndex = 5
            Dim dgv = Ctl(Of DataGridView)(page, "dgv")
            Assert.Equal(3, dgv.Rows.Count)
            ' Insertion order was B, C, A; after the ascending sort row 0 is "A finding". The
            ' detail only matches if it follows the selected row, not the row's original position.
            dgv.Sort(dgv.Columns("Headline"), ComponentModel.ListSortDirection.Ascending)
            dgv.ClearSelection()
            dgv.Rows(0).Selected = True
            Dim detail = Ctl(Of Panel)(page, "pnlRCADetail")
            Assert.Equal("A finding", detail.Controls(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub CsvSpaceFindingWithoutMetricsHistory()
        Dim c = AddCluster()
        ' No NodeMetricsHistory rows exist, so AnalyseCluster has to raise CSVSpaceLoss from the
        ' volume and its alert alone.
        DatabaseManager.UpsertCSV(c, "Volume1", "C:\ClusterStorage\Volume1", "HV01", "Online", 1000, 970, 30, 3)
        DatabaseManager.InsertAlert(c, "Critical", "CSVLowSpace", "Volume1", "Low space")
        Dim findings = RCAEngine.AnalyseCluster(c)
        Assert.Contains(findings, Function(f) f.Scenario = RCAScenario.CSVSpaceLoss AndAlso f.EntityName = "Volume1")
    End Sub

    <Fact>
    Public Sub PageTitles()
        ResetDatabase()
        OpenPage("VMs")
        Assert.Equal("VMs", Ctl(Of Label)(Host, "lblPageTitle").Text)
    End Sub

    <Fact>
    Public Sub MigrateUnderAllClustersOffersTheVMsClusterNodes()
        Dim c = AddCluster()
        For Each n In {"HV01", "HV02", "HV03"}
            DatabaseManager.UpsertNode(c, n, n & ".lab.local", "Up", 10, 64, 16, 75, 1000, "10.0")
        Next
        ' The VM sits on HV01, so the expected list of HV02 and HV03 leaves out the current node
        ' and keeps the rest of its cluster.
        DatabaseManager.UpsertVM(c, "11111111-2222-3333-4444-555555555555", "web01", "HV01", "Running", 5, 4, 2, 2)
        Dim page = OpenPage("VMs")
        Ctl(Of DataGridView)(page, "dgvVMs").Rows(0).Selected = True
        Dim offered As New List(Of String)
        Dialogs(Sub() Click(page, "btnMigrate_Click"),
                Sub(f)
                    ' The dialog is modal, so the handler must close it after copying the items or
                    ' the click never returns.
                    offered.AddRange(Ctl(Of ComboBox)(f, "cboDestNode").Items.Cast(Of String)())
                    f.Close()
                End Sub)
        Assert.Equal({"HV02", "HV03"}, offered)
    End Sub

End Class
