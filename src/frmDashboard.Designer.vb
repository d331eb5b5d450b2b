Partial Class frmDashboard
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' frmDashboard
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = ColorTranslator.FromHtml("#1A1D23")
        ClientSize = New Size(1060, 720)
        Font = New Font("Segoe UI", 9F)
        Name = "frmDashboard"
        Text = "Dashboard"
        ResumeLayout(False)

    End Sub

End Class
