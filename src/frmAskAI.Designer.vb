<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAskAI
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.pnlInput = New System.Windows.Forms.Panel()
        Me.pnlQuestionRow = New System.Windows.Forms.Panel()
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.pnlAnswerBar = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblSubtitle = New System.Windows.Forms.Label()
        Me.lblQuestion = New System.Windows.Forms.Label()
        Me.txtQuestion = New System.Windows.Forms.TextBox()
        Me.btnAsk = New System.Windows.Forms.Button()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.lblSuggestLabel = New System.Windows.Forms.Label()
        Me.flpSuggestions = New System.Windows.Forms.FlowLayoutPanel()
        Me.txtAnswer = New System.Windows.Forms.RichTextBox()
        Me.dgvResults = New System.Windows.Forms.DataGridView()
        Me.pnlTop.SuspendLayout()
        Me.pnlInput.SuspendLayout()
        Me.pnlQuestionRow.SuspendLayout()
        Me.pnlContent.SuspendLayout()
        Me.pnlAnswerBar.SuspendLayout()
        CType(Me.dgvResults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.lblSubtitle)
        Me.pnlTop.Controls.Add(Me.lblTitle)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Height = 66
        Me.pnlTop.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.White
        Me.lblTitle.Location = New System.Drawing.Point(16, 10)
        Me.lblTitle.Text = "Ask AI"
        '
        'lblSubtitle
        '
        Me.lblSubtitle.AutoSize = True
        Me.lblSubtitle.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblSubtitle.ForeColor = System.Drawing.ColorTranslator.FromHtml("#555B66")
        Me.lblSubtitle.Location = New System.Drawing.Point(18, 40)
        Me.lblSubtitle.Text = "Ask questions about your cluster in plain English - powered by Claude"
        '
        'pnlInput
        '
        Me.pnlInput.Controls.Add(Me.flpSuggestions)
        Me.pnlInput.Controls.Add(Me.lblSuggestLabel)
        Me.pnlInput.Controls.Add(Me.pnlQuestionRow)
        Me.pnlInput.Controls.Add(Me.lblQuestion)
        Me.pnlInput.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlInput.Height = 210
        Me.pnlInput.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        Me.pnlInput.Padding = New System.Windows.Forms.Padding(16, 8, 16, 8)
        '
        'lblQuestion
        '
        Me.lblQuestion.AutoSize = True
        Me.lblQuestion.Font = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblQuestion.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.lblQuestion.Location = New System.Drawing.Point(16, 10)
        Me.lblQuestion.Text = "YOUR QUESTION"
        '
        'pnlQuestionRow
        '
        Me.pnlQuestionRow.Controls.Add(Me.txtQuestion)
        Me.pnlQuestionRow.Controls.Add(Me.btnClear)
        Me.pnlQuestionRow.Controls.Add(Me.btnAsk)
        Me.pnlQuestionRow.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlQuestionRow.Height = 36
        Me.pnlQuestionRow.Location = New System.Drawing.Point(16, 26)
        Me.pnlQuestionRow.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        '
        'btnClear
        '
        Me.btnClear.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnClear.Text = "Clear"
        Me.btnClear.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnClear.Size = New System.Drawing.Size(72, 36)
        Me.btnClear.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClear.FlatAppearance.BorderColor = System.Drawing.ColorTranslator.FromHtml("#2A2E38")
        Me.btnClear.BackColor = System.Drawing.ColorTranslator.FromHtml("#22262F")
        Me.btnClear.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.btnClear.Cursor = System.Windows.Forms.Cursors.Hand
        '
        'btnAsk
        '
        Me.btnAsk.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnAsk.Text = "Ask"
        Me.btnAsk.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnAsk.Size = New System.Drawing.Size(100, 36)
        Me.btnAsk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAsk.FlatAppearance.BorderColor = System.Drawing.ColorTranslator.FromHtml("#00D4FF")
        Me.btnAsk.BackColor = System.Drawing.ColorTranslator.FromHtml("#001F2D")
        Me.btnAsk.ForeColor = System.Drawing.ColorTranslator.FromHtml("#00D4FF")
        Me.btnAsk.Cursor = System.Windows.Forms.Cursors.Hand
        '
        'txtQuestion
        '
        Me.txtQuestion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtQuestion.BackColor = System.Drawing.ColorTranslator.FromHtml("#22262F")
        Me.txtQuestion.ForeColor = System.Drawing.Color.White
        Me.txtQuestion.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtQuestion.Font = New System.Drawing.Font("Segoe UI", 11.0!)
        Me.txtQuestion.Text = "e.g. Which VMs are currently stopped?"
        '
        'lblSuggestLabel
        '
        Me.lblSuggestLabel.AutoSize = True
        Me.lblSuggestLabel.Font = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblSuggestLabel.ForeColor = System.Drawing.ColorTranslator.FromHtml("#555B66")
        Me.lblSuggestLabel.Location = New System.Drawing.Point(16, 54)
        Me.lblSuggestLabel.Text = "SUGGESTIONS"
        '
        'flpSuggestions
        '
        Me.flpSuggestions.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.flpSuggestions.Height = 120
        Me.flpSuggestions.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        Me.flpSuggestions.WrapContents = True
        Me.flpSuggestions.AutoScroll = False
        Me.flpSuggestions.Padding = New System.Windows.Forms.Padding(0)
        '
        'pnlAnswerBar
        '
        Me.pnlAnswerBar.Controls.Add(Me.txtAnswer)
        Me.pnlAnswerBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlAnswerBar.Height = 100
        Me.pnlAnswerBar.Padding = New System.Windows.Forms.Padding(8, 8, 16, 8)
        Me.pnlAnswerBar.BackColor = System.Drawing.ColorTranslator.FromHtml("#1A1D23")
        '
        'txtAnswer
        '
        Me.txtAnswer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtAnswer.BackColor = System.Drawing.ColorTranslator.FromHtml("#13151A")
        Me.txtAnswer.ForeColor = System.Drawing.ColorTranslator.FromHtml("#8B95A5")
        Me.txtAnswer.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAnswer.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtAnswer.ReadOnly = True
        Me.txtAnswer.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        '
        'pnlContent
        '
        Me.pnlContent.Controls.Add(Me.dgvResults)
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Padding = New System.Windows.Forms.Padding(16, 4, 16, 16)
        Me.pnlContent.BackColor = System.Drawing.ColorTranslator.FromHtml("#1A1D23")
        '
        'dgvResults
        '
        Me.dgvResults.Dock = System.Windows.Forms.DockStyle.Fill
        '
        'frmAskAI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1100, 700)
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.pnlAnswerBar)
        Me.Controls.Add(Me.pnlInput)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "frmAskAI"
        Me.Text = "Ask AI"
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.pnlQuestionRow.ResumeLayout(False)
        Me.pnlQuestionRow.PerformLayout()
        Me.pnlInput.ResumeLayout(False)
        Me.pnlInput.PerformLayout()
        Me.pnlAnswerBar.ResumeLayout(False)
        Me.pnlContent.ResumeLayout(False)
        CType(Me.dgvResults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlInput As System.Windows.Forms.Panel
    Friend WithEvents pnlQuestionRow As System.Windows.Forms.Panel
    Friend WithEvents pnlContent As System.Windows.Forms.Panel
    Friend WithEvents pnlAnswerBar As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblSubtitle As System.Windows.Forms.Label
    Friend WithEvents lblQuestion As System.Windows.Forms.Label
    Friend WithEvents txtQuestion As System.Windows.Forms.TextBox
    Friend WithEvents btnAsk As System.Windows.Forms.Button
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents lblSuggestLabel As System.Windows.Forms.Label
    Friend WithEvents flpSuggestions As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents txtAnswer As System.Windows.Forms.RichTextBox
    Friend WithEvents dgvResults As System.Windows.Forms.DataGridView
End Class
