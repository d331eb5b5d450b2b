Partial Class frmMigrate
    Inherits System.Windows.Forms.Form

    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents lblVMName As System.Windows.Forms.Label
    Friend WithEvents lblSourceNode As System.Windows.Forms.Label
    Friend WithEvents lblDestLabel As System.Windows.Forms.Label
    Friend WithEvents cboDestNode As System.Windows.Forms.ComboBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnMigrate As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private Sub InitializeComponent()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.lblVMName = New System.Windows.Forms.Label()
        Me.lblSourceNode = New System.Windows.Forms.Label()
        Me.lblDestLabel = New System.Windows.Forms.Label()
        Me.cboDestNode = New System.Windows.Forms.ComboBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.btnMigrate = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.pnlHeader.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlHeader
        '
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Height = 64
        Me.pnlHeader.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        Me.pnlHeader.Controls.Add(Me.lblSourceNode)
        Me.pnlHeader.Controls.Add(Me.lblVMName)
        Me.pnlHeader.Name = "pnlHeader"
        '
        'lblVMName
        '
        Me.lblVMName.Text = "VM Name"
        Me.lblVMName.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold)
        Me.lblVMName.ForeColor = System.Drawing.ColorTranslator.FromHtml("#00D4FF")
        Me.lblVMName.AutoSize = True
        Me.lblVMName.Location = New System.Drawing.Point(16, 10)
        Me.lblVMName.Name = "lblVMName"
        '
        'lblSourceNode
        '
        Me.lblSourceNode.Text = "Source node:"
        Me.lblSourceNode.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.lblSourceNode.ForeColor = System.Drawing.ColorTranslator.FromHtml("#555B66")
        Me.lblSourceNode.AutoSize = True
        Me.lblSourceNode.Location = New System.Drawing.Point(16, 38)
        Me.lblSourceNode.Name = "lblSourceNode"
        '
        'lblDestLabel
        '
        Me.lblDestLabel.Text = "Destination Node:"
        Me.lblDestLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblDestLabel.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.lblDestLabel.AutoSize = True
        Me.lblDestLabel.Location = New System.Drawing.Point(20, 82)
        Me.lblDestLabel.Name = "lblDestLabel"
        '
        'cboDestNode
        '
        Me.cboDestNode.Location = New System.Drawing.Point(20, 104)
        Me.cboDestNode.Size = New System.Drawing.Size(360, 26)
        Me.cboDestNode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDestNode.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.cboDestNode.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboDestNode.Name = "cboDestNode"
        '
        'lblStatus
        '
        Me.lblStatus.Text = ""
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.lblStatus.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.lblStatus.Location = New System.Drawing.Point(20, 144)
        Me.lblStatus.Size = New System.Drawing.Size(360, 40)
        Me.lblStatus.Name = "lblStatus"
        '
        'pnlButtons
        '
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Height = 58
        Me.pnlButtons.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Controls.Add(Me.btnMigrate)
        Me.pnlButtons.Name = "pnlButtons"
        '
        'btnMigrate
        '
        Me.btnMigrate.Text = "⇄  Migrate"
        Me.btnMigrate.Size = New System.Drawing.Size(140, 36)
        Me.btnMigrate.Location = New System.Drawing.Point(200, 11)
        Me.btnMigrate.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.btnMigrate.Name = "btnMigrate"
        '
        'btnCancel
        '
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 36)
        Me.btnCancel.Location = New System.Drawing.Point(100, 11)
        Me.btnCancel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnCancel.Name = "btnCancel"
        '
        'frmMigrate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.ColorTranslator.FromHtml("#1A1D23")
        Me.ClientSize = New System.Drawing.Size(420, 280)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "frmMigrate"
        Me.Text = "Migrate VM"
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.lblDestLabel)
        Me.Controls.Add(Me.cboDestNode)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.pnlButtons)
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.pnlButtons.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
