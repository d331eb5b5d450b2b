<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmAlerts
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents pnlTop As Panel
    Friend WithEvents pnlContent As Panel
    Friend WithEvents pnlButtons As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents lblClusterLabel As Label
    Friend WithEvents cboCluster As ComboBox
    Friend WithEvents lblSeverityLabel As Label
    Friend WithEvents cboSeverity As ComboBox
    Friend WithEvents chkUnresolved As CheckBox
    Friend WithEvents lblSummary As Label
    Friend WithEvents btnRefresh As Button
    Friend WithEvents btnAckSelected As Button
    Friend WithEvents btnAckAll As Button
    Friend WithEvents dgv As DataGridView

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        pnlTop = New Panel()
        pnlContent = New Panel()
        pnlButtons = New Panel()
        lblTitle = New Label()
        lblClusterLabel = New Label()
        cboCluster = New ComboBox()
        lblSeverityLabel = New Label()
        cboSeverity = New ComboBox()
        chkUnresolved = New CheckBox()
        lblSummary = New Label()
        btnRefresh = New Button()
        btnAckSelected = New Button()
        btnAckAll = New Button()
        dgv = New DataGridView()
        pnlTop.SuspendLayout()
        pnlContent.SuspendLayout()
        pnlButtons.SuspendLayout()
        CType(dgv, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' pnlTop
        pnlTop.Controls.Add(lblSummary)
        pnlTop.Controls.Add(chkUnresolved)
        pnlTop.Controls.Add(cboSeverity)
        pnlTop.Controls.Add(lblSeverityLabel)
        pnlTop.Controls.Add(cboCluster)
        pnlTop.Controls.Add(lblClusterLabel)
        pnlTop.Controls.Add(lblTitle)
        pnlTop.Dock = DockStyle.Top
        pnlTop.Size = New Size(1100, 80)
        ' lblTitle
        lblTitle.AutoSize = True
        lblTitle.Font = New Font("Segoe UI", 16F, FontStyle.Bold)
        lblTitle.Location = New Point(20, 16)
        lblTitle.Text = "🔔  Alert Log"
        ' lblClusterLabel
        lblClusterLabel.AutoSize = True
        lblClusterLabel.Font = New Font("Segoe UI", 9F)
        lblClusterLabel.Location = New Point(240, 27)
        lblClusterLabel.Text = "Cluster:"
        ' cboCluster
        cboCluster.DropDownStyle = ComboBoxStyle.DropDownList
        cboCluster.Font = New Font("Segoe UI", 9F)
        cboCluster.Location = New Point(295, 23)
        cboCluster.Size = New Size(190, 24)
        ' lblSeverityLabel
        lblSeverityLabel.AutoSize = True
        lblSeverityLabel.Font = New Font("Segoe UI", 9F)
        lblSeverityLabel.Location = New Point(498, 27)
        lblSeverityLabel.Text = "Severity:"
        ' cboSeverity
        cboSeverity.DropDownStyle = ComboBoxStyle.DropDownList
        cboSeverity.Font = New Font("Segoe UI", 9F)
        cboSeverity.Location = New Point(556, 23)
        cboSeverity.Size = New Size(140, 24)
        ' chkUnresolved
        chkUnresolved.AutoSize = True
        chkUnresolved.Checked = True
        chkUnresolved.CheckState = CheckState.Checked
        chkUnresolved.Font = New Font("Segoe UI", 9F)
        chkUnresolved.Location = New Point(710, 26)
        chkUnresolved.Text = "Active only"
        ' lblSummary
        lblSummary.AutoSize = True
        lblSummary.Font = New Font("Segoe UI", 9F)
        lblSummary.Location = New Point(820, 27)
        lblSummary.Text = ""
        ' pnlButtons
        pnlButtons.Controls.Add(btnAckAll)
        pnlButtons.Controls.Add(btnAckSelected)
        pnlButtons.Controls.Add(btnRefresh)
        pnlButtons.Dock = DockStyle.Bottom
        pnlButtons.Size = New Size(1100, 50)
        pnlButtons.Padding = New Padding(12, 10, 12, 10)
        ' btnRefresh
        btnRefresh.Location = New Point(12, 11)
        btnRefresh.Size = New Size(110, 28)
        btnRefresh.Text = "⟳  Refresh"
        ' btnAckSelected
        btnAckSelected.Location = New Point(136, 11)
        btnAckSelected.Size = New Size(160, 28)
        btnAckSelected.Text = "✔  Acknowledge Selected"
        ' btnAckAll
        btnAckAll.Location = New Point(310, 11)
        btnAckAll.Size = New Size(140, 28)
        btnAckAll.Text = "✔✔  Acknowledge All"
        ' pnlContent
        pnlContent.Controls.Add(dgv)
        pnlContent.Dock = DockStyle.Fill
        pnlContent.Padding = New Padding(16, 8, 16, 8)
        ' dgv
        dgv.Dock = DockStyle.Fill
        ' frmAlerts
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1100, 650)
        Controls.Add(pnlContent)
        Controls.Add(pnlButtons)
        Controls.Add(pnlTop)
        Font = New Font("Segoe UI", 9F)
        Name = "frmAlerts"
        Text = "Alert Log"
        pnlTop.ResumeLayout(False)
        pnlTop.PerformLayout()
        pnlContent.ResumeLayout(False)
        pnlButtons.ResumeLayout(False)
        CType(dgv, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)

    End Sub

End Class
