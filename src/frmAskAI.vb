Imports System.Net.Http
Imports System.Web

''' <summary>
''' Turns a typed question into a database query and shows its rows. GenerateSQLAsync sends the
''' question with the schema prompt to the configured API URL and extracts the reply text.
''' AskQuestion screens that text with a read-only check, runs it through
''' DatabaseManager.ExecuteQuery and binds the resulting table to dgvResults, while _isRunning keeps
''' one question in flight at a time.
''' </summary>
Public Class frmAskAI
    Implements IRefreshable

    ''' <summary>
    ''' Shared by every instance of this form, so each question reuses one client. The key and
    ''' version headers go on each request message rather than on the client, so the client holds no
    ''' per-key state.
    ''' </summary>
    Private Shared ReadOnly _http As New HttpClient()
    ''' <summary>
    ''' Set before the first Await in AskQuestion and cleared in its Finally block. While it is
    ''' True, the Ask button, the Enter key and the suggestion buttons all return at once.
    ''' </summary>
    Private _isRunning As Boolean = False

    Private Const MODEL As String = "claude-sonnet-4-20250514"

    ''' <summary>
    ''' Read from user settings on every access, so a key changed in Settings is used by the next
    ''' question without reopening the form.
    ''' </summary>
    Private ReadOnly Property APIKey As String
        Get
            Return My.Settings.AnthropicAPIKey
        End Get
    End Property

    ''' <summary>
    ''' Focus comes last so the user can type as soon as the form appears.
    ''' </summary>
    Private Sub frmAskAI_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyTheme()
        LoadSuggestions()
        txtQuestion.Focus()
    End Sub

    ''' <summary>
    ''' These colors are only the starting state, because AskQuestion recolors txtAnswer to show
    ''' each outcome. With AllowUserToAddRows off, the grid shows only returned rows and no blank
    ''' entry row.
    ''' </summary>
    Private Sub ApplyTheme()
        BackColor = ColorTranslator.FromHtml("#1A1D23")
        pnlTop.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlInput.BackColor = ColorTranslator.FromHtml("#13151A")
        pnlContent.BackColor = ColorTranslator.FromHtml("#1A1D23")

        lblTitle.ForeColor = Color.White
        lblSubtitle.ForeColor = ColorTranslator.FromHtml("#555B66")
        lblQuestion.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        lblSuggestLabel.ForeColor = ColorTranslator.FromHtml("#555B66")

        txtQuestion.BackColor = ColorTranslator.FromHtml("#22262F")
        txtQuestion.ForeColor = Color.White
        txtQuestion.BorderStyle = BorderStyle.FixedSingle
        txtQuestion.Font = New Font("Segoe UI", 11)

        btnAsk.FlatStyle = FlatStyle.Flat
        btnAsk.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#00D4FF")
        btnAsk.BackColor = ColorTranslator.FromHtml("#001F2D")
        btnAsk.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        btnAsk.Cursor = Cursors.Hand
        btnAsk.Font = New Font("Segoe UI", 10, FontStyle.Bold)

        btnClear.FlatStyle = FlatStyle.Flat
        btnClear.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#2A2E38")
        btnClear.BackColor = ColorTranslator.FromHtml("#22262F")
        btnClear.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        btnClear.Cursor = Cursors.Hand

        txtAnswer.BackColor = ColorTranslator.FromHtml("#13151A")
        txtAnswer.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        txtAnswer.BorderStyle = BorderStyle.None
        txtAnswer.Font = New Font("Segoe UI", 9)
        txtAnswer.ReadOnly = True

        dgvResults.BackgroundColor = ColorTranslator.FromHtml("#1A1D23")
        dgvResults.GridColor = ColorTranslator.FromHtml("#2A2E38")
        dgvResults.BorderStyle = BorderStyle.None
        dgvResults.DefaultCellStyle.BackColor = ColorTranslator.FromHtml("#22262F")
        dgvResults.DefaultCellStyle.ForeColor = Color.White
        dgvResults.DefaultCellStyle.SelectionBackColor = ColorTranslator.FromHtml("#2A2E38")
        dgvResults.DefaultCellStyle.SelectionForeColor = Color.White
        dgvResults.DefaultCellStyle.Font = New Font("Segoe UI", 9)
        dgvResults.ColumnHeadersDefaultCellStyle.BackColor = ColorTranslator.FromHtml("#13151A")
        dgvResults.ColumnHeadersDefaultCellStyle.ForeColor = ColorTranslator.FromHtml("#8B95A5")
        dgvResults.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        dgvResults.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        dgvResults.EnableHeadersVisualStyles = False
        dgvResults.RowHeadersVisible = False
        dgvResults.AllowUserToAddRows = False
        dgvResults.ReadOnly = True
        dgvResults.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvResults.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgvResults.RowTemplate.Height = 32
    End Sub

    Private Sub LoadSuggestions()
        Dim suggestions = New String() {
            "Which VMs are currently stopped?",
            "Show me all nodes and their CPU usage",
            "Which CSV volumes have less than 20% free space?",
            "How many VMs moved between nodes in the last 7 days?",
            "Show me all critical alerts from today",
            "Which node is running the most VMs?",
            "List all VMs with more than 8 CPUs",
            "Show me the VM movement history for this week"
        }

        ' Clearing first means a second call replaces the buttons instead of adding duplicates.
        flpSuggestions.Controls.Clear()
        For Each s In suggestions
            Dim btn As New Button With {
                .Text = s,
                .AutoSize = True,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = ColorTranslator.FromHtml("#22262F"),
                .ForeColor = ColorTranslator.FromHtml("#8B95A5"),
                .Font = New Font("Segoe UI", 8.5F),
                .Cursor = Cursors.Hand,
                .Margin = New Padding(0, 0, 8, 6),
                .Padding = New Padding(10, 4, 10, 4)
            }
            btn.FlatAppearance.BorderColor = ColorTranslator.FromHtml("#2A2E38")
            ' A VB For Each gives each pass its own s, so each button captures its own question
            ' text. If a query is already running, the text box still changes but AskQuestion
            ' ignores the request.
            AddHandler btn.Click, Sub(s2 As Object, e2 As EventArgs)
                                      Me.txtQuestion.Text = s
                                      AskQuestion()
                                  End Sub
            flpSuggestions.Controls.Add(btn)
        Next
    End Sub

    ''' <summary>
    ''' Sent as the "system" field of the request, so the model sees the table and column list and
    ''' the rules with every question. The SELECT-only rule here is only an instruction; the check
    ''' in AskQuestion is what screens the text before it runs.
    ''' </summary>
    Private Function GetSchemaDescription() As String
        Return "You are a SQL Server query assistant for a Hyper-V cluster monitoring tool called 'Hyper-V This!'. " &
               "Generate a single valid T-SQL SELECT query based on the user's question. " &
               "Return ONLY the SQL query with no explanation, no markdown, no backticks. " &
               "The database schema is:" & vbCrLf & vbCrLf &
               "Clusters (ClusterID, ClusterName, ClusterFQDN, IsActive, LastPollStatus, LastConnected)" & vbCrLf &
               "Nodes (NodeID, ClusterID, NodeName, NodeFQDN, State, CPUUsagePct, MemoryTotalGB, MemoryUsedGB, MemoryFreePct, UptimeSeconds, OSVersion, LastSeen)" & vbCrLf &
               "VirtualMachines (VMID, ClusterID, VMGUID, VMName, CurrentNodeName, State, CPUUsagePct, MemoryAssignedGB, NumCPU, Generation, LastUpdated)" & vbCrLf &
               "VMMovementLog (MovementID, ClusterID, VMGUID, VMName, SourceNodeName, DestNodeName, MovementType, DetectedAt, Notes)" & vbCrLf &
               "CSVVolumes (CSVID, ClusterID, VolumeName, VolumePath, OwnerNodeName, State, TotalSizeGB, UsedSizeGB, FreeSizeGB, FreeSpacePct, LastUpdated)" & vbCrLf &
               "AlertLog (AlertID, ClusterID, Severity, AlertType, EntityName, Message, FiredAt, AcknowledgedAt, IsResolved)" & vbCrLf & vbCrLf &
               "Rules: Always use TOP 500 max. Use GETDATE() for current time. For 'today' use CAST(GETDATE() AS DATE). " &
               "For 'this week' use DATEADD(day, -7, GETDATE()). Join tables via ClusterID where needed. " &
               "Never use DROP, DELETE, UPDATE, INSERT, or any destructive statement. SELECT only."
    End Function

    Private Sub btnAsk_Click(sender As Object, e As EventArgs) Handles btnAsk.Click
        AskQuestion()
    End Sub

    Private Sub txtQuestion_KeyDown(sender As Object, e As KeyEventArgs) Handles txtQuestion.KeyDown
        ' Plain Enter submits, and SuppressKeyPress stops the key reaching the text box.
        ' Shift+Enter passes through unchanged.
        If e.KeyCode = Keys.Enter AndAlso Not e.Shift Then
            e.SuppressKeyPress = True
            AskQuestion()
        End If
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        txtQuestion.Text = ""
        txtAnswer.Text = ""
        dgvResults.DataSource = Nothing
        dgvResults.Columns.Clear()
        txtQuestion.Focus()
    End Sub

    ''' <summary>
    ''' Left empty because this form loads nothing on a timer; its answers appear only when a
    ''' question is asked.
    ''' </summary>
    Public Sub RefreshData() Implements IRefreshable.RefreshData
    End Sub

    ''' <summary>
    ''' An Async Sub, so callers do not wait for it. The checks before _isRunning is set return
    ''' without locking the button, so a blank question or a missing key can be retried straight
    ''' away.
    ''' </summary>
    Private Async Sub AskQuestion()
        If _isRunning Then Return

        Dim question = txtQuestion.Text.Trim()
        If String.IsNullOrEmpty(question) Then Return

        If String.IsNullOrWhiteSpace(APIKey) Then
            txtAnswer.Text = "No API key configured. Go to Settings and enter your Anthropic API key."
            txtAnswer.ForeColor = ColorTranslator.FromHtml("#FFB300")
            Return
        End If

        _isRunning = True
        btnAsk.Enabled = False
        btnAsk.Text = "Thinking..."
        dgvResults.DataSource = Nothing
        dgvResults.Columns.Clear()
        txtAnswer.Text = "Generating query..."
        txtAnswer.ForeColor = ColorTranslator.FromHtml("#00D4FF")
        ' Forces a repaint before the Await so the disabled button and the "Generating" text show
        ' during the request.
        Refresh()

        Try
            ' The Await resumes on the UI thread, so the control updates that follow run on that
            ' thread.
            Dim sql = Await GenerateSQLAsync(question)

            If String.IsNullOrWhiteSpace(sql) Then
                txtAnswer.Text = "Could not generate a query for that question. Try rephrasing."
                txtAnswer.ForeColor = ColorTranslator.FromHtml("#FFB300")
                Return
            End If

            ' Security check - one SELECT that only reads: no second statement after a ";", no
            ' SELECT ... INTO, and no word of a statement that writes or runs code
            Dim upper = sql.ToUpper().Trim().TrimEnd(";"c)
            ' For example, "select * from Nodes;" becomes "SELECT * FROM NODES" and passes.
            ' "SELECT 1; DROP TABLE X" still holds a ";" after the trailing one is trimmed, so it
            ' is blocked. The \b boundaries keep column names such as LastUpdated from matching
            ' UPDATE. A Return here still runs Finally, so the button comes back.
            If Not upper.StartsWith("SELECT") OrElse upper.Contains(";") OrElse
               System.Text.RegularExpressions.Regex.IsMatch(upper, "\b(DROP|DELETE|UPDATE|INSERT|INTO|MERGE|EXEC|EXECUTE|XP_\w*|SP_\w*|TRUNCATE|ALTER|CREATE|GRANT|REVOKE|DENY|DECLARE|DBCC|BACKUP|RESTORE|SHUTDOWN|KILL|BULK|OPENROWSET|OPENDATASOURCE|OPENQUERY)\b") Then
                txtAnswer.Text = "Blocked — raw response was:" & vbCrLf & sql
                txtAnswer.ForeColor = ColorTranslator.FromHtml("#FF4444")
                Return
            End If

            txtAnswer.Text = "Query: " & sql & vbCrLf & vbCrLf & "Running..."
            txtAnswer.ForeColor = ColorTranslator.FromHtml("#555B66")
            Refresh()

            ' Runs synchronously on the UI thread, so the form does not respond until the query
            ' finishes. The Refresh above is what makes "Running..." visible first. Any database
            ' exception goes to the Catch below.
            Dim dt = DatabaseManager.ExecuteQuery(sql)

            If dt.Rows.Count = 0 Then
                txtAnswer.Text = "Query: " & sql & vbCrLf & vbCrLf & "No results found."
                txtAnswer.ForeColor = ColorTranslator.FromHtml("#8B95A5")
            Else
                txtAnswer.Text = $"Query returned {dt.Rows.Count} row(s):" & vbCrLf & sql
                txtAnswer.ForeColor = ColorTranslator.FromHtml("#00CC66")

                ' Binding creates one column per table column. Each gets sorting and a fixed width
                ' of 150, and the last column is then set to Fill to take up the remaining width.
                dgvResults.DataSource = dt
                For Each col As DataGridViewColumn In dgvResults.Columns
                    col.SortMode = DataGridViewColumnSortMode.Automatic
                    col.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                    col.Width = 150
                Next
                If dgvResults.Columns.Count > 0 Then
                    dgvResults.Columns(dgvResults.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                End If
            End If

        Catch ex As Exception
            ' Catches API failures thrown by GenerateSQLAsync (status code plus response body),
            ' database errors, and errors from parsing the reply.
            txtAnswer.Text = "Error: " & ex.Message
            txtAnswer.ForeColor = ColorTranslator.FromHtml("#FF4444")
        Finally
            _isRunning = False
            btnAsk.Enabled = True
            btnAsk.Text = "✦  Ask"
        End Try
    End Sub

    Private Async Function GenerateSQLAsync(question As String) As Task(Of String)
        Dim schema = GetSchemaDescription()

        ' The JSON is built by hand. JavaScriptStringEncode with True adds the surrounding quotes
        ' and escapes quotes and newlines, so any question text still gives valid JSON. max_tokens
        ' caps the length of the reply.
        Dim requestJson As String = "{" &
            """model"": """ & MODEL & """," &
            """max_tokens"": 500," &
            """system"": " & HttpUtility.JavaScriptStringEncode(schema, True) & "," &
            """messages"": [{""role"": ""user"", ""content"": " & HttpUtility.JavaScriptStringEncode(question, True) & "}]" &
            "}"

        ' A new message is built on every call because an HttpRequestMessage can be sent only
        ' once. The endpoint comes from settings, not from a constant.
        Dim request = New HttpRequestMessage(HttpMethod.Post, My.Settings.AnthropicAPIUrl)
        request.Headers.Add("x-api-key", APIKey)
        request.Headers.Add("anthropic-version", "2023-06-01")
        request.Content = New StringContent(requestJson, System.Text.Encoding.UTF8, "application/json")

        Dim response = Await _http.SendAsync(request)
        ' The body is read before the status check so the thrown message can include the API's
        ' error text.
        Dim responseStr = Await response.Content.ReadAsStringAsync()

        If Not response.IsSuccessStatusCode Then
            Throw New Exception("API error: " & response.StatusCode.ToString() & " — " & responseStr)
        End If

        ' Extract text — find "text": and read until end of JSON string value
        Dim marker = """text"":"""
        Dim markerSpaced = """text"": """
        ' LastIndexOf takes the last "text" field in the response. The compact form is tried
        ' first, then the form with a space after the colon.
        Dim textStart = responseStr.LastIndexOf(marker)
        Dim markerLen = marker.Length
        If textStart < 0 Then
            textStart = responseStr.LastIndexOf(markerSpaced)
            markerLen = markerSpaced.Length
        End If
        ' An empty result reaches AskQuestion, which reports "Could not generate a query".
        If textStart < 0 Then Return ""

        ' Points just past the opening quote of the string value.
        Dim contentStart = textStart + markerLen

        ' Walk forward handling escape sequences, stop at unescaped "
        Dim result As New System.Text.StringBuilder()
        Dim i = contentStart
        While i < responseStr.Length
            Dim c = responseStr(i)
            ' \n and \t become spaces and \r is dropped, so "SELECT *\r\nFROM Nodes" becomes
            ' "SELECT * FROM Nodes". Any other escape keeps its backslash, and the next character
            ' is then copied on the following pass.
            If c = "\"c AndAlso i + 1 < responseStr.Length Then
                Select Case responseStr(i + 1)
                    Case "n"c
                        result.Append(" ")
                        i += 2
                    Case "r"c
                        i += 2
                    Case "t"c
                        result.Append(" ")
                        i += 2
                    Case "\"c
                        result.Append("\")
                        i += 2
                    Case """"c
                        result.Append("""")
                        i += 2
                    Case "u"c
                        ' \uXXXX is the character with that hexadecimal code.
                        result.Append(ChrW(Convert.ToInt32(responseStr.Substring(i + 2, 4), 16)))
                        i += 6
                    Case Else
                        result.Append(c)
                        i += 1
                End Select
            ElseIf c = """"c Then
                Exit While
            Else
                result.Append(c)
                i += 1
            End If
        End While

        ' Trim removes the spaces left by leading or trailing \n escapes, so the
        ' StartsWith("SELECT") check in AskQuestion sees the first keyword.
        Return result.ToString().Trim()
    End Function

End Class
