<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmVMList
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()

        Me.pnlTop = New Panel()
        Me.lblTitle = New Label()
        Me.lblClusterLabel = New Label()
        Me.cboCluster = New ComboBox()
        Me.lblNodeLabel = New Label()
        Me.cboNode = New ComboBox()
        Me.txtSearch = New TextBox()
        Me.pnlActions = New Panel()
        Me.btnStart = New Button()
        Me.btnStop = New Button()
        Me.btnPause = New Button()
        Me.btnSave = New Button()
        Me.btnCheckpoint = New Button()
        Me.btnMigrate = New Button()
        Me.btnConsole = New Button()
        Me.lblCount = New Label()
        Me.lblRefreshed = New Label()
        Me.dgvVMs = New DataGridView()
        Me.colDot = New DataGridViewTextBoxColumn()
        Me.colName = New DataGridViewTextBoxColumn()
        Me.colState = New DataGridViewTextBoxColumn()
        Me.colNode = New DataGridViewTextBoxColumn()
        Me.colCPU = New DataGridViewTextBoxColumn()
        Me.colMem = New DataGridViewTextBoxColumn()
        Me.colVCPU = New DataGridViewTextBoxColumn()
        Me.colGen = New DataGridViewTextBoxColumn()
        Me.colUpdated = New DataGridViewTextBoxColumn()
        Me.colGUID = New DataGridViewTextBoxColumn()
        Me.ctxVM = New ContextMenuStrip(Me.components)
        Me.mnuStart = New ToolStripMenuItem()
        Me.mnuStop = New ToolStripMenuItem()
        Me.mnuPause = New ToolStripMenuItem()
        Me.mnuSave = New ToolStripMenuItem()
        Me.mnuResume = New ToolStripMenuItem()
        Me.mnuForceOff = New ToolStripMenuItem()
        Me.mnuSep1 = New ToolStripSeparator()
        Me.mnuCheckpoint = New ToolStripMenuItem()
        Me.mnuMigrate = New ToolStripMenuItem()
        Me.mnuSep2 = New ToolStripSeparator()
        Me.mnuConsole = New ToolStripMenuItem()
        Me.mnuViewCheckpoints = New ToolStripMenuItem()
        Me.mnuViewMovement = New ToolStripMenuItem()
        Me.mnuDetails = New ToolStripMenuItem()

        Me.pnlTop.SuspendLayout()
        Me.pnlActions.SuspendLayout()
        CType(Me.dgvVMs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ctxVM.SuspendLayout()
        Me.SuspendLayout()

        ' pnlTop
        Me.pnlTop.Dock = DockStyle.Top
        Me.pnlTop.Height = 56
        Me.pnlTop.BackColor = ColorTranslator.FromHtml("#13151A")
        Me.pnlTop.Controls.Add(Me.txtSearch)
        Me.pnlTop.Controls.Add(Me.cboNode)
        Me.pnlTop.Controls.Add(Me.lblNodeLabel)
        Me.pnlTop.Controls.Add(Me.cboCluster)
        Me.pnlTop.Controls.Add(Me.lblClusterLabel)
        Me.pnlTop.Controls.Add(Me.lblTitle)
        Me.pnlTop.Name = "pnlTop"

        ' lblTitle
        Me.lblTitle.Text = "Virtual Machines"
        Me.lblTitle.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        Me.lblTitle.ForeColor = Color.White
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New Point(16, 15)
        Me.lblTitle.Name = "lblTitle"

        ' lblClusterLabel
        Me.lblClusterLabel.Text = "Cluster:"
        Me.lblClusterLabel.Font = New Font("Segoe UI", 9)
        Me.lblClusterLabel.AutoSize = True
        Me.lblClusterLabel.Location = New Point(220, 19)
        Me.lblClusterLabel.Name = "lblClusterLabel"

        ' cboCluster
        Me.cboCluster.Location = New Point(274, 15)
        Me.cboCluster.Size = New Size(200, 26)
        Me.cboCluster.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboCluster.Font = New Font("Segoe UI", 9.5)
        Me.cboCluster.FlatStyle = FlatStyle.Flat
        Me.cboCluster.Name = "cboCluster"

        ' lblNodeLabel
        Me.lblNodeLabel.Text = "Node:"
        Me.lblNodeLabel.Font = New Font("Segoe UI", 9)
        Me.lblNodeLabel.AutoSize = True
        Me.lblNodeLabel.Location = New Point(488, 19)
        Me.lblNodeLabel.Name = "lblNodeLabel"

        ' cboNode
        Me.cboNode.Location = New Point(530, 15)
        Me.cboNode.Size = New Size(170, 26)
        Me.cboNode.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboNode.Font = New Font("Segoe UI", 9.5)
        Me.cboNode.FlatStyle = FlatStyle.Flat
        Me.cboNode.Name = "cboNode"

        ' txtSearch
        Me.txtSearch.Location = New Point(716, 15)
        Me.txtSearch.Size = New Size(180, 26)
        Me.txtSearch.Font = New Font("Segoe UI", 9.5)
        Me.txtSearch.BorderStyle = BorderStyle.FixedSingle
        Me.txtSearch.Name = "txtSearch"

        ' pnlActions
        Me.pnlActions.Dock = DockStyle.Top
        Me.pnlActions.Height = 42
        Me.pnlActions.BackColor = ColorTranslator.FromHtml("#1A1D23")
        Me.pnlActions.Controls.Add(Me.lblRefreshed)
        Me.pnlActions.Controls.Add(Me.lblCount)
        Me.pnlActions.Controls.Add(Me.btnConsole)
        Me.pnlActions.Controls.Add(Me.btnMigrate)
        Me.pnlActions.Controls.Add(Me.btnCheckpoint)
        Me.pnlActions.Controls.Add(Me.btnSave)
        Me.pnlActions.Controls.Add(Me.btnPause)
        Me.pnlActions.Controls.Add(Me.btnStop)
        Me.pnlActions.Controls.Add(Me.btnStart)
        Me.pnlActions.Name = "pnlActions"

        ' btnStart
        Me.btnStart.Text = "▶  Start"
        Me.btnStart.Size = New Size(90, 30)
        Me.btnStart.Location = New Point(14, 6)
        Me.btnStart.Font = New Font("Segoe UI", 8.5)
        Me.btnStart.Name = "btnStart"

        ' btnStop
        Me.btnStop.Text = "⏹  Stop"
        Me.btnStop.Size = New Size(90, 30)
        Me.btnStop.Location = New Point(110, 6)
        Me.btnStop.Font = New Font("Segoe UI", 8.5)
        Me.btnStop.Name = "btnStop"

        ' btnPause
        Me.btnPause.Text = "⏸  Pause"
        Me.btnPause.Size = New Size(90, 30)
        Me.btnPause.Location = New Point(206, 6)
        Me.btnPause.Font = New Font("Segoe UI", 8.5)
        Me.btnPause.Name = "btnPause"

        ' btnSave
        Me.btnSave.Text = "💾  Save"
        Me.btnSave.Size = New Size(90, 30)
        Me.btnSave.Location = New Point(302, 6)
        Me.btnSave.Font = New Font("Segoe UI", 8.5)
        Me.btnSave.Name = "btnSave"

        ' btnCheckpoint
        Me.btnCheckpoint.Text = "📷  Checkpoint"
        Me.btnCheckpoint.Size = New Size(115, 30)
        Me.btnCheckpoint.Location = New Point(398, 6)
        Me.btnCheckpoint.Font = New Font("Segoe UI", 8.5)
        Me.btnCheckpoint.Name = "btnCheckpoint"

        ' btnMigrate
        Me.btnMigrate.Text = "⇄  Migrate"
        Me.btnMigrate.Size = New Size(100, 30)
        Me.btnMigrate.Location = New Point(519, 6)
        Me.btnMigrate.Font = New Font("Segoe UI", 8.5)
        Me.btnMigrate.Name = "btnMigrate"

        ' btnConsole
        Me.btnConsole.Text = "🖥  Console"
        Me.btnConsole.Size = New Size(100, 30)
        Me.btnConsole.Location = New Point(625, 6)
        Me.btnConsole.Font = New Font("Segoe UI", 8.5)
        Me.btnConsole.Name = "btnConsole"

        ' lblCount
        Me.lblCount.Text = ""
        Me.lblCount.Font = New Font("Segoe UI", 8.5)
        Me.lblCount.AutoSize = True
        Me.lblCount.Location = New Point(736, 13)
        Me.lblCount.Name = "lblCount"

        ' lblRefreshed
        Me.lblRefreshed.Text = ""
        Me.lblRefreshed.Font = New Font("Segoe UI", 8)
        Me.lblRefreshed.AutoSize = True
        Me.lblRefreshed.Location = New Point(826, 13)
        Me.lblRefreshed.Name = "lblRefreshed"

        ' dgvVMs
        Me.dgvVMs.Dock = DockStyle.Fill
        Me.dgvVMs.BorderStyle = BorderStyle.None
        Me.dgvVMs.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        Me.dgvVMs.RowHeadersVisible = False
        Me.dgvVMs.AllowUserToAddRows = False
        Me.dgvVMs.AllowUserToDeleteRows = False
        Me.dgvVMs.AllowUserToResizeRows = False
        Me.dgvVMs.ReadOnly = True
        Me.dgvVMs.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.dgvVMs.MultiSelect = False
        Me.dgvVMs.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvVMs.ColumnHeadersHeight = 36
        Me.dgvVMs.RowTemplate.Height = 48
        Me.dgvVMs.Font = New Font("Segoe UI", 9)
        Me.dgvVMs.EnableHeadersVisualStyles = False
        Me.dgvVMs.ContextMenuStrip = Me.ctxVM
        Me.dgvVMs.Columns.AddRange(New DataGridViewColumn() {
            Me.colDot, Me.colName, Me.colState, Me.colNode,
            Me.colCPU, Me.colMem, Me.colVCPU, Me.colGen,
            Me.colUpdated, Me.colGUID})
        Me.dgvVMs.Name = "dgvVMs"

        Me.colDot.Name = "colDot" : Me.colDot.HeaderText = "" : Me.colDot.Width = 20
        Me.colDot.Resizable = DataGridViewTriState.False

        Me.colName.Name = "colName" : Me.colName.HeaderText = "VM NAME" : Me.colName.Width = 220
        Me.colName.DefaultCellStyle.Font = New Font("Segoe UI", 9.5, FontStyle.Bold)

        Me.colState.Name = "colState" : Me.colState.HeaderText = "STATE" : Me.colState.Width = 100
        Me.colNode.Name = "colNode" : Me.colNode.HeaderText = "HOST NODE" : Me.colNode.Width = 160
        Me.colCPU.Name = "colCPU" : Me.colCPU.HeaderText = "CPU" : Me.colCPU.Width = 110
        Me.colMem.Name = "colMem" : Me.colMem.HeaderText = "MEMORY" : Me.colMem.Width = 110
        Me.colVCPU.Name = "colVCPU" : Me.colVCPU.HeaderText = "vCPUs" : Me.colVCPU.Width = 60
        Me.colVCPU.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        Me.colGen.Name = "colGen" : Me.colGen.HeaderText = "GEN" : Me.colGen.Width = 50
        Me.colGen.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        Me.colUpdated.Name = "colUpdated" : Me.colUpdated.HeaderText = "LAST SEEN"
        Me.colUpdated.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.colGUID.Name = "colGUID" : Me.colGUID.HeaderText = "GUID" : Me.colGUID.Visible = False

        ' ctxVM
        Me.ctxVM.BackColor = ColorTranslator.FromHtml("#22262F")
        Me.ctxVM.Font = New Font("Segoe UI", 9)
        Me.ctxVM.Items.AddRange(New ToolStripItem() {
            Me.mnuStart, Me.mnuStop, Me.mnuPause, Me.mnuSave,
            Me.mnuResume, Me.mnuForceOff,
            Me.mnuSep1, Me.mnuCheckpoint, Me.mnuMigrate,
            Me.mnuSep2, Me.mnuConsole,
            Me.mnuViewCheckpoints, Me.mnuViewMovement, Me.mnuDetails})
        Me.ctxVM.Name = "ctxVM"

        Me.mnuStart.Text = "▶  Start VM" : Me.mnuStart.Name = "mnuStart"
        Me.mnuStart.ForeColor = ColorTranslator.FromHtml("#00CC66")
        Me.mnuStop.Text = "⏹  Shut Down" : Me.mnuStop.Name = "mnuStop"
        Me.mnuStop.ForeColor = ColorTranslator.FromHtml("#FF4444")
        Me.mnuPause.Text = "⏸  Pause VM" : Me.mnuPause.Name = "mnuPause"
        Me.mnuPause.ForeColor = ColorTranslator.FromHtml("#FFB300")
        Me.mnuSave.Text = "💾  Save State" : Me.mnuSave.Name = "mnuSave"
        Me.mnuSave.ForeColor = Color.White
        Me.mnuResume.Text = "🔄  Resume VM" : Me.mnuResume.Name = "mnuResume"
        Me.mnuResume.ForeColor = ColorTranslator.FromHtml("#00CC66")
        Me.mnuForceOff.Text = "⚡  Force Off" : Me.mnuForceOff.Name = "mnuForceOff"
        Me.mnuForceOff.ForeColor = ColorTranslator.FromHtml("#FF4444")
        Me.mnuSep1.Name = "mnuSep1"
        Me.mnuCheckpoint.Text = "📷  Create Checkpoint" : Me.mnuCheckpoint.Name = "mnuCheckpoint"
        Me.mnuCheckpoint.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        Me.mnuMigrate.Text = "⇄  Migrate..." : Me.mnuMigrate.Name = "mnuMigrate"
        Me.mnuMigrate.ForeColor = ColorTranslator.FromHtml("#9B59B6")
        Me.mnuSep2.Name = "mnuSep2"
        Me.mnuConsole.Text = "🖥  Connect to Console" : Me.mnuConsole.Name = "mnuConsole"
        Me.mnuConsole.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        Me.mnuViewCheckpoints.Text = "📷  View Checkpoints..." : Me.mnuViewCheckpoints.Name = "mnuViewCheckpoints"
        Me.mnuViewCheckpoints.ForeColor = Color.White
        Me.mnuViewMovement.Text = "📋  View Movement History" : Me.mnuViewMovement.Name = "mnuViewMovement"
        Me.mnuViewMovement.ForeColor = Color.White
        Me.mnuDetails.Text = "🔍  VM Details" : Me.mnuDetails.Name = "mnuDetails"
        Me.mnuDetails.ForeColor = Color.White

        ' Form
        Me.AutoScaleDimensions = New SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        Me.ClientSize = New Size(1060, 720)
        Me.Font = New Font("Segoe UI", 9)
        Me.Name = "frmVMList"
        Me.Text = "Virtual Machines"
        Me.Controls.Add(Me.dgvVMs)
        Me.Controls.Add(Me.pnlActions)
        Me.Controls.Add(Me.pnlTop)

        Me.pnlTop.ResumeLayout(False) : Me.pnlTop.PerformLayout()
        Me.pnlActions.ResumeLayout(False) : Me.pnlActions.PerformLayout()
        CType(Me.dgvVMs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ctxVM.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents pnlTop As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents lblClusterLabel As Label
    Friend WithEvents cboCluster As ComboBox
    Friend WithEvents lblNodeLabel As Label
    Friend WithEvents cboNode As ComboBox
    Friend WithEvents txtSearch As TextBox
    Friend WithEvents pnlActions As Panel
    Friend WithEvents btnStart As Button
    Friend WithEvents btnStop As Button
    Friend WithEvents btnPause As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCheckpoint As Button
    Friend WithEvents btnMigrate As Button
    Friend WithEvents btnConsole As Button
    Friend WithEvents lblCount As Label
    Friend WithEvents lblRefreshed As Label
    Friend WithEvents dgvVMs As DataGridView
    Friend WithEvents colDot As DataGridViewTextBoxColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colState As DataGridViewTextBoxColumn
    Friend WithEvents colNode As DataGridViewTextBoxColumn
    Friend WithEvents colCPU As DataGridViewTextBoxColumn
    Friend WithEvents colMem As DataGridViewTextBoxColumn
    Friend WithEvents colVCPU As DataGridViewTextBoxColumn
    Friend WithEvents colGen As DataGridViewTextBoxColumn
    Friend WithEvents colUpdated As DataGridViewTextBoxColumn
    Friend WithEvents colGUID As DataGridViewTextBoxColumn
    Friend WithEvents ctxVM As ContextMenuStrip
    Friend WithEvents mnuStart As ToolStripMenuItem
    Friend WithEvents mnuStop As ToolStripMenuItem
    Friend WithEvents mnuPause As ToolStripMenuItem
    Friend WithEvents mnuSave As ToolStripMenuItem
    Friend WithEvents mnuResume As ToolStripMenuItem
    Friend WithEvents mnuForceOff As ToolStripMenuItem
    Friend WithEvents mnuSep1 As ToolStripSeparator
    Friend WithEvents mnuCheckpoint As ToolStripMenuItem
    Friend WithEvents mnuMigrate As ToolStripMenuItem
    Friend WithEvents mnuSep2 As ToolStripSeparator
    Friend WithEvents mnuConsole As ToolStripMenuItem
    Friend WithEvents mnuViewCheckpoints As ToolStripMenuItem
    Friend WithEvents mnuViewMovement As ToolStripMenuItem
    Friend WithEvents mnuDetails As ToolStripMenuItem
End Class
