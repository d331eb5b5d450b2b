<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.pnlSidebar = New System.Windows.Forms.Panel()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.lblAppTitle = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.pnlTopBar = New System.Windows.Forms.Panel()
        Me.lblPageTitle = New System.Windows.Forms.Label()
        Me.btnAddCluster = New System.Windows.Forms.Button()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.statusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblStatusDot = New System.Windows.Forms.ToolStripLabel()
        Me.lblStatus = New System.Windows.Forms.ToolStripLabel()
        Me.tssSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.lblClusterCount = New System.Windows.Forms.ToolStripLabel()
        Me.tssSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.lblAlertCount = New System.Windows.Forms.ToolStripLabel()
        Me.tssSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.lblLastPoll = New System.Windows.Forms.ToolStripLabel()
        Me.pnlSidebar.SuspendLayout()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTopBar.SuspendLayout()
        Me.statusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlSidebar
        '
        Me.pnlSidebar.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        Me.pnlSidebar.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSidebar.Width = 210
        Me.pnlSidebar.Controls.Add(Me.lblVersion)
        Me.pnlSidebar.Controls.Add(Me.lblAppTitle)
        Me.pnlSidebar.Controls.Add(Me.picLogo)
        Me.pnlSidebar.Name = "pnlSidebar"
        Me.pnlSidebar.Padding = New System.Windows.Forms.Padding(0, 80, 0, 0)
        '
        'picLogo
        '
        Me.picLogo.Location = New System.Drawing.Point(12, 14)
        Me.picLogo.Size = New System.Drawing.Size(36, 36)
        Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picLogo.BackColor = System.Drawing.Color.Transparent
        Me.picLogo.Name = "picLogo"
        '
        'lblAppTitle
        '
        Me.lblAppTitle.Location = New System.Drawing.Point(54, 14)
        Me.lblAppTitle.Size = New System.Drawing.Size(148, 20)
        Me.lblAppTitle.Text = "Hyper-V This!"
        Me.lblAppTitle.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblAppTitle.ForeColor = System.Drawing.ColorTranslator.FromHtml("#00D4FF")
        Me.lblAppTitle.Name = "lblAppTitle"
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(54, 34)
        Me.lblVersion.Size = New System.Drawing.Size(148, 16)
        Me.lblVersion.Text = "v1.0.0 MVP"
        Me.lblVersion.Font = New System.Drawing.Font("Segoe UI", 7.5!)
        Me.lblVersion.ForeColor = System.Drawing.ColorTranslator.FromHtml("#555B66")
        Me.lblVersion.Name = "lblVersion"
        '
        'pnlTopBar
        '
        Me.pnlTopBar.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        Me.pnlTopBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTopBar.Height = 50
        Me.pnlTopBar.Controls.Add(Me.btnRefresh)
        Me.pnlTopBar.Controls.Add(Me.btnAddCluster)
        Me.pnlTopBar.Controls.Add(Me.lblPageTitle)
        Me.pnlTopBar.Name = "pnlTopBar"
        Me.pnlTopBar.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        '
        'lblPageTitle
        '
        Me.lblPageTitle.AutoSize = True
        Me.lblPageTitle.Location = New System.Drawing.Point(14, 14)
        Me.lblPageTitle.Text = "Dashboard"
        Me.lblPageTitle.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold)
        Me.lblPageTitle.ForeColor = System.Drawing.Color.White
        Me.lblPageTitle.Name = "lblPageTitle"
        '
        'btnAddCluster
        '
        Me.btnAddCluster.Text = "+ Add Cluster"
        Me.btnAddCluster.Size = New System.Drawing.Size(120, 30)
        Me.btnAddCluster.Location = New System.Drawing.Point(600, 10)
        Me.btnAddCluster.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.btnAddCluster.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAddCluster.FlatAppearance.BorderColor = System.Drawing.ColorTranslator.FromHtml("#00D4FF")
        Me.btnAddCluster.FlatAppearance.BorderSize = 1
        Me.btnAddCluster.BackColor = System.Drawing.ColorTranslator.FromHtml("#001F2D")
        Me.btnAddCluster.ForeColor = System.Drawing.ColorTranslator.FromHtml("#00D4FF")
        Me.btnAddCluster.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnAddCluster.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnAddCluster.Name = "btnAddCluster"
        '
        'btnRefresh
        '
        Me.btnRefresh.Text = "↻ Refresh"
        Me.btnRefresh.Size = New System.Drawing.Size(90, 30)
        Me.btnRefresh.Location = New System.Drawing.Point(490, 10)
        Me.btnRefresh.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.btnRefresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRefresh.FlatAppearance.BorderColor = System.Drawing.ColorTranslator.FromHtml("#2A2E38")
        Me.btnRefresh.FlatAppearance.BorderSize = 1
        Me.btnRefresh.BackColor = System.Drawing.ColorTranslator.FromHtml("#22262F")
        Me.btnRefresh.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.btnRefresh.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnRefresh.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnRefresh.Name = "btnRefresh"
        '
        'pnlContent
        '
        Me.pnlContent.BackColor = System.Drawing.ColorTranslator.FromHtml("#1A1D23")
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Padding = New System.Windows.Forms.Padding(10)
        '
        'statusStrip1
        '
        Me.statusStrip1.BackColor = System.Drawing.ColorTranslator.FromHtml("#0D0F13")
        Me.statusStrip1.SizingGrip = False
        Me.statusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatusDot, Me.lblStatus, Me.tssSep1, Me.lblClusterCount, Me.tssSep2, Me.lblAlertCount, Me.tssSep3, Me.lblLastPoll})
        Me.statusStrip1.Name = "statusStrip1"
        '
        'lblStatusDot
        '
        Me.lblStatusDot.Text = "●"
        Me.lblStatusDot.ForeColor = System.Drawing.ColorTranslator.FromHtml("#00CC66")
        Me.lblStatusDot.Name = "lblStatusDot"
        Me.lblStatusDot.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        '
        'lblStatus
        '
        Me.lblStatus.Text = "Initializing..."
        Me.lblStatus.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        '
        'tssSep1
        '
        Me.tssSep1.Name = "tssSep1"
        '
        'tssSep2
        '
        Me.tssSep2.Name = "tssSep2"
        '
        'tssSep3
        '
        Me.tssSep3.Name = "tssSep3"
        '
        'lblClusterCount
        '
        Me.lblClusterCount.Text = "Clusters: 0"
        Me.lblClusterCount.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.lblClusterCount.Name = "lblClusterCount"
        Me.lblClusterCount.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        '
        'lblAlertCount
        '
        Me.lblAlertCount.Text = "No Alerts"
        Me.lblAlertCount.ForeColor = System.Drawing.ColorTranslator.FromHtml("#555B66")
        Me.lblAlertCount.Name = "lblAlertCount"
        Me.lblAlertCount.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        '
        'lblLastPoll
        '
        Me.lblLastPoll.Text = "Last poll: —"
        Me.lblLastPoll.ForeColor = System.Drawing.ColorTranslator.FromHtml("#555B66")
        Me.lblLastPoll.Name = "lblLastPoll"
        Me.lblLastPoll.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.lblLastPoll.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.ColorTranslator.FromHtml("#1A1D23")
        Me.ClientSize = New System.Drawing.Size(1280, 800)
        Me.MinimumSize = New System.Drawing.Size(1100, 650)
        Me.Text = "Hyper-V This! — Cluster Smart Manager"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "frmMain"
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.pnlTopBar)
        Me.Controls.Add(Me.pnlSidebar)
        Me.Controls.Add(Me.statusStrip1)
        Me.pnlSidebar.ResumeLayout(False)
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTopBar.ResumeLayout(False)
        Me.statusStrip1.ResumeLayout(False)
        Me.statusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents pnlSidebar As System.Windows.Forms.Panel
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblAppTitle As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents pnlTopBar As System.Windows.Forms.Panel
    Friend WithEvents lblPageTitle As System.Windows.Forms.Label
    Friend WithEvents btnAddCluster As System.Windows.Forms.Button
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents pnlContent As System.Windows.Forms.Panel
    Friend WithEvents statusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatusDot As System.Windows.Forms.ToolStripLabel
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripLabel
    Friend WithEvents tssSep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblClusterCount As System.Windows.Forms.ToolStripLabel
    Friend WithEvents tssSep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblAlertCount As System.Windows.Forms.ToolStripLabel
    Friend WithEvents tssSep3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblLastPoll As System.Windows.Forms.ToolStripLabel

End Class
