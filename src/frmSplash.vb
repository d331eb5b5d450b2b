' Shows a borderless, custom-painted startup screen that fades in, steps through a scripted
' licence check and database test, then fades out and closes with a dialog result. Two timers
' drive it: one raises opacity after load, the other advances a step counter that updates the
' status text, progress percentage and licence field. Every tick invalidates the form, and OnPaint
' redraws the whole surface from those fields without changing them. A licence failure at step 6
' ends the sequence early with Cancel, while step 20 starts a separate fade-out timer that closes
' with OK.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class frmSplash
    Inherits Form

    ''' <summary>
    ''' Runs only during fade-in and stops once opacity reaches full.
    ''' </summary>
    Private ReadOnly _fadeTimer As New Timer
    Private ReadOnly _progressTimer As New Timer
    Private _progress As Integer = 0
    ''' <summary>
    ''' Current fade-in level on a 0–255 scale, mapped to Opacity as _alpha / 255.
    ''' </summary>
    Private _alpha As Integer = 0
    Private _fadingIn As Boolean = True
    Private _done As Boolean = False
    Private _status As String = "Initialising..."
    ''' <summary>
    ''' Stays Nothing until step 6, so OnPaint shows a placeholder instead of the licence status
    ''' until then.
    ''' </summary>
    Private _licence As LicenceInfo = Nothing
    ''' <summary>
    ''' Share of the progress bar to fill; OnPaint scales it to the bar's pixel width.
    ''' </summary>
    Private _progressPct As Integer = 0
    ''' <summary>
    ''' Counts progress ticks; only specific counts trigger a stage, and the rest just repaint.
    ''' </summary>
    Private _step As Integer = 0

    Public Sub New()
        ' With no border the client area matches the 560×320 size, so the fixed positions used in
        ' OnPaint fall inside it.
        FormBorderStyle = FormBorderStyle.None
        Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Size = New Size(560, 320)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = ColorTranslator.FromHtml("#1A1D23")
        DoubleBuffered = True
        TopMost = True
        ' UserPaint with AllPaintingInWmPaint routes all drawing through OnPaint, and double
        ' buffering avoids flicker from the frequent Invalidate calls.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' Start fully transparent so the form does not flash opaque before the first fade tick.
        Opacity = 0

        ' At +18 alpha per 16 ms tick the fade-in reaches 255 on the 15th tick (14 × 18 = 252),
        ' roughly 240 ms.
        _fadeTimer.Interval = 16
        AddHandler _fadeTimer.Tick, AddressOf FadeTick
        _fadeTimer.Start()

        ' At 80 ms per step, the licence check at step 6 runs after about 0.48 s and step 20
        ' arrives after about 1.6 s.
        _progressTimer.Interval = 80
        AddHandler _progressTimer.Tick, AddressOf ProgressTick
        _progressTimer.Start()
    End Sub

    Private Sub FadeTick(sender As Object, e As EventArgs)
        If _fadingIn Then
            ' Math.Min clamps the last step, so 252 + 18 becomes 255 rather than 270.
            _alpha = Math.Min(255, _alpha + 18)
            Opacity = _alpha / 255.0
            If _alpha >= 255 Then
                _fadingIn = False
                _fadeTimer.Stop()
            End If
        End If
        ' Repaint is requested on every tick, including the one that stops the timer.
        Invalidate()
    End Sub

    Private Sub ProgressTick(sender As Object, e As EventArgs)
        _step += 1
        ' Stages fire at steps 3, 6, 10, 13, 17 and 20; ticks in between leave the fields
        ' unchanged.
        Select Case _step
            Case 3
                _status = "Checking licence..."
                _progressPct = 20
            Case 6
                _licence = LicenceManager.LoadLicence()
                ' Either an invalid or an expired licence takes the failure path.
                If Not _licence.IsValid OrElse _licence.IsExpired Then
                    _status = "Licence invalid or expired"
                    _progressPct = 100
                    ' Stopping the timer first keeps later ticks from running further stages while
                    ' the form closes.
                    _progressTimer.Stop()
                    System.Threading.Thread.Sleep(1200)
                    LicenceManager.ShowExpiredMessage()
                    ' Cancel lets the code that showed the splash tell a licence failure apart
                    ' from the OK set after a normal finish.
                    DialogResult = Windows.Forms.DialogResult.Cancel
                    Close()
                    ' Return skips the final Invalidate because the form is closing.
                    Return
                Else
                    _status = $"Licence OK — {_licence.LicenceType}"
                    _progressPct = 40
                End If
            Case 10
                _status = "Connecting to database..."
                _progressPct = 60
            Case 13
                Dim connected = DatabaseManager.TestConnection()
                ' A failed connection only changes the message and holds the bar at 65%; the
                ' sequence still continues to the later steps.
                If Not connected Then
                    _status = "Database connection failed"
                    _progressPct = 65
                Else
                    _status = "Database connected"
                    _progressPct = 80
                End If
            Case 17
                _status = "Loading..."
                _progressPct = 95
            Case 20
                _progressPct = 100
                _status = "Ready"
                _progressTimer.Stop()
                ' Hold at 100% for one last frame then auto fade out
                Dim fadeOutTimer = New Timer With {.Interval = 16}
                AddHandler fadeOutTimer.Tick, Sub(s2, e2)
                                                  ' Each 16 ms tick lowers opacity by 0.07, so from
                                                  ' full it takes about 15 ticks (1 / 0.07 ≈ 14.3) to
                                                  ' reach 0; Math.Max keeps it from going negative.
                                                  Opacity = Math.Max(0, Opacity - 0.07)
                                                  If Opacity <= 0 Then
                                                      fadeOutTimer.Stop()
                                                      DialogResult = Windows.Forms.DialogResult.OK
                                                      Close()
                                                  End If
                                              End Sub
                fadeOutTimer.Start()
        End Select
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        Dim w = ClientSize.Width
        Dim h = ClientSize.Height

        ' ── Background gradient ──
        Using bgGrad = New LinearGradientBrush(
            New Rectangle(0, 0, w, h),
            ColorTranslator.FromHtml("#1A1D23"),
            ColorTranslator.FromHtml("#0D0F14"),
            LinearGradientMode.ForwardDiagonal)
            g.FillRectangle(bgGrad, 0, 0, w, h)
        End Using

        ' ── Left accent bar ──
        Using accentBrush = New SolidBrush(ColorTranslator.FromHtml("#00D4FF"))
            g.FillRectangle(accentBrush, 0, 0, 4, h)
        End Using

        ' ── Subtle grid lines ──
        Using gridPen = New Pen(Color.FromArgb(12, 255, 255, 255))
            ' Lines run every 40 px including both edges, so a 560×320 client gets 15 vertical
            ' lines and 9 horizontal ones.
            For x = 0 To w Step 40
                g.DrawLine(gridPen, x, 0, x, h)
            Next
            For y = 0 To h Step 40
                g.DrawLine(gridPen, 0, y, w, y)
            Next
        End Using

        ' ── Top-right glow circle ──
        Using path = New GraphicsPath()
            ' The 280 px circle starts 180 px from the right edge and 80 px above the top, so only
            ' its lower-left part shows inside the form.
            path.AddEllipse(w - 180, -80, 280, 280)
            Using glow = New PathGradientBrush(path)
                ' The brush fades from this faint centre colour to transparent at the ellipse
                ' edge.
                glow.CenterColor = Color.FromArgb(20, 0, 212, 255)
                glow.SurroundColors = {Color.Transparent}
                g.FillPath(glow, path)
            End Using
        End Using

        ' ── App icon placeholder circle ──
        Dim iconY = 52

        Using iconBg = New SolidBrush(Color.FromArgb(30, 0, 212, 255))
            g.FillEllipse(iconBg, 32, iconY - 8, 56, 56)
        End Using
        Using iconBorder = New Pen(ColorTranslator.FromHtml("#00D4FF"), 1.5F)
            g.DrawEllipse(iconBorder, 32, iconY - 8, 56, 56)
        End Using
        Using iconBrush = New SolidBrush(ColorTranslator.FromHtml("#00D4FF")),
              f = New Font("Segoe UI", 16, FontStyle.Bold),
              sf = New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            g.DrawString("HV", f, iconBrush,
                         New RectangleF(32, iconY - 8, 56, 56), sf)
        End Using

        ' ── App name ──
        Using nameBrush = New SolidBrush(Color.White), f = New Font("Segoe UI", 22, FontStyle.Bold)
            g.DrawString("Hyper-V This!", f, nameBrush, New Point(100, iconY))
        End Using

        ' ── Tagline ──
        Using taglineBrush = New SolidBrush(ColorTranslator.FromHtml("#00D4FF")), f = New Font("Segoe UI", 10)
            g.DrawString("Hyper-V Cluster Smart Manager", f, taglineBrush, New Point(102, iconY + 36))
        End Using

        ' ── Version + licence ──
        Dim version = "v1.0.0"
        ' Before step 6 loads the licence this shows a placeholder; afterwards it shows the
        ' licence's own status text.
        Dim licLabel = If(_licence IsNot Nothing, _licence.StatusDisplay, "Checking licence...")
        Using versionBrush = New SolidBrush(ColorTranslator.FromHtml("#555B66")), f = New Font("Segoe UI", 8.5F)
            g.DrawString($"{version}   |   {licLabel}", f, versionBrush, New Point(102, iconY + 58))
        End Using

        ' ── Divider ──
        Using divPen = New Pen(ColorTranslator.FromHtml("#2A2E38"))
            g.DrawLine(divPen, 32, 168, w - 32, 168)
        End Using

        ' ── Progress bar ──
        Dim barX = 32
        Dim barY = 200
        Dim barW = w - 64
        Dim barH = 4

        ' Track
        Using trackBrush = New SolidBrush(ColorTranslator.FromHtml("#22262F"))
            g.FillRectangle(trackBrush, barX, barY, barW, barH)
        End Using

        ' Filled portion
        Dim filledW = CInt(barW * _progressPct / 100.0)
        ' At 0% nothing is drawn, so no gradient is built over an empty width.
        If filledW > 0 Then
            ' The gradient rectangle spans only the filled width, so the full colour sweep shows
            ' at every progress level.
            Using barGradBrush = New LinearGradientBrush(
                New Rectangle(barX, barY, Math.Max(1, filledW), barH),
                ColorTranslator.FromHtml("#00D4FF"),
                ColorTranslator.FromHtml("#00CC66"),
                LinearGradientMode.Horizontal)
                g.FillRectangle(barGradBrush, barX, barY, filledW, barH)
            End Using
            ' Glow dot at bar end
            If filledW > 4 Then
                Using dotBrush = New SolidBrush(Color.FromArgb(180, 0, 212, 255))
                    ' The 10 px dot is offset by 5 and 3 so its centre sits on the bar's end and
                    ' its vertical centre (barY + 2 for a 4 px bar).
                    g.FillEllipse(dotBrush, barX + filledW - 5, barY - 3, 10, 10)
                End Using
            End If
        End If

        ' ── Status text ──
        Using statusBrush = New SolidBrush(ColorTranslator.FromHtml("#8B95A5")), f = New Font("Segoe UI", 8.5F)
            g.DrawString(_status, f, statusBrush, New Point(barX, barY + 14))
        End Using

        ' ── Copyright ──
        Dim copyrightText = $"© {DateTime.Now.Year} Hyper-V This!  —  clustermanager.example"
        Using copyrightBrush = New SolidBrush(ColorTranslator.FromHtml("#333840")),
              f = New Font("Segoe UI", 7.5F),
              sf = New StringFormat With {.Alignment = StringAlignment.Center}
            g.DrawString(copyrightText, f, copyrightBrush,
                         New RectangleF(0, h - 24, w, 20), sf)
        End Using

        ' ── Border ──
        Using borderPen = New Pen(ColorTranslator.FromHtml("#2A2E38"))
            ' Subtracting one from width and height keeps the 1 px border's right and bottom edges
            ' inside the client area.
            g.DrawRectangle(borderPen, 0, 0, w - 1, h - 1)
        End Using
    End Sub

End Class
