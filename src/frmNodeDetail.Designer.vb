Partial Class frmNodeDetail
    Inherits System.Windows.Forms.Form

    ' ─── UI controls ─────────────────────────────────────────────────────────

    Private Sub InitializeComponent()
        Me.SuspendLayout()

        Me.BackColor         = ColorTranslator.FromHtml("#1A1D23")
        Me.ClientSize        = New Size(600, 560)
        Me.FormBorderStyle   = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox       = False
        Me.MinimizeBox       = False
        Me.StartPosition     = FormStartPosition.CenterParent
        Me.Font              = New Font("Segoe UI", 9)

        ' Header panel
        Dim headerPanel        As New Panel
        headerPanel.Dock       = DockStyle.Top
        headerPanel.Height     = 64
        headerPanel.BackColor  = ColorTranslator.FromHtml("#13151A")

        lblNodeName            = New Label
        lblNodeName.Text       = "Node"
        lblNodeName.Font       = New Font("Segoe UI", 14, FontStyle.Bold)
        lblNodeName.ForeColor  = ColorTranslator.FromHtml("#00D4FF")
        lblNodeName.AutoSize   = True
        lblNodeName.Location   = New Point(16, 10)

        lblState               = New Label
        lblState.Text          = "—"
        lblState.Font          = New Font("Segoe UI", 9, FontStyle.Bold)
        lblState.AutoSize      = True
        lblState.Location      = New Point(16, 38)

        headerPanel.Controls.AddRange({lblNodeName, lblState})

        ' Info rows
        Dim AddInfoRow = Sub(caption As String, valueLabel As Label, yp As Integer)
                             Dim capLbl        As New Label
                             capLbl.Text       = caption
                             capLbl.Font       = New Font("Segoe UI", 8, FontStyle.Bold)
                             capLbl.ForeColor  = ColorTranslator.FromHtml("#555B66")
                             capLbl.AutoSize   = True
                             capLbl.Location   = New Point(16, yp)
                             Me.Controls.Add(capLbl)

                             valueLabel.Font       = New Font("Segoe UI", 9)
                             valueLabel.ForeColor  = Color.White
                             valueLabel.AutoSize   = True
                             valueLabel.Location   = New Point(160, yp)
                             Me.Controls.Add(valueLabel)
                         End Sub

        lblCluster   = New Label
        lblOSVersion = New Label
        lblCPU       = New Label
        lblMemory    = New Label
        lblUptime    = New Label
        lblLastSeen  = New Label
        lblVMCount   = New Label

        AddInfoRow("Cluster:",     lblCluster,   78)
        AddInfoRow("OS Version:",  lblOSVersion, 100)
        AddInfoRow("CPU Usage:",   lblCPU,       122)

        pbarCPU          = New ProgressBar
        pbarCPU.Location = New Point(160, 140)
        pbarCPU.Size     = New Size(400, 10)
        pbarCPU.Style    = ProgressBarStyle.Continuous
        pbarCPU.Maximum  = 100

        AddInfoRow("Memory:",   lblMemory, 160)

        pbarMem          = New ProgressBar
        pbarMem.Location = New Point(160, 178)
        pbarMem.Size     = New Size(400, 10)
        pbarMem.Style    = ProgressBarStyle.Continuous
        pbarMem.Maximum  = 100

        AddInfoRow("Uptime:",    lblUptime,   198)
        AddInfoRow("Last Seen:", lblLastSeen, 220)

        ' VM section header
        Dim vmHeader       As New Label
        vmHeader.Text      = "VIRTUAL MACHINES ON THIS NODE"
        vmHeader.Font      = New Font("Segoe UI", 8, FontStyle.Bold)
        vmHeader.ForeColor = ColorTranslator.FromHtml("#555B66")
        vmHeader.AutoSize  = True
        vmHeader.Location  = New Point(16, 248)

        lblVMCount           = New Label
        lblVMCount.Text      = ""
        lblVMCount.Font      = New Font("Segoe UI", 8)
        lblVMCount.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblVMCount.AutoSize  = True
        lblVMCount.Location  = New Point(300, 248)

        ' VM DataGridView
        dgvVMs                                          = New DataGridView
        dgvVMs.Location                                 = New Point(16, 268)
        dgvVMs.Size                                     = New Size(564, 200)
        dgvVMs.BackgroundColor                          = ColorTranslator.FromHtml("#22262F")
        dgvVMs.BorderStyle                              = BorderStyle.None
        dgvVMs.RowHeadersVisible                        = False
        dgvVMs.AllowUserToAddRows                       = False
        dgvVMs.ReadOnly                                 = True
        dgvVMs.SelectionMode                            = DataGridViewSelectionMode.FullRowSelect
        dgvVMs.EnableHeadersVisualStyles                = False
        dgvVMs.ColumnHeadersDefaultCellStyle.BackColor  = ColorTranslator.FromHtml("#13151A")
        dgvVMs.ColumnHeadersDefaultCellStyle.ForeColor  = ColorTranslator.FromHtml("#8B95A5")
        dgvVMs.ColumnHeadersDefaultCellStyle.Font       = New Font("Segoe UI", 8, FontStyle.Bold)
        dgvVMs.DefaultCellStyle.BackColor               = ColorTranslator.FromHtml("#22262F")
        dgvVMs.DefaultCellStyle.ForeColor               = Color.White
        dgvVMs.DefaultCellStyle.SelectionBackColor      = ColorTranslator.FromHtml("#001F2D")
        dgvVMs.Font                                     = New Font("Segoe UI", 9)
        dgvVMs.GridColor                                = ColorTranslator.FromHtml("#2A2E38")
        dgvVMs.CellBorderStyle                          = DataGridViewCellBorderStyle.SingleHorizontal

        For Each col In {("VM Name", 200), ("State", 80), ("CPU", 70), ("Memory", 80), ("vCPUs", 60)}
            Dim c As New DataGridViewTextBoxColumn
            c.HeaderText = col.Item1 : c.Width = col.Item2
            dgvVMs.Columns.Add(c)
        Next

        ' Buttons
        btnRefresh           = New Button
        btnRefresh.Text      = "↻ Refresh"
        btnRefresh.Location  = New Point(16, 478)
        btnRefresh.Size      = New Size(90, 30)
        btnRefresh.FlatStyle = FlatStyle.Flat
        btnRefresh.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#2A2E38")
        btnRefresh.BackColor = ColorTranslator.FromHtml("#22262F")
        btnRefresh.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        btnRefresh.Font      = New Font("Segoe UI", 9)
        btnRefresh.Cursor    = Cursors.Hand

        btnClose             = New Button
        btnClose.Text        = "Close"
        btnClose.Location    = New Point(490, 478)
        btnClose.Size        = New Size(90, 30)
        btnClose.FlatStyle   = FlatStyle.Flat
        btnClose.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#00D4FF")
        btnClose.BackColor   = ColorTranslator.FromHtml("#001F2D")
        btnClose.ForeColor   = ColorTranslator.FromHtml("#00D4FF")
        btnClose.Font        = New Font("Segoe UI", 9, FontStyle.Bold)
        btnClose.Cursor      = Cursors.Hand

        Me.Controls.AddRange({headerPanel, pbarCPU, pbarMem, vmHeader, lblVMCount, dgvVMs, btnRefresh, btnClose})

        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ' ─── Designer fields ─────────────────────────────────────────────────────

    Friend WithEvents lblNodeName  As Label
    Friend WithEvents lblState     As Label
    Friend WithEvents lblCluster   As Label
    Friend WithEvents lblOSVersion As Label
    Friend WithEvents lblCPU       As Label
    Friend WithEvents pbarCPU      As ProgressBar
    Friend WithEvents lblMemory    As Label
    Friend WithEvents pbarMem      As ProgressBar
    Friend WithEvents lblUptime    As Label
    Friend WithEvents lblLastSeen  As Label
    Friend WithEvents lblVMCount   As Label
    Friend WithEvents dgvVMs       As DataGridView
    Friend WithEvents btnRefresh   As Button
    Friend WithEvents btnClose     As Button

End Class
