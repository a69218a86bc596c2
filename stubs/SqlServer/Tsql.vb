' SQL Server stand-in: splits T-SQL batches into statements and turns each into SQLite SQL, token by token,
' so string literals are never touched (except that date literals get the one stored datetime text form).
Public Module Tsql

    Public Const NowExpr As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Private ReadOnly DateRx As New Regex("^'(\d{4})-(\d{1,2})-(\d{1,2})(?:[ T](\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:\.(\d{1,7}))?)?)?'$")
    Private ReadOnly StoredRx As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d\d\d$")
    Private ReadOnly JoinWords As String() = {"INNER", "LEFT", "RIGHT", "OUTER", "CROSS", "FULL", "JOIN"}
    Private ReadOnly Keywords As String() = {"FROM", "JOIN", "ON", "AND", "OR", "NOT", "WHERE", "INNER", "LEFT", "RIGHT", "OUTER", "CROSS", "FULL", "AS", "SELECT", "SET", "IN"}

    Public Function IsStoredDate(s As String) As Boolean
        Return StoredRx.IsMatch(s)
    End Function

    ''' <summary>'2024-3-7 9:05' (quoted or not) in the stored form '2024-03-07 09:05:00.000'; other text unchanged.</summary>
    Public Function DateText(s As String) As String
        Dim q = s.StartsWith("'")
        Dim m = DateRx.Match(If(q, s, "'" & s & "'"))
        If Not m.Success Then Return s
        Dim g = Function(k As Integer) If(m.Groups(k).Success, CInt(m.Groups(k).Value), 0)
        Dim ms = If(m.Groups(7).Success, CInt((m.Groups(7).Value & "00").Substring(0, 3)), 0)
        Dim d = String.Format("{0:0000}-{1:00}-{2:00} {3:00}:{4:00}:{5:00}.{6:000}", g(1), g(2), g(3), g(4), g(5), g(6), ms)
        Return If(q, "'" & d & "'", d)
    End Function

    ''' <summary>Words, numbers, 'strings', [names], "names", whitespace and single characters; comments become a space.</summary>
    Public Function Tokens(s As String) As List(Of String)
        Dim t As New List(Of String), i = 0
        Do While i < s.Length
            Dim c = s(i), j = i + 1
            Dim nx = If(j < s.Length, s(j), ControlChars.NullChar)
            If c = "'"c Then
                Do While j < s.Length
                    If s(j) = "'"c AndAlso j + 1 < s.Length AndAlso s(j + 1) = "'"c Then
                        j += 2
                    ElseIf s(j) = "'"c Then
                        j += 1
                        Exit Do
                    Else
                        j += 1
                    End If
                Loop
            ElseIf c = "-"c AndAlso nx = "-"c Then
                Do While j < s.Length AndAlso s(j) <> vbLf
                    j += 1
                Loop
                t.Add(" ")
                i = j
                Continue Do
            ElseIf c = "/"c AndAlso nx = "*"c Then
                j = s.IndexOf("*/", j + 1)
                j = If(j < 0, s.Length, j + 2)
                t.Add(" ")
                i = j
                Continue Do
            ElseIf c = "["c OrElse c = """"c Then
                j = s.IndexOf(If(c = "["c, "]"c, """"c), j)
                j = If(j < 0, s.Length, j + 1)
            ElseIf Char.IsWhiteSpace(c) Then
                Do While j < s.Length AndAlso Char.IsWhiteSpace(s(j))
                    j += 1
                Loop
            ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                Do While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0)
                    j += 1
                Loop
            End If
            t.Add(s.Substring(i, j - i))
            i = j
        Loop
        Return t
    End Function

    ''' <summary>A batch as its statements (split at ';' and where a new statement starts, as T-SQL allows).</summary>
    Public Function Statements(sql As String) As List(Of List(Of String))
        Dim all As New List(Of List(Of String)), cur As New List(Of String)
        Dim depth = 0, first = "", prev = "", hadSet = False, hadSel = False
        For Each tok In Tokens(sql)
            Dim u = tok.ToUpperInvariant(), starts = False
            If tok = "(" Then depth += 1
            If tok = ")" Then depth -= 1
            If depth = 0 AndAlso (tok = ";" OrElse IsWord(tok)) Then
                Select Case u
                    Case ";", "INSERT", "DELETE", "CREATE", "DROP", "ALTER", "TRUNCATE", "DECLARE", "EXEC", "EXECUTE", "USE", "PRINT", "BEGIN", "COMMIT", "ROLLBACK", "UPDATE", "IF"
                        starts = Not (u = "DROP" AndAlso first = "ALTER")
                    Case "SET"
                        starts = Not (first = "UPDATE" AndAlso Not hadSet)
                        hadSet = True
                    Case "SELECT"
                        starts = Not ((first = "INSERT" AndAlso Not hadSel) OrElse {"UNION", "ALL", "EXCEPT", "INTERSECT", "AS"}.Contains(prev))
                        hadSel = True
                    Case "VALUES"
                        hadSel = True
                End Select
                If starts Then
                    If cur.Any(Function(x) Not String.IsNullOrWhiteSpace(x)) Then all.Add(cur)
                    cur = New List(Of String)
                    first = "" : prev = "" : hadSet = False : hadSel = u = "SELECT"
                    If u = ";" Then Continue For
                End If
                If first = "" Then first = u
            End If
            cur.Add(tok)
            If Not String.IsNullOrWhiteSpace(tok) Then prev = u
        Next
        If cur.Any(Function(x) Not String.IsNullOrWhiteSpace(x)) Then all.Add(cur)
        Return all
    End Function

    ''' <summary>One T-SQL statement as SQLite SQL; syn maps synonym names to their tables.</summary>
    Public Function Translate(src As List(Of String), syn As Dictionary(Of String, String)) As String
        Dim t As New List(Of String)(src)
        For i = 0 To t.Count - 1
            Dim up = t(i).ToUpperInvariant()
            If t(i).StartsWith("'") Then
                t(i) = DateText(t(i))
            ElseIf up = "N" AndAlso i + 1 < t.Count AndAlso t(i + 1).StartsWith("'") Then
                t(i) = ""
            ElseIf t(i) = "{" AndAlso {"D", "T", "TS", "FN"}.Contains(U(t, Nx(t, i))) Then
                Dim k = t.IndexOf("}", i)
                If k > 0 Then t(k) = ""
                t(Nx(t, i)) = ""
                t(i) = ""
            ElseIf (up = "DBO" OrElse up = "[DBO]") AndAlso i + 1 < t.Count AndAlso t(i + 1) = "." AndAlso (i = 0 OrElse t(i - 1) <> ".") Then
                t(i) = ""
                t(i + 1) = ""
            ElseIf IsWord(t(i)) AndAlso syn.ContainsKey(Bare(t(i))) AndAlso (i = 0 OrElse t(i - 1) <> ".") Then
                t(i) = syn(Bare(t(i)))
            End If
        Next
        t.RemoveAll(Function(x) x = "")
        ' functions, innermost first
        For i = t.Count - 1 To 0 Step -1
            Dim u = t(i).ToUpperInvariant()
            If u = "@@IDENTITY" Then t(i) = "last_insert_rowid()"
            ' @@ROWCOUNT becomes SQLite changes(), which counts only the rows changed by the last
            ' INSERT, UPDATE or DELETE. SQL Server differs: a SELECT also sets @@ROWCOUNT, to the
            ' number of rows it returned.
            If u = "@@ROWCOUNT" Then t(i) = "changes()"
            If u = "CURRENT_TIMESTAMP" Then t(i) = NowExpr
            Dim j = Nx(t, i)
            If j >= t.Count OrElse t(j) <> "(" OrElse Not IsWord(t(i)) Then Continue For
            Dim k = Mt(t, j), a = Args(t, j, k)
            Select Case u
                ' SYSDATETIME gets the same text as GETDATE here, with three millisecond digits.
                ' In SQL Server it returns datetime2 with seven fractional digits.
                Case "GETDATE", "SYSDATETIME" : Put(t, i, k, NowExpr)
                Case "SCOPE_IDENTITY" : Put(t, i, k, "last_insert_rowid()")
                Case "ISNULL" : t(i) = "IFNULL"
                ' LEN becomes SQLite LENGTH, which counts trailing spaces. SQL Server LEN leaves
                ' them out, so 'ab  ' gives 4 here and 2 there.
                Case "LEN" : t(i) = "LENGTH"
                Case "CONVERT"
                    ' Only the type and the value are kept, and a third style argument is dropped.
                    ' So CONVERT(varchar, d, 103) gives the stored text form rather than SQL
                    ' Server's styled date. A length such as varchar(5) does not cut the value
                    ' either, because CastType maps it to plain TEXT.
                    If a.Count >= 2 Then Put(t, i, k, "CAST(" & a(1) & " AS " & CastType(a(0)) & ")")
                Case "DATEDIFF"
                    If a.Count = 3 Then Put(t, i, k, DateDiff(a(0), a(1), a(2)))
            End Select
        Next
        ' TOP n -> LIMIT n at the end of that SELECT
        For i = t.Count - 1 To 0 Step -1
            If U(t, i) <> "SELECT" Then Continue For
            Dim j = Nx(t, i)
            If U(t, j) = "DISTINCT" OrElse U(t, j) = "ALL" Then j = Nx(t, j)
            If U(t, j) <> "TOP" Then Continue For
            Dim k = Nx(t, j), e = k, n = t(k)
            If t(k) = "(" Then
                e = Mt(t, k)
                n = Text(t, k + 1, e - 1)
            End If
            For x = j To e
                t(x) = ""
            Next
            Dim d = 0, y = i + 1
            Do While y < t.Count
                If t(y) = ")" AndAlso d = 0 Then Exit Do
                If t(y) = "(" Then d += 1
                If t(y) = ")" Then d -= 1
                If d = 0 AndAlso {"UNION", "EXCEPT", "INTERSECT", ";"}.Contains(U(t, y)) Then Exit Do
                y += 1
            Loop
            t.Insert(y, " LIMIT " & n & " ")
        Next
        t.RemoveAll(Function(x) x = "")
        Dim f = Nx(t, -1)
        Select Case U(t, f)
            Case "UPDATE" : Return UpdateSql(t, f)
            Case "DELETE" : Return DeleteSql(t, f)
            Case "CREATE"
                t.RemoveAll(Function(x) {"CLUSTERED", "NONCLUSTERED"}.Contains(x.ToUpperInvariant()))
                If U(t, Nx(t, f)) = "TABLE" Then Return CreateSql(t)
        End Select
        Return Text(t, 0, t.Count - 1)
    End Function

    ''' <summary>UPDATE t SET t.c=… FROM t [alias] [INNER JOIN x ON cond …] WHERE w -> UPDATE t SET c=… FROM x … WHERE cond AND w</summary>
    Private Function UpdateSql(t As List(Of String), f As Integer) As String
        Dim ti = Nx(t, f), target = Bare(t(ti))
        Dim s = Find(t, ti, "SET"), fr = Find(t, s, "FROM")
        Dim wh = Find(t, If(fr < t.Count, fr, s), "WHERE")
        Dim a = s
        Do While a < fr AndAlso a < wh
            Dim c1 = Nx(t, a), c2 = Nx(t, c1)
            If c2 < t.Count AndAlso t(c2) = "." Then
                t(c1) = ""
                t(c2) = ""
            End If
            a = Find(t, a + 1, ",")
        Loop
        If fr >= t.Count Then Return Text(t, 0, t.Count - 1)
        Dim ft = Nx(t, fr), k = Nx(t, ft), name = Bare(t(ft)), al = ""
        If U(t, k) = "AS" Then k = Nx(t, k)
        If k < wh AndAlso IsWord(t(k)) AndAlso Not JoinWords.Contains(U(t, k)) Then
            al = Bare(t(k))
            k = Nx(t, k)
        End If
        Dim eq = Function(v As String) String.Equals(v, target, StringComparison.OrdinalIgnoreCase)
        If Not eq(name) AndAlso Not eq(al) Then Return Text(t, 0, t.Count - 1)
        Dim head = If(eq(name), Text(t, 0, fr - 1), Text(t, 0, ti - 1) & name & " AS " & al & Text(t, ti + 1, fr - 1))
        Dim where = If(wh < t.Count, Text(t, wh + 1, t.Count - 1), "")
        If k >= wh Then Return head & If(where = "", "", " WHERE " & where)
        If t(k) = "," Then Return head & " FROM " & Text(t, k + 1, wh - 1) & If(where = "", "", " WHERE " & where)
        Dim jn = k
        Do While JoinWords.Contains(U(t, jn)) AndAlso U(t, jn) <> "JOIN"
            jn = Nx(t, jn)
        Loop
        Dim x = Nx(t, jn), onAt = Find(t, x, "ON")
        Dim ce = Math.Min(Find(t, onAt + 1, JoinWords), wh)
        Return head & " FROM " & Text(t, x, onAt - 1) & " " & Text(t, ce, wh - 1) & " WHERE (" & Text(t, onAt + 1, ce - 1) & ")" &
            If(where = "", "", " AND (" & where & ")")
    End Function

    ''' <summary>DELETE t FROM t INNER JOIN … WHERE … -> DELETE FROM t WHERE rowid IN (SELECT t.rowid FROM … WHERE …)</summary>
    Private Function DeleteSql(t As List(Of String), f As Integer) As String
        Dim x = Nx(t, f)
        If x >= t.Count OrElse U(t, x) = "FROM" Then Return Text(t, 0, t.Count - 1)
        Dim y = Nx(t, x)
        If U(t, y) <> "FROM" Then Return Text(t, 0, f) & " FROM " & Text(t, x, t.Count - 1)
        Dim a = Bare(t(x)), name = a
        For z = Nx(t, y) To t.Count - 1
            If String.Equals(Bare(t(z)), a, StringComparison.OrdinalIgnoreCase) Then
                Dim p = Pv(t, z)
                If U(t, p) = "AS" Then p = Pv(t, p)
                If p > y AndAlso IsWord(t(p)) AndAlso Not Keywords.Contains(U(t, p)) Then name = Bare(t(p))
                Exit For
            End If
        Next
        Return Text(t, 0, f - 1) & "DELETE FROM " & name & " WHERE rowid IN (SELECT " & a & ".rowid " & Text(t, y, t.Count - 1) & ")"
    End Function

    ''' <summary>CREATE TABLE: IDENTITY -> INTEGER PRIMARY KEY AUTOINCREMENT, nvarchar(max) -> nvarchar(-1), text columns NOCASE.</summary>
    Private Function CreateSql(t As List(Of String)) As String
        Dim op = t.IndexOf("(")
        If op < 0 Then Return Text(t, 0, t.Count - 1)
        Dim cl = Mt(t, op), items As New List(Of List(Of String)), cur As New List(Of String), d = 0
        For i = op + 1 To cl - 1
            If t(i) = "(" Then d += 1
            If t(i) = ")" Then d -= 1
            If t(i) = "," AndAlso d = 0 Then
                items.Add(cur)
                cur = New List(Of String)
            ElseIf Not String.IsNullOrWhiteSpace(t(i)) Then
                cur.Add(If(t(i) = NowExpr, "(" & NowExpr & ")", t(i)))
            End If
        Next
        items.Add(cur)
        Dim ident = items.Where(Function(it) IndexU(it, "IDENTITY") > 0).Select(Function(it) Bare(it(0))).FirstOrDefault()
        Dim outs As New List(Of String)
        For Each it In items
            If it.Count = 0 Then Continue For
            If {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK"}.Contains(it(0).ToUpperInvariant()) Then
                Dim pk = IndexU(it, "PRIMARY")
                If pk >= 0 AndAlso ident IsNot Nothing Then
                    Dim keys = it.Skip(pk + 2).Where(Function(k) IsWord(k) AndAlso Not {"ASC", "DESC"}.Contains(k.ToUpperInvariant())).Select(AddressOf Bare).ToList()
                    If keys.Count = 1 AndAlso String.Equals(keys(0), ident, StringComparison.OrdinalIgnoreCase) Then Continue For
                    it(pk) = "UNIQUE"
                    it.RemoveAt(pk + 1)
                End If
                outs.Add(String.Join(" ", it))
                Continue For
            End If
            Dim p = 2, ty = If(it.Count > 1, Bare(it(1)), "")
            If p < it.Count AndAlso it(p) = "(" Then
                Dim q = it.IndexOf(")", p)
                ty &= "(" & Regex.Replace(String.Join("", it.GetRange(p + 1, q - p - 1)), "(?i)max", "-1") & ")"
                p = q + 1
            End If
            Dim rest = it.GetRange(p, it.Count - p), ix = IndexU(rest, "IDENTITY"), pk2 = IndexU(rest, "PRIMARY")
            If ix >= 0 Then
                ' IDENTITY(seed, increment) is removed whole, so numbering starts at 1 and steps
                ' by 1 as SQLite AUTOINCREMENT does. SQL Server uses the seed and increment given.
                rest.RemoveRange(ix, If(ix + 1 < rest.Count AndAlso rest(ix + 1) = "(", rest.IndexOf(")", ix) - ix + 1, 1))
                pk2 = IndexU(rest, "PRIMARY")
                If pk2 >= 0 Then rest.RemoveRange(pk2, 2)
                ty = "INTEGER"
                rest.Insert(0, "PRIMARY KEY AUTOINCREMENT")
            ElseIf ident IsNot Nothing AndAlso pk2 >= 0 Then
                rest(pk2) = "UNIQUE"
                rest.RemoveAt(pk2 + 1)
            End If
            Dim cx = IndexU(rest, "COLLATE")
            ' A declared COLLATE clause is dropped, and every char or text column gets NOCASE. A
            ' column declared with a case-sensitive collation therefore compares
            ' case-insensitively here, unlike in SQL Server.
            If cx >= 0 Then rest.RemoveRange(cx, 2)
            If Regex.IsMatch(ty, "(?i)char|text") Then rest.Insert(0, "COLLATE NOCASE")
            outs.Add(it(0) & " " & ty & " " & String.Join(" ", rest))
        Next
        Return Text(t, 0, op) & String.Join(", ", outs) & ")"
    End Function

    ''' <summary>"[table.]col" when item n of the statement's select list is SUM/MIN/MAX/AVG of one column, else Nothing.</summary>
    Public Function AggColumn(t As List(Of String), n As Integer) As String
        Dim i = Nx(t, -1)
        If U(t, i) <> "SELECT" Then Return Nothing
        i = Nx(t, i)
        If U(t, i) = "DISTINCT" OrElse U(t, i) = "ALL" Then i = Nx(t, i)
        If U(t, i) = "TOP" Then i = If(t(Nx(t, i)) = "(", Nx(t, Mt(t, Nx(t, i))), Nx(t, Nx(t, i)))
        For k = 1 To n
            i = Find(t, i, ",", "FROM") + 1
            If i > t.Count OrElse U(t, i - 1) = "FROM" Then Return Nothing
        Next
        Dim e = Find(t, i, ",", "FROM"), a = t.GetRange(i, e - i).Where(Function(x) Not String.IsNullOrWhiteSpace(x)).ToList()
        If a.Count < 4 OrElse Not {"SUM", "MIN", "MAX", "AVG"}.Contains(a(0).ToUpperInvariant()) OrElse a(1) <> "(" Then Return Nothing
        a = a.Skip(If(a(2).ToUpperInvariant() = "DISTINCT", 3, 2)).TakeWhile(Function(x) x <> ")").ToList()
        If a.Count > 2 AndAlso Bare(a(0)).ToUpperInvariant() = "DBO" AndAlso a(1) = "." Then a = a.Skip(2).ToList()
        If a.Count = 1 AndAlso IsWord(a(0)) Then Return Bare(a(0))
        If a.Count = 3 AndAlso a(1) = "." Then Return Bare(a(0)) & "." & Bare(a(2))
        Return Nothing
    End Function

    Private Function CastType(ty As String) As String
        Dim u = ty.ToUpperInvariant()
        If u.Contains("INT") OrElse u = "BIT" Then Return "INTEGER"
        If u.Contains("FLOAT") OrElse u.Contains("REAL") Then Return "REAL"
        If u.Contains("DEC") OrElse u.Contains("NUMERIC") OrElse u.Contains("MONEY") Then Return "NUMERIC"
        Return "TEXT"
    End Function

    ''' <summary>DATEDIFF counts unit boundaries crossed between a and b.</summary>
    Private Function DateDiff(unit As String, a As String, b As String) As String
        Select Case unit.ToLowerInvariant()
            Case "year", "yy", "yyyy"
                Return "(CAST(strftime('%Y'," & b & ") AS INTEGER)-CAST(strftime('%Y'," & a & ") AS INTEGER))"
            Case "month", "mm", "m"
                Dim mo = Function(x As String) "(CAST(strftime('%Y'," & x & ") AS INTEGER)*12+CAST(strftime('%m'," & x & ") AS INTEGER))"
                Return "(" & mo(b) & "-" & mo(a) & ")"
        End Select
        ' Any unit not matched above, such as week, quarter or millisecond, is counted here as
        ' minutes: the first 16 characters are kept and the difference is divided by 60. SQL
        ' Server counts the boundaries of that unit itself.
        Dim n = 16, tail = "", dv = 60
        Select Case unit.ToLowerInvariant()
            Case "day", "dd", "d" : n = 10 : dv = 86400
            Case "hour", "hh" : n = 13 : tail = "||':00'" : dv = 3600
            Case "second", "ss", "s" : n = 19 : dv = 1
        End Select
        Dim tr = Function(x As String) "strftime('%s',substr(" & x & ",1," & n & ")" & tail & ")"
        Return "((" & tr(b) & "-" & tr(a) & ")/" & dv & ")"
    End Function

    Public Function IsWord(s As String) As Boolean
        Return s <> "" AndAlso (Char.IsLetter(s(0)) OrElse "_@#[""".IndexOf(s(0)) >= 0)
    End Function

    Public Function Bare(s As String) As String
        Return s.Trim("["c, "]"c, """"c)
    End Function

    Public Function U(t As List(Of String), i As Integer) As String
        Return If(i >= 0 AndAlso i < t.Count, t(i).ToUpperInvariant(), "")
    End Function

    ''' <summary>Index of the next token after i that is not whitespace (t.Count if none).</summary>
    Public Function Nx(t As List(Of String), i As Integer) As Integer
        Do
            i += 1
        Loop While i < t.Count AndAlso (t(i) = "" OrElse String.IsNullOrWhiteSpace(t(i)))
        Return Math.Min(i, t.Count)
    End Function

    Private Function Pv(t As List(Of String), i As Integer) As Integer
        Do
            i -= 1
        Loop While i >= 0 AndAlso String.IsNullOrWhiteSpace(t(i))
        Return i
    End Function

    ''' <summary>Index of the ")" matching the "(" at i.</summary>
    Private Function Mt(t As List(Of String), i As Integer) As Integer
        Dim d = 0
        For k = i To t.Count - 1
            If t(k) = "(" Then d += 1
            If t(k) = ")" Then d -= 1
            If d = 0 Then Return k
        Next
        Return t.Count - 1
    End Function

    ''' <summary>First token at or after i, at the same bracket depth, that is one of words (t.Count if none).</summary>
    Private Function Find(t As List(Of String), i As Integer, ParamArray words As String()) As Integer
        Dim d = 0
        For k = Math.Max(i, 0) To t.Count - 1
            If t(k) = ")" Then d -= 1
            If d < 0 Then Return k
            If d = 0 AndAlso words.Contains(t(k).ToUpperInvariant()) Then Return k
            If t(k) = "(" Then d += 1
        Next
        Return t.Count
    End Function

    Private Function Args(t As List(Of String), j As Integer, k As Integer) As List(Of String)
        Dim a As New List(Of String), s = j + 1
        Do While s <= k
            Dim e = Math.Min(Find(t, s, ","), k)
            a.Add(Text(t, s, e - 1).Trim())
            s = e + 1
        Loop
        Return a
    End Function

    Private Sub Put(t As List(Of String), i As Integer, k As Integer, s As String)
        t(i) = s
        t.RemoveRange(i + 1, k - i)
    End Sub

    Private Function IndexU(t As List(Of String), w As String) As Integer
        Return t.FindIndex(Function(x) x.ToUpperInvariant() = w)
    End Function

    Private Function Text(t As List(Of String), a As Integer, b As Integer) As String
        If b < a OrElse a >= t.Count Then Return ""
        Return String.Concat(t.GetRange(Math.Max(a, 0), Math.Min(b, t.Count - 1) - Math.Max(a, 0) + 1))
    End Function

End Module
