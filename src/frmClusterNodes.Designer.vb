Partial Class frmClusterNodes
    Inherits System.Windows.Forms.Form

    Private _clusterCombo As ComboBox
    Private _nodeGrid As DataGridView
    Private _lblNodeCount As Label
    Private _lblLastRefresh As Label
    Private _contextMenu As ContextMenuStrip

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'frmClusterNodes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.ColorTranslator.FromHtml("#1A1D23")
        Me.ClientSize = New System.Drawing.Size(1060, 720)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "frmClusterNodes"
        Me.Text = "Node Health"
        Me.ResumeLayout(False)

    End Sub

End Class
