Public Class SettingsTests

    <Fact>
    Public Sub RefusesNonNumericPollInterval()
        Dim page = OpenPage("Settings")
        Assert.IsType(Of frmSettings)(page)
        Ctl(Of TextBox)(page, "txtPollInterval").Text = "abc"
        Dim texts = Dialogs(Sub() Click(page, "btnSave_Click"))
        Assert.Contains(texts, Function(t) t.Contains("Poll interval"))
        Assert.Equal(30, AppSettings.PollIntervalSeconds)
    End Sub

End Class
