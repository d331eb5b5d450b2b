Imports System.IO

Public Class SettingsTests

    <Fact>
    Public Sub RefusesNonNumericPollInterval()
        ' OpenPage hosts the page inside a newly shown frmMain and skips that form's own start-up.
        ' The type check confirms that the Settings tag opens frmSettings before its controls are
        ' looked up by field name.
        Dim page = OpenPage("Settings")
        Assert.IsType(Of frmSettings)(page)
        Ctl(Of TextBox)(page, "txtPollInterval").Text = "abc"
        ' Dialogs answers each message box with Cancel and collects its text, so the validation
        ' message can be checked without a modal box blocking the click.
        Dim texts = Dialogs(Sub() Click(page, "btnSave_Click"))
        Assert.Contains(texts, Function(t) t.Contains("Poll interval"))
        ' After the refused save the setting must still read 30, the same value a fresh start
        ' reports, so the bad text was never stored.
        Assert.Equal(30, AppSettings.PollIntervalSeconds)
    End Sub

    ''' <summary>
    ''' One start of the program in a fresh AppDomain, as a restart is: the program's own Main runs,
    ''' so its HyperVThis11.exe.config is the one read, up to the licence refusal (answered); the
    ''' start then works on its My.Settings.
    ''' </summary>
    Public Class ProgramStart
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Runs inside the new domain. Main executes under Dialogs so the licence refusal box is
        ''' answered and ExecuteAssembly returns, leaving this domain's My.Settings loaded from the
        ''' program's own .config.
        ''' </summary>
        Public Sub New()
            Dialogs(Sub() AppDomain.CurrentDomain.ExecuteAssembly(
                        Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HyperVThis11.exe")))
        End Sub

        Public Function Setting(name As String) As Object
            Return AppSettings(name)
        End Function

        Public Sub Save(name As String, value As Object)
            AppSettings(name) = value
            ' Persists the value so the next start, in a new domain, reads it back from the
            ' settings store.
            AppSettings.Save()
        End Sub

        Public Function Connects() As Boolean
            Return DatabaseManager.TestConnection()
        End Function

    End Class

    ''' <summary>
    ''' The new domain's ApplicationBase and ConfigurationFile point at the program and its .config,
    ''' so settings resolve as in a real start. ProgramStart derives from MarshalByRefObject, so
    ''' work calls it through a proxy into that domain. Finally unloads the domain even when an
    ''' assertion throws, so each call is a separate start.
    ''' </summary>
    Private Sub StartProgram(work As Action(Of ProgramStart))
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HyperVThis11.exe")
        Dim setup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(exe),
                                              .ConfigurationFile = exe & ".config"}
        Dim domain = AppDomain.CreateDomain("HyperVThis11.exe", Nothing, setup)
        Try
            work(CType(domain.CreateInstanceAndUnwrap(GetType(ProgramStart).Assembly.FullName,
                                                      GetType(ProgramStart).FullName), ProgramStart))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    ''' <summary>Saved settings come back at the next start; settings never changed keep their defaults.</summary>
    <Fact>
    Public Sub SavedSettingsSurviveRestarts()
        ' Three starts run in order: the first saves, the second reads those back and saves one
        ' more, and the third checks all saved values plus defaults for settings never written.
        StartProgram(Sub(s)
                         s.Save("DBConnectionString", ConnectionString)
                         s.Save("EmailAlertsEnabled", True)
                     End Sub)
        StartProgram(Sub(s)
                         Assert.True(s.Connects())
                         Assert.Equal(True, s.Setting("EmailAlertsEnabled"))
                         s.Save("SmtpHost", "127.0.0.1")
                     End Sub)
        StartProgram(Sub(s)
                         Assert.Equal(ConnectionString, s.Setting("DBConnectionString"))
                         Assert.Equal("127.0.0.1", s.Setting("SmtpHost"))
                         Assert.Equal("https://api.anthropic.com/v1/messages", s.Setting("AnthropicAPIUrl"))
                         Assert.Equal(25, s.Setting("SmtpPort"))
                         Assert.Equal(30, s.Setting("PollIntervalSeconds"))
                     End Sub)
    End Sub

End Class
