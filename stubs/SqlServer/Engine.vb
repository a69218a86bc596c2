' SQL Server stand-in: runs translated T-SQL on one SQLite file per database and gives each statement's result
' with the SQL Server type of every column (declared type for table columns, the values' type for expressions).
Public Class Column
    Public Name As String, Kind As String, Scale As Integer, Max As Boolean
End Class

Public Class Result
    Public Cols As List(Of Column), Rows As New List(Of Object())
    Public Count As Long, Cmd As Integer, HasCount As Boolean, Err As String, Source As String
End Class

Public Class Engine
    Implements IDisposable

    Public Shared Folder As String = "data"
    Public Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly Gate As New Object
    Private ReadOnly cn As SqliteConnection
    Private ReadOnly syn As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The file of database db in Folder, its name matched without regard to case; Nothing when there is none.</summary>
    Public Shared Function FileOf(db As String) As String
        Return Directory.GetFiles(Folder, "*.sqlite").FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), db & ".sqlite", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Opens (creating on first use) the file of database db in Folder.</summary>
    Public Sub New(db As String)
        Dim file = If(FileOf(db), Path.Combine(Folder, db & ".sqlite"))
        SyncLock Gate
            cn = New SqliteConnection("Data Source=" & file & ";Default Timeout=30")
            cn.Open()
            Exec("PRAGMA synchronous=OFF")
            Exec("CREATE TABLE IF NOT EXISTS __synonyms (name TEXT PRIMARY KEY COLLATE NOCASE, target TEXT)")
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cn.Dispose()
    End Sub

    Private Sub Exec(sql As String)
        Using c = cn.CreateCommand()
            c.CommandText = sql
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Transaction requests (BEGIN, COMMIT, ROLLBACK) from the TDS layer.</summary>
    Public Sub Tx(sql As String)
        SyncLock Gate
            Try
                ' A BEGIN, COMMIT or ROLLBACK that SQLite rejects is dropped without an error
                ' here, while SQL Server reports one, for instance on a COMMIT with no open
                ' transaction.
                Exec(sql)
            Catch ex As SqliteException
            End Try
        End SyncLock
    End Sub

    ''' <summary>Runs a T-SQL batch statement by statement; stops at the first failing one.</summary>
    Public Function Run(sql As String, ps As Dictionary(Of String, Object)) As List(Of Result)
        Dim results As New List(Of Result)
        SyncLock Gate
            syn.Clear()
            Using c = cn.CreateCommand()
                c.CommandText = "SELECT name, target FROM __synonyms"
                Using rd = c.ExecuteReader()
                    While rd.Read()
                        syn(rd.GetString(0)) = rd.GetString(1)
                    End While
                End Using
            End Using
            For Each st In Tsql.Statements(sql)
                Dim r = RunOne(st, ps)
                results.Add(r)
                ' Any failing statement ends the batch here, whereas SQL Server, with XACT_ABORT
                ' off, goes on after statement-level errors such as a constraint violation.
                If r.Err IsNot Nothing Then Exit For
            Next
        End SyncLock
        Return results
    End Function

    Private Function RunOne(t As List(Of String), ps As Dictionary(Of String, Object)) As Result
        Dim r As New Result With {.Source = String.Concat(t).Trim()}
        Dim f = Tsql.Nx(t, -1), g = Tsql.Nx(t, f)
        Dim w0 = Tsql.U(t, f), w1 = Tsql.U(t, g)
        Try
            Dim sql As String
            Select Case w0
                ' SET and USE succeed here without doing anything, unlike SQL Server, where SET
                ' changes session options and USE switches the connection to another database.
                Case "SET", "USE"
                    Return r
                Case "BEGIN", "COMMIT", "ROLLBACK"
                    sql = w0
                Case "CREATE", "DROP"
                    If w1 = "SYNONYM" Then
                        Dim n = Tsql.Nx(t, g), a = t.Skip(Tsql.Nx(t, n) + 1).Where(Function(x) Not String.IsNullOrWhiteSpace(x)).ToList()
                        a.RemoveAll(Function(x) x.ToUpperInvariant() = "DBO" OrElse x.ToUpperInvariant() = "[DBO]" OrElse x = ".")
                        If w0 = "CREATE" Then
                            ps = New Dictionary(Of String, Object) From {{"@n", Tsql.Bare(t(n))}, {"@t", Tsql.Bare(a.Last())}}
                            sql = "INSERT OR REPLACE INTO __synonyms VALUES (@n, @t)"
                        Else
                            ps = New Dictionary(Of String, Object) From {{"@n", Tsql.Bare(t(Tsql.Nx(t, g)))}}
                            sql = "DELETE FROM __synonyms WHERE name = @n"
                        End If
                    Else
                        sql = Tsql.Translate(t, syn)
                    End If
                Case Else
                    sql = Tsql.Translate(t, syn)
            End Select
            Using c = cn.CreateCommand()
                c.CommandText = sql
                If ps IsNot Nothing Then
                    For Each kv In ps
                        c.Parameters.Add(New SqliteParameter(kv.Key, Bindable(kv.Value)))
                    Next
                End If
                Using rd = c.ExecuteReader()
                    If rd.FieldCount > 0 Then
                        r.Cols = New List(Of Column)
                        For i = 0 To rd.FieldCount - 1
                            Dim col As New Column With {.Name = rd.GetName(i)}
                            SetKind(col, rd.GetDataTypeName(i))
                            If col.Kind Is Nothing AndAlso Not Regex.IsMatch(col.Name, "^[^\W\d]\w*$") Then col.Name = ""
                            r.Cols.Add(col)
                        Next
                        While rd.Read()
                            Dim row(rd.FieldCount - 1) As Object
                            For i = 0 To row.Length - 1
                                row(i) = rd.GetValue(i)
                            Next
                            r.Rows.Add(row)
                        End While
                        For i = 0 To r.Cols.Count - 1
                            Dim col = r.Cols(i)
                            If col.Kind Is Nothing Then
                                SetKind(col, DeclOf(Tsql.AggColumn(t, i)))
                                If col.Kind = "bit" OrElse col.Kind = "i1" OrElse col.Kind = "i2" Then col.Kind = "i4"
                                If col.Kind = "str" OrElse col.Kind Is Nothing Then Infer(col, r.Rows, i)
                            End If
                            For Each row In r.Rows
                                row(i) = Coerce(row(i), col)
                                If col.Kind = "str" AndAlso row(i) IsNot Nothing AndAlso CStr(row(i)).Length > 4000 Then col.Max = True
                            Next
                        Next
                        r.Cmd = &HC1
                        r.HasCount = True
                        r.Count = r.Rows.Count
                    Else
                        rd.Close()
                        r.Cmd = If(w0 = "INSERT", &HC3, If(w0 = "DELETE", &HC4, If(w0 = "UPDATE", &HC5, 0)))
                        r.HasCount = r.Cmd <> 0
                        r.Count = Math.Max(0, rd.RecordsAffected)
                    End If
                End Using
            End Using
        Catch ex As Exception
            Dim m = ex.Message
            If m.StartsWith("SQLite error") AndAlso m.Contains(vbLf) Then m = m.Substring(m.IndexOf(vbLf) + 1)
            r.Err = m.Replace(vbCr, "").Replace(vbLf, " ")
            r.Cols = Nothing
        End Try
        Return r
    End Function

    ''' <summary>Declared type of "[table.]col" (the first table having col when the table is not given or not found).</summary>
    Private Function DeclOf(tc As String) As String
        If tc Is Nothing Then Return Nothing
        Dim p = tc.Split("."c), col = p.Last(), tables As New List(Of String)
        If p.Length = 2 Then tables.Add(If(syn.ContainsKey(p(0)), syn(p(0)), p(0)))
        Using c = cn.CreateCommand()
            c.CommandText = "SELECT name FROM sqlite_master WHERE type IN ('table', 'view') ORDER BY name"
            Using rd = c.ExecuteReader()
                While rd.Read()
                    tables.Add(rd.GetString(0))
                End While
            End Using
            For Each tb In tables
                c.CommandText = "SELECT type FROM pragma_table_info(@t) WHERE name = @c COLLATE NOCASE"
                c.Parameters.Clear()
                c.Parameters.Add(New SqliteParameter("@t", tb))
                c.Parameters.Add(New SqliteParameter("@c", col))
                Dim ty = c.ExecuteScalar()
                If ty IsNot Nothing Then Return CStr(ty)
            Next
        End Using
        Return Nothing
    End Function

    ''' <summary>Parameter values as SQLite stores them (datetimes in the one text form the translator uses).</summary>
    Private Shared Function Bindable(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
        ' Decimal parameters are bound as doubles here, so digits beyond a double's precision are
        ' lost, unlike SQL Server, which keeps decimal values exact.
        If TypeOf v Is Decimal Then Return CDbl(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is String Then Return Tsql.DateText(CStr(v))
        Return v
    End Function

    ''' <summary>SQL Server type from the column's declared type; Nothing for an expression.</summary>
    Private Shared Sub SetKind(col As Column, decl As String)
        Dim d = If(decl, "").ToLowerInvariant()
        Select Case Regex.Match(d, "^[a-z]*").Value
            Case "" : col.Kind = Nothing
            Case "int", "integer" : col.Kind = "i4"
            Case "bigint" : col.Kind = "i8"
            Case "smallint" : col.Kind = "i2"
            Case "tinyint" : col.Kind = "i1"
            Case "bit", "boolean" : col.Kind = "bit"
            Case "float", "double" : col.Kind = "f8"
            Case "real" : col.Kind = "f4"
            Case "money", "smallmoney" : col.Kind = "money"
            ' date, time and datetime2 all share one kind here and go to the client as datetime,
            ' where SQL Server reports each as its own type.
            Case "datetime", "smalldatetime", "date", "datetime2", "time" : col.Kind = "dt"
            Case "decimal", "numeric"
                col.Kind = "dec"
                Dim m = Regex.Match(d, ",\s*(\d+)")
                col.Scale = If(m.Success, CInt(m.Groups(1).Value), 0)
            Case Else
                ' Every other declared type, varbinary and uniqueidentifier among them, is
                ' reported as nvarchar here rather than as its SQL Server type.
                col.Kind = "str"
                col.Max = d.Contains("-1") OrElse d.EndsWith("text")
        End Select
    End Sub

    ''' <summary>An expression column takes the type of its values.</summary>
    Private Shared Sub Infer(col As Column, rows As List(Of Object()), i As Integer)
        Dim kinds As New HashSet(Of String)
        For Each row In rows
            Dim v = row(i)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
            If TypeOf v Is Long OrElse TypeOf v Is Integer Then
                kinds.Add(If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, "i4", "i8"))
            ElseIf TypeOf v Is Double OrElse TypeOf v Is Single Then
                kinds.Add("f8")
            ElseIf TypeOf v Is String AndAlso Tsql.IsStoredDate(CStr(v)) Then
                kinds.Add("dt")
            Else
                kinds.Add("str")
            End If
        Next
        If kinds.Count = 0 Then
            col.Kind = "i4"
        ElseIf kinds.Count = 1 Then
            col.Kind = kinds.First()
        ElseIf kinds.IsSubsetOf({"i4", "i8"}) Then
            col.Kind = "i8"
        ElseIf kinds.IsSubsetOf({"i4", "i8", "f8"}) Then
            col.Kind = "f8"
        Else
            col.Kind = "str"
        End If
    End Sub

    Public Shared Function Coerce(v As Object, c As Column) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Select Case c.Kind
            Case "i1" : Return Convert.ToByte(v, Inv)
            Case "i2" : Return Convert.ToInt16(v, Inv)
            Case "i4" : Return Convert.ToInt32(v, Inv)
            Case "i8" : Return Convert.ToInt64(v, Inv)
            Case "bit" : Return Convert.ToDouble(v, Inv) <> 0
            Case "f4" : Return Convert.ToSingle(v, Inv)
            Case "f8" : Return Convert.ToDouble(v, Inv)
            Case "money" : Return Decimal.Round(Convert.ToDecimal(v, Inv), 4, MidpointRounding.AwayFromZero)
            Case "dec" : Return Decimal.Round(Convert.ToDecimal(v, Inv), c.Scale, MidpointRounding.AwayFromZero)
            Case "dt" : Return If(TypeOf v Is DateTime, v, DateTime.Parse(CStr(v), Inv))
            Case Else : Return If(TypeOf v Is DateTime, CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv), Convert.ToString(v, Inv))
        End Select
    End Function

End Class
