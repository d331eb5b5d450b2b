Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>
''' Jobs 5, 6, 7 and 11 through their pages: node details, the VM list, the VM movement log and
''' Reports. Each test starts from the example lab (cluster HVLAB) registered and polled by the
''' program, then WEB01 moved from HV02 to HV01 and polled again.
''' </summary>
Public Class PageTests2
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own export folder, named with a fresh GUID under the temp path
    ''' so runs cannot collide; Dispose deletes it with its contents.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "hyperv-export-" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' The lab cluster's id is kept for tests that log moves or run the analysis on it directly.
    ''' </summary>
    Private ReadOnly _cid As Integer

    Public Sub New()
        _cid = LabCluster()
        ' Every test therefore starts with one Detected move of WEB01 from HV02 to HV01.
        Lab(Sub(x) MoveVM(x, "WEB01", "HV01"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
        ' The file at LabPath is deleted too, so the move and other lab edits do not carry over
        ' into the next test.
        File.Delete(LabPath)
    End Sub

    ''' <summary>Changes the lab, then polls.</summary>
    Private Sub Lab(change As Action(Of XElement))
        EditLab(change)
        Poll()
    End Sub

    ''' <summary>A second cluster with a node named like one of the lab's, one VM on it and one move.</summary>
    Private Sub AddBeta()
        Dim b = DatabaseManager.InsertCluster("Beta", "beta.lab.local", "")
        ' This paused node shares the name HV01 with a lab node, so node filters must keep the
        ' clusters apart. The VM name contains an apostrophe and the move's note a comma, which
        ' exercises quoting in search, CSV and HTML.
        DatabaseManager.UpsertNode(b, "HV01", "hv01.beta.local", "Paused", 10D, 64D, 16D, 75D, 3600L, "10.0.17763")
        DatabaseManager.UpsertVM(b, Guid.NewGuid().ToString(), "O'Neil", "HV01", "Stopped", 0D, 4D, 2, 2)
        DatabaseManager.LogVMMovement(b, Guid.NewGuid().ToString(), "O'Neil", "HV02", "HV01", "Live", "night, planned")
    End Sub

    Private Sub Choose(combo As ComboBox, item As String)
        combo.SelectedItem = combo.Items.Cast(Of Object)().First(Function(i) i.ToString() = item)
    End Sub

    ''' <summary>The grid's rows in its order, as the given cells (or all cells) joined by spaces.</summary>
    Private Function Rows(grid As DataGridView, ParamArray cols() As String) As String()
        ' Unlike the sorting helper in the other page tests, rows keep grid order, and when no
        ' column names are given every cell is joined.
        Return grid.Rows.Cast(Of DataGridViewRow)().Select(
            Function(r) String.Join(" ", If(cols.Length = 0, r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) c.Value),
                                            cols.Select(Function(c) r.Cells(c).Value)))).ToArray()
    End Function

    Private Sub SelectRow(grid As DataGridView, ParamArray cells() As (Col As String, Text As String))
        grid.ClearSelection()
        ' After the selection is cleared, the first row whose named cells all match is selected;
        ' First throws if none does.
        grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) cells.All(Function(c) CStr(r.Cells(c.Col).Value) = c.Text)).Selected = True
    End Sub

    ''' <summary>Answers the page's Save dialog (Mono's dialog form) with a file in this test's folder.</summary>
    Private Function SaveAs(name As String) As Action(Of Form)
        Return Sub(f)
                   ' The FileDialog is reached through the dialog form's owner field. The full
                   ' path typed into the name box sends the file into this test's folder.
                   Dim dlg = Ctl(Of FileDialog)(f, "owner")
                   Ctl(Of ComboBox)(dlg, "fileNameComboBox").Text = Path.Combine(_dir, name)
                   Ctl(Of Button)(dlg, "openSaveButton").PerformClick()
               End Sub
    End Function

    ''' <summary>An exported file's header, then its rows sorted, each time stamp as T.</summary>
    Private Function Lines(name As String) As String()
        ' A digit run with date separators, a space and hh:mm:ss is replaced by T, because time
        ' stamps differ between runs and cultures. Only the lines after the header are sorted.
        Dim all = File.ReadAllLines(Path.Combine(_dir, name)).Select(Function(l) Regex.Replace(l, "\d[\d/.-]+ \d\d:\d\d:\d\d", "T"))
        Return all.Take(1).Concat(all.Skip(1).OrderBy(Function(l) l)).ToArray()
    End Function

    ''' <summary>What frmNodeDetail shows for the selected row of the Nodes page: labels, VM rows, uptime.</summary>
    Private Function NodeDetail(page As Form) As String()
        Dim shown As String() = Nothing
        ' The second action reads the detail form's labels, its VM grid and its uptime, then
        ' closes the form so the dialog ends.
        Dialogs(Sub() Click(page, "btnDetails_Click"),
                Sub(f)
                    shown = {"lblNodeName", "lblState", "lblCluster", "lblOSVersion", "lblCPU", "lblMemory", "lblVMCount"}.Select(
                        Function(l) Ctl(Of Label)(f, l).Text).Concat(Rows(Ctl(Of DataGridView)(f, "dgvVMs"))).
                        Concat({Ctl(Of Label)(f, "lblUptime").Text}).ToArray()
                    f.Close()
                End Sub)
        Return shown
    End Function

    <Fact>
    Public Sub NodeDetailsShowTheNodeAndItsVMs()
        Dim page = OpenPage("Nodes"), grid = Ctl(Of DataGridView)(page, "_nodeGrid")
        grid.ClearSelection()
        ' With no row selected the button shows only this prompt.
        Assert.Equal({"Please select a node first."}, Dialogs(Sub() Click(page, "btnDetails_Click")))
        SelectRow(grid, ("colName", "HV01"))
        Dim d = NodeDetail(page)
        ' HV01 once WEB01 came over: host 4% plus 2x8, 8x45 and 4x20 vCPU-% over 32 cores; 8 + 4 + 32 + 8 GB.
        Assert.Equal({"HV01", "Up", "HVLAB", "10.0.20348", "18.0%", "52.0 GB used of 256.0 GB  (20.3% used)", "3 VM(s) on this node",
                      "DC01 Running 8.0% 4.0 GB 2", "SQL01 Running 45.0% 32.0 GB 8", "WEB01 Running 20.0% 8.0 GB 4"}, d.Take(10))
        ' Uptime depends on the lab data and the clock, so only its days, hours and minutes shape
        ' is checked.
        Assert.Matches("^\d+d \d+h \d+m$", d.Last())
    End Sub

    <Fact>
    Public Sub VMsPageListsFiltersAndSearches()
        AddBeta()
        Dim page = OpenPage("VMs")
        Dim grid = Ctl(Of DataGridView)(page, "dgvVMs"), nodes = Ctl(Of ComboBox)(page, "cboNode")
        Dim search = Ctl(Of TextBox)(page, "txtSearch"), count = Ctl(Of Label)(page, "lblCount")
        Dim items = Function() nodes.Items.Cast(Of Object)().Select(Function(i) i.ToString())
        ' Unfiltered, the grid lists the lab's seven VMs and Beta's one, and the node list holds
        ' only the all-nodes entry until a cluster is chosen.
        Assert.Equal({"APP01 Stopped HV02 0.0% 16.0 GB", "DC01 Running HV01 8.0% 4.0 GB", "FILE01 Running HV03 12.0% 8.0 GB",
                      "O'Neil Stopped HV01 0.0% 4.0 GB", "SQL01 Running HV01 45.0% 32.0 GB", "TEST01 Saved HV03 0.0% 4.0 GB",
                      "WEB01 Running HV01 20.0% 8.0 GB", "WEB02 Running HV02 18.0% 8.0 GB"}, Rows(grid, "colName", "colState", "colNode", "colCPU", "colMem"))
        Assert.Equal("8 VM(s)", count.Text)
        Assert.Equal({"— All Nodes —"}, items())
        ' The search ignores case and matches the apostrophe literally, finding Beta's VM.
        search.Text = "o'n"
        Assert.Equal({"O'Neil"}, Rows(grid, "colName"))
        search.Text = ""
        Choose(Ctl(Of ComboBox)(page, "cboCluster"), "HVLAB")
        ' Choosing HVLAB lists only its three nodes and hides Beta's VM, which leaves 7 rows even
        ' though Beta also has a node named HV01.
        Assert.Equal({"— All Nodes —", "HV01", "HV02", "HV03"}, items())
        Assert.Equal(7, grid.Rows.Count)
        Choose(nodes, "HV01")
        Assert.Equal({"DC01", "SQL01", "WEB01"}, Rows(grid, "colName"))
        ' The search combines with the node filter, and the count label follows the filtered rows.
        search.Text = "web"
        Assert.Equal({"WEB01"}, Rows(grid, "colName"))
        Assert.Equal("1 VM(s)", count.Text)
    End Sub

    <Fact>
    Public Sub VMsPageShowsMovementHistoryAndDetails()
        ' A move of WEB02 is logged, but WEB01's movement log must not show it.
        DatabaseManager.LogVMMovement(_cid, "6B1F2C3D-4E5F-4A6B-8C7D-0E1F2A3B4C54", "WEB02", "HV01", "HV02", "LiveMigration")
        Dim page = OpenPage("VMs")
        SelectRow(Ctl(Of DataGridView)(page, "dgvVMs"), ("colName", "WEB01"))
        ' The Details menu shows one message of three lines built from the selected row.
        Assert.Equal({"VM: WEB01" & vbCrLf & "State: Running   Node: HV01" & vbCrLf & "CPU: 20.0%   Memory: 8.0 GB"},
                     Dialogs(Sub() Click(page, "mnuDetails_Click")))
        ' The menu opens a movement log already filtered to WEB01, with its cluster filter hidden;
        ' Using disposes it at the end.
        Click(page, "mnuViewMovement_Click")
        Using log = Application.OpenForms.OfType(Of frmVMMovementLog)().Single()
            Assert.Equal("Movement Log — WEB01", Ctl(Of Label)(log, "lblTitle").Text)
            Assert.False(Ctl(Of ComboBox)(log, "cboCluster").Visible)
            Assert.Equal({"WEB01 HV02 HV01 Detected"}, Rows(Ctl(Of DataGridView)(log, "dgvMovements"), "colVM", "colSrc", "colDst", "colMoveType"))
        End Using
    End Sub

    <Fact>
    Public Sub MovementLogFiltersSearchesAndExportsCsv()
        AddBeta()
        Using page As New frmVMMovementLog()
            page.Show()
            Dim count = Ctl(Of Label)(page, "lblCount")
            ' The moves are sorted, because the grid's own order is not checked.
            Dim moves = Function() Rows(Ctl(Of DataGridView)(page, "dgvMovements"), "colVM", "colSrc", "colDst", "colMoveType").OrderBy(Function(m) m)
            Assert.Equal({"O'Neil HV02 HV01 Live", "WEB01 HV02 HV01 Detected"}, moves())
            Choose(Ctl(Of ComboBox)(page, "cboCluster"), "Beta")
            Assert.Equal({"O'Neil HV02 HV01 Live"}, moves())
            ' Index 0 moves the filter off Beta before the text search is tested.
            Ctl(Of ComboBox)(page, "cboCluster").SelectedIndex = 0
            Ctl(Of TextBox)(page, "txtSearch").Text = "web"
            Assert.Equal({"WEB01 HV02 HV01 Detected"}, moves())
            ' Both ends of the date range are whole days.
            Ctl(Of DateTimePicker)(page, "dtpTo").Value = Date.Today
            ' With To set to today, today's WEB01 move still counts, so To covers the whole day.
            Assert.Equal("1 record(s)", count.Text)
            ' A range that starts tomorrow excludes everything logged today.
            Ctl(Of DateTimePicker)(page, "dtpFrom").Value = Date.Today.AddDays(1)
            Ctl(Of DateTimePicker)(page, "dtpTo").Value = Date.Today.AddDays(2)
            Assert.Equal("0 record(s)", count.Text)
            ' Clear drops the date and text filters, bringing both moves back.
            Click(page, "btnClear_Click")
            Assert.Equal("2 record(s)", count.Text)
            Assert.Equal({"Exported 2 records."}, Dialogs(Sub() Click(page, "btnExport_Click"), SaveAs("moves.csv")))
            ' Every field in the movement log's export is quoted, so the note containing a comma
            ' stays one field. A move found by polling carries the engine's note.
            Assert.Equal({"VM Name,Source Node,Destination Node,Move Type,Detected At,Notes",
                          """O'Neil"",""HV02"",""HV01"",""Live"",""T"",""night, planned""",
                          """WEB01"",""HV02"",""HV01"",""Detected"",""T"",""Detected by polling engine"""}, Lines("moves.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub ReportsRunAndPreviewAllSix()
        ' Once HV03 is down and the analysis has run, the RCA history holds a finding for HV03 and
        ' one for WEB01's move.
        Lab(Sub(x) x...<Node>.Single(Function(n) n.@Name = "HV03").@State = "Down")
        RCAEngine.AnalyseCluster(_cid)
        Using page As New frmReports()
            page.Show()
            Dim list = Ctl(Of ListBox)(page, "lstReports"), grid = Ctl(Of DataGridView)(page, "dgv")
            Dim seen As New List(Of String)
            ' Each report index is paired with the column whose values identify its rows.
            For Each r In {(0, "VMName"), (1, "NodeName"), (2, "VolumeName"), (3, "AlertType"), (4, "VMName"), (5, "Entity")}
                list.SelectedIndex = r.Item1
                seen.Add(Ctl(Of Label)(page, "lblPreviewTitle").Text & ": " & Ctl(Of Label)(page, "lblRowCount").Text & ": " &
                         String.Join(" ", grid.Rows.Cast(Of DataGridViewRow)().Select(Function(x) CStr(x.Cells(r.Item2).Value)).OrderBy(Function(v) v)))
            Next
            ' This cluster alone gives 7 VMs and 3 nodes. The three alert types come from the
            ' move, the state change and HV03 going down.
            Assert.Equal({"VM Inventory — Preview: 7 row(s): APP01 DC01 FILE01 SQL01 TEST01 WEB01 WEB02",
                          "Node Summary — Preview: 3 row(s): HV01 HV02 HV03", "CSV Volume Usage — Preview: 2 row(s): CSV-Data CSV-VMs",
                          "Alert History — Preview: 3 row(s): NodeDown VMMove VMStateChange", "VM Movement History — Preview: 1 row(s): WEB01",
                          "RCA History — Preview: 2 row(s): HV03 WEB01"}, seen)
            ' The stats panel's first six labels alternate value and caption: 2 findings, 1
            ' critical, 0 acknowledged.
            Assert.Equal({"2", "Total Findings", "1", "Critical", "0", "Acknowledged"},
                         Ctl(Of Panel)(page, "pnlRCAStats").Controls.OfType(Of Label)().Take(6).Select(Function(l) l.Text))
            ' A range entirely in the future returns no rows and leaves both export buttons
            ' disabled.
            Ctl(Of DateTimePicker)(page, "dtpFrom").Value = Date.Today.AddDays(1)
            Ctl(Of DateTimePicker)(page, "dtpTo").Value = Date.Today.AddDays(2)
            Click(page, "btnRun_Click")
            Assert.Equal("No data for selected range", Ctl(Of Label)(page, "lblRowCount").Text)
            Assert.False(Ctl(Of Button)(page, "btnExportCSV").Enabled OrElse Ctl(Of Button)(page, "btnExportPDF").Enabled)
            ' With To today and From still tomorrow, Run refuses with the date-order message.
            Ctl(Of DateTimePicker)(page, "dtpTo").Value = Date.Today
            Assert.Equal({"'From' date must be before 'To' date."}, Dialogs(Sub() Click(page, "btnRun_Click")))
        End Using
    End Sub

    ''' <summary>
    ''' The export writes the report as HTML beside the chosen .pdf name and a note at that name,
    ''' then opens the HTML with Process.Start (UseShellExecute). Under Mono without xdg-open that
    ''' start fails ("Access denied") after both files are written, so either message may follow.
    ''' </summary>
    <Fact>
    Public Sub ReportsExportCsvAndHtml()
        AddBeta()
        Using page As New frmReports()
            page.Show()
            ' Index 4 is VM Movement History, the same report the previous test previews at that
            ' index.
            Ctl(Of ListBox)(page, "lstReports").SelectedIndex = 4
            Assert.Equal({"✔ Exported 2 rows to:" & vbCrLf & Path.Combine(_dir, "moves.csv")},
                         Dialogs(Sub() Click(page, "btnExportCSV_Click"), SaveAs("moves.csv")))
            ' Unlike the movement log's export, this CSV quotes only the note with a comma and
            ' leaves the other fields bare.
            Assert.Equal({"ClusterName,VMName,SourceNodeName,DestNodeName,MovementType,DetectedAt,Notes",
                          "Beta,O'Neil,HV02,HV01,Live,T,""night, planned""",
                          "HVLAB,WEB01,HV02,HV01,Detected,T,Detected by polling engine"}, Lines("moves.csv"))
            ' The HTML copy is written beside the chosen name, with the extension changed to
            ' .html.
            Dim pdf = Path.Combine(_dir, "moves.pdf"), html = Path.ChangeExtension(pdf, ".html")
            ' Either of the two messages is accepted, because opening the HTML can fail after both
            ' files are written.
            Assert.Contains(Dialogs(Sub() Click(page, "btnExportPDF_Click"), SaveAs("moves.pdf")).Single(),
                            {"✔ PDF exported to:" & vbCrLf & pdf, "PDF export failed: Access denied"})
            Dim text = File.ReadAllText(html)
            ' The apostrophe in Beta's VM name must appear HTML-encoded, and the title must use
            ' the dash entity.
            Assert.True({"<h1>Hyper-V This! &mdash; VM Movement History</h1>", "Rows: 2", "<th>DestNodeName</th>", "<td>O&#39;Neil</td>",
                         "<td>night, planned</td>", "<td>Detected by polling engine</td>"}.All(Function(t) text.Contains(t)), text)
            ' The file at the .pdf name is a note that ends with the HTML file's path.
            Assert.EndsWith(html, File.ReadAllText(pdf).TrimEnd())
        End Using
    End Sub

End Class
