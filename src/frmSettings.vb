''' <summary>
''' Settings page: database connection, poll interval, e-mail alerts and the Ask AI key. Values live
''' in My.Settings; the poll interval is also kept in AppSettings, where frmMain reads it.
''' </summary>
Public Class frmSettings

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The theme is applied before any field is filled, and it touches only colours, borders
        ' and cursors.
        ApplyTheme()
        txtConnectionString.Text = My.Settings.DBConnectionString
        ' The poll interval stored in the database wins. An empty value, or any exception from
        ' GetSetting such as an unreachable database, falls back to the My.Settings value.
        Dim poll = ""
        Try
            poll = DatabaseManager.GetSetting("PollIntervalSeconds")
        Catch
        End Try
        txtPollInterval.Text = If(poll = "", My.Settings.PollIntervalSeconds.ToString(), poll)
        txtSmtpHost.Text = My.Settings.SmtpHost
        txtSmtpPort.Text = My.Settings.SmtpPort.ToString()
        chkSmtpUseSsl.Checked = My.Settings.SmtpUseSsl
        txtSmtpUser.Text = My.Settings.SmtpUser
        txtSmtpPassword.Text = My.Settings.SmtpPassword
        txtSmtpFrom.Text = My.Settings.SmtpFrom
        txtEmailRecipients.Text = My.Settings.EmailRecipients
        chkEmailAlertsEnabled.Checked = My.Settings.EmailAlertsEnabled
        txtAnthropicAPIKey.Text = My.Settings.AnthropicAPIKey
        txtAnthropicAPIUrl.Text = My.Settings.AnthropicAPIUrl
    End Sub

    Private Sub ApplyTheme()
        BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlTop.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlContent.BackColor = ColorTranslator.FromHtml("#1A1D23")
        lblTitle.ForeColor = Color.White
        ' Only direct children of pnlContent are styled. Labels and check boxes whose name ends in
        ' "Header" take the accent colour, and the rest take the muted grey.
        For Each ctrl As Control In pnlContent.Controls
            If TypeOf ctrl Is Label OrElse TypeOf ctrl Is CheckBox Then
                ctrl.ForeColor = ColorTranslator.FromHtml(If(ctrl.Name.EndsWith("Header"), "#00D4FF", "#8B95A5"))
            ElseIf TypeOf ctrl Is TextBox Then
                With DirectCast(ctrl, TextBox)
                    .BackColor = ColorTranslator.FromHtml("#22262F")
                    .ForeColor = Color.White
                    .BorderStyle = BorderStyle.FixedSingle
                End With
            ElseIf TypeOf ctrl Is Button Then
                With DirectCast(ctrl, Button)
                    .FlatStyle = FlatStyle.Flat
                    .FlatAppearance.BorderColor = ColorTranslator.FromHtml("#2A2E38")
                    .BackColor = ColorTranslator.FromHtml("#22262F")
                    .ForeColor = ColorTranslator.FromHtml("#00D4FF")
                    .Cursor = Cursors.Hand
                End With
            End If
        Next
    End Sub

    Private Sub btnTestDb_Click(sender As Object, e As EventArgs) Handles btnTestDb.Click
        ' The connection string is saved before the test, and it stays saved whether or not the
        ' test connects.
        DatabaseManager.SaveConnectionString(txtConnectionString.Text.Trim())
        If DatabaseManager.TestConnection() Then
            lblDbResult.Text = "✔ Connected to the database."
            lblDbResult.ForeColor = ColorTranslator.FromHtml("#00CC66")
        Else
            lblDbResult.Text = "✘ Cannot connect to the database."
            lblDbResult.ForeColor = ColorTranslator.FromHtml("#FF4444")
        End If
    End Sub

    ''' <summary>
    ''' Refuses an empty or non-numeric poll interval or SMTP port, leaving every setting unchanged.
    ''' </summary>
    Private Function ValidateNumbers(ByRef pollSecs As Integer, ByRef port As Integer) As Boolean
        ' TryParse fails on empty or non-numeric text, and values of 0 or below are refused too,
        ' e.g. "-5". The port only has to parse, so any integer passes.
        If Not Integer.TryParse(txtPollInterval.Text.Trim(), pollSecs) OrElse pollSecs <= 0 Then
            MsgBox("Poll interval must be a whole number of seconds.", MsgBoxStyle.Exclamation)
            Return False
        End If
        If Not Integer.TryParse(txtSmtpPort.Text.Trim(), port) Then
            MsgBox("SMTP port must be a number.", MsgBoxStyle.Exclamation)
            Return False
        End If
        Return True
    End Function

    Private Sub SaveEmailSettings(port As Integer)
        My.Settings.SmtpHost = txtSmtpHost.Text.Trim()
        My.Settings.SmtpPort = port
        My.Settings.SmtpUseSsl = chkSmtpUseSsl.Checked
        My.Settings.SmtpUser = txtSmtpUser.Text.Trim()
        My.Settings.SmtpPassword = txtSmtpPassword.Text
        My.Settings.SmtpFrom = txtSmtpFrom.Text.Trim()
        My.Settings.EmailRecipients = txtEmailRecipients.Text.Trim()
        My.Settings.EmailAlertsEnabled = chkEmailAlertsEnabled.Checked
    End Sub

    Private Sub btnTestEmail_Click(sender As Object, e As EventArgs) Handles btnTestEmail.Click
        ' Both numbers are checked even though only the port is used here, so an invalid poll
        ' interval also blocks the e-mail test.
        Dim pollSecs, port As Integer
        If Not ValidateNumbers(pollSecs, port) Then Return
        SaveEmailSettings(port)
        ' The e-mail fields are written to My.Settings and saved before sending, so they persist
        ' even when the test fails.
        My.Settings.Save()
        lblEmailResult.Text = "Sending..."
        ' Refresh repaints at once, so "Sending..." is visible while TestConnection runs on the UI
        ' thread. Without it only the final result would appear.
        Me.Refresh()
        lblEmailResult.Text = EmailService.TestConnection()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim pollSecs, port As Integer
        If Not ValidateNumbers(pollSecs, port) Then Return
        SaveEmailSettings(port)
        ' Validation has already passed at this point, so pollSecs is a positive whole number and
        ' port is a parsed integer.
        My.Settings.PollIntervalSeconds = pollSecs
        My.Settings.AnthropicAPIKey = txtAnthropicAPIKey.Text.Trim()
        My.Settings.AnthropicAPIUrl = txtAnthropicAPIUrl.Text.Trim()
        DatabaseManager.SaveConnectionString(txtConnectionString.Text.Trim())
        Try
            ' If the database write fails, the method returns before polling restarts and before
            ' the success message. The values already assigned to My.Settings above stay assigned.
            DatabaseManager.SaveSetting("PollIntervalSeconds", pollSecs.ToString())
        Catch ex As Exception
            MsgBox("Settings saved, but the poll interval could not be written to the database: " &
                   ex.Message, MsgBoxStyle.Exclamation, "Hyper-V This!")
            Return
        End Try
        ' A host is found only when this form sits inside a control on frmMain. Shown on its own,
        ' Parent is Nothing, the ?. gives Nothing, and polling is not restarted.
        Dim host = TryCast(Me.Parent?.FindForm(), frmMain)
        If host IsNot Nothing Then host.RestartPolling()
        MsgBox("Settings saved.", MsgBoxStyle.Information, "Hyper-V This!")
    End Sub

End Class
