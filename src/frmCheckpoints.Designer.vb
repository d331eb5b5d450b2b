Partial Class frmCheckpoints
    Inherits Form

    Private WithEvents dgv As DataGridView
    Private WithEvents btnRefresh As Button
    Private WithEvents btnRestore As Button
    Private WithEvents btnDelete As Button
    Private WithEvents btnClose As Button
    Private WithEvents lblStatus As Label
    Private WithEvents pnlTop As Panel
    Private WithEvents pnlButtons As Panel
    Private WithEvents lblTitle As Label
    Private WithEvents lblSub As Label

End Class
