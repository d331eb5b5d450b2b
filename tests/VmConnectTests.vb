Imports System.IO

''' <summary>
''' The Virtual machines page's Console action and the vmconnect.exe stand-in beside the program.
''' </summary>
Public Class VmConnectTests

    ''' <summary>Arguments of the running vmconnect.exe whose command line holds text, or Nothing.</summary>
    Private Function ViewerArgs(text As String, ByRef pid As Integer) As String()
        ' The viewer starts on its own, so the search retries every 100 ms for up to 15 seconds
        ' before giving up with Nothing.
        Dim deadline = DateTime.Now.AddSeconds(15)
        Do
            For Each p In Process.GetProcesses()
                Try
                    ' Each /proc cmdline is NUL-separated with a trailing NUL. Processes that exit
                    ' or cannot be read raise IOException and are skipped.
                    Dim argv = File.ReadAllText($"/proc/{p.Id}/cmdline").TrimEnd(ChrW(0)).Split(ChrW(0))
                    Dim i = Array.FindIndex(argv, Function(a) a.EndsWith("vmconnect.exe"))
                    ' Only the arguments after the vmconnect.exe entry are returned. pid is set so
                    ' the caller can end the process.
                    If i >= 0 AndAlso argv.Contains(text) Then pid = p.Id : Return argv.Skip(i + 1).ToArray()
                Catch ex As IOException
                End Try
            Next
            Threading.Thread.Sleep(100)
        Loop While DateTime.Now < deadline
        Return Nothing
    End Function

    <Fact>
    Public Sub ConsoleStartsViewerWithSelectedVM()
        ResetDatabase()
        Dim cid = DatabaseManager.InsertCluster("CL1", "cl1.lab.local", "")
        Dim vmGuid = Guid.NewGuid().ToString().ToUpper()
        DatabaseManager.UpsertVM(cid, vmGuid, "Web 1", "HV01", "Running", 1D, 4D, 2, 2)
        ' This VM has no node, which drives the Console action down its "Node unknown" path.
        DatabaseManager.UpsertVM(cid, Guid.NewGuid().ToString(), "Orphan", Nothing, "Stopped", 0D, 4D, 2, 2)
        Dim page = OpenPage("VMs")
        Dim grid = Ctl(Of DataGridView)(page, "dgvVMs")
        Dim selectVM = Sub(name As String) grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells(1).Value) = name).Cells(1)
        ' The program's start runs it from its own folder, where the build puts vmconnect.exe.
        Dim cwd = Environment.CurrentDirectory
        Environment.CurrentDirectory = Path.GetDirectoryName(GetType(frmVMList).Assembly.Location)
        Dim pid = 0
        Try
            selectVM("Web 1")
            Assert.Empty(Dialogs(Sub() Click(page, "btnConsole_Click")))
            ' The viewer gets the node, the VM name, then -G with the upper-cased GUID in braces,
            ' and no message box appears.
            Assert.Equal({"HV01", "Web 1", "-G", "{" & vmGuid & "}"}, ViewerArgs("{" & vmGuid & "}", pid))
            selectVM("Orphan")
            Assert.Contains(Dialogs(Sub() Click(page, "btnConsole_Click")), Function(t) t.Contains("Node unknown"))
        Finally
            Environment.CurrentDirectory = cwd
            ' Kills the viewer only if one was found, so a failed assertion does not leave it
            ' running.
            If pid > 0 Then Process.GetProcessById(pid).Kill()
        End Try
    End Sub

End Class
