Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>Issue 6: the test e-mail and the node-down alert e-mail, against the SMTP server run.sh starts.</summary>
Public Class EmailTests

    ''' <summary>Subject and decoded body of each message the mail server printed.</summary>
    Private Function Messages() As List(Of Tuple(Of String, String))
        ' Each call rereads the whole log at the path in HYPERV_SMTP_LOG, and the log keeps
        ' growing across tests, so callers count the messages first and skip that many afterwards.
        Dim log = File.ReadAllText(Environment.GetEnvironmentVariable("HYPERV_SMTP_LOG"))
        Dim result As New List(Of Tuple(Of String, String))
        ' Splitting on the start marker leaves any text before the first message as element zero,
        ' which Skip(1) drops; each piece that remains is one message.
        For Each m In log.Split({"---------- MESSAGE FOLLOWS ----------"}, StringSplitOptions.None).Skip(1)
            ' The headers end at the first blank line, and splitting into at most two parts keeps
            ' any blank lines inside the body whole.
            Dim parts = m.Split({vbLf & vbLf}, 2, StringSplitOptions.None)
            Dim subject = Regex.Match(parts(0), "^Subject: (.*)$", RegexOptions.Multiline).Groups(1).Value.Trim()
            ' A subject sent as a UTF-8 Q-encoded word is decoded so the tests can compare plain
            ' text; any other subject is kept as printed.
            Dim qp = Regex.Match(subject, "^=\?utf-8\?Q\?(.*)\?=$", RegexOptions.IgnoreCase)
            If qp.Success Then
                ' Regex.Split with a capturing group keeps each =XX escape as its own piece. Each
                ' escape becomes one byte and the text between escapes is re-encoded as UTF-8, so
                ' a multi-byte character escaped over several pieces decodes back to one
                ' character.
                subject = Encoding.UTF8.GetString(Regex.Split(qp.Groups(1).Value, "(=[0-9A-F]{2})").SelectMany(
                    Function(p) If(p.StartsWith("="), {Convert.ToByte(p.Substring(1), 16)}, Encoding.UTF8.GetBytes(p))).ToArray())
            End If
            ' Only the text before the end marker counts as the body.
            Dim body = parts(1).Split({"------------ END MESSAGE"}, StringSplitOptions.None)(0)
            ' If the headers mention base64 anywhere, the line breaks are removed and the body is
            ' decoded; otherwise the raw text is kept.
            If parts(0).Contains("base64") Then body = Encoding.UTF8.GetString(Convert.FromBase64String(body.Replace(vbLf, "").Trim()))
            result.Add(Tuple.Create(subject, body))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The SMTP settings are shared state, so every test that sends mail calls this first to point
    ''' them at the local server on port 8025 with SSL off.
    ''' </summary>
    Private Sub UseMailServer()
        AppSettings.SmtpHost = "127.0.0.1"
        AppSettings.SmtpPort = 8025
        AppSettings.SmtpUseSsl = False
        AppSettings.SmtpUser = ""
        AppSettings.SmtpFrom = "hyperv@lab.local"
        AppSettings.EmailRecipients = "ops@lab.local"
    End Sub

    <Fact>
    Public Sub SettingsPageSendsTheTestEmail()
        ResetDatabase()
        UseMailServer()
        ' Only messages after this count are examined, which leaves out mail from earlier tests.
        Dim before = Messages().Count
        Dim page = OpenPage("Settings")
        Click(page, "btnTestEmail_Click")
        Assert.Equal("✔ Test email sent successfully!", Ctl(Of Label)(page, "lblEmailResult").Text)
        ' Single fails if the click produced no message or more than one.
        Assert.Equal("[Hyper-V This!] Test Email", Messages().Skip(before).Single().Item1)
    End Sub

    <Fact>
    Public Sub BlankSmtpHostGivesTheServicesMessage()
        ResetDatabase()
        UseMailServer()
        Dim page = OpenPage("Settings")
        ' Blanking the box after UseMailServer set a host shows that the button reads the host
        ' from the page.
        Ctl(Of TextBox)(page, "txtSmtpHost").Text = ""
        Click(page, "btnTestEmail_Click")
        Assert.Equal("SMTP host is not configured.", Ctl(Of Label)(page, "lblEmailResult").Text)
    End Sub

    <Fact>
    Public Sub NodeDownSendsOneEmailNamingTheNodeAndItsVMs()
        UseMailServer()
        ' Alerts are on only inside this test; the Finally block turns them off again so polls in
        ' other tests send no alert mail.
        AppSettings.EmailAlertsEnabled = True
        Try
            LabCluster()
            EditLab(Sub(x) x.Descendants("Node").Single(Function(n) n.@Name = "HV01").@State = "Down")
            Dim before = Messages().Count
            ' The second poll, with HV01 still down, must not add a second Node Down message.
            Poll()
            Poll()
            ' Filtering on the subject ignores any other mail the polls send.
            Dim sent = Messages().Skip(before).Where(Function(m) m.Item1.Contains("Node Down")).ToList()
            Assert.Single(sent)
            ' DC01 and SQL01 are lab VMs on HV01, so the body must name the node and the VMs on
            ' it.
            Assert.Contains("HV01", sent(0).Item2)
            Assert.Contains("DC01", sent(0).Item2)
            Assert.Contains("SQL01", sent(0).Item2)
        Finally
            AppSettings.EmailAlertsEnabled = False
        End Try
    End Sub

End Class
