''' <summary>
''' Two dark-themed WinForms dashboard controls. The first is a fixed-size tile showing an icon, a
''' large accent-coloured value and a small caption. The second is a horizontal bar that fills part
''' of its width by a percentage. The tile builds its labels once in the constructor and keeps only
''' the value label, so SetValue can change the number later while the caption, icon and accent stay
''' fixed. Both controls draw the same one-pixel grey border when painted.
''' </summary>
Public Class DashboardTile
    Inherits Panel
    Private _label As String
    Private _value As String
    Private _accentHex As String
    Private _icon As String
    ''' <summary>
    ''' This is the only child label kept after construction, and SetValue writes to it.
    ''' </summary>
    Private _valueLabel As Label

    Public Sub New(label As String, value As String, accentHex As String, icon As String)
        _label = label : _value = value : _accentHex = accentHex : _icon = icon
        Me.Size = New Size(178, 90)
        Me.BackColor = ColorTranslator.FromHtml("#22262F")
        Me.Margin = New Padding(0, 0, 10, 10)
        Me.Cursor = Cursors.Default

        Dim topBar As New Panel
        topBar.Height = 3 : topBar.Dock = DockStyle.Top
        ' ColorTranslator.FromHtml must be able to parse accentHex, or the constructor fails here.
        topBar.BackColor = ColorTranslator.FromHtml(accentHex)
        Me.Controls.Add(topBar)

        Dim iconLbl As New Label
        iconLbl.Text = icon : iconLbl.Font = New Font("Segoe UI", 16)
        iconLbl.AutoSize = True : iconLbl.Location = New Point(12, 14)
        iconLbl.BackColor = Color.Transparent
        Me.Controls.Add(iconLbl)

        _valueLabel = New Label
        _valueLabel.Text = value : _valueLabel.Font = New Font("Segoe UI", 22, FontStyle.Bold)
        _valueLabel.ForeColor = ColorTranslator.FromHtml(accentHex)
        _valueLabel.AutoSize = True : _valueLabel.Location = New Point(58, 12)
        _valueLabel.BackColor = Color.Transparent
        Me.Controls.Add(_valueLabel)

        Dim labelLbl As New Label
        labelLbl.Text = label : labelLbl.Font = New Font("Segoe UI", 8)
        labelLbl.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        labelLbl.AutoSize = True : labelLbl.Location = New Point(12, 66)
        labelLbl.BackColor = Color.Transparent
        Me.Controls.Add(labelLbl)

        AddHandler Me.Paint, AddressOf DashboardTile_Paint
    End Sub

    Public Sub SetValue(value As String)
        _valueLabel.Text = value
    End Sub

    Private Sub DashboardTile_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using borderPen As New Pen(ColorTranslator.FromHtml("#2A2E38"), 1)
            ' Width - 1 and Height - 1 keep the right and bottom border lines inside the control,
            ' because DrawRectangle's one-pixel pen reaches one pixel past the given size.
            g.DrawRectangle(borderPen, New Rectangle(0, 0, Width - 1, Height - 1))
        End Using
    End Sub
End Class

Public Class ResourceBar
    Inherits Control
    Private _percent As Integer
    Private _fillColor As Color

    Public Sub New(percent As Integer, fillColor As Color)
        ' The value is clamped once, so -5 becomes 0 and 130 becomes 100. With no setter, the bar
        ' never changes after creation.
        _percent = Math.Max(0, Math.Min(100, percent))
        _fillColor = fillColor
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using bgBrush As New SolidBrush(ColorTranslator.FromHtml("#1A1D23"))
            g.FillRectangle(bgBrush, 0, 0, Width, Height)
        End Using
        If _percent > 0 Then
            ' VB's / divides in Double and CInt rounds half to even. For example, width 150 at 33
            ' percent gives 49.5, which becomes 50.
            Dim fillW As Integer = CInt(Me.Width * _percent / 100)
            Using fillBrush As New SolidBrush(_fillColor)
                g.FillRectangle(fillBrush, 0, 0, fillW, Height)
            End Using
        End If
        Using borderPen As New Pen(ColorTranslator.FromHtml("#2A2E38"), 1)
            g.DrawRectangle(borderPen, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub
End Class
