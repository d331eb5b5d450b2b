' Stands in for SQL Server's query processor: turns the T-SQL that Hyper-V This! sends into SQLite
' statements (Mono.Data.Sqlite over the system libsqlite3), runs them, and hands back the rows with
' the column types SQL Server would report.

Public Enum SqlKind
    ''' <summary>
    ''' Runs T-SQL batches against a SQLite database. Each batch is tokenized and split into plain
    ''' statements and IF [NOT] EXISTS branches, and each statement is rewritten into SQLite syntax
    ''' with its @ parameters bound. Rows come back with SQL Server column types, taken from the
    ''' parsed select list where possible, else from a column-name map built from the schema, else
    ''' from the first non-null value in the column; every value is then coerced to its type. The
    ''' constructor builds the schema from a script when the database is empty. Execute holds a lock
    ''' on the engine, because the login and the per-statement translation state are shared fields.
    ''' </summary>
    NVarChar
    Int
    BigInt
    Bit
    [Decimal]
    Float
    DateTime
End Enum

Public Class ColType
    Public Kind As SqlKind, Scale As Integer
    Public Sub New(k As SqlKind, Optional s As Integer = 0)
        Kind = k : Scale = s
    End Sub
End Class

Public Class StmtResult
    Public Names As List(Of String), Types As List(Of ColType), Rows As List(Of Object())
    Public Count As Long, CurCmd As Integer
End Class

Public Class SqlFailure
    Inherits Exception
    Public Number As Integer
    Public Sub New(n As Integer, msg As String)
        MyBase.New(msg) : Number = n
    End Sub
End Class

Public Class SqlEngine
    Const Fmt = "yyyy-MM-dd HH:mm:ss.fff"
    Const NowSql = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Private ReadOnly cn As SqliteConnection
    Private ReadOnly colTypes As New Dictionary(Of String, ColType)(StringComparer.OrdinalIgnoreCase)
    Private login As String, createCtx As Boolean, retCols As String
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Public Sub New(dbFile As String, script As String)
        cn = New SqliteConnection("Data Source=" & dbFile)
        cn.Open()
        Using cmd = New SqliteCommand("PRAGMA foreign_keys = ON", cn) : cmd.ExecuteNonQuery() : End Using
        Using cmd = New SqliteCommand("SELECT COUNT(*) FROM sqlite_master", cn)
            If CLng(cmd.ExecuteScalar()) = 0 Then
                Dim err As SqlFailure = Nothing
                Execute(File.ReadAllText(script), New Dictionary(Of String, Object), "sa", err)
                If err IsNot Nothing Then Throw err
            End If
        End Using
        LoadTypes()
    End Sub

    ' Column name -> declared type, over all tables (the schema gives one type per column name).
    Private Sub LoadTypes()
        colTypes.Clear()
        Dim tables As New List(Of String)
        Using cmd = New SqliteCommand("SELECT name FROM sqlite_master WHERE type='table'", cn), rd = cmd.ExecuteReader()
            While rd.Read() : tables.Add(rd.GetString(0)) : End While
        End Using
        For Each t In tables
            Using cmd = New SqliteCommand("PRAGMA table_info(""" & t & """)", cn), rd = cmd.ExecuteReader()
                While rd.Read()
                    If Not colTypes.ContainsKey(rd.GetString(1)) Then colTypes(rd.GetString(1)) = TypeFromName(rd.GetString(2))
                End While
            End Using
        Next
    End Sub

    ' Runs a batch; stops at the first failing statement and returns it in err.
    Public Function Execute(sql As String, params As Dictionary(Of String, Object), user As String,
                            ByRef err As SqlFailure) As List(Of StmtResult)
        Dim results As New List(Of StmtResult)
        SyncLock Me
            login = user
            Dim t = Tokenize(sql), i = 0
            Try
                While i < t.Count
                    If t(i) = ";" Then i += 1 : Continue While
                    If t(i).ToUpperInvariant() = "IF" Then
                        ' IF [NOT] EXISTS (query) stmt [ELSE stmt]
                        Dim j = i + 1, neg = t(j).ToUpperInvariant() = "NOT"
                        If neg Then j += 1
                        If t(j).ToUpperInvariant() <> "EXISTS" Then Throw New SqlFailure(102, "Incorrect syntax near 'IF'.")
                        Dim close = Match(t, j + 1)
                        Dim cond = Run(t.GetRange(j + 1, close - j), params, "SELECT EXISTS ")
                        Dim thenEnd = StmtEnd(t, close + 1, True)
                        Dim elseEnd = thenEnd
                        If thenEnd < t.Count AndAlso t(thenEnd).ToUpperInvariant() = "ELSE" Then elseEnd = StmtEnd(t, thenEnd + 1, False)
                        Dim yes = CLng(cond.Rows(0)(0)) <> 0 Xor neg
                        Dim r = If(yes, Run(t.GetRange(close + 1, thenEnd - close - 1), params),
                                   If(elseEnd > thenEnd, Run(t.GetRange(thenEnd + 1, elseEnd - thenEnd - 1), params), Nothing))
                        If r IsNot Nothing Then results.Add(r)
                        i = elseEnd
                    Else
                        Dim e = StmtEnd(t, i, False)
                        Dim r = Run(t.GetRange(i, e - i), params)
                        If r IsNot Nothing Then results.Add(r)
                        i = e
                    End If
                End While
            Catch ex As SqlFailure
                err = ex
            Catch ex As Exception
                err = MapError(ex)
            End Try
        End SyncLock
        Return results
    End Function

    Private Shared Function StmtEnd(t As List(Of String), i As Integer, stopAtElse As Boolean) As Integer
        Dim depth = 0
        While i < t.Count
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then depth -= 1
            If depth = 0 AndAlso (t(i) = ";" OrElse (stopAtElse AndAlso t(i).ToUpperInvariant() = "ELSE")) Then Exit While
            i += 1
        End While
        Return i
    End Function

    Private Shared Function MapError(ex As Exception) As SqlFailure
        Dim msg = ex.Message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
        Dim m = Regex.Match(msg, "no such table: (?:\w+\.)?(\S+)")
        If m.Success Then Return New SqlFailure(208, $"Invalid object name '{m.Groups(1).Value}'.")
        m = Regex.Match(msg, "no such column: (?:\w+\.)?(\S+)")
        If m.Success Then Return New SqlFailure(207, $"Invalid column name '{m.Groups(1).Value}'.")
        m = Regex.Match(msg, "near ""(.*)"": syntax error")
        If m.Success Then Return New SqlFailure(102, $"Incorrect syntax near '{m.Groups(1).Value}'.")
        ' Errors other than a missing table, a missing column or a syntax error come back as
        ' number 50000 with SQLite's own message, not the number SQL Server would raise.
        Return New SqlFailure(50000, msg)
    End Function

    ' One simple statement: translate, bind the parameters it names, run, read rows with types.
    Private Function Run(t As List(Of String), params As Dictionary(Of String, Object), Optional prefix As String = "") As StmtResult
        If t.Count = 0 Then Return Nothing
        Dim first = t(0).ToUpperInvariant()
        ' SET, USE and GO statements are skipped without effect here, whereas SQL Server applies
        ' SET options and USE switches the database.
        If first = "SET" OrElse first = "USE" OrElse first = "GO" Then Return Nothing
        createCtx = first = "CREATE"
        retCols = Nothing
        Dim sql = prefix & Tr(t, 0, t.Count)
        Dim r As New StmtResult With {.CurCmd = If(first = "SELECT", &HC1, If(first = "INSERT", &HC3, If(first = "DELETE", &HC4, If(first = "UPDATE", &HC5, &HC6))))}
        Using cmd = New SqliteCommand(sql, cn)
            For Each w In t.Where(Function(x) x.StartsWith("@")).Distinct(StringComparer.OrdinalIgnoreCase)
                Dim v As Object = Nothing
                If Not params.TryGetValue(w, v) Then Throw New SqlFailure(137, $"Must declare the scalar variable ""{w}"".")
                If TypeOf v Is DateTime Then v = CDate(v).ToString(Fmt, Inv)
                If TypeOf v Is Boolean Then v = If(CBool(v), 1L, 0L)
                If TypeOf v Is Decimal Then v = CDbl(v)
                If TypeOf v Is Guid Then v = v.ToString()
                cmd.Parameters.Add(New SqliteParameter(w, v))
            Next
            If first <> "SELECT" AndAlso retCols Is Nothing AndAlso prefix = "" Then
                r.Count = cmd.ExecuteNonQuery()
                If createCtx OrElse first = "DROP" OrElse first = "ALTER" Then LoadTypes()
                Return r
            End If
            Dim items = If(first = "SELECT", SelectItems(t), Nothing)
            r.Names = New List(Of String) : r.Types = New List(Of ColType) : r.Rows = New List(Of Object())
            Dim raw As New List(Of Object())
            Using rd = cmd.ExecuteReader()
                For c = 0 To rd.FieldCount - 1
                    Dim name = rd.GetName(c), ty As ColType = Nothing
                    If items IsNot Nothing AndAlso items.Count = rd.FieldCount Then
                        ty = Infer(items(c).Item1)
                        If Not items(c).Item2 AndAlso Not IsColumnRef(items(c).Item1) Then name = ""
                    End If
                    If ty Is Nothing Then colTypes.TryGetValue(name, ty)
                    r.Names.Add(name) : r.Types.Add(ty)
                Next
                While rd.Read()
                    Dim row(rd.FieldCount - 1) As Object
                    For c = 0 To rd.FieldCount - 1
                        row(c) = If(rd.IsDBNull(c), DBNull.Value, rd.GetValue(c))
                    Next
                    raw.Add(row)
                End While
            End Using
            For c = 0 To r.Types.Count - 1
                If r.Types(c) Is Nothing Then
                    ' Unknown expression: judge by the values SQLite gave back.
                    Dim v = raw.Select(Function(x) x(c)).FirstOrDefault(Function(x) Not IsDBNull(x))
                    r.Types(c) = New ColType(If(TypeOf v Is Long OrElse TypeOf v Is Integer, SqlKind.Int,
                                                If(TypeOf v Is Double, SqlKind.Float, If(TypeOf v Is DateTime, SqlKind.DateTime, SqlKind.NVarChar))))
                End If
            Next
            For Each row In raw
                r.Rows.Add(row.Select(Function(v, c) Coerce(v, r.Types(c))).ToArray())
            Next
            r.Count = r.Rows.Count
        End Using
        Return r
    End Function

    Private Shared Function Coerce(v As Object, ty As ColType) As Object
        If IsDBNull(v) Then Return v
        Select Case ty.Kind
            Case SqlKind.Int : Return If(TypeOf v Is Double, CInt(Math.Truncate(CDbl(v))), Convert.ToInt32(v, Inv))
            Case SqlKind.BigInt : Return If(TypeOf v Is Double, CLng(Math.Truncate(CDbl(v))), Convert.ToInt64(v, Inv))
            Case SqlKind.Bit : Return If(TypeOf v Is String, CStr(v) <> "0", Convert.ToDouble(v, Inv) <> 0)
            Case SqlKind.Decimal : Return Math.Round(Convert.ToDecimal(v, Inv), ty.Scale, MidpointRounding.AwayFromZero)
            Case SqlKind.Float : Return Convert.ToDouble(v, Inv)
            Case SqlKind.DateTime : Return If(TypeOf v Is DateTime, v, DateTime.Parse(CStr(v), Inv))
            Case Else : Return If(TypeOf v Is DateTime, CDate(v).ToString(Fmt, Inv), Convert.ToString(v, Inv))
        End Select
    End Function

#Region "T-SQL -> SQLite"

    Public Shared Function Tokenize(s As String) As List(Of String)
        Dim t As New List(Of String), i = 0
        While i < s.Length
            Dim c = s(i), nx = If(i + 1 < s.Length, s(i + 1), ChrW(0))
            Dim st = i
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso nx = "-"c Then
                While i < s.Length AndAlso s(i) <> vbLf(0) : i += 1 : End While
            ElseIf c = "/"c AndAlso nx = "*"c Then
                i = s.IndexOf("*/", i + 2) : i = If(i < 0, s.Length, i + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                If c <> "'"c Then i += 1 : st = i
                i += 1
                While i < s.Length
                    If s(i) = "'"c Then
                        If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then i += 1 Else Exit While
                    End If
                    i += 1
                End While
                i += 1 : t.Add(s.Substring(st, Math.Min(i, s.Length) - st))
            ElseIf c = "["c OrElse c = """"c Then
                Dim e = s.IndexOf(If(c = "["c, "]"c, """"c), i + 1)
                If e < 0 Then e = s.Length
                t.Add("""" & s.Substring(i + 1, e - i - 1).Replace("""", """""") & """") : i = e + 1
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse "_@#$".Contains(s(i))) : i += 1 : End While
                t.Add(s.Substring(st, i - st))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                t.Add(s.Substring(st, i - st))
            ElseIf {"<>", "<=", ">=", "!=", "||"}.Contains(c & nx) Then
                t.Add(c & nx) : i += 2
            Else
                t.Add(c) : i += 1
            End If
        End While
        Return t
    End Function

    Private Shared Function Match(t As List(Of String), open As Integer) As Integer
        Dim d = 0
        For i = open To t.Count - 1
            If t(i) = "(" Then d += 1
            If t(i) = ")" Then d -= 1 : If d = 0 Then Return i
        Next
        Throw New SqlFailure(102, "Incorrect syntax near '('.")
    End Function

    ' Top-level comma-separated ranges (start, end exclusive) within a..b.
    Private Shared Function SplitArgs(t As List(Of String), a As Integer, b As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim r As New List(Of Tuple(Of Integer, Integer)), d = 0, st = a
        For i = a To b - 1
            If t(i) = "(" Then d += 1
            If t(i) = ")" Then d -= 1
            If d = 0 AndAlso t(i) = "," Then r.Add(Tuple.Create(st, i)) : st = i + 1
        Next
        r.Add(Tuple.Create(st, b))
        Return r
    End Function

    Private Shared Function IndexAt(t As List(Of String), a As Integer, b As Integer, word As String) As Integer
        Dim d = 0
        For i = a To b - 1
            If t(i) = "(" Then d += 1
            If t(i) = ")" Then d -= 1
            If d = 0 AndAlso t(i).ToUpperInvariant() = word Then Return i
        Next
        Return -1
    End Function

    Private Shared Function Unit(u As String) As String
        Select Case u.ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "years"
            Case "quarter", "qq", "q" : Return "q"
            Case "month", "mm", "m" : Return "months"
            Case "week", "wk", "ww" : Return "w"
            Case "hour", "hh" : Return "hours"
            Case "minute", "mi", "n" : Return "minutes"
            Case "second", "ss", "s" : Return "seconds"
            Case Else : Return "days"
        End Select
    End Function

    Private Function Tr(t As List(Of String), a As Integer, b As Integer) As String
        Dim o As New List(Of String), pend As New Dictionary(Of Integer, String)
        Dim depth = 0, autoInc = False, i = a
        While i < b
            Dim w = t(i), u = w.ToUpperInvariant()
            If i + 1 < b AndAlso t(i + 1) = "(" AndAlso "GETDATE SYSDATETIME ISNULL DATEADD DATEDIFF CAST".Split(" "c).Contains(u) Then
                Dim close = Match(t, i + 1), args = SplitArgs(t, i + 2, close)
                Dim Arg = Function(k As Integer) Tr(t, args(k).Item1, args(k).Item2)
                Select Case u
                    ' GETDATE and SYSDATETIME yield local time as millisecond text here, whereas
                    ' SQL Server returns a datetime or datetime2 value.
                    Case "GETDATE", "SYSDATETIME" : o.Add("(" & NowSql & ")")
                    Case "ISNULL" : o.Add($"ifnull({Arg(0)}, {Arg(1)})")
                    Case "DATEADD"
                        Dim un = Unit(t(args(0).Item1)), mul = If(un = "q", "*3", If(un = "w", "*7", ""))
                        un = If(un = "q", "months", If(un = "w", "days", un))
                        o.Add($"strftime('%Y-%m-%d %H:%M:%f', {Arg(2)}, (CAST(({Arg(1)}) AS INTEGER){mul}) || ' {un}')")
                    Case "DATEDIFF"
                        Dim un = Unit(t(args(0).Item1)), x = Arg(1), y = Arg(2)
                        Select Case un
                            Case "years" : o.Add($"(CAST(strftime('%Y', {y}) AS INTEGER) - CAST(strftime('%Y', {x}) AS INTEGER))")
                            ' For a quarter this gives the difference in months, whereas SQL
                            ' Server counts quarter boundaries crossed.
                            Case "months", "q" : o.Add($"((strftime('%Y', {y})*12 + strftime('%m', {y})) - (strftime('%Y', {x})*12 + strftime('%m', {x})))")
                            ' For a week this gives the difference in days, whereas SQL Server
                            ' counts week boundaries crossed.
                            Case "days", "w" : o.Add($"CAST(julianday(date({y})) - julianday(date({x})) AS INTEGER)")
                            Case Else
                                ' Boundaries crossed, as SQL Server counts them: whole units since the epoch, subtracted.
                                Dim dv = If(un = "hours", "/3600", If(un = "minutes", "/60", ""))
                                o.Add($"(CAST(strftime('%s', {y}) AS INTEGER){dv} - CAST(strftime('%s', {x}) AS INTEGER){dv})")
                        End Select
                    Case "CAST"
                        Dim k = IndexAt(t, i + 2, close, "AS"), x = Tr(t, i + 2, k)
                        Dim tn = String.Join("", t.GetRange(k + 1, close - k - 1)).ToUpperInvariant(), ty = TypeFromName(tn)
                        Select Case ty.Kind
                            Case SqlKind.DateTime : o.Add(If(tn = "DATE", $"date({x})", $"strftime('%Y-%m-%d %H:%M:%f', {x})"))
                            Case SqlKind.Int, SqlKind.BigInt, SqlKind.Bit : o.Add($"CAST({x} AS INTEGER)")
                            ' A decimal cast becomes a rounded floating-point value here, whereas
                            ' SQL Server keeps an exact decimal.
                            Case SqlKind.Decimal : o.Add($"round(CAST({x} AS REAL), {ty.Scale})")
                            Case SqlKind.Float : o.Add($"CAST({x} AS REAL)")
                            Case Else : o.Add($"CAST({x} AS TEXT)")
                        End Select
                End Select
                i = close + 1 : Continue While
            End If
            Select Case u
                Case "TOP"
                    If t(i + 1) = "(" Then
                        Dim close = Match(t, i + 1) : pend(depth) = Tr(t, i + 2, close) : i = close + 1
                    Else
                        pend(depth) = t(i + 1) : i += 2
                    End If
                    ' SQL Server accepts TOP n PERCENT; this engine refuses it with error 102.
                    If i < b AndAlso t(i).ToUpperInvariant() = "PERCENT" Then Throw New SqlFailure(102, "TOP PERCENT is not supported.")
                    Continue While
                ' SQLite's length counts trailing spaces, whereas SQL Server's LEN ignores them.
                Case "LEN" : If i + 1 < b AndAlso t(i + 1) = "(" Then w = "length"
                Case "SYSTEM_USER" : o.Add("'" & login.Replace("'", "''") & "'") : i += 1 : Continue While
                Case "OUTPUT"
                    ' OUTPUT INSERTED.col, ... becomes RETURNING col, ...
                    Dim j = i + 1, cols As New List(Of String)
                    While j < b AndAlso Not {"VALUES", "SELECT", "DEFAULT", "WHERE"}.Contains(t(j).ToUpperInvariant())
                        If Not {"INSERTED", "DELETED", "."}.Contains(t(j).ToUpperInvariant()) Then cols.Add(t(j))
                        j += 1
                    End While
                    retCols = String.Join(" ", cols) : i = j : Continue While
                Case "IDENTITY"
                    If i + 1 < b AndAlso t(i + 1) = "(" Then i = Match(t, i + 1)
                    o(o.Count - 1) = "INTEGER" : autoInc = True : i += 1 : Continue While
                Case "CLUSTERED", "NONCLUSTERED" : i += 1 : Continue While
                Case "KEY"
                    o.Add(w) : i += 1
                    If autoInc Then o.Add("AUTOINCREMENT") : autoInc = False
                    Continue While
                Case "NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "TEXT"
                    If createCtx Then
                        o.Add(w) : i += 1
                        If i < b AndAlso t(i) = "(" Then
                            Dim close = Match(t, i)
                            If t(i + 1).ToUpperInvariant() <> "MAX" Then o.Add(String.Join("", t.GetRange(i, close - i + 1)))
                            i = close + 1
                        End If
                        o.Add("COLLATE NOCASE") : Continue While
                    End If
                Case "+"
                    ' String concatenation when a literal text sits beside the +.
                    If t(i - 1).StartsWith("'") OrElse (i + 1 < b AndAlso t(i + 1).StartsWith("'")) Then w = "||"
                Case "("
                    depth += 1
                Case ")"
                    If pend.ContainsKey(depth) Then o.Add("LIMIT " & pend(depth)) : pend.Remove(depth)
                    depth -= 1
            End Select
            o.Add(w) : i += 1
        End While
        If pend.ContainsKey(0) Then o.Add("LIMIT " & pend(0))
        If retCols IsNot Nothing AndAlso a = 0 Then o.Add("RETURNING " & retCols)
        Dim sb As New StringBuilder
        For k = 0 To o.Count - 1
            If k > 0 AndAlso o(k) <> "." AndAlso o(k - 1) <> "." Then sb.Append(" "c)
            sb.Append(o(k))
        Next
        Return sb.ToString()
    End Function

#End Region

#Region "Result types"

    Public Shared Function TypeFromName(n As String) As ColType
        n = n.ToUpperInvariant().Replace(" ", "")
        If n.StartsWith("BIGINT") Then Return New ColType(SqlKind.BigInt)
        If n.StartsWith("BIT") Then Return New ColType(SqlKind.Bit)
        If n.StartsWith("INT") OrElse n.StartsWith("SMALLINT") OrElse n.StartsWith("TINYINT") Then Return New ColType(SqlKind.Int)
        If n.StartsWith("DECIMAL") OrElse n.StartsWith("NUMERIC") Then
            Dim m = Regex.Match(n, "\(\d+,(\d+)\)")
            Return New ColType(SqlKind.Decimal, If(m.Success, CInt(m.Groups(1).Value), 0))
        End If
        If n.StartsWith("MONEY") Then Return New ColType(SqlKind.Decimal, 4)
        If n.StartsWith("FLOAT") OrElse n.StartsWith("REAL") OrElse n.StartsWith("DOUBLE") Then Return New ColType(SqlKind.Float)
        If n.StartsWith("DATE") OrElse n.StartsWith("SMALLDATETIME") Then Return New ColType(SqlKind.DateTime)
        Return New ColType(SqlKind.NVarChar)
    End Function

    ' The select list of a SELECT statement: (expression, has alias) per item; Nothing when it has a *.
    Private Shared Function SelectItems(t As List(Of String)) As List(Of Tuple(Of List(Of String), Boolean))
        Dim i = 1
        If i < t.Count AndAlso {"DISTINCT", "ALL"}.Contains(t(i).ToUpperInvariant()) Then i += 1
        If i < t.Count AndAlso t(i).ToUpperInvariant() = "TOP" Then i = If(t(i + 1) = "(", Match(t, i + 1) + 1, i + 2)
        Dim e = i, d = 0
        While e < t.Count
            If t(e) = "(" Then d += 1
            If t(e) = ")" Then d -= 1
            If d = 0 AndAlso {"FROM", "WHERE", "GROUP", "ORDER", "UNION", "INTO", "HAVING"}.Contains(t(e).ToUpperInvariant()) Then Exit While
            e += 1
        End While
        Dim r As New List(Of Tuple(Of List(Of String), Boolean))
        For Each rg In SplitArgs(t, i, e)
            Dim it = t.GetRange(rg.Item1, rg.Item2 - rg.Item1)
            If it.Count = 0 OrElse it.Last() = "*" Then Return Nothing
            Dim k = IndexAt(it, 0, it.Count, "AS")
            If k > 0 Then
                r.Add(Tuple.Create(it.GetRange(0, k), True))
            ElseIf it.Count > 1 AndAlso IsName(it.Last()) AndAlso it.Last().ToUpperInvariant() <> "END" AndAlso
                   (IsName(it(it.Count - 2)) OrElse it(it.Count - 2) = ")" OrElse it(it.Count - 2).StartsWith("'")) AndAlso it(it.Count - 2) <> "." Then
                r.Add(Tuple.Create(it.GetRange(0, it.Count - 1), True))
            Else
                r.Add(Tuple.Create(it, False))
            End If
        Next
        Return r
    End Function

    Private Shared Function IsName(w As String) As Boolean
        Return w.StartsWith("""") OrElse ((Char.IsLetter(w(0)) OrElse w(0) = "_"c) AndAlso Not w.StartsWith("@"))
    End Function

    Private Shared Function IsColumnRef(e As List(Of String)) As Boolean
        Return (e.Count = 1 AndAlso IsName(e(0))) OrElse (e.Count = 3 AndAlso e(1) = "." AndAlso IsName(e(2)))
    End Function

    Private Function Infer(e As List(Of String)) As ColType
        While e.Count >= 2 AndAlso e(0) = "(" AndAlso Match(e, 0) = e.Count - 1
            If e(1).ToUpperInvariant() = "SELECT" Then
                Dim its = SelectItems(e.GetRange(1, e.Count - 2))
                Return If(its Is Nothing OrElse its.Count = 0, Nothing, Infer(its(0).Item1))
            End If
            e = e.GetRange(1, e.Count - 2)
        End While
        If e.Count = 0 Then Return Nothing
        Dim u = e(0).ToUpperInvariant()
        If e.Count > 2 AndAlso e(1) = "(" AndAlso Match(e, 1) = e.Count - 1 Then
            Dim args = SplitArgs(e, 2, e.Count - 1).Select(Function(g) e.GetRange(g.Item1, g.Item2 - g.Item1)).ToList()
            Select Case u
                Case "COUNT" : Return New ColType(SqlKind.Int)
                Case "COUNT_BIG" : Return New ColType(SqlKind.BigInt)
                Case "CAST"
                    Dim k = IndexAt(args(0), 0, args(0).Count, "AS")
                    Return TypeFromName(String.Join("", args(0).Skip(k + 1)))
                Case "AVG"
                    Dim ty = Infer(args(0))
                    If ty IsNot Nothing AndAlso ty.Kind = SqlKind.Decimal Then Return New ColType(SqlKind.Decimal, Math.Max(6, ty.Scale))
                    If ty IsNot Nothing AndAlso ty.Kind = SqlKind.Bit Then Return New ColType(SqlKind.Int)
                    Return ty
                Case "SUM", "MIN", "MAX", "ABS", "ISNULL", "COALESCE", "ROUND", "FLOOR", "CEILING" : Return Infer(args(0))
                Case "GETDATE", "SYSDATETIME", "DATEADD" : Return New ColType(SqlKind.DateTime)
                Case "DATEDIFF", "LEN", "DATEPART", "YEAR", "MONTH", "DAY" : Return New ColType(SqlKind.Int)
                Case Else : Return New ColType(SqlKind.NVarChar)
            End Select
        End If
        If u = "CASE" Then
            Dim k = IndexAt(e, 0, e.Count, "THEN"), j = k + 1, d = 0
            While j < e.Count AndAlso Not (d = 0 AndAlso {"WHEN", "ELSE", "END"}.Contains(e(j).ToUpperInvariant()))
                If e(j) = "(" Then d += 1
                If e(j) = ")" Then d -= 1
                j += 1
            End While
            Return If(k < 0, Nothing, Infer(e.GetRange(k + 1, j - k - 1)))
        End If
        If e.Count = 1 Then
            If u.StartsWith("'") Then Return New ColType(SqlKind.NVarChar)
            If Char.IsDigit(u(0)) Then Return If(u.Contains("."), New ColType(SqlKind.Decimal, u.Length - u.IndexOf("."c) - 1), New ColType(SqlKind.Int))
            Dim ty As ColType = Nothing
            colTypes.TryGetValue(u.Trim(""""c), ty)
            Return ty
        End If
        If IsColumnRef(e) Then Return Infer(e.GetRange(2, 1))
        ' Arithmetic: the widest operand type wins.
        Dim best As ColType = Nothing, d2 = 0, st = 0
        Dim rank = Function(c As ColType) If(c Is Nothing, -1, Array.IndexOf({SqlKind.Bit, SqlKind.Int, SqlKind.BigInt, SqlKind.Decimal, SqlKind.Float, SqlKind.DateTime, SqlKind.NVarChar}, c.Kind))
        For j = 0 To e.Count
            If j < e.Count AndAlso e(j) = "(" Then d2 += 1
            If j < e.Count AndAlso e(j) = ")" Then d2 -= 1
            If j = e.Count OrElse (d2 = 0 AndAlso "+-*/%".Contains(e(j)) AndAlso e(j).Length = 1) Then
                If st = 0 AndAlso j = e.Count Then Return Nothing
                If j > st Then
                    Dim ty = Infer(e.GetRange(st, j - st))
                    If rank(ty) > rank(best) OrElse (ty IsNot Nothing AndAlso best IsNot Nothing AndAlso ty.Kind = best.Kind AndAlso ty.Scale > best.Scale) Then best = ty
                End If
                st = j + 1
            End If
        Next
        Return best
    End Function

#End Region

End Class
