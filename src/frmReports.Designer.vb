<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmReports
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

    Private Sub InitializeComponent()
        Me.pnlLeft = New System.Windows.Forms.Panel()
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.pnlRCAStats = New System.Windows.Forms.Panel()
        Me.pnlRCADetail = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblReportTypes = New System.Windows.Forms.Label()
        Me.lstReports = New System.Windows.Forms.ListBox()
        Me.lblClusterLabel = New System.Windows.Forms.Label()
        Me.cboCluster = New System.Windows.Forms.ComboBox()
        Me.lblFromLabel = New System.Windows.Forms.Label()
        Me.dtpFrom = New System.Windows.Forms.DateTimePicker()
        Me.lblToLabel = New System.Windows.Forms.Label()
        Me.dtpTo = New System.Windows.Forms.DateTimePicker()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.lblPreviewTitle = New System.Windows.Forms.Label()
        Me.lblRowCount = New System.Windows.Forms.Label()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.btnExportCSV = New System.Windows.Forms.Button()
        Me.btnExportPDF = New System.Windows.Forms.Button()
        Me.pnlLeft.SuspendLayout()
        Me.pnlContent.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlLeft
        '
        Me.pnlLeft.Controls.Add(Me.btnRun)
        Me.pnlLeft.Controls.Add(Me.dtpTo)
        Me.pnlLeft.Controls.Add(Me.lblToLabel)
        Me.pnlLeft.Controls.Add(Me.dtpFrom)
        Me.pnlLeft.Controls.Add(Me.lblFromLabel)
        Me.pnlLeft.Controls.Add(Me.cboCluster)
        Me.pnlLeft.Controls.Add(Me.lblClusterLabel)
        Me.pnlLeft.Controls.Add(Me.lstReports)
        Me.pnlLeft.Controls.Add(Me.lblReportTypes)
        Me.pnlLeft.Controls.Add(Me.lblTitle)
        Me.pnlLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlLeft.Width = 220
        Me.pnlLeft.Padding = New System.Windows.Forms.Padding(12)
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = False
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 13.0F, System.Drawing.FontStyle.Bold)
        Me.lblTitle.Location = New System.Drawing.Point(12, 16)
        Me.lblTitle.Size = New System.Drawing.Size(196, 30)
        Me.lblTitle.Text = "📊  Reports"
        '
        'lblReportTypes
        '
        Me.lblReportTypes.AutoSize = True
        Me.lblReportTypes.Font = New System.Drawing.Font("Segoe UI", 8.0F)
        Me.lblReportTypes.Location = New System.Drawing.Point(12, 56)
        Me.lblReportTypes.Text = "REPORT TYPE"
        '
        'lstReports
        '
        Me.lstReports.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lstReports.Font = New System.Drawing.Font("Segoe UI", 9.0F)
        Me.lstReports.ItemHeight = 24
        Me.lstReports.Location = New System.Drawing.Point(12, 76)
        Me.lstReports.Size = New System.Drawing.Size(196, 145)
        Me.lstReports.Items.AddRange(New Object() {"  🖥  VM Inventory", "  🔲  Node Summary", "  💿  CSV Volume Usage", "  🔔  Alert History", "  🔀  VM Movement History", "  🔍  RCA History"})
        '
        'lblClusterLabel
        '
        Me.lblClusterLabel.AutoSize = True
        Me.lblClusterLabel.Font = New System.Drawing.Font("Segoe UI", 8.0F)
        Me.lblClusterLabel.Location = New System.Drawing.Point(12, 236)
        Me.lblClusterLabel.Text = "CLUSTER"
        '
        'cboCluster
        '
        Me.cboCluster.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCluster.Font = New System.Drawing.Font("Segoe UI", 9.0F)
        Me.cboCluster.Location = New System.Drawing.Point(12, 254)
        Me.cboCluster.Size = New System.Drawing.Size(196, 24)
        '
        'lblFromLabel
        '
        Me.lblFromLabel.AutoSize = True
        Me.lblFromLabel.Font = New System.Drawing.Font("Segoe UI", 8.0F)
        Me.lblFromLabel.Location = New System.Drawing.Point(12, 292)
        Me.lblFromLabel.Text = "FROM"
        '
        'dtpFrom
        '
        Me.dtpFrom.Font = New System.Drawing.Font("Segoe UI", 9.0F)
        Me.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.dtpFrom.Location = New System.Drawing.Point(12, 310)
        Me.dtpFrom.Size = New System.Drawing.Size(196, 24)
        '
        'lblToLabel
        '
        Me.lblToLabel.AutoSize = True
        Me.lblToLabel.Font = New System.Drawing.Font("Segoe UI", 8.0F)
        Me.lblToLabel.Location = New System.Drawing.Point(12, 346)
        Me.lblToLabel.Text = "TO"
        '
        'dtpTo
        '
        Me.dtpTo.Font = New System.Drawing.Font("Segoe UI", 9.0F)
        Me.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.dtpTo.Location = New System.Drawing.Point(12, 364)
        Me.dtpTo.Size = New System.Drawing.Size(196, 24)
        '
        'btnRun
        '
        Me.btnRun.Font = New System.Drawing.Font("Segoe UI", 10.0F, System.Drawing.FontStyle.Bold)
        Me.btnRun.Location = New System.Drawing.Point(12, 406)
        Me.btnRun.Size = New System.Drawing.Size(196, 36)
        Me.btnRun.Text = "▶  Run Report"
        '
        'pnlContent
        '
        Me.pnlContent.Controls.Add(Me.dgv)
        Me.pnlContent.Controls.Add(Me.lblRowCount)
        Me.pnlContent.Controls.Add(Me.lblPreviewTitle)
        Me.pnlContent.Controls.Add(Me.pnlRCAStats)
        Me.pnlContent.Controls.Add(Me.pnlRCADetail)
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Padding = New System.Windows.Forms.Padding(16, 12, 16, 8)
        '
        'pnlRCAStats
        '
        Me.pnlRCAStats.Location = New System.Drawing.Point(16, 56)
        Me.pnlRCAStats.Height = 48
        Me.pnlRCAStats.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.pnlRCAStats.Visible = False
        '
        'pnlRCADetail
        '
        Me.pnlRCADetail.Location = New System.Drawing.Point(16, 430)
        Me.pnlRCADetail.Height = 180
        Me.pnlRCADetail.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.pnlRCADetail.AutoScroll = True
        Me.pnlRCADetail.Visible = False
        '
        'lblPreviewTitle
        '
        Me.lblPreviewTitle.AutoSize = True
        Me.lblPreviewTitle.Font = New System.Drawing.Font("Segoe UI", 12.0F, System.Drawing.FontStyle.Bold)
        Me.lblPreviewTitle.Location = New System.Drawing.Point(16, 12)
        Me.lblPreviewTitle.Text = "Select a report type and click Run"
        '
        'lblRowCount
        '
        Me.lblRowCount.AutoSize = True
        Me.lblRowCount.Font = New System.Drawing.Font("Segoe UI", 9.0F)
        Me.lblRowCount.Location = New System.Drawing.Point(16, 38)
        Me.lblRowCount.Text = ""
        '
        'dgv
        '
        Me.dgv.Location = New System.Drawing.Point(16, 60)
        Me.dgv.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.btnExportPDF)
        Me.pnlBottom.Controls.Add(Me.btnExportCSV)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Height = 52
        Me.pnlBottom.Padding = New System.Windows.Forms.Padding(16, 10, 16, 10)
        '
        'btnExportCSV
        '
        Me.btnExportCSV.Enabled = False
        Me.btnExportCSV.Location = New System.Drawing.Point(236, 12)
        Me.btnExportCSV.Size = New System.Drawing.Size(150, 28)
        Me.btnExportCSV.Text = "⬇  Export CSV"
        '
        'btnExportPDF
        '
        Me.btnExportPDF.Enabled = False
        Me.btnExportPDF.Location = New System.Drawing.Point(400, 12)
        Me.btnExportPDF.Size = New System.Drawing.Size(150, 28)
        Me.btnExportPDF.Text = "⬇  Export PDF"
        '
        'frmReports
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0F, 15.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1100, 680)
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlLeft)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0F)
        Me.Name = "frmReports"
        Me.Text = "Reports"
        Me.pnlLeft.ResumeLayout(False)
        Me.pnlLeft.PerformLayout()
        Me.pnlContent.ResumeLayout(False)
        Me.pnlContent.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents pnlLeft As System.Windows.Forms.Panel
    Friend WithEvents pnlContent As System.Windows.Forms.Panel
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlRCAStats As System.Windows.Forms.Panel
    Friend WithEvents pnlRCADetail As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblReportTypes As System.Windows.Forms.Label
    Friend WithEvents lstReports As System.Windows.Forms.ListBox
    Friend WithEvents lblClusterLabel As System.Windows.Forms.Label
    Friend WithEvents cboCluster As System.Windows.Forms.ComboBox
    Friend WithEvents lblFromLabel As System.Windows.Forms.Label
    Friend WithEvents dtpFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblToLabel As System.Windows.Forms.Label
    Friend WithEvents dtpTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents lblPreviewTitle As System.Windows.Forms.Label
    Friend WithEvents lblRowCount As System.Windows.Forms.Label
    Friend WithEvents dgv As System.Windows.Forms.DataGridView
    Friend WithEvents btnExportCSV As System.Windows.Forms.Button
    Friend WithEvents btnExportPDF As System.Windows.Forms.Button
End Class
