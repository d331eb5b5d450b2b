' Stands in for the Anthropic Messages API (POST /v1/messages) that frmAskAI calls: it plays the
' model, writing one T-SQL SELECT from the user's question and the tables listed in the system prompt.
Module Program
    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{If(args.Length > 0, args(0), "18080")}/")
        listener.Start()
        Console.WriteLine("AnthropicApi listening on " & listener.Prefixes.First())
        Do
            Dim ctx = listener.GetContext()
            Dim status = 200, body As String
            Try
                If ctx.Request.HttpMethod <> "POST" OrElse ctx.Request.Url.AbsolutePath <> "/v1/messages" Then
                    status = 404 : body = ErrorJson("not_found_error", "Not found")
                ElseIf String.IsNullOrEmpty(ctx.Request.Headers("x-api-key")) Then
                    ' The stub only checks that x-api-key is present. The real Messages API also
                    ' rejects an invalid key with 401 and requires an anthropic-version header,
                    ' which this stub ignores.
                    status = 401 : body = ErrorJson("authentication_error", "x-api-key header is required")
                Else
                    Dim req As Dictionary(Of String, Object)
                    Using r As New IO.StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8)
                        req = CType(New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(r.ReadToEnd()), Dictionary(Of String, Object))
                    End Using
                    Dim msgs = CType(req("messages"), Object())
                    Dim question = CStr(CType(msgs.Last(), Dictionary(Of String, Object))("content"))
                    ' The answer comes from keyword matching in WriteQuery, not a model, so the
                    ' same question and schema always give the same text.
                    Dim answer = WriteQuery(question, CStr(req("system")))
                    Console.WriteLine("Q: " & question & vbLf & "A: " & answer)
                    ' Unlike the real API, the reply has no id or usage fields and always ends
                    ' with end_turn, and max_tokens is never read.
                    body = "{""type"":""message"",""role"":""assistant"",""model"":""" & Esc(CStr(req("model"))) &
                           """,""content"":[{""type"":""text"",""text"":""" & Esc(answer) & """}],""stop_reason"":""end_turn""}"
                End If
            Catch ex As Exception
                status = 400 : body = ErrorJson("invalid_request_error", ex.Message)
            End Try
            Dim bytes = Text.Encoding.UTF8.GetBytes(body)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Function ErrorJson(kind As String, message As String) As String
        Return "{""type"":""error"",""error"":{""type"":""" & kind & """,""message"":""" & Esc(message) & """}}"
    End Function

    Function Esc(s As String) As String
        Return s.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

    ' Lowercase stems of a word: "VMs" -> "vm", "moved" -> "move"
    Function Stem(w As String) As String
        w = w.ToLowerInvariant()
        Return If(w.Length > 4, w.Substring(0, 4), w.TrimEnd("s"c))
    End Function

    Function WriteQuery(question As String, system As String) As String
        Dim qWords = Regex.Matches(question, "[A-Za-z]+").Cast(Of Match)().Select(Function(m) Stem(m.Value)).ToList()
        ' Table lines in the prompt: Name (Col1, Col2, ...)
        Dim best As String = Nothing, bestCols As String() = Nothing, bestScore = 0.0
        For Each t As Match In Regex.Matches(system, "^(\w+) \(([^)]*)\)", RegexOptions.Multiline)
            Dim words = Regex.Matches(t.Groups(1).Value, "[A-Z]+(?![a-z])|[A-Z][a-z]+").Cast(Of Match)().Select(Function(m) m.Value).ToList()
            Dim hits = words.Where(Function(w) qWords.Contains(Stem(w))).Count(), share = hits / words.Count
            ' Initials name the whole table too: VirtualMachines -> "VM"
            If words.Count > 1 AndAlso qWords.Contains(Stem(String.Concat(words.Select(Function(w) w(0))))) Then hits = Math.Max(hits, 1) : share = 1
            ' Most words matched first, then the larger share of the table's name
            Dim score = hits + share / 10
            If score > bestScore Then best = t.Groups(1).Value : bestScore = score : bestCols = t.Groups(2).Value.Split(","c).Select(Function(c) c.Trim()).ToArray()
        Next
        If best Is Nothing Then Return "I could not find a table in the schema that this question is about. The tables are: " &
            String.Join(", ", Regex.Matches(system, "^(\w+) \(", RegexOptions.Multiline).Cast(Of Match)().Select(Function(m) m.Groups(1).Value)) & "."
        Dim sql = "SELECT TOP 500 " & If(Regex.IsMatch(question, "\bhow many\b", RegexOptions.IgnoreCase), "COUNT(*) AS [Count]", "*") & " FROM " & best
        Dim state = Regex.Match(question, "\b(running|stopped|paused|saved|offline|online|failed|redirected|starting|stopping|joining|up|down)\b", RegexOptions.IgnoreCase)
        If state.Success AndAlso bestCols.Contains("State") Then
            sql &= " WHERE State = '" & Char.ToUpper(state.Value(0)) & state.Value.Substring(1).ToLower() & "'"
        End If
        Return sql
    End Function
End Module
