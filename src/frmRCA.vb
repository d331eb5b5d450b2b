' Shows root cause analysis findings for one cluster, or for every active cluster, in two panes: a
' scrollable list of finding cards on the left and a detail view on the right. On load the layout
' is built first, then the cluster combo is filled. Selecting a cluster stores its ID, copies it
' to frmMain.SelectedClusterID and reruns LoadFindings, which asks RCAEngine for findings and
' rebuilds the cards. Clicking a card passes its RCAFinding to ShowDetail, which stacks header,
' cause, narrative and timeline sections by advancing a running vertical offset. Acknowledging one
' finding or all of them goes through DatabaseManager and then reloads the list, and RefreshData
' is the IRefreshable entry point that may be called from any thread.
Imports System.Drawing
Imports System.Windows.Forms

Public Class frmRCA
    Implements IRefreshable

    ''' <summary>
    ''' Cluster whose findings are listed. 0 stands for the All Clusters entry, which makes
    ''' LoadFindings analyse every active cluster. Only ClusterCombo_Changed assigns it.
    ''' </summary>
    Private _selectedClusterID As Integer = 0
    Private _clusterCombo As ComboBox
    Private _findingsPanel As Panel
    Private _detailPanel As Panel
    ''' <summary>
    ''' The findings behind the cards on screen, newest first. Each LoadFindings run replaces the
    ''' whole list.
    ''' </summary>
    Private _currentFindings As List(Of RCAFinding)
    ''' <summary>
    ''' Status label inside _findingsPanel. BuildLayout creates it with the empty-state text, and
    ''' LoadFindings replaces it with an Analysing indicator.
    ''' </summary>
    Private _lblFindingsStatus As Label

    ' ── Types for combo ───────────────────────────────────────────────────────────
    Private Class ClusterItem
        Public Property ID As Integer
        Public Property Name As String
        Public Sub New(id As Integer, name As String)
            Me.ID = id : Me.Name = name
        End Sub
        ''' <summary>
        ''' The combo sets no DisplayMember, so it shows each item through ToString. That gives the
        ''' cluster name, while ID stays available for the selection handler.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ' ── Form load ─────────────────────────────────────────────────────────────────

    Private Sub frmRCA_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.BackColor = ColorTranslator.FromHtml("#1A1D23")
        ' BuildLayout must run first because it creates _clusterCombo and _findingsPanel, which
        ' LoadClusterCombo and LoadFindings both use.
        BuildLayout()
        ' Selecting an item here raises SelectedIndexChanged, so LoadFindings runs once through
        ' ClusterCombo_Changed before RefreshData runs it again.
        LoadClusterCombo()
        RefreshData()
    End Sub

    Public Sub RefreshData() Implements IRefreshable.RefreshData
        ' Calls that arrive after the form is disposed are ignored, because the controls they
        ' would rebuild no longer exist.
        If Me.IsDisposed Then Return
        ' Off the UI thread, the method re-enters itself on the UI thread through Invoke and
        ' returns. The caller then blocks until that run finishes, and LoadFindings only touches
        ' controls from their owning thread.
        If Me.InvokeRequired Then
            Me.Invoke(New System.Action(AddressOf RefreshData)) : Return
        End If
        LoadFindings()
    End Sub

    Private Sub BuildLayout()
        ' Clearing first stops a second call from stacking a second copy of the layout on top of
        ' the first.
        Me.Controls.Clear()

        ' ── Header ────────────────────────────────────────────────────────────────
        Dim header As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 64,
            .BackColor = ColorTranslator.FromHtml("#13151A"),
            .Padding = New Padding(16, 0, 16, 0)
        }

        Dim lblTitle As New Label() With {
            .Text = "Root Cause Analysis",
            .Font = New Font("Segoe UI", 13, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(16, 12)
        }

        Dim lblSub As New Label() With {
            .Text = "Understanding WHY things happened in your cluster",
            .Font = New Font("Segoe UI", 9),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True,
            .Location = New Point(16, 36)
        }

        ' Cluster selector
        Dim lblCluster As New Label() With {
            .Text = "Cluster:",
            .Font = New Font("Segoe UI", 9),
            .ForeColor = ColorTranslator.FromHtml("#8B95A5"),
            .AutoSize = True,
            .Location = New Point(400, 22)
        }

        ' DropDownList style blocks free text, so SelectedItem is either a ClusterItem added by
        ' LoadClusterCombo or nothing.
        _clusterCombo = New ComboBox() With {
            .Location = New Point(456, 18),
            .Size = New Size(240, 26),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Segoe UI", 9),
            .BackColor = ColorTranslator.FromHtml("#22262F"),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        ' Every selection change reloads the findings, including the programmatic one made in
        ' LoadClusterCombo.
        AddHandler _clusterCombo.SelectedIndexChanged, AddressOf ClusterCombo_Changed

        ' Analyse button
        Dim btnAnalyse As New Button() With {
            .Text = "↻  Analyse Now",
            .Size = New Size(130, 30),
            .Location = New Point(710, 16),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = ColorTranslator.FromHtml("#0A1A20"),
            .ForeColor = ColorTranslator.FromHtml("#00D4FF"),
            .Cursor = Cursors.Hand
        }
        btnAnalyse.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#00D4FF")
        ' Re-runs the analysis for the current selection without changing it.
        AddHandler btnAnalyse.Click, Sub(s, e2) LoadFindings()

        ' Acknowledge All button
        Dim btnAckAll As New Button() With {
            .Text = "✓  Acknowledge All",
            .Size = New Size(150, 30),
            .Location = New Point(852, 16),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = ColorTranslator.FromHtml("#0A1A10"),
            .ForeColor = ColorTranslator.FromHtml("#00CC66"),
            .Cursor = Cursors.Hand
        }
        btnAckAll.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#00CC66")
        AddHandler btnAckAll.Click, Sub(s, e2)
                                        ' Passes the current selection, which is 0 while All
                                        ' Clusters is chosen. The list is then rebuilt from a
                                        ' fresh analysis so it reflects the database after the
                                        ' call.
                                        DatabaseManager.AcknowledgeAllRCAFindings(_selectedClusterID)
                                        LoadFindings()
                                    End Sub

        header.Controls.AddRange(New Control() {lblTitle, lblSub, lblCluster,
                                                 _clusterCombo, btnAnalyse, btnAckAll})

        ' ── Left panel — findings list ────────────────────────────────────────────
        Dim leftPanel As New Panel() With {
            .Dock = DockStyle.Left,
            .Width = 440,
            .BackColor = ColorTranslator.FromHtml("#13151A"),
            .Padding = New Padding(0)
        }

        ' One-pixel divider that sits between the findings list and the detail pane.
        Dim separator As New Panel() With {
            .Dock = DockStyle.Left,
            .Width = 1,
            .BackColor = ColorTranslator.FromHtml("#2A2E38")
        }

        ' ── Right panel — detail ──────────────────────────────────────────────────
        Dim rightPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = ColorTranslator.FromHtml("#1A1D23")
        }

        ' Findings list label
        Dim lblFindingsTitle As New Label() With {
            .Text = "FINDINGS",
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True,
            .Location = New Point(16, 14)
        }

        ' Findings scroll panel
        _findingsPanel = New Panel() With {
            .Location = New Point(0, 36),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .Width = leftPanel.Width,
            .Height = 600,
            .AutoScroll = True,
            .BackColor = ColorTranslator.FromHtml("#13151A")
        }

        ' No findings message
        _lblFindingsStatus = New Label() With {
            .Text = "✔  No recent events to analyse." & vbCrLf & vbCrLf &
                    "Findings appear here after VM migrations," & vbCrLf &
                    "node events, or anomalies are detected.",
            .Font = New Font("Segoe UI", 9),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .Location = New Point(16, 16),
            .AutoSize = True
        }
        ' Stays visible until the first LoadFindings replaces the panel's contents.
        _findingsPanel.Controls.Add(_lblFindingsStatus)

        ' Keep findings panel sized correctly on resize
        AddHandler leftPanel.Resize, Sub(s, e2)
                                         ' _findingsPanel is placed by hand below the FINDINGS
                                         ' title rather than docked, so it is resized here to fill
                                         ' the left panel minus the 36-pixel title strip. A
                                         ' 700-pixel-high left panel gives a 664-pixel list.
                                         _findingsPanel.Width = leftPanel.Width
                                         _findingsPanel.Height = leftPanel.Height - 36
                                     End Sub

        leftPanel.Controls.Add(lblFindingsTitle)
        leftPanel.Controls.Add(_findingsPanel)

        ' Detail panel
        _detailPanel = New Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = ColorTranslator.FromHtml("#1A1D23"),
            .Padding = New Padding(24)
        }

        ' Detail placeholder
        Dim lblDetailPlaceholder As New Label() With {
            .Text = "Select a finding on the left to see the full root cause analysis.",
            .Font = New Font("Segoe UI", 10),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True,
            .Location = New Point(24, 24)
        }
        _detailPanel.Controls.Add(lblDetailPlaceholder)

        rightPanel.Controls.Add(_detailPanel)

        ' WinForms docks controls in reverse order of addition. The header, added last, therefore
        ' takes the full-width top strip first. The left panel and then the separator take the
        ' left edge beneath it, and the right panel fills the rest. Reordering these calls changes
        ' which panel spans the width.
        Me.Controls.Add(rightPanel)
        Me.Controls.Add(separator)
        Me.Controls.Add(leftPanel)
        Me.Controls.Add(header)
    End Sub

    ' ── Cluster combo ─────────────────────────────────────────────────────────────

    Private Sub LoadClusterCombo()
        ' Rebuilt from scratch so that repeated calls do not duplicate entries.
        _clusterCombo.Items.Clear()

        ' Add "All Clusters" option
        _clusterCombo.Items.Add(New ClusterItem(0, "— All Clusters —"))

        ' Index 0 is the All Clusters item with ID 0, and real clusters follow in the row order
        ' GetAllClusters returns.
        Dim clusters = DatabaseManager.GetAllClusters()
        For Each row As DataRow In clusters.Rows
            _clusterCombo.Items.Add(New ClusterItem(CInt(row("ClusterID")), row("ClusterName").ToString()))
        Next

        ' Select current cluster from Main form
        Dim found = False
        ' Restores the cluster last chosen, as held in frmMain.SelectedClusterID. An ID of 0, or
        ' one missing from the list, leaves found False and falls through to All Clusters.
        If frmMain.SelectedClusterID > 0 Then
            For Each item In _clusterCombo.Items
                Dim ci = TryCast(item, ClusterItem)
                If ci IsNot Nothing AndAlso ci.ID = frmMain.SelectedClusterID Then
                    _clusterCombo.SelectedItem = item : found = True : Exit For
                End If
            Next
        End If
        ' Items always holds at least the All Clusters entry here. After Items.Clear the index is
        ' -1, so setting 0 raises SelectedIndexChanged and loads findings.
        If Not found AndAlso _clusterCombo.Items.Count > 0 Then _clusterCombo.SelectedIndex = 0
    End Sub

    Private Sub ClusterCombo_Changed(sender As Object, e As EventArgs)
        ' A cleared selection returns early and leaves the previous cluster ID in place.
        Dim item = TryCast(_clusterCombo.SelectedItem, ClusterItem)
        If item Is Nothing Then Return
        _selectedClusterID = item.ID
        ' Writing the choice back to frmMain means LoadClusterCombo selects the same cluster the
        ' next time it runs.
        frmMain.SelectedClusterID = item.ID
        LoadFindings()
    End Sub

    ' ── Findings ──────────────────────────────────────────────────────────────────

    Private Sub LoadFindings()
        ' Clear findings list
        _findingsPanel.Controls.ClearAndDispose()

        ' Show analysing indicator
        _lblFindingsStatus = New Label() With {
            .Text = "Analysing...",
            .Font = New Font("Segoe UI", 9),
            .ForeColor = ColorTranslator.FromHtml("#00D4FF"),
            .Location = New Point(16, 16),
            .AutoSize = True
        }
        _findingsPanel.Controls.Add(_lblFindingsStatus)
        ' Refresh paints the form immediately, so the Analysing label shows while the analysis
        ' below runs synchronously on the UI thread.
        Me.Refresh()

        Try
            _currentFindings = New List(Of RCAFinding)()

            ' A positive ID analyses that cluster alone. ID 0 loops over every cluster row, skips
            ' rows whose IsActive is false, and concatenates the findings of the rest.
            If _selectedClusterID > 0 Then
                ' Single cluster
                _currentFindings = RCAEngine.AnalyseCluster(_selectedClusterID)
            Else
                ' All clusters
                Dim clusters = DatabaseManager.GetAllClusters()
                For Each row As DataRow In clusters.Rows
                    If CBool(row("IsActive")) Then
                        _currentFindings.AddRange(RCAEngine.AnalyseCluster(CInt(row("ClusterID"))))
                    End If
                Next
            End If

            ' Sort by event time descending (most recent first)
            _currentFindings = _currentFindings.OrderByDescending(Function(f) f.EventTime).ToList()

            ' Rebuild findings list
            _findingsPanel.Controls.ClearAndDispose()

            ' An empty result shows the same empty-state text BuildLayout uses and returns before
            ' any card is laid out.
            If _currentFindings.Count = 0 Then
                Dim lblNone As New Label() With {
                    .Text = "✔  No recent events to analyse." & vbCrLf & vbCrLf &
                            "Findings appear here after VM migrations," & vbCrLf &
                            "node events, or anomalies are detected.",
                    .Font = New Font("Segoe UI", 9),
                    .ForeColor = ColorTranslator.FromHtml("#555B66"),
                    .Location = New Point(16, 16),
                    .AutoSize = True
                }
                _findingsPanel.Controls.Add(lblNone)
                Return
            End If

            ' Cards are stacked by hand from y = 8 with a 6-pixel gap. With 72-pixel cards the
            ' first three sit at 8, 86 and 164, and AutoScroll adds a scrollbar once they pass the
            ' panel height.
            Dim yPos = 8
            ' Cards follow list order, which the OrderByDescending above sets to newest EventTime
            ' first.
            For i = 0 To _currentFindings.Count - 1
                Dim finding = _currentFindings(i)
                Dim card = BuildFindingCard(finding, i)
                card.Location = New Point(8, yPos)
                _findingsPanel.Controls.Add(card)
                yPos += card.Height + 6
            Next

        Catch ex As Exception
            ' Any exception from the database or the engine replaces the whole list, including
            ' cards already added, with a single red message.
            _findingsPanel.Controls.ClearAndDispose()
            Dim lblErr As New Label() With {
                .Text = "Error: " & ex.Message,
                .ForeColor = ColorTranslator.FromHtml("#FF4444"),
                .Font = New Font("Segoe UI", 9),
                .Location = New Point(16, 16),
                .AutoSize = True
            }
            _findingsPanel.Controls.Add(lblErr)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one 72-pixel list card, 20 pixels narrower than _findingsPanel at the moment it is
    ''' built. With the 440-pixel default panel that is 420 pixels, and the width stays fixed until
    ''' the next reload.
    ''' </summary>
    Private Function BuildFindingCard(finding As RCAFinding, index As Integer) As Panel
        ' The severity colour drives both the left accent bar and the icon colour.
        Dim sevColor = GetSeverityColor(finding.Severity)
        Dim scenarioIcon = GetScenarioIcon(finding.Scenario)

        Dim card As New Panel() With {
            .Size = New Size(_findingsPanel.Width - 20, 72),
            .BackColor = ColorTranslator.FromHtml("#22262F"),
            .Cursor = Cursors.Hand
        }

        ' Left accent bar
        Dim accent As New Panel() With {
            .Size = New Size(3, 72),
            .Location = New Point(0, 0),
            .BackColor = sevColor
        }

        ' Scenario icon
        Dim lblIcon As New Label() With {
            .Text = scenarioIcon,
            .Font = New Font("Segoe UI", 13),
            .ForeColor = sevColor,
            .AutoSize = True,
            .Location = New Point(12, 14)
        }

        ' Headline (truncated)
        Dim lblHeadline As New Label() With {
            .Text = If(finding.Headline.Length > 68,
                       finding.Headline.Substring(0, 68) & "…",
                       finding.Headline),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(52, 10)
        }

        ' Scenario label
        Dim lblScenario As New Label() With {
            .Text = GetScenarioLabel(finding.Scenario) &
                    "  ·  " & finding.Confidence & " confidence",
            .Font = New Font("Segoe UI", 8),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True,
            .Location = New Point(52, 30)
        }

        ' Event time
        Dim lblTime As New Label() With {
            .Text = finding.EventTime.ToString("MM/dd HH:mm"),
            .Font = New Font("Segoe UI", 8),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True,
            .Location = New Point(52, 48)
        }

        ' Confidence badge (top-right)
        Dim lblConf As New Label() With {
            .Text = finding.Confidence,
            .Font = New Font("Segoe UI", 7.5, FontStyle.Bold),
            .ForeColor = GetConfidenceColor(finding.Confidence),
            .AutoSize = True,
            .Location = New Point(card.Width - 80, 26)
        }

        ' Headlines longer than 68 characters were cut to their first 68 plus an ellipsis, so a
        ' 90-character headline shows as 69 characters. The badge sits 80 pixels and the button 36
        ' pixels in from the right edge: 340 and 384 on a 420-pixel card.
        card.Controls.AddRange(New Control() {accent, lblIcon, lblHeadline,
                                               lblScenario, lblTime, lblConf})

        ' Acknowledge button
        Dim btnAck As New Button() With {
            .Text = "✓",
            .Size = New Size(28, 28),
            .Location = New Point(card.Width - 36, 22),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = ColorTranslator.FromHtml("#1A1D23"),
            .ForeColor = ColorTranslator.FromHtml("#00CC66"),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .Cursor = Cursors.Hand,
            .Tag = finding
        }
        btnAck.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#2A2E38")
        ' Hovering the acknowledge button gives it a dark green background.
        btnAck.FlatAppearance.MouseOverBackColor = ColorTranslator.FromHtml("#0A2010")
        AddHandler btnAck.Click, Sub(s, e)
                                     ' The finding travels in the button's Tag, so the handler
                                     ' reads it back from the sender. A Tag that is not an
                                     ' RCAFinding does nothing.
                                     Dim fnd = TryCast(DirectCast(s, Button).Tag, RCAFinding)
                                     If fnd Is Nothing Then Return
                                     ' The database call identifies a finding by cluster, scenario
                                     ' name, entity name and event time together. The list is then
                                     ' rebuilt from a fresh analysis.
                                     DatabaseManager.AcknowledgeRCAFinding(
                                         fnd.ClusterID, fnd.Scenario.ToString(),
                                         fnd.EntityName, fnd.EventTime)
                                     LoadFindings()
                                 End Sub
        ' Added after the AddRange so that the click-wiring loop below can exclude it by
        ' reference.
        card.Controls.Add(btnAck)

        ' Click to show detail
        AddHandler card.Click, Sub(s, e) ShowDetail(finding)
        ' Every control on the card but the acknowledge button opens the detail view when clicked.
        For Each ctrl As Control In card.Controls
            ' Child controls handle their own clicks instead of passing them to the card, so each
            ' needs a handler. All of them share the finding captured for this card.
            If ctrl IsNot btnAck Then AddHandler ctrl.Click, Sub(s, e) ShowDetail(finding)
        Next

        ' Hover effect
        AddHandler card.MouseEnter, Sub(s, e)
                                        ' Hover lightens the card, and MouseLeave restores the
                                        ' colour the card was built with.
                                        card.BackColor = ColorTranslator.FromHtml("#2A2E38")
                                    End Sub
        AddHandler card.MouseLeave, Sub(s, e)
                                        card.BackColor = ColorTranslator.FromHtml("#22262F")
                                    End Sub

        AddHandler card.Paint, Sub(s, ev)
                                   Using p As New Pen(ColorTranslator.FromHtml("#2A2E38"), 1)
                                       ' DrawRectangle covers width + 1 by height + 1 pixels, so
                                       ' subtracting 1 keeps the right and bottom edges of the
                                       ' 1-pixel border inside the card.
                                       ev.Graphics.DrawRectangle(p, New Rectangle(0, 0, card.Width - 1, card.Height - 1))
                                   End Using
                               End Sub

        ' The card still needs a Location; LoadFindings sets it before adding the card to the
        ' panel.
        Return card
    End Function

    ' ── Detail view ───────────────────────────────────────────────────────────────

    Private Sub ShowDetail(finding As RCAFinding)
        ' Rebuilds the detail pane for a single finding. Each section is placed at the running
        ' yPos, and yPos then advances by that section's measured height plus a gap, so sections
        ' do not overlap however long their text is.
        _detailPanel.Controls.ClearAndDispose()
        _detailPanel.AutoScroll = True

        ' Severity colour tints the header at alpha 30 out of 255, colours the icon, and fills the
        ' cause box accent.
        Dim sevColor = GetSeverityColor(finding.Severity)
        Dim yPos As Integer = 16

        ' ── Header bar ────────────────────────────────────────────────────────────
        Dim headerBar As New Panel() With {
            .Location = New Point(16, yPos),
            .Size = New Size(_detailPanel.Width - 48, 56),
            .BackColor = Color.FromArgb(30,
                sevColor.R, sevColor.G, sevColor.B),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }

        Dim lblIcon As New Label() With {
            .Text = GetScenarioIcon(finding.Scenario),
            .Font = New Font("Segoe UI", 16),
            .ForeColor = sevColor,
            .AutoSize = True,
            .Location = New Point(14, 12)
        }

        Dim lblHead As New Label() With {
            .Text = finding.Headline,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(48, 8)
        }

        Dim lblSub As New Label() With {
            .Text = GetScenarioLabel(finding.Scenario) &
                    "  ·  " & finding.EventTime.ToString("yyyy-MM-dd HH:mm:ss"),
            .Font = New Font("Segoe UI", 8),
            .ForeColor = ColorTranslator.FromHtml("#8B95A5"),
            .AutoSize = True,
            .Location = New Point(48, 32)
        }

        headerBar.Controls.AddRange(New Control() {lblIcon, lblHead, lblSub})
        _detailPanel.Controls.Add(headerBar)
        ' The header is 56 pixels high with a 16-pixel gap, so yPos moves from 16 to 88 for the
        ' PROBABLE CAUSE label. The box then starts 22 pixels lower, at 110.
        yPos += 56 + 16

        ' ── Probable cause box ────────────────────────────────────────────────────
        AddSectionLabel("PROBABLE CAUSE", yPos)
        yPos += 22

        Dim causeBox As New Panel() With {
            .Location = New Point(16, yPos),
            .Width = _detailPanel.Width - 48,
            .BackColor = ColorTranslator.FromHtml("#13151A"),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }

        Dim lblConf As New Label() With {
            .Text = "Confidence: " & finding.Confidence,
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = GetConfidenceColor(finding.Confidence),
            .AutoSize = True,
            .Location = New Point(12, 10)
        }

        ' MaximumSize with height 0 lets the AutoSize label wrap at the box's inner width and grow
        ' downward without limit.
        Dim lblCause As New Label() With {
            .Text = finding.ProbableCause,
            .Font = New Font("Segoe UI", 9.5),
            .ForeColor = Color.White,
            .Location = New Point(12, 30),
            .Width = causeBox.Width - 24,
            .AutoSize = True,
            .MaximumSize = New Size(causeBox.Width - 24, 0)
        }

        causeBox.Controls.AddRange(New Control() {lblConf, lblCause})
        ' The box height is only known once the wrapped label has sized itself. A cause that wraps
        ' to 40 pixels gives 30 + 40 + 16 = 86.
        causeBox.Height = lblCause.Top + lblCause.Height + 16

        ' Colour accent on left
        Dim causeAccent As New Panel() With {
            .Size = New Size(3, causeBox.Height),
            .Location = New Point(0, 0),
            .BackColor = sevColor
        }
        ' The accent is created after the height is set so that it spans the whole box.
        causeBox.Controls.Add(causeAccent)

        _detailPanel.Controls.Add(causeBox)
        yPos += causeBox.Height + 20

        ' ── Narrative ─────────────────────────────────────────────────────────────
        AddSectionLabel("ANALYSIS", yPos)
        yPos += 22

        Dim lblNarrative As New Label() With {
            .Text = finding.Narrative,
            .Font = New Font("Segoe UI", 9),
            .ForeColor = ColorTranslator.FromHtml("#8B95A5"),
            .Location = New Point(16, yPos),
            .Width = _detailPanel.Width - 48,
            .AutoSize = True,
            .MaximumSize = New Size(_detailPanel.Width - 48, 0)
        }
        _detailPanel.Controls.Add(lblNarrative)
        ' The narrative wraps the same way as the cause, so its measured height decides where the
        ' timeline starts.
        yPos += lblNarrative.Height + 20

        ' ── Timeline ──────────────────────────────────────────────────────────────
        If finding.Timeline.Count > 0 Then
            ' The EVENT TIMELINE heading and rows appear only when the finding has entries. With
            ' none, the narrative is the last section.
            AddSectionLabel("EVENT TIMELINE", yPos)
            yPos += 22

            For Each entry In finding.Timeline
                ' The dot and the event-type text share one colour, chosen from the event type
                ' and, for alerts, the severity.
                Dim dotColor = GetTimelineEntryColor(entry.EventType, entry.Severity)

                Dim entryPanel As New Panel() With {
                    .Location = New Point(16, yPos),
                    .Width = _detailPanel.Width - 48,
                    .BackColor = ColorTranslator.FromHtml("#13151A"),
                    .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
                }

                Dim dot As New Panel() With {
                    .Size = New Size(8, 8),
                    .Location = New Point(12, 12),
                    .BackColor = dotColor
                }

                Dim lblEntryTime As New Label() With {
                    .Text = entry.EntryTime.ToString("HH:mm:ss"),
                    .Font = New Font("DM Mono", 8),
                    .ForeColor = ColorTranslator.FromHtml("#555B66"),
                    .AutoSize = True,
                    .Location = New Point(28, 8)
                }

                Dim lblType As New Label() With {
                    .Text = entry.EventType,
                    .Font = New Font("Segoe UI", 7.5, FontStyle.Bold),
                    .ForeColor = dotColor,
                    .AutoSize = True,
                    .Location = New Point(90, 8)
                }

                Dim lblDesc As New Label() With {
                    .Text = entry.Description,
                    .Font = New Font("Segoe UI", 8.5),
                    .ForeColor = ColorTranslator.FromHtml("#8B95A5"),
                    .Location = New Point(28, 26),
                    .Width = entryPanel.Width - 40,
                    .AutoSize = True,
                    .MaximumSize = New Size(entryPanel.Width - 40, 0)
                }

                entryPanel.Controls.AddRange(New Control() {dot, lblEntryTime, lblType, lblDesc})
                entryPanel.Height = lblDesc.Top + lblDesc.Height + 10
                _detailPanel.Controls.Add(entryPanel)
                yPos += entryPanel.Height + 4
            Next
        End If

        ' Bottom padding
        yPos += 24
    End Sub

    ''' <summary>
    ''' Adds a grey section heading straight to _detailPanel at the given y. Callers then advance
    ''' yPos by 22 to clear it.
    ''' </summary>
    Private Sub AddSectionLabel(ByVal text As String, ByVal y As Integer)
        Dim lbl As New Label() With {
            .Text = text,
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = ColorTranslator.FromHtml("#555B66"),
            .AutoSize = True,
            .Location = New Point(16, y)
        }
        _detailPanel.Controls.Add(lbl)
    End Sub

    ' ── Colour helpers ────────────────────────────────────────────────────────────

    Private Function GetSeverityColor(sev As RCASeverity) As Color
        ' Anything other than Critical or Warning is drawn in the informational cyan.
        Select Case sev
            Case RCASeverity.Critical
                Return ColorTranslator.FromHtml("#FF4444")
            Case RCASeverity.Warning
                Return ColorTranslator.FromHtml("#FFB300")
            Case Else
                Return ColorTranslator.FromHtml("#00D4FF")
        End Select
    End Function

    Private Function GetConfidenceColor(ByVal confidence As String) As Color
        ' The value is compared in lower case, so High and HIGH both match. Any other text, low
        ' included, is grey.
        Select Case confidence.ToLower()
            Case "high" : Return ColorTranslator.FromHtml("#00CC66")
            Case "medium" : Return ColorTranslator.FromHtml("#FFB300")
            Case Else : Return ColorTranslator.FromHtml("#555B66")
        End Select
    End Function

    Private Function GetScenarioIcon(ByVal scenario As RCAScenario) As String
        ' A scenario without a case gets a generic warning icon. GetScenarioLabel covers the same
        ' four scenarios, with Event as its fallback.
        Select Case scenario
            Case RCAScenario.VMMigration : Return "🔀"
            Case RCAScenario.NodeDown : Return "🖥"
            Case RCAScenario.CSVSpaceLoss : Return "💿"
            Case RCAScenario.AnomalySpike : Return "⚡"
            Case Else : Return "⚠"
        End Select
    End Function

    Private Function GetScenarioLabel(ByVal scenario As RCAScenario) As String
        Select Case scenario
            Case RCAScenario.VMMigration : Return "VM Migration"
            Case RCAScenario.NodeDown : Return "Node Down"
            Case RCAScenario.CSVSpaceLoss : Return "CSV Space Loss"
            Case RCAScenario.AnomalySpike : Return "Anomaly Spike"
            Case Else : Return "Event"
        End Select
    End Function

    Private Function GetTimelineEntryColor(ByVal eventType As String, ByVal severity As String) As Color
        ' The event type text is matched as written, and unknown types are grey. Only Alert
        ' consults severity, lower-cased, so Critical and critical are both red and any other
        ' severity is cyan.
        Select Case eventType
            Case "NodeDown" : Return ColorTranslator.FromHtml("#FF4444")
            Case "Migration" : Return ColorTranslator.FromHtml("#9B59B6")
            Case "PreCrashMigration" : Return ColorTranslator.FromHtml("#FFB300")
            Case "ConcurrentMigration" : Return ColorTranslator.FromHtml("#FFB300")
            Case "Alert"
                Select Case severity.ToLower()
                    Case "critical" : Return ColorTranslator.FromHtml("#FF4444")
                    Case "warning" : Return ColorTranslator.FromHtml("#FFB300")
                    Case Else : Return ColorTranslator.FromHtml("#00D4FF")
                End Select
            Case "CSVAlert" : Return ColorTranslator.FromHtml("#FFB300")
            Case "Anomaly" : Return ColorTranslator.FromHtml("#FF4444")
            Case "InboundMigration" : Return ColorTranslator.FromHtml("#00D4FF")
            Case Else : Return ColorTranslator.FromHtml("#555B66")
        End Select
    End Function

End Class
