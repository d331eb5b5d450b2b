Partial Class frmAddCluster
    Inherits System.Windows.Forms.Form
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblSubTitle As System.Windows.Forms.Label
    Friend WithEvents lblClusterName As System.Windows.Forms.Label
    Friend WithEvents txtClusterName As System.Windows.Forms.TextBox
    Friend WithEvents lblFQDN As System.Windows.Forms.Label
    Friend WithEvents txtFQDN As System.Windows.Forms.TextBox
    Friend WithEvents lblFQDNHint As System.Windows.Forms.Label
    Friend WithEvents btnTest As System.Windows.Forms.Button
    Friend WithEvents lblTestResult As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblSubTitle = New System.Windows.Forms.Label()
        Me.lblClusterName = New System.Windows.Forms.Label()
        Me.txtClusterName = New System.Windows.Forms.TextBox()
        Me.lblFQDN = New System.Windows.Forms.Label()
        Me.txtFQDN = New System.Windows.Forms.TextBox()
        Me.lblFQDNHint = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.lblTestResult = New System.Windows.Forms.Label()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.pnlHeader.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlHeader
        '
        Me.pnlHeader.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Height = 70
        Me.pnlHeader.Controls.Add(Me.lblSubTitle)
        Me.pnlHeader.Controls.Add(Me.lblTitle)
        Me.pnlHeader.Name = "pnlHeader"
        '
        'lblTitle
        '
        Me.lblTitle.Text = "Add Cluster"
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.ColorTranslator.FromHtml("#00D4FF")
        Me.lblTitle.Location = New System.Drawing.Point(20, 10)
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Name = "lblTitle"
        '
        'lblSubTitle
        '
        Me.lblSubTitle.Text = "Connect to a Windows Server Failover Cluster running Hyper-V"
        Me.lblSubTitle.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblSubTitle.ForeColor = System.Drawing.ColorTranslator.FromHtml("#555B66")
        Me.lblSubTitle.Location = New System.Drawing.Point(22, 40)
        Me.lblSubTitle.AutoSize = True
        Me.lblSubTitle.Name = "lblSubTitle"
        '
        'lblClusterName
        '
        Me.lblClusterName.Text = "Cluster Display Name"
        Me.lblClusterName.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblClusterName.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.lblClusterName.Location = New System.Drawing.Point(30, 90)
        Me.lblClusterName.AutoSize = True
        Me.lblClusterName.Name = "lblClusterName"
        '
        'txtClusterName
        '
        Me.txtClusterName.Location = New System.Drawing.Point(30, 110)
        Me.txtClusterName.Size = New System.Drawing.Size(380, 28)
        Me.txtClusterName.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.txtClusterName.BackColor = System.Drawing.ColorTranslator.FromHtml("#22262F")
        Me.txtClusterName.ForeColor = System.Drawing.Color.White
        Me.txtClusterName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtClusterName.Name = "txtClusterName"
        '
        'lblFQDN
        '
        Me.lblFQDN.Text = "Cluster FQDN or Hostname"
        Me.lblFQDN.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblFQDN.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.lblFQDN.Location = New System.Drawing.Point(30, 155)
        Me.lblFQDN.AutoSize = True
        Me.lblFQDN.Name = "lblFQDN"
        '
        'txtFQDN
        '
        Me.txtFQDN.Location = New System.Drawing.Point(30, 175)
        Me.txtFQDN.Size = New System.Drawing.Size(380, 28)
        Me.txtFQDN.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.txtFQDN.BackColor = System.Drawing.ColorTranslator.FromHtml("#22262F")
        Me.txtFQDN.ForeColor = System.Drawing.Color.White
        Me.txtFQDN.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtFQDN.Name = "txtFQDN"
        '
        'lblFQDNHint
        '
        Me.lblFQDNHint.Text = "Must be reachable from this machine via WMI (port 135). Windows Auth is used."
        Me.lblFQDNHint.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.lblFQDNHint.ForeColor = System.Drawing.ColorTranslator.FromHtml("#555B66")
        Me.lblFQDNHint.Location = New System.Drawing.Point(30, 207)
        Me.lblFQDNHint.AutoSize = True
        Me.lblFQDNHint.Name = "lblFQDNHint"
        '
        'btnTest
        '
        Me.btnTest.Text = "Test Connection"
        Me.btnTest.Location = New System.Drawing.Point(30, 235)
        Me.btnTest.Size = New System.Drawing.Size(140, 32)
        Me.btnTest.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTest.FlatAppearance.BorderColor = System.Drawing.ColorTranslator.FromHtml("#2A2E38")
        Me.btnTest.BackColor = System.Drawing.ColorTranslator.FromHtml("#22262F")
        Me.btnTest.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.btnTest.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnTest.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnTest.Name = "btnTest"
        '
        'lblTestResult
        '
        Me.lblTestResult.Text = ""
        Me.lblTestResult.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblTestResult.Location = New System.Drawing.Point(182, 242)
        Me.lblTestResult.Size = New System.Drawing.Size(250, 20)
        Me.lblTestResult.Name = "lblTestResult"
        '
        'lblDescription
        '
        Me.lblDescription.Text = "Description (optional)"
        Me.lblDescription.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblDescription.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.lblDescription.Location = New System.Drawing.Point(30, 285)
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Name = "lblDescription"
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(30, 305)
        Me.txtDescription.Size = New System.Drawing.Size(380, 60)
        Me.txtDescription.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.txtDescription.BackColor = System.Drawing.ColorTranslator.FromHtml("#22262F")
        Me.txtDescription.ForeColor = System.Drawing.Color.White
        Me.txtDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        '
        'pnlButtons
        '
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Height = 60
        Me.pnlButtons.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Controls.Add(Me.btnSave)
        Me.pnlButtons.Name = "pnlButtons"
        '
        'btnSave
        '
        Me.btnSave.Text = "Add Cluster"
        Me.btnSave.Size = New System.Drawing.Size(130, 36)
        Me.btnSave.Location = New System.Drawing.Point(200, 12)
        Me.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSave.FlatAppearance.BorderColor = System.Drawing.ColorTranslator.FromHtml("#00D4FF")
        Me.btnSave.BackColor = System.Drawing.ColorTranslator.FromHtml("#001F2D")
        Me.btnSave.ForeColor = System.Drawing.ColorTranslator.FromHtml("#00D4FF")
        Me.btnSave.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.btnSave.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSave.Name = "btnSave"
        '
        'btnCancel
        '
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 36)
        Me.btnCancel.Location = New System.Drawing.Point(100, 12)
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.FlatAppearance.BorderColor = System.Drawing.ColorTranslator.FromHtml("#2A2E38")
        Me.btnCancel.BackColor = System.Drawing.ColorTranslator.FromHtml("#22262F")
        Me.btnCancel.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.btnCancel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCancel.Name = "btnCancel"
        '
        'frmAddCluster
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.ColorTranslator.FromHtml("#1A1D23")
        Me.ClientSize = New System.Drawing.Size(460, 450)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add Cluster — Hyper-V This!"
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "frmAddCluster"
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.lblClusterName)
        Me.Controls.Add(Me.txtClusterName)
        Me.Controls.Add(Me.lblFQDN)
        Me.Controls.Add(Me.txtFQDN)
        Me.Controls.Add(Me.lblFQDNHint)
        Me.Controls.Add(Me.btnTest)
        Me.Controls.Add(Me.lblTestResult)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.pnlButtons)
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlButtons.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
