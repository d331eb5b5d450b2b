Imports System.Threading

''' <summary>
''' The Ask AI page against the model stand-in that tests/run.sh starts on port 18080.
''' </summary>
Public Class AskAITests

    ''' <summary>Types the question into the page, clicks Ask and waits for the answer.</summary>
    Private Function Ask(question As String, apiKey As String) As Form
        AppSettings.AnthropicAPIUrl = "http://127.0.0.1:18080/v1/messages"
        AppSettings.AnthropicAPIKey = apiKey
        ' The page's Await resumes through the WinForms context, pumped below.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim page = OpenPage("AskAI")
        Ctl(Of TextBox)(page, "txtQuestion").Text = question
        Click(page, "btnAsk_Click")
        ' The wait ends when _isRunning drops or after 30 seconds; a timeout does not fail here,
        ' so the page is returned as it stands and the caller's assertions judge it.
        Dim deadline = DateTime.Now.AddSeconds(30)
        While Ctl(Of Boolean)(page, "_isRunning") AndAlso DateTime.Now < deadline
            ' DoEvents runs the continuations posted to the WinForms context; the short sleep
            ' keeps the loop from spinning.
            Application.DoEvents() : Thread.Sleep(10)
        End While
        Return page
    End Function

    <Fact>
    Public Sub StoppedVMsQuestionFillsGridWithStoppedVMs()
        ResetDatabase()
        Dim cid = DatabaseManager.InsertCluster("CL1", "cl1.lab.local", "")
        ' Each entry is name:state, split on the colon; two of the three VMs are stopped.
        For Each vm In {"web01:Stopped", "db01:Running", "app01:Stopped"}
            DatabaseManager.UpsertVM(cid, Guid.NewGuid().ToString(), vm.Split(":"c)(0), "HV01", vm.Split(":"c)(1), 1D, 4D, 2, 2)
        Next
        Dim page = Ask("Which VMs are currently stopped?", "test-key")
        Dim rows = Ctl(Of DataGridView)(page, "dgvResults").Rows.Cast(Of DataGridViewRow)()
        ' Names are sorted before comparing, so the order the grid shows rows in does not matter.
        Assert.Equal({"app01", "web01"}, rows.Select(Function(r) CStr(r.Cells("VMName").Value)).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub QuestionNamingNoTableIsNotRun()
        ResetDatabase()
        Dim page = Ask("What will the weather be tomorrow?", "test-key")
        ' Either refusal message passes, and the grid must stay empty.
        Assert.Matches("^(Blocked|Could not generate)", Ctl(Of RichTextBox)(page, "txtAnswer").Text)
        Assert.Equal(0, Ctl(Of DataGridView)(page, "dgvResults").Rows.Count)
    End Sub

    <Fact>
    Public Sub MissingApiKeyIsReported()
        Dim page = Ask("Which VMs are currently stopped?", "")
        Assert.StartsWith("No API key configured", Ctl(Of RichTextBox)(page, "txtAnswer").Text)
    End Sub

End Class
