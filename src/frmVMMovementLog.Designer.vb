<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmVMMovementLog
    Inherits System.Windows.Forms.Form

    Friend WithEvents pnlTop As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents lblClusterLabel As Label
    Friend WithEvents cboCluster As ComboBox
    Friend WithEvents pnlFilter As Panel
    Friend WithEvents lblFromLabel As Label
    Friend WithEvents dtpFrom As DateTimePicker
    Friend WithEvents lblToLabel As Label
    Friend WithEvents dtpTo As DateTimePicker
    Friend WithEvents txtSearch As TextBox
    Friend WithEvents btnExport As Button
    Friend WithEvents btnClear As Button
    Friend WithEvents lblCount As Label
    Friend WithEvents lblRefreshed As Label
    Friend WithEvents dgvMovements As DataGridView
    Friend WithEvents colIcon As DataGridViewTextBoxColumn
    Friend WithEvents colVM As DataGridViewTextBoxColumn
    Friend WithEvents colSrc As DataGridViewTextBoxColumn
    Friend WithEvents colArrow As DataGridViewTextBoxColumn
    Friend WithEvents colDst As DataGridViewTextBoxColumn
    Friend WithEvents colMoveType As DataGridViewTextBoxColumn
    Friend WithEvents colTime As DataGridViewTextBoxColumn
    Friend WithEvents colNotes As DataGridViewTextBoxColumn

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlTop = New Panel()
        Me.lblTitle = New Label()
        Me.lblClusterLabel = New Label()
        Me.cboCluster = New ComboBox()
        Me.pnlFilter = New Panel()
        Me.lblFromLabel = New Label()
        Me.dtpFrom = New DateTimePicker()
        Me.lblToLabel = New Label()
        Me.dtpTo = New DateTimePicker()
        Me.txtSearch = New TextBox()
        Me.btnExport = New Button()
        Me.btnClear = New Button()
        Me.lblCount = New Label()
        Me.lblRefreshed = New Label()
        Me.dgvMovements = New DataGridView()
        Me.colIcon = New DataGridViewTextBoxColumn()
        Me.colVM = New DataGridViewTextBoxColumn()
        Me.colSrc = New DataGridViewTextBoxColumn()
        Me.colArrow = New DataGridViewTextBoxColumn()
        Me.colDst = New DataGridViewTextBoxColumn()
        Me.colMoveType = New DataGridViewTextBoxColumn()
        Me.colTime = New DataGridViewTextBoxColumn()
        Me.colNotes = New DataGridViewTextBoxColumn()
        Me.pnlTop.SuspendLayout()
        Me.pnlFilter.SuspendLayout()
        CType(Me.dgvMovements, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.Dock = DockStyle.Top
        Me.pnlTop.Height = 56
        Me.pnlTop.BackColor = Color.FromArgb(19, 21, 26)
        Me.pnlTop.Controls.Add(Me.cboCluster)
        Me.pnlTop.Controls.Add(Me.lblClusterLabel)
        Me.pnlTop.Controls.Add(Me.lblTitle)
        Me.pnlTop.Name = "pnlTop"
        '
        'lblTitle
        '
        Me.lblTitle.Text = "VM Movement Log"
        Me.lblTitle.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        Me.lblTitle.ForeColor = Color.White
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New Point(16, 15)
        Me.lblTitle.Name = "lblTitle"
        '
        'lblClusterLabel
        '
        Me.lblClusterLabel.Text = "Cluster:"
        Me.lblClusterLabel.Font = New Font("Segoe UI", 9)
        Me.lblClusterLabel.AutoSize = True
        Me.lblClusterLabel.Location = New Point(310, 19)
        Me.lblClusterLabel.Name = "lblClusterLabel"
        '
        'cboCluster
        '
        Me.cboCluster.Location = New Point(364, 15)
        Me.cboCluster.Size = New Size(200, 26)
        Me.cboCluster.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboCluster.Font = New Font("Segoe UI", 9.5!)
        Me.cboCluster.FlatStyle = FlatStyle.Flat
        Me.cboCluster.Name = "cboCluster"
        '
        'pnlFilter
        '
        Me.pnlFilter.Dock = DockStyle.Top
        Me.pnlFilter.Height = 42
        Me.pnlFilter.BackColor = Color.FromArgb(26, 29, 35)
        Me.pnlFilter.Controls.Add(Me.lblRefreshed)
        Me.pnlFilter.Controls.Add(Me.lblCount)
        Me.pnlFilter.Controls.Add(Me.btnClear)
        Me.pnlFilter.Controls.Add(Me.btnExport)
        Me.pnlFilter.Controls.Add(Me.txtSearch)
        Me.pnlFilter.Controls.Add(Me.dtpTo)
        Me.pnlFilter.Controls.Add(Me.lblToLabel)
        Me.pnlFilter.Controls.Add(Me.dtpFrom)
        Me.pnlFilter.Controls.Add(Me.lblFromLabel)
        Me.pnlFilter.Name = "pnlFilter"
        '
        'lblFromLabel
        '
        Me.lblFromLabel.Text = "From:"
        Me.lblFromLabel.Font = New Font("Segoe UI", 9)
        Me.lblFromLabel.AutoSize = True
        Me.lblFromLabel.Location = New Point(14, 12)
        Me.lblFromLabel.Name = "lblFromLabel"
        '
        'dtpFrom
        '
        Me.dtpFrom.Location = New Point(52, 8)
        Me.dtpFrom.Size = New Size(155, 26)
        Me.dtpFrom.Format = DateTimePickerFormat.Short
        Me.dtpFrom.Name = "dtpFrom"
        '
        'lblToLabel
        '
        Me.lblToLabel.Text = "To:"
        Me.lblToLabel.Font = New Font("Segoe UI", 9)
        Me.lblToLabel.AutoSize = True
        Me.lblToLabel.Location = New Point(218, 12)
        Me.lblToLabel.Name = "lblToLabel"
        '
        'dtpTo
        '
        Me.dtpTo.Location = New Point(240, 8)
        Me.dtpTo.Size = New Size(155, 26)
        Me.dtpTo.Format = DateTimePickerFormat.Short
        Me.dtpTo.Name = "dtpTo"
        '
        'txtSearch
        '
        Me.txtSearch.Location = New Point(410, 8)
        Me.txtSearch.Size = New Size(180, 26)
        Me.txtSearch.Font = New Font("Segoe UI", 9.5!)
        Me.txtSearch.BorderStyle = BorderStyle.FixedSingle
        Me.txtSearch.Name = "txtSearch"
        '
        'btnExport
        '
        Me.btnExport.Text = "📥  Export CSV"
        Me.btnExport.Size = New Size(112, 30)
        Me.btnExport.Location = New Point(604, 6)
        Me.btnExport.Font = New Font("Segoe UI", 8.5!)
        Me.btnExport.Name = "btnExport"
        '
        'btnClear
        '
        Me.btnClear.Text = "✕  Clear"
        Me.btnClear.Size = New Size(80, 30)
        Me.btnClear.Location = New Point(722, 6)
        Me.btnClear.Font = New Font("Segoe UI", 8.5!)
        Me.btnClear.Name = "btnClear"
        '
        'lblCount
        '
        Me.lblCount.Text = ""
        Me.lblCount.Font = New Font("Segoe UI", 8.5!)
        Me.lblCount.AutoSize = True
        Me.lblCount.Location = New Point(814, 12)
        Me.lblCount.Name = "lblCount"
        '
        'lblRefreshed
        '
        Me.lblRefreshed.Text = ""
        Me.lblRefreshed.Font = New Font("Segoe UI", 8)
        Me.lblRefreshed.AutoSize = True
        Me.lblRefreshed.Location = New Point(900, 12)
        Me.lblRefreshed.Name = "lblRefreshed"
        '
        'dgvMovements
        '
        Me.dgvMovements.Dock = DockStyle.Fill
        Me.dgvMovements.BorderStyle = BorderStyle.None
        Me.dgvMovements.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        Me.dgvMovements.RowHeadersVisible = False
        Me.dgvMovements.AllowUserToAddRows = False
        Me.dgvMovements.AllowUserToDeleteRows = False
        Me.dgvMovements.AllowUserToResizeRows = False
        Me.dgvMovements.ReadOnly = True
        Me.dgvMovements.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.dgvMovements.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvMovements.ColumnHeadersHeight = 36
        Me.dgvMovements.RowTemplate.Height = 40
        Me.dgvMovements.Font = New Font("Segoe UI", 9)
        Me.dgvMovements.EnableHeadersVisualStyles = False
        Me.dgvMovements.AllowUserToOrderColumns = True
        Me.dgvMovements.Columns.AddRange(New DataGridViewColumn() {Me.colIcon, Me.colVM, Me.colSrc, Me.colArrow, Me.colDst, Me.colMoveType, Me.colTime, Me.colNotes})
        Me.dgvMovements.Name = "dgvMovements"
        '
        'colIcon
        '
        Me.colIcon.Name = "colIcon"
        Me.colIcon.HeaderText = ""
        Me.colIcon.Width = 30
        Me.colIcon.Resizable = DataGridViewTriState.False
        Me.colIcon.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        '
        'colVM
        '
        Me.colVM.Name = "colVM"
        Me.colVM.HeaderText = "VM NAME"
        Me.colVM.Width = 200
        Me.colVM.DefaultCellStyle.Font = New Font("Segoe UI", 9.5!, FontStyle.Bold)
        '
        'colSrc
        '
        Me.colSrc.Name = "colSrc"
        Me.colSrc.HeaderText = "SOURCE NODE"
        Me.colSrc.Width = 160
        '
        'colArrow
        '
        Me.colArrow.Name = "colArrow"
        Me.colArrow.HeaderText = ""
        Me.colArrow.Width = 24
        Me.colArrow.Resizable = DataGridViewTriState.False
        Me.colArrow.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        '
        'colDst
        '
        Me.colDst.Name = "colDst"
        Me.colDst.HeaderText = "DESTINATION"
        Me.colDst.Width = 160
        '
        'colMoveType
        '
        Me.colMoveType.Name = "colMoveType"
        Me.colMoveType.HeaderText = "MOVE TYPE"
        Me.colMoveType.Width = 130
        '
        'colTime
        '
        Me.colTime.Name = "colTime"
        Me.colTime.HeaderText = "DETECTED AT"
        Me.colTime.Width = 160
        '
        'colNotes
        '
        Me.colNotes.Name = "colNotes"
        Me.colNotes.HeaderText = "NOTES"
        Me.colNotes.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        '
        'frmVMMovementLog
        '
        Me.AutoScaleDimensions = New SizeF(7!, 15!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.BackColor = Color.FromArgb(26, 29, 35)
        Me.ClientSize = New Size(1060, 720)
        Me.Font = New Font("Segoe UI", 9)
        Me.Name = "frmVMMovementLog"
        Me.Text = "VM Movement Log"
        Me.Controls.Add(Me.dgvMovements)
        Me.Controls.Add(Me.pnlFilter)
        Me.Controls.Add(Me.pnlTop)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.pnlFilter.ResumeLayout(False)
        Me.pnlFilter.PerformLayout()
        CType(Me.dgvMovements, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
