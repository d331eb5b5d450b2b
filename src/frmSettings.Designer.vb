<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlContent As System.Windows.Forms.Panel
    Friend WithEvents lblDbHeader As System.Windows.Forms.Label
    Friend WithEvents lblConnectionString As System.Windows.Forms.Label
    Friend WithEvents txtConnectionString As System.Windows.Forms.TextBox
    Friend WithEvents btnTestDb As System.Windows.Forms.Button
    Friend WithEvents lblPollHeader As System.Windows.Forms.Label
    Friend WithEvents lblPollInterval As System.Windows.Forms.Label
    Friend WithEvents txtPollInterval As System.Windows.Forms.TextBox
    Friend WithEvents lblEmailHeader As System.Windows.Forms.Label
    Friend WithEvents lblSmtpHost As System.Windows.Forms.Label
    Friend WithEvents txtSmtpHost As System.Windows.Forms.TextBox
    Friend WithEvents lblSmtpPort As System.Windows.Forms.Label
    Friend WithEvents txtSmtpPort As System.Windows.Forms.TextBox
    Friend WithEvents chkSmtpUseSsl As System.Windows.Forms.CheckBox
    Friend WithEvents lblSmtpUser As System.Windows.Forms.Label
    Friend WithEvents txtSmtpUser As System.Windows.Forms.TextBox
    Friend WithEvents lblSmtpPassword As System.Windows.Forms.Label
    Friend WithEvents txtSmtpPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblSmtpFrom As System.Windows.Forms.Label
    Friend WithEvents txtSmtpFrom As System.Windows.Forms.TextBox
    Friend WithEvents lblEmailRecipients As System.Windows.Forms.Label
    Friend WithEvents txtEmailRecipients As System.Windows.Forms.TextBox
    Friend WithEvents chkEmailAlertsEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents btnTestEmail As System.Windows.Forms.Button
    Friend WithEvents lblAIHeader As System.Windows.Forms.Label
    Friend WithEvents lblAnthropicAPIKey As System.Windows.Forms.Label
    Friend WithEvents txtAnthropicAPIKey As System.Windows.Forms.TextBox
    Friend WithEvents lblAnthropicAPIUrl As System.Windows.Forms.Label
    Friend WithEvents txtAnthropicAPIUrl As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblDbResult As System.Windows.Forms.Label
    Friend WithEvents lblEmailResult As System.Windows.Forms.Label

    Private Sub InitializeComponent()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.lblDbHeader = New System.Windows.Forms.Label()
        Me.lblConnectionString = New System.Windows.Forms.Label()
        Me.txtConnectionString = New System.Windows.Forms.TextBox()
        Me.btnTestDb = New System.Windows.Forms.Button()
        Me.lblPollHeader = New System.Windows.Forms.Label()
        Me.lblPollInterval = New System.Windows.Forms.Label()
        Me.txtPollInterval = New System.Windows.Forms.TextBox()
        Me.lblEmailHeader = New System.Windows.Forms.Label()
        Me.lblSmtpHost = New System.Windows.Forms.Label()
        Me.txtSmtpHost = New System.Windows.Forms.TextBox()
        Me.lblSmtpPort = New System.Windows.Forms.Label()
        Me.txtSmtpPort = New System.Windows.Forms.TextBox()
        Me.chkSmtpUseSsl = New System.Windows.Forms.CheckBox()
        Me.lblSmtpUser = New System.Windows.Forms.Label()
        Me.txtSmtpUser = New System.Windows.Forms.TextBox()
        Me.lblSmtpPassword = New System.Windows.Forms.Label()
        Me.txtSmtpPassword = New System.Windows.Forms.TextBox()
        Me.lblSmtpFrom = New System.Windows.Forms.Label()
        Me.txtSmtpFrom = New System.Windows.Forms.TextBox()
        Me.lblEmailRecipients = New System.Windows.Forms.Label()
        Me.txtEmailRecipients = New System.Windows.Forms.TextBox()
        Me.chkEmailAlertsEnabled = New System.Windows.Forms.CheckBox()
        Me.btnTestEmail = New System.Windows.Forms.Button()
        Me.lblAIHeader = New System.Windows.Forms.Label()
        Me.lblAnthropicAPIKey = New System.Windows.Forms.Label()
        Me.txtAnthropicAPIKey = New System.Windows.Forms.TextBox()
        Me.lblAnthropicAPIUrl = New System.Windows.Forms.Label()
        Me.txtAnthropicAPIUrl = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblDbResult = New System.Windows.Forms.Label()
        Me.lblEmailResult = New System.Windows.Forms.Label()
        Me.pnlTop.SuspendLayout()
        Me.pnlContent.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.lblTitle)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(1060, 60)
        '
        'lblTitle
        '
        Me.lblTitle.Location = New System.Drawing.Point(20, 16)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(300, 30)
        Me.lblTitle.Text = "Settings"
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        '
        'pnlContent
        '
        Me.pnlContent.AutoScroll = True
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Location = New System.Drawing.Point(0, 60)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Size = New System.Drawing.Size(1060, 660)
        '
        'lblDbHeader
        '
        Me.lblDbHeader.Location = New System.Drawing.Point(20, 26)
        Me.lblDbHeader.Name = "lblDbHeader"
        Me.lblDbHeader.Size = New System.Drawing.Size(400, 24)
        Me.lblDbHeader.Text = "Database"
        Me.lblDbHeader.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        '
        'lblConnectionString
        '
        Me.lblConnectionString.Location = New System.Drawing.Point(20, 61)
        Me.lblConnectionString.Name = "lblConnectionString"
        Me.lblConnectionString.Size = New System.Drawing.Size(200, 20)
        Me.lblConnectionString.Text = "SQL Server connection string"
        '
        'txtConnectionString
        '
        Me.txtConnectionString.Location = New System.Drawing.Point(230, 58)
        Me.txtConnectionString.Name = "txtConnectionString"
        Me.txtConnectionString.Size = New System.Drawing.Size(600, 23)
        '
        'btnTestDb
        '
        Me.btnTestDb.Location = New System.Drawing.Point(230, 92)
        Me.btnTestDb.Name = "btnTestDb"
        Me.btnTestDb.Size = New System.Drawing.Size(180, 30)
        Me.btnTestDb.Text = "Save && Test Connection"
        '
        'lblDbResult
        '
        Me.lblDbResult.Location = New System.Drawing.Point(420, 98)
        Me.lblDbResult.Name = "lblDbResult"
        Me.lblDbResult.Size = New System.Drawing.Size(500, 20)
        Me.lblDbResult.Text = ""
        '
        'lblPollHeader
        '
        Me.lblPollHeader.Location = New System.Drawing.Point(20, 136)
        Me.lblPollHeader.Name = "lblPollHeader"
        Me.lblPollHeader.Size = New System.Drawing.Size(400, 24)
        Me.lblPollHeader.Text = "Polling"
        Me.lblPollHeader.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        '
        'lblPollInterval
        '
        Me.lblPollInterval.Location = New System.Drawing.Point(20, 171)
        Me.lblPollInterval.Name = "lblPollInterval"
        Me.lblPollInterval.Size = New System.Drawing.Size(200, 20)
        Me.lblPollInterval.Text = "Poll interval (seconds)"
        '
        'txtPollInterval
        '
        Me.txtPollInterval.Location = New System.Drawing.Point(230, 168)
        Me.txtPollInterval.Name = "txtPollInterval"
        Me.txtPollInterval.Size = New System.Drawing.Size(300, 23)
        '
        'lblEmailHeader
        '
        Me.lblEmailHeader.Location = New System.Drawing.Point(20, 212)
        Me.lblEmailHeader.Name = "lblEmailHeader"
        Me.lblEmailHeader.Size = New System.Drawing.Size(400, 24)
        Me.lblEmailHeader.Text = "E-mail alerts"
        Me.lblEmailHeader.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        '
        'lblSmtpHost
        '
        Me.lblSmtpHost.Location = New System.Drawing.Point(20, 247)
        Me.lblSmtpHost.Name = "lblSmtpHost"
        Me.lblSmtpHost.Size = New System.Drawing.Size(200, 20)
        Me.lblSmtpHost.Text = "SMTP host"
        '
        'txtSmtpHost
        '
        Me.txtSmtpHost.Location = New System.Drawing.Point(230, 244)
        Me.txtSmtpHost.Name = "txtSmtpHost"
        Me.txtSmtpHost.Size = New System.Drawing.Size(300, 23)
        '
        'lblSmtpPort
        '
        Me.lblSmtpPort.Location = New System.Drawing.Point(20, 281)
        Me.lblSmtpPort.Name = "lblSmtpPort"
        Me.lblSmtpPort.Size = New System.Drawing.Size(200, 20)
        Me.lblSmtpPort.Text = "SMTP port"
        '
        'txtSmtpPort
        '
        Me.txtSmtpPort.Location = New System.Drawing.Point(230, 278)
        Me.txtSmtpPort.Name = "txtSmtpPort"
        Me.txtSmtpPort.Size = New System.Drawing.Size(300, 23)
        '
        'chkSmtpUseSsl
        '
        Me.chkSmtpUseSsl.Location = New System.Drawing.Point(230, 312)
        Me.chkSmtpUseSsl.Name = "chkSmtpUseSsl"
        Me.chkSmtpUseSsl.Size = New System.Drawing.Size(300, 24)
        Me.chkSmtpUseSsl.Text = "Use SSL"
        '
        'lblSmtpUser
        '
        Me.lblSmtpUser.Location = New System.Drawing.Point(20, 349)
        Me.lblSmtpUser.Name = "lblSmtpUser"
        Me.lblSmtpUser.Size = New System.Drawing.Size(200, 20)
        Me.lblSmtpUser.Text = "SMTP user"
        '
        'txtSmtpUser
        '
        Me.txtSmtpUser.Location = New System.Drawing.Point(230, 346)
        Me.txtSmtpUser.Name = "txtSmtpUser"
        Me.txtSmtpUser.Size = New System.Drawing.Size(300, 23)
        '
        'lblSmtpPassword
        '
        Me.lblSmtpPassword.Location = New System.Drawing.Point(20, 383)
        Me.lblSmtpPassword.Name = "lblSmtpPassword"
        Me.lblSmtpPassword.Size = New System.Drawing.Size(200, 20)
        Me.lblSmtpPassword.Text = "SMTP password"
        '
        'txtSmtpPassword
        '
        Me.txtSmtpPassword.Location = New System.Drawing.Point(230, 380)
        Me.txtSmtpPassword.Name = "txtSmtpPassword"
        Me.txtSmtpPassword.Size = New System.Drawing.Size(300, 23)
        Me.txtSmtpPassword.UseSystemPasswordChar = True
        '
        'lblSmtpFrom
        '
        Me.lblSmtpFrom.Location = New System.Drawing.Point(20, 417)
        Me.lblSmtpFrom.Name = "lblSmtpFrom"
        Me.lblSmtpFrom.Size = New System.Drawing.Size(200, 20)
        Me.lblSmtpFrom.Text = "From address"
        '
        'txtSmtpFrom
        '
        Me.txtSmtpFrom.Location = New System.Drawing.Point(230, 414)
        Me.txtSmtpFrom.Name = "txtSmtpFrom"
        Me.txtSmtpFrom.Size = New System.Drawing.Size(300, 23)
        '
        'lblEmailRecipients
        '
        Me.lblEmailRecipients.Location = New System.Drawing.Point(20, 451)
        Me.lblEmailRecipients.Name = "lblEmailRecipients"
        Me.lblEmailRecipients.Size = New System.Drawing.Size(200, 20)
        Me.lblEmailRecipients.Text = "Recipients (; separated)"
        '
        'txtEmailRecipients
        '
        Me.txtEmailRecipients.Location = New System.Drawing.Point(230, 448)
        Me.txtEmailRecipients.Name = "txtEmailRecipients"
        Me.txtEmailRecipients.Size = New System.Drawing.Size(600, 23)
        '
        'chkEmailAlertsEnabled
        '
        Me.chkEmailAlertsEnabled.Location = New System.Drawing.Point(230, 482)
        Me.chkEmailAlertsEnabled.Name = "chkEmailAlertsEnabled"
        Me.chkEmailAlertsEnabled.Size = New System.Drawing.Size(300, 24)
        Me.chkEmailAlertsEnabled.Text = "Send e-mail alerts"
        '
        'btnTestEmail
        '
        Me.btnTestEmail.Location = New System.Drawing.Point(230, 516)
        Me.btnTestEmail.Name = "btnTestEmail"
        Me.btnTestEmail.Size = New System.Drawing.Size(180, 30)
        Me.btnTestEmail.Text = "Send test e-mail"
        '
        'lblEmailResult
        '
        Me.lblEmailResult.Location = New System.Drawing.Point(420, 522)
        Me.lblEmailResult.Name = "lblEmailResult"
        Me.lblEmailResult.Size = New System.Drawing.Size(600, 20)
        Me.lblEmailResult.Text = ""
        '
        'lblAIHeader
        '
        Me.lblAIHeader.Location = New System.Drawing.Point(20, 560)
        Me.lblAIHeader.Name = "lblAIHeader"
        Me.lblAIHeader.Size = New System.Drawing.Size(400, 24)
        Me.lblAIHeader.Text = "Ask AI"
        Me.lblAIHeader.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        '
        'lblAnthropicAPIKey
        '
        Me.lblAnthropicAPIKey.Location = New System.Drawing.Point(20, 595)
        Me.lblAnthropicAPIKey.Name = "lblAnthropicAPIKey"
        Me.lblAnthropicAPIKey.Size = New System.Drawing.Size(200, 20)
        Me.lblAnthropicAPIKey.Text = "Anthropic API key"
        '
        'txtAnthropicAPIKey
        '
        Me.txtAnthropicAPIKey.Location = New System.Drawing.Point(230, 592)
        Me.txtAnthropicAPIKey.Name = "txtAnthropicAPIKey"
        Me.txtAnthropicAPIKey.Size = New System.Drawing.Size(600, 23)
        Me.txtAnthropicAPIKey.UseSystemPasswordChar = True
        '
        'lblAnthropicAPIUrl
        '
        Me.lblAnthropicAPIUrl.Location = New System.Drawing.Point(20, 629)
        Me.lblAnthropicAPIUrl.Name = "lblAnthropicAPIUrl"
        Me.lblAnthropicAPIUrl.Size = New System.Drawing.Size(200, 20)
        Me.lblAnthropicAPIUrl.Text = "Anthropic API URL"
        '
        'txtAnthropicAPIUrl
        '
        Me.txtAnthropicAPIUrl.Location = New System.Drawing.Point(230, 626)
        Me.txtAnthropicAPIUrl.Name = "txtAnthropicAPIUrl"
        Me.txtAnthropicAPIUrl.Size = New System.Drawing.Size(600, 23)
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(230, 660)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(180, 30)
        Me.btnSave.Text = "Save Settings"
        Me.pnlContent.Controls.Add(Me.lblDbHeader)
        Me.pnlContent.Controls.Add(Me.lblConnectionString)
        Me.pnlContent.Controls.Add(Me.txtConnectionString)
        Me.pnlContent.Controls.Add(Me.lblDbResult)
        Me.pnlContent.Controls.Add(Me.btnTestDb)
        Me.pnlContent.Controls.Add(Me.lblPollHeader)
        Me.pnlContent.Controls.Add(Me.lblPollInterval)
        Me.pnlContent.Controls.Add(Me.txtPollInterval)
        Me.pnlContent.Controls.Add(Me.lblEmailHeader)
        Me.pnlContent.Controls.Add(Me.lblSmtpHost)
        Me.pnlContent.Controls.Add(Me.txtSmtpHost)
        Me.pnlContent.Controls.Add(Me.lblSmtpPort)
        Me.pnlContent.Controls.Add(Me.txtSmtpPort)
        Me.pnlContent.Controls.Add(Me.chkSmtpUseSsl)
        Me.pnlContent.Controls.Add(Me.lblSmtpUser)
        Me.pnlContent.Controls.Add(Me.txtSmtpUser)
        Me.pnlContent.Controls.Add(Me.lblSmtpPassword)
        Me.pnlContent.Controls.Add(Me.txtSmtpPassword)
        Me.pnlContent.Controls.Add(Me.lblSmtpFrom)
        Me.pnlContent.Controls.Add(Me.txtSmtpFrom)
        Me.pnlContent.Controls.Add(Me.lblEmailRecipients)
        Me.pnlContent.Controls.Add(Me.txtEmailRecipients)
        Me.pnlContent.Controls.Add(Me.chkEmailAlertsEnabled)
        Me.pnlContent.Controls.Add(Me.lblEmailResult)
        Me.pnlContent.Controls.Add(Me.btnTestEmail)
        Me.pnlContent.Controls.Add(Me.lblAIHeader)
        Me.pnlContent.Controls.Add(Me.lblAnthropicAPIKey)
        Me.pnlContent.Controls.Add(Me.txtAnthropicAPIKey)
        Me.pnlContent.Controls.Add(Me.lblAnthropicAPIUrl)
        Me.pnlContent.Controls.Add(Me.txtAnthropicAPIUrl)
        Me.pnlContent.Controls.Add(Me.btnSave)
        '
        'frmSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1060, 720)
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "frmSettings"
        Me.Text = "Settings"
        Me.pnlTop.ResumeLayout(False)
        Me.pnlContent.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
