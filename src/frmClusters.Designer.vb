Partial Class frmClusters
    Inherits System.Windows.Forms.Form

    Friend WithEvents pnlTop As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents pnlActions As Panel
    Friend WithEvents btnAdd As Button
    Friend WithEvents btnEdit As Button
    Friend WithEvents btnDelete As Button
    Friend WithEvents btnPollNow As Button
    Friend WithEvents btnTestConn As Button
    Friend WithEvents lblCount As Label
    Friend WithEvents dgvClusters As DataGridView
    Friend WithEvents colDot As DataGridViewTextBoxColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colFQDN As DataGridViewTextBoxColumn
    Friend WithEvents colDesc As DataGridViewTextBoxColumn
    Friend WithEvents colNodes As DataGridViewTextBoxColumn
    Friend WithEvents colVMs As DataGridViewTextBoxColumn
    Friend WithEvents colStatus As DataGridViewTextBoxColumn
    Friend WithEvents colLastPoll As DataGridViewTextBoxColumn
    Friend WithEvents colActive As DataGridViewTextBoxColumn
    Friend WithEvents colID As DataGridViewTextBoxColumn

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlActions = New System.Windows.Forms.Panel()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnEdit = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnPollNow = New System.Windows.Forms.Button()
        Me.btnTestConn = New System.Windows.Forms.Button()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.dgvClusters = New System.Windows.Forms.DataGridView()
        Me.colDot = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFQDN = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDesc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNodes = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colVMs = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastPoll = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colActive = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pnlTop.SuspendLayout()
        Me.pnlActions.SuspendLayout()
        CType(Me.dgvClusters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        Me.pnlTop.Controls.Add(Me.lblTitle)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Height = 56
        Me.pnlTop.Name = "pnlTop"
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.White
        Me.lblTitle.Location = New System.Drawing.Point(16, 15)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Text = "Cluster Management"
        '
        'pnlActions
        '
        Me.pnlActions.BackColor = System.Drawing.ColorTranslator.FromHtml("#1A1D23")
        Me.pnlActions.Controls.Add(Me.lblCount)
        Me.pnlActions.Controls.Add(Me.btnTestConn)
        Me.pnlActions.Controls.Add(Me.btnPollNow)
        Me.pnlActions.Controls.Add(Me.btnDelete)
        Me.pnlActions.Controls.Add(Me.btnEdit)
        Me.pnlActions.Controls.Add(Me.btnAdd)
        Me.pnlActions.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlActions.Height = 46
        Me.pnlActions.Name = "pnlActions"
        '
        'btnAdd
        '
        Me.btnAdd.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnAdd.Location = New System.Drawing.Point(14, 7)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(120, 32)
        Me.btnAdd.Text = "＋  Add Cluster"
        '
        'btnEdit
        '
        Me.btnEdit.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnEdit.Location = New System.Drawing.Point(140, 7)
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.Size = New System.Drawing.Size(80, 32)
        Me.btnEdit.Text = "✎  Edit"
        '
        'btnDelete
        '
        Me.btnDelete.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnDelete.Location = New System.Drawing.Point(226, 7)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(90, 32)
        Me.btnDelete.Text = "🗑  Delete"
        '
        'btnPollNow
        '
        Me.btnPollNow.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnPollNow.Location = New System.Drawing.Point(322, 7)
        Me.btnPollNow.Name = "btnPollNow"
        Me.btnPollNow.Size = New System.Drawing.Size(100, 32)
        Me.btnPollNow.Text = "⟳  Poll Now"
        '
        'btnTestConn
        '
        Me.btnTestConn.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnTestConn.Location = New System.Drawing.Point(428, 7)
        Me.btnTestConn.Name = "btnTestConn"
        Me.btnTestConn.Size = New System.Drawing.Size(145, 32)
        Me.btnTestConn.Text = "⚡  Test Connection"
        '
        'lblCount
        '
        Me.lblCount.AutoSize = True
        Me.lblCount.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.lblCount.Location = New System.Drawing.Point(586, 14)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Text = ""
        '
        'dgvClusters
        '
        Me.dgvClusters.AllowUserToAddRows = False
        Me.dgvClusters.AllowUserToDeleteRows = False
        Me.dgvClusters.AllowUserToResizeRows = False
        Me.dgvClusters.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvClusters.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.dgvClusters.ColumnHeadersHeight = 36
        Me.dgvClusters.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvClusters.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colDot, Me.colName, Me.colFQDN, Me.colDesc, Me.colNodes, Me.colVMs, Me.colStatus, Me.colLastPoll, Me.colActive, Me.colID})
        Me.dgvClusters.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvClusters.EnableHeadersVisualStyles = False
        Me.dgvClusters.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.dgvClusters.MultiSelect = False
        Me.dgvClusters.Name = "dgvClusters"
        Me.dgvClusters.ReadOnly = True
        Me.dgvClusters.RowHeadersVisible = False
        Me.dgvClusters.RowTemplate.Height = 52
        Me.dgvClusters.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'colDot
        '
        Me.colDot.HeaderText = ""
        Me.colDot.Name = "colDot"
        Me.colDot.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colDot.Width = 20
        '
        'colName
        '
        Me.colName.DefaultCellStyle.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.colName.HeaderText = "CLUSTER NAME"
        Me.colName.Name = "colName"
        Me.colName.Width = 200
        '
        'colFQDN
        '
        Me.colFQDN.HeaderText = "FQDN / HOSTNAME"
        Me.colFQDN.Name = "colFQDN"
        Me.colFQDN.Width = 200
        '
        'colDesc
        '
        Me.colDesc.HeaderText = "DESCRIPTION"
        Me.colDesc.Name = "colDesc"
        Me.colDesc.Width = 160
        '
        'colNodes
        '
        Me.colNodes.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colNodes.HeaderText = "NODES"
        Me.colNodes.Name = "colNodes"
        Me.colNodes.Width = 65
        '
        'colVMs
        '
        Me.colVMs.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colVMs.HeaderText = "VMs"
        Me.colVMs.Name = "colVMs"
        Me.colVMs.Width = 65
        '
        'colStatus
        '
        Me.colStatus.HeaderText = "POLL STATUS"
        Me.colStatus.Name = "colStatus"
        Me.colStatus.Width = 120
        '
        'colLastPoll
        '
        Me.colLastPoll.HeaderText = "LAST POLLED"
        Me.colLastPoll.Name = "colLastPoll"
        Me.colLastPoll.Width = 150
        '
        'colActive
        '
        Me.colActive.HeaderText = "STATE"
        Me.colActive.Name = "colActive"
        Me.colActive.Width = 80
        '
        'colID
        '
        Me.colID.HeaderText = "ID"
        Me.colID.Name = "colID"
        Me.colID.Visible = False
        '
        'frmClusters
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.ColorTranslator.FromHtml("#1A1D23")
        Me.ClientSize = New System.Drawing.Size(1060, 720)
        Me.Controls.Add(Me.dgvClusters)
        Me.Controls.Add(Me.pnlActions)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "frmClusters"
        Me.Text = "Cluster Management"
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.pnlActions.ResumeLayout(False)
        Me.pnlActions.PerformLayout()
        CType(Me.dgvClusters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
