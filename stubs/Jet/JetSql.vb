' Stand-in for the Microsoft Jet 4.0 database engine behind System.Data.OleDb: the program's Jet SQL
' runs on an SQLite file (Mono.Data.Sqlite). This file holds the engine: one shared SQLite connection
' per database file, the small rewrite of Jet SQL that SQLite cannot parse, the Jet functions as
' SQLite user functions, and the typing of result tables (Date/Time, Yes/No from the declared types).
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>The Jet stand-in engine shared by OleDbConnection/OleDbCommand and ADODB.</summary>
    Friend Module JetEngine

        ' The first error raised inside a Jet function during the running statement.
        <ThreadStatic> Friend PendingError As Exception

        Private ReadOnly Pool As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Value of one key of a connection string, as written (e.g. "Data Source").</summary>
        Friend Function ConnectionPart(cs As String, key As String) As String
            If cs Is Nothing Then Return ""
            For Each part In cs.Split(";"c)
                Dim i = part.IndexOf("="c)
                If i > 0 AndAlso String.Equals(part.Substring(0, i).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return part.Substring(i + 1).Trim().Trim(""""c)
                End If
            Next
            Return ""
        End Function

        Friend Function IsExcel(cs As String) As Boolean
            Return ConnectionPart(cs, "Extended Properties").IndexOf("Excel", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>The shared SQLite connection of a database file; Jet's error when it is missing.</summary>
        Friend Function Open(cs As String) As SqliteConnection
            Dim path = ConnectionPart(cs, "Data Source")
            If path = "" OrElse Not File.Exists(path) Then
                Throw New OleDbException("Could not find file '" & path & "'.")
            End If
            Dim full = IO.Path.GetFullPath(path)
            SyncLock Pool
                Dim c As SqliteConnection = Nothing
                If Not Pool.TryGetValue(full, c) Then
                    c = New SqliteConnection("Data Source=" & full & ";Version=3;FailIfMissing=True")
                    c.Open()
                    Pool(full) = c
                End If
                Return c
            End SyncLock
        End Function

        ''' <summary>Runs Jet SQL; a result table for a query, an empty table for other statements.</summary>
        Friend Function Run(cs As String, sql As String, params As IList(Of Object), ByRef affected As Integer) As DataTable
            Dim c = Open(cs)
            SyncLock c
                Dim text = Translate(sql, ColumnNames(c))
                If Regex.IsMatch(text, "^\s*(CREATE|ALTER|DROP)\b", RegexOptions.IgnoreCase) Then
                    SyncLock ColumnCache
                        ColumnCache.Remove(c)
                    End SyncLock
                End If
                Do
                    Using cmd As New SqliteCommand(text, c)
                        If params IsNot Nothing Then
                            For Each v In params
                                cmd.Parameters.Add(New SqliteParameter With {.Value = ToDb(v)})
                            Next
                        End If
                        PendingError = Nothing
                        Try
                            Using r = cmd.ExecuteReader()
                                Dim dt = ReadTable(r, text)
                                r.Close()
                                affected = r.RecordsAffected
                                If PendingError IsNot Nothing Then Throw New OleDbException(PendingError.Message, PendingError)
                                Return dt
                            End Using
                        Catch ex As SqliteException
                            ' Jet reads X.Y, X no table of its query, as column Y of a derived table
                            Dim again = DerivedColumns(text, ex.Message)
                            If again Is Nothing Then Throw New OleDbException(ex.Message & " [" & text & "]", ex)
                            text = again
                        Finally
                            PendingError = Nothing
                        End Try
                    End Using
                Loop
            End SyncLock
        End Function

        ''' <summary>Names of the tables in the database file.</summary>
        Friend Function TableNames(cs As String) As List(Of String)
            Dim dt = Run(cs, "SELECT name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite_%' ORDER BY name", Nothing, 0)
            Return dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToList()
        End Function

        ''' <summary>select ... from [sheet$] on a workbook: the sheet, read through the Excel stand-in, is
        ''' put in an in-memory table of that name and the query runs there.</summary>
        Friend Function ExcelQuery(cs As String, sql As String) As DataTable
            Dim m = Regex.Match(sql, "\[([^\]]+)\$\]")
            If Not m.Success Then Throw New OleDbException("The Microsoft Access database engine could not find the object in '" & sql & "'.")
            Dim sheet As DataTable
            Try
                sheet = Global.Microsoft.Office.Interop.Excel.ExcelStandInReader.ReadSheetAsTable(ConnectionPart(cs, "Data Source"), m.Groups(1).Value)
            Catch ex As Exception
                Throw New OleDbException("The Microsoft Access database engine could not find the object '" & m.Groups(1).Value & "$'. " & ex.Message, ex)
            End Try
            Using c As New SqliteConnection("Data Source=:memory:")
                c.Open()
                ' Every sheet column is created as TEXT here, so the query sees and returns
                ' strings, whereas Jet's Excel driver types each column from the values in its
                ' first rows and returns numbers as Double.
                Dim cols = sheet.Columns.Cast(Of DataColumn)().Select(Function(dc) "[" & dc.ColumnName & "] TEXT").ToArray()
                Using cmd As New SqliteCommand("CREATE TABLE [" & m.Groups(1).Value & "$] (" & String.Join(",", cols) & ")", c)
                    cmd.ExecuteNonQuery()
                End Using
                Dim marks = String.Join(",", sheet.Columns.Cast(Of DataColumn)().Select(Function(dc) "?"))
                For Each r As DataRow In sheet.Rows
                    Using cmd As New SqliteCommand("INSERT INTO [" & m.Groups(1).Value & "$] VALUES (" & marks & ")", c)
                        For Each v In r.ItemArray
                            cmd.Parameters.Add(New SqliteParameter With {.Value = v})
                        Next
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                Try
                    PendingError = Nothing
                    Using cmd As New SqliteCommand(Translate(sql), c)
                        Using rd = cmd.ExecuteReader()
                            Dim dt = ReadTable(rd)
                            If PendingError IsNot Nothing Then Throw New OleDbException(PendingError.Message, PendingError)
                            Return dt
                        End Using
                    End Using
                Catch ex As SqliteException
                    Throw New OleDbException(ex.Message, ex)
                End Try
            End Using
        End Function

        Friend Function ToDb(v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            If TypeOf v Is Date Then Return IsoDate(CDate(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), -1L, 0L)
            Return v
        End Function

        Friend Function IsoDate(d As Date) As String
            If d.TimeOfDay = TimeSpan.Zero Then Return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        Private ReadOnly IsoRx As New Regex("^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}:\d{2}(\.\d+)?)?$")

        Friend Function TryIso(s As String, ByRef d As Date) As Boolean
            If s Is Nothing OrElse Not IsoRx.IsMatch(s) Then Return False
            Return Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d)
        End Function

        ' ---------------------------------------------------------------- result tables

        Private Function KindOf(declType As String) As Type
            Dim t = If(declType, "").ToUpperInvariant()
            If t = "" Then Return Nothing
            If t.Contains("DATE") OrElse t.Contains("TIME") Then Return GetType(Date)
            If t.Contains("YESNO") OrElse t.Contains("BOOL") OrElse t = "BIT" Then Return GetType(Boolean)
            ' Every numeric declared type maps to Double here, whereas Jet through OleDb returns
            ' Int32 for Long Integer and Counter, Int16 for Integer, and Decimal for Currency and
            ' Decimal.
            If t.Contains("INT") OrElse t.Contains("LONG") OrElse t.Contains("COUNTER") OrElse t.Contains("DOUBLE") OrElse t.Contains("REAL") OrElse t.Contains("FLOA") OrElse t.Contains("NUM") OrElse t.Contains("CURRENCY") OrElse t.Contains("DEC") Then Return GetType(Double)
            If t.Contains("CHAR") OrElse t.Contains("TEXT") OrElse t.Contains("MEMO") OrElse t.Contains("CLOB") Then Return GetType(String)
            Return Nothing
        End Function

        Private Function ReadTable(r As SqliteDataReader, Optional sql As String = Nothing) As DataTable
            Dim dt As New DataTable()
            Dim n = r.FieldCount
            If n = 0 Then Return dt
            Dim names(n - 1) As String, decl(n - 1) As Type
            For i = 0 To n - 1
                names(i) = r.GetName(i)
                Try
                    decl(i) = KindOf(r.GetDataTypeName(i))
                Catch
                    decl(i) = Nothing
                End Try
            Next
            Dim rows As New List(Of Object())
            While r.Read()
                Dim vals(n - 1) As Object
                For i = 0 To n - 1
                    Try
                        vals(i) = r.GetValue(i)
                    Catch
                        vals(i) = r.GetString(i)
                    End Try
                Next
                rows.Add(vals)
            End While
            For i = 0 To n - 1
                Dim t = ColumnType(decl(i), rows, i)
                ' Jet types a Sum as a number, also when it has only Nulls to add
                If decl(i) Is Nothing AndAlso sql IsNot Nothing AndAlso names(i) <> "" AndAlso rows.All(Function(v) v(i) Is Nothing OrElse TypeOf v(i) Is DBNull) AndAlso
                   Regex.IsMatch(sql, "\bsum\s*\((?:[^()]|\([^()]*\))*\)\s+as\s+\[?" & Regex.Escape(names(i)) & "(\W|$)", RegexOptions.IgnoreCase) Then t = GetType(Double)
                ' SQLite names an unaliased expression by its own text (such as count(*)), so only
                ' an empty name gets the ExprNNNN form here, whereas Jet gives that form to every
                ' unnamed expression.
                Dim nm = If(String.IsNullOrEmpty(names(i)), "Expr" & (1000 + i), names(i))
                Dim k = 1, baseNm = nm
                While dt.Columns.Contains(nm)
                    nm = baseNm & k : k += 1
                End While
                dt.Columns.Add(nm, t)
            Next
            dt.BeginLoadData()
            For Each vals In rows
                Dim row = dt.NewRow()
                For i = 0 To n - 1
                    row(i) = Convert(vals(i), dt.Columns(i).DataType)
                Next
                dt.Rows.Add(row)
            Next
            dt.EndLoadData()
            dt.AcceptChanges()
            Return dt
        End Function

        ''' <summary>Declared type where the values fit it, else the type the values share.</summary>
        Private Function ColumnType(decl As Type, rows As List(Of Object()), i As Integer) As Type
            Dim allNum = True, allDate = True, allBool = True, any = False, allJetDate = True
            For Each vals In rows
                Dim v = vals(i)
                If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                any = True
                Dim d As Date
                If TypeOf v Is String Then
                    allNum = False : allBool = False
                    If Not TryIso(CStr(v), d) Then allDate = False
                    If Not ParseJetDate(CStr(v), d) Then allJetDate = False
                ElseIf TypeOf v Is Date Then
                    allNum = False : allBool = False
                ElseIf TypeOf v Is Boolean Then
                    allNum = False : allDate = False : allJetDate = False
                ElseIf TypeOf v Is Double OrElse TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Decimal OrElse TypeOf v Is Single Then
                    allDate = False : allBool = False : allJetDate = False
                Else
                    allNum = False : allDate = False : allBool = False : allJetDate = False
                End If
            Next
            If decl IsNot Nothing Then
                If Not any Then Return decl
                ' a date column holding text a program wrote there still reads as dates, as Jet stores them
                If decl Is GetType(Date) AndAlso allJetDate Then Return decl
                If decl Is GetType(Boolean) AndAlso (allNum OrElse allBool) Then Return decl
                If decl Is GetType(Double) AndAlso allNum Then Return decl
                If decl Is GetType(String) Then Return decl
            End If
            If Not any Then Return GetType(String)
            ' A numeric result with no declared type, Count(*) among them, comes back as Double
            ' here, whereas Jet returns Count as Int32.
            If allNum Then Return GetType(Double)
            If allDate Then Return GetType(Date)
            If allBool Then Return GetType(Boolean)
            Return GetType(String)
        End Function

        Private Function Convert(v As Object, t As Type) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            If t Is GetType(Date) Then
                If TypeOf v Is Date Then Return v
                Dim d As Date
                ParseJetDate(CStr(v), d)
                Return d
            End If
            If t Is GetType(Boolean) Then
                If TypeOf v Is Boolean Then Return v
                Return System.Convert.ToDouble(v) <> 0
            End If
            If t Is GetType(String) Then
                If TypeOf v Is Date Then Return IsoDate(CDate(v))
                If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.InvariantCulture)
                Return v.ToString()
            End If
            Return System.Convert.ChangeType(v, t, CultureInfo.InvariantCulture)
        End Function

        ' ---------------------------------------------------------------- Jet SQL -> SQLite

        Private Enum TK
            Word
            Str
            Brk
            Num
            Op
        End Enum

        Private Class Tok
            Public Kind As TK
            Public Text As String
            Public Sub New(k As TK, t As String)
                Kind = k : Text = t
            End Sub
            Public Function Is_(ParamArray words() As String) As Boolean
                If Kind <> TK.Word AndAlso Kind <> TK.Op Then Return False
                For Each w In words
                    If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
                Return False
            End Function
        End Class

        Private Function Tokenize(sql As String) As List(Of Tok)
            Dim l As New List(Of Tok)
            Dim i = 0, n = sql.Length
            While i < n
                Dim c = sql(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "'"c OrElse c = """"c Then
                    Dim j = i + 1
                    Dim sb As New StringBuilder()
                    While j < n
                        If sql(j) = c Then
                            If j + 1 < n AndAlso sql(j + 1) = c Then
                                sb.Append(c) : j += 2 : Continue While
                            End If
                            Exit While
                        End If
                        sb.Append(sql(j)) : j += 1
                    End While
                    l.Add(New Tok(TK.Str, "'" & sb.ToString().Replace("'", "''") & "'"))
                    i = j + 1
                ElseIf c = "#"c Then
                    Dim j = sql.IndexOf("#"c, i + 1)
                    If j < 0 Then j = n
                    l.Add(New Tok(TK.Str, "'" & DateLiteral(sql.Substring(i + 1, j - i - 1)) & "'"))
                    i = j + 1
                ElseIf c = "["c OrElse Char.IsLetter(c) OrElse c = "_"c Then
                    ' a name, possibly dotted: party.pcode, [money].mno, sale.*
                    Dim j = i
                    Do
                        If j < n AndAlso sql(j) = "["c Then
                            Dim k = sql.IndexOf("]"c, j)
                            j = If(k < 0, n, k + 1)
                        Else
                            While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "$"c)
                                j += 1
                            End While
                        End If
                        If j + 1 < n AndAlso sql(j) = "."c AndAlso (sql(j + 1) = "["c OrElse Char.IsLetter(sql(j + 1)) OrElse sql(j + 1) = "_"c) Then
                            j += 1
                        ElseIf j + 1 < n AndAlso sql(j) = "."c AndAlso sql(j + 1) = "*"c Then
                            j += 2 : Exit Do
                        Else
                            Exit Do
                        End If
                    Loop
                    Dim word = sql.Substring(i, j - i)
                    l.Add(New Tok(If(c = "["c AndAlso word.EndsWith("]") AndAlso word.IndexOf("].") < 0, TK.Brk, TK.Word), word))
                    i = j
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                    Dim j = i
                    While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c)
                        j += 1
                    End While
                    If j < n AndAlso (sql(j) = "e"c OrElse sql(j) = "E"c) AndAlso j + 1 < n AndAlso (Char.IsDigit(sql(j + 1)) OrElse sql(j + 1) = "-"c OrElse sql(j + 1) = "+"c) Then
                        j += 2
                        While j < n AndAlso Char.IsDigit(sql(j))
                            j += 1
                        End While
                    End If
                    l.Add(New Tok(TK.Num, sql.Substring(i, j - i)))
                    i = j
                Else
                    Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                    If two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" OrElse two = "||" Then
                        l.Add(New Tok(TK.Op, two)) : i += 2
                    Else
                        l.Add(New Tok(TK.Op, c.ToString())) : i += 1
                    End If
                End If
            End While
            Return l
        End Function

        ''' <summary>Jet #date# text to ISO: month/day first, day/month when that is no date.</summary>
        Friend Function DateLiteral(s As String) As String
            Dim d As Date
            If ParseJetDate(s, d) Then Return IsoDate(d)
            Throw New OleDbException("Syntax error in date in query expression '#" & s & "#'.")
        End Function

        Friend Function ParseJetDate(s As String, ByRef d As Date) As Boolean
            s = s.Trim()
            If TryIso(s, d) Then Return True
            Dim m = Regex.Match(s, "^(\d{1,4})[/\-.](\d{1,2})[/\-.](\d{1,4})(\s+(.*))?$")
            If m.Success Then
                Dim a = CInt(m.Groups(1).Value), b = CInt(m.Groups(2).Value), c = CInt(m.Groups(3).Value)
                Dim y As Integer, mo As Integer, dy As Integer
                If m.Groups(1).Value.Length >= 3 Then
                    y = a : mo = b : dy = c
                Else
                    y = c
                    If m.Groups(3).Value.Length <= 2 Then y = If(c < 30, 2000 + c, 1900 + c)
                    mo = a : dy = b
                    If mo > 12 OrElse mo < 1 OrElse dy > Date.DaysInMonth(Math.Max(1, Math.Min(9999, y)), Math.Max(1, Math.Min(12, mo))) Then
                        mo = b : dy = a
                    End If
                End If
                If y < 1 OrElse y > 9999 OrElse mo < 1 OrElse mo > 12 OrElse dy < 1 OrElse dy > Date.DaysInMonth(y, mo) Then Return False
                d = New Date(y, mo, dy)
                If m.Groups(5).Success AndAlso m.Groups(5).Value.Trim() <> "" Then
                    Dim t As Date
                    If Not Date.TryParse("2000-01-01 " & m.Groups(5).Value.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, t) Then Return False
                    d = d.Add(t.TimeOfDay)
                End If
                Return True
            End If
            Return Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d)
        End Function

        ' Words at which an operand of & ends (besides commas, comparisons and parentheses).
        Private ReadOnly StopWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "select", "distinct", "from", "where", "and", "or", "not", "on", "as", "by", "having", "then", "else",
            "when", "case", "end", "like", "between", "in", "is", "set", "values", "union", "all", "top", "group", "order",
            "join", "left", "inner", "asc", "desc", "into"}

        Private Function Stops(t As Tok) As Boolean
            If t.Kind = TK.Op Then
                Select Case t.Text
                    Case ",", "=", "<>", "<", ">", "<=", ">=", "!=", "&", "||", ";" : Return True
                End Select
                Return False
            End If
            Return t.Kind = TK.Word AndAlso StopWords.Contains(t.Text)
        End Function

        Private Function Close(l As List(Of Tok), open As Integer) As Integer
            Dim dep = 0
            For j = open To l.Count - 1
                If l(j).Is_("(") Then dep += 1
                If l(j).Is_(")") Then
                    dep -= 1
                    If dep = 0 Then Return j
                End If
            Next
            Return l.Count - 1
        End Function

        ''' <summary>End (exclusive) of the clause starting at i: a ")" closing its level, a UNION at its level, or the end.</summary>
        Private Function LevelEnd(l As List(Of Tok), i As Integer) As Integer
            Dim dep = 0
            For j = i To l.Count - 1
                If l(j).Is_("(") Then dep += 1
                If l(j).Is_(")") Then
                    If dep = 0 Then Return j
                    dep -= 1
                End If
                If dep = 0 AndAlso (l(j).Is_("union") OrElse l(j).Is_(";")) Then Return j
            Next
            Return l.Count
        End Function

        Private Function MkW(text As String) As Tok
            Return New Tok(TK.Word, text)
        End Function
        Private Function MkO(text As String) As Tok
            Return New Tok(TK.Op, text)
        End Function

        ''' <summary>In each select list, a name that is an alias of another item and no column is
        ''' replaced by that item's expression.</summary>
        Private Sub ExpandAliases(l As List(Of Tok), tables As Dictionary(Of String, HashSet(Of String)))
            For s = 0 To l.Count - 1
                If Not l(s).Is_("select") Then Continue For
                ' the items of the list, up to FROM at this level
                Dim items As New List(Of List(Of Tok)), cur As New List(Of Tok), dep = 0, e = s + 1
                While e < l.Count
                    Dim t = l(e)
                    If t.Is_("(") Then dep += 1
                    If t.Is_(")") Then
                        If dep = 0 Then Exit While
                        dep -= 1
                    End If
                    If dep = 0 AndAlso (t.Is_("from", "union") OrElse t.Is_(";")) Then Exit While
                    If dep = 0 AndAlso t.Is_(",") Then
                        items.Add(cur) : cur = New List(Of Tok)
                    Else
                        cur.Add(t)
                    End If
                    e += 1
                End While
                items.Add(cur)
                Dim columns = FromColumns(l, e, tables)
                Dim aliases As New Dictionary(Of String, List(Of Tok))(StringComparer.OrdinalIgnoreCase)
                For Each it In items
                    If it.Count >= 3 AndAlso it(it.Count - 2).Is_("as") AndAlso it(it.Count - 1).Kind = TK.Word Then
                        Dim nm = it(it.Count - 1).Text
                        Dim st = 0
                        If st < it.Count AndAlso it(st).Is_("distinct") Then st += 1
                        If st + 1 < it.Count AndAlso it(st).Is_("top") Then st += 2
                        If Not columns.Contains(nm) AndAlso Not aliases.ContainsKey(nm) AndAlso it.Count - 2 > st Then aliases(nm) = it.GetRange(st, it.Count - 2 - st)
                    End If
                Next
                If aliases.Count = 0 Then Continue For
                ' an alias may name aliases of items before or after it: their expressions first
                For pass = 1 To 4
                    For Each nm In aliases.Keys.ToList()
                        Dim body = aliases(nm), nb As New List(Of Tok)
                        For j = 0 To body.Count - 1
                            If body(j).Kind = TK.Word AndAlso aliases.ContainsKey(body(j).Text) AndAlso Not String.Equals(body(j).Text, nm, StringComparison.OrdinalIgnoreCase) AndAlso
                               Not (j + 1 < body.Count AndAlso body(j + 1).Is_("(")) Then
                                nb.Add(MkO("(")) : nb.AddRange(aliases(body(j).Text)) : nb.Add(MkO(")"))
                            Else
                                nb.Add(body(j))
                            End If
                        Next
                        aliases(nm) = nb
                    Next
                Next
                Dim changed = False
                Dim rebuilt As New List(Of Tok)
                For k = 0 To items.Count - 1
                    Dim it = items(k)
                    Dim own = If(it.Count >= 3 AndAlso it(it.Count - 2).Is_("as"), it(it.Count - 1).Text, Nothing)
                    Dim body = If(own Is Nothing, it.Count, it.Count - 2)
                    Dim nw As New List(Of Tok)
                    For j = 0 To it.Count - 1
                        Dim t = it(j)
                        If j < body AndAlso t.Kind = TK.Word AndAlso aliases.ContainsKey(t.Text) AndAlso Not String.Equals(t.Text, own, StringComparison.OrdinalIgnoreCase) AndAlso
                           Not (j + 1 < it.Count AndAlso it(j + 1).Is_("(")) Then
                            nw.Add(MkO("(")) : nw.AddRange(aliases(t.Text)) : nw.Add(MkO(")"))
                            changed = True
                        Else
                            nw.Add(t)
                        End If
                    Next
                    If k > 0 Then rebuilt.Add(MkO(","))
                    rebuilt.AddRange(nw)
                Next
                If changed Then
                    l.RemoveRange(s + 1, e - s - 1)
                    l.InsertRange(s + 1, rebuilt)
                End If
            Next
        End Sub

        ''' <summary>Columns of the tables named in the FROM clause at position f (all columns when it
        ''' holds a subquery, whose columns are not known here).</summary>
        Private Function FromColumns(l As List(Of Tok), f As Integer, tables As Dictionary(Of String, HashSet(Of String))) As HashSet(Of String)
            Dim h As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim e = LevelEnd(l, f)
            For j = f To e - 1
                If l(j).Is_("select") Then
                    For Each cols In tables.Values
                        h.UnionWith(cols)
                    Next
                    Return h
                End If
                If l(j).Kind = TK.Word AndAlso tables.ContainsKey(l(j).Text) Then h.UnionWith(tables(l(j).Text))
            Next
            Return h
        End Function

        ''' <summary>Number of columns of the SELECT DISTINCT at s (its level ends at e); 0 when it has
        ''' an ORDER BY or a * of columns not known here.</summary>
        Private Function DistinctColumns(l As List(Of Tok), s As Integer, e As Integer, tables As Dictionary(Of String, HashSet(Of String))) As Integer
            Dim n = 1, dep = 0, f = e, stars As New List(Of String)
            For j = s + 2 To e - 1
                If l(j).Is_("(") Then dep += 1
                If l(j).Is_(")") Then dep -= 1
                If dep <> 0 Then Continue For
                If l(j).Is_("order") Then Return 0
                If j < f AndAlso l(j).Is_("from") Then f = j
                If j < f AndAlso l(j).Is_(",") Then n += 1
                If j < f AndAlso (l(j).Text.EndsWith(".*") OrElse (l(j).Is_("*") AndAlso l(j - 1).Is_(",", "distinct"))) Then stars.Add(l(j).Text)
            Next
            For Each st In stars
                If tables Is Nothing Then Return 0
                Dim names As New List(Of String)
                If st = "*" Then
                    For j = f + 1 To e - 1
                        If l(j).Is_("where", "group", "having") Then Exit For
                        If l(j).Is_("select") Then Return 0
                        If (l(j).Kind = TK.Word OrElse l(j).Kind = TK.Brk) AndAlso tables.ContainsKey(l(j).Text.Trim("["c, "]"c)) Then names.Add(l(j).Text.Trim("["c, "]"c))
                    Next
                Else
                    names.Add(st.Substring(0, st.Length - 2).Trim("["c, "]"c))
                End If
                If names.Count = 0 OrElse Not names.All(Function(t) tables.ContainsKey(t)) Then Return 0
                n += names.Sum(Function(t) tables(t).Count) - 1
            Next
            Return n
        End Function

        ''' <summary>Column names of each table of the database (for the alias rule).</summary>
        Private ReadOnly ColumnCache As New Dictionary(Of SqliteConnection, Dictionary(Of String, HashSet(Of String)))

        Private Function ColumnNames(c As SqliteConnection) As Dictionary(Of String, HashSet(Of String))
            Dim h As Dictionary(Of String, HashSet(Of String)) = Nothing
            SyncLock ColumnCache
                If ColumnCache.TryGetValue(c, h) Then Return h
            End SyncLock
            h = New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
            Using cmd As New SqliteCommand("SELECT m.name, p.name FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type='table'", c)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        If Not h.ContainsKey(r.GetString(0)) Then h(r.GetString(0)) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        h(r.GetString(0)).Add(r.GetString(1))
                    End While
                End Using
            End Using
            SyncLock ColumnCache
                ColumnCache(c) = h
            End SyncLock
            Return h
        End Function

        ''' <summary>After SQLite's "no such column: X.Y": each X.Y in a query whose FROM (or an
        ''' enclosing query's) names no X becomes Y, the column of the derived table, as Jet reads it.
        ''' Nothing when there is none to change.</summary>
        Private Function DerivedColumns(text As String, message As String) As String
            Dim m = Regex.Match(message, "no such column: ([^.\s]+)\.(\S+)")
            If Not m.Success Then Return Nothing
            Dim l = Tokenize(text)
            Dim target = m.Groups(1).Value & "." & m.Groups(2).Value
            Dim changed = False
            For p = 0 To l.Count - 1
                If l(p).Kind <> TK.Word OrElse Not String.Equals(l(p).Text.Replace("[", "").Replace("]", ""), target, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim known = False, j = p
                While j >= 0 AndAlso Not known
                    ' the SELECT of the query holding position j, then the names its FROM gives
                    Dim dep = 0, s = -1
                    For k = j - 1 To 0 Step -1
                        If l(k).Is_(")") Then dep += 1
                        If l(k).Is_("(") AndAlso dep > 0 Then dep -= 1
                        If dep = 0 AndAlso l(k).Is_("select") Then s = k : Exit For
                    Next
                    If s < 0 Then Exit While
                    Dim e = LevelEnd(l, s + 1), inFrom = False
                    dep = 0
                    Dim k2 = s + 1
                    While k2 < e AndAlso Not known
                        If l(k2).Is_("(") AndAlso inFrom AndAlso k2 + 1 < l.Count AndAlso l(k2 + 1).Is_("select") Then
                            k2 = Close(l, k2)
                        ElseIf l(k2).Is_("(") Then
                            dep += 1
                        ElseIf l(k2).Is_(")") Then
                            dep -= 1
                        ElseIf dep = 0 AndAlso l(k2).Is_("from") Then
                            inFrom = True
                        ElseIf dep = 0 AndAlso l(k2).Is_("where", "group", "order", "having") Then
                            inFrom = False
                        ElseIf inFrom AndAlso (l(k2).Kind = TK.Word OrElse l(k2).Kind = TK.Brk) AndAlso
                               String.Equals(l(k2).Text.Replace("[", "").Replace("]", ""), m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then
                            known = True
                        End If
                        k2 += 1
                    End While
                    j = s - 1
                End While
                If Not known Then
                    l(p) = MkW(l(p).Text.Substring(l(p).Text.IndexOf("."c) + 1))
                    changed = True
                End If
            Next
            If Not changed Then Return Nothing
            Return String.Join(" ", l.Select(Function(t) t.Text))
        End Function

        ''' <summary>Rewrites Jet SQL where SQLite's syntax differs; Jet functions are user functions.</summary>
        Friend Function Translate(sql As String, Optional tables As Dictionary(Of String, HashSet(Of String)) = Nothing) As String
            Dim l = Tokenize(sql)
            Dim i As Integer
            ' DELETE * FROM t
            If l.Count > 1 AndAlso l(0).Is_("delete") AndAlso l(1).Is_("*") Then l.RemoveAt(1)
            ' True / False (Jet True = -1), names SQLite reads as keywords, / always in floating point, + on text;
            ' an empty IN list is Jet's syntax error
            i = 0
            While i < l.Count
                Dim t = l(i)
                Dim prev = If(i > 0, l(i - 1), Nothing)
                If t.Kind = TK.Word AndAlso t.Is_("true", "false") Then
                    Dim isTrue = t.Is_("true")
                    If prev IsNot Nothing AndAlso prev.Is_("=", "<>") Then
                        Dim eq = prev.Is_("=")
                        l(i - 1) = MkO(If(eq = isTrue, "<>", "="))
                        l(i) = New Tok(TK.Num, "0")
                    Else
                        l(i) = New Tok(TK.Num, If(isTrue, "-1", "0"))
                    End If
                ElseIf t.Is_("in") AndAlso i + 2 < l.Count AndAlso l(i + 1).Is_("(") AndAlso l(i + 2).Is_(")") Then
                    Throw New OleDbException("Syntax error (missing operator) in query expression 'in ()'.")
                ElseIf t.Kind = TK.Word AndAlso i + 1 < l.Count AndAlso l(i + 1).Is_("(") Then
                    If t.Is_("left", "isnull", "first", "last") AndAlso Not (prev IsNot Nothing AndAlso prev.Is_("join")) Then
                        l(i) = MkW("jet_" & t.Text.ToLowerInvariant())
                    End If
                ElseIf t.Is_("/") Then
                    ' Only / is rewritten here: Jet's other arithmetic operators \ (integer
                    ' division), Mod and ^ are passed through unchanged, and SQLite does not parse
                    ' them.
                    l.InsertRange(i, {MkO("*"), New Tok(TK.Num, "1.0")}) : i += 2
                ElseIf t.Is_("+") AndAlso ((prev IsNot Nothing AndAlso prev.Kind = TK.Str) OrElse (i + 1 < l.Count AndAlso l(i + 1).Kind = TK.Str)) Then
                    ' A text literal on either side of + always joins as text here, so '1' + 2
                    ' gives '12', whereas Jet adds the values when the text is numeric and gives
                    ' 3.
                    l(i) = MkO("||")
                End If
                i += 1
            End While
            ' ('x' AS a) AS a: drop the inner AS name
            i = 0
            While i < l.Count
                If l(i).Is_("(") AndAlso i + 1 < l.Count AndAlso Not l(i + 1).Is_("select") AndAlso
                   Not (i > 0 AndAlso (l(i - 1).Kind = TK.Word AndAlso Not StopWords.Contains(l(i - 1).Text))) Then
                    Dim c = Close(l, i)
                    If c - 2 > i AndAlso l(c - 2).Is_("as") AndAlso (l(c - 1).Kind = TK.Word OrElse l(c - 1).Kind = TK.Brk) Then
                        Dim dep = 0
                        For j = i + 1 To c - 3
                            If l(j).Is_("(") Then dep += 1
                            If l(j).Is_(")") Then dep -= 1
                        Next
                        If dep = 0 Then l.RemoveRange(c - 2, 2)
                    End If
                End If
                i += 1
            End While
            ' & concatenation: Null counts as ""
            i = 0
            While i < l.Count
                If l(i).Is_("&") Then
                    Dim a = i - 1, dep = 0
                    While a >= 0
                        If l(a).Is_(")") Then
                            dep += 1
                        ElseIf l(a).Is_("(") Then
                            If dep = 0 Then Exit While
                            dep -= 1
                        ElseIf dep = 0 AndAlso Stops(l(a)) Then
                            Exit While
                        End If
                        a -= 1
                    End While
                    Dim b = i + 1
                    dep = 0
                    While b < l.Count
                        If l(b).Is_("(") Then
                            dep += 1
                        ElseIf l(b).Is_(")") Then
                            If dep = 0 Then Exit While
                            dep -= 1
                        ElseIf dep = 0 AndAlso Stops(l(b)) AndAlso Not (b = i + 1) Then
                            Exit While
                        End If
                        b += 1
                    End While
                    Dim lhs = l.GetRange(a + 1, i - a - 1), rhs = l.GetRange(i + 1, b - i - 1)
                    Dim rep As New List(Of Tok) From {MkO("("), MkW("ifnull"), MkO("("), MkO("(")}
                    rep.AddRange(lhs)
                    rep.AddRange({MkO(")"), MkO(","), New Tok(TK.Str, "''"), MkO(")"), MkO("||"), MkW("ifnull"), MkO("("), MkO("(")})
                    rep.AddRange(rhs)
                    rep.AddRange({MkO(")"), MkO(","), New Tok(TK.Str, "''"), MkO(")"), MkO(")")})
                    l.RemoveRange(a + 1, b - a - 1)
                    l.InsertRange(a + 1, rep)
                    i = a + 1
                End If
                i += 1
            End While
            ' A select-list alias used again in the same list (Jet allows it): the aliased expression
            If tables IsNot Nothing Then ExpandAliases(l, tables)
            ' SELECT DISTINCT without ORDER BY: Jet gives the rows sorted, on each column in turn
            i = 0
            While i + 1 < l.Count
                If l(i).Is_("select") AndAlso l(i + 1).Is_("distinct") AndAlso Not (i > 0 AndAlso l(i - 1).Is_("union", "all")) Then
                    Dim e = LevelEnd(l, i), n = DistinctColumns(l, i, e, tables)
                    If n > 0 AndAlso Not (e < l.Count AndAlso l(e).Is_("union")) Then
                        Dim by As New List(Of Tok) From {MkW("ORDER"), MkW("BY")}
                        For k = 1 To n
                            If k > 1 Then by.Add(MkO(","))
                            by.Add(New Tok(TK.Num, CStr(k)))
                        Next
                        l.InsertRange(e, by)
                    End If
                End If
                i += 1
            End While
            ' TOP n -> LIMIT n (a UNION branch becomes a subquery)
            i = 0
            While i < l.Count
                If l(i).Is_("top") AndAlso i + 1 < l.Count AndAlso l(i + 1).Kind = TK.Num AndAlso i > 0 AndAlso l(i - 1).Is_("select", "distinct") Then
                    Dim s = If(l(i - 1).Is_("distinct"), i - 2, i - 1)
                    Dim n = l(i + 1).Text
                    l.RemoveRange(i, 2)
                    Dim e = LevelEnd(l, s)
                    Dim inUnion = (e < l.Count AndAlso l(e).Is_("union")) OrElse (s > 0 AndAlso l(s - 1).Is_("union", "all"))
                    ' LIMIT returns exactly n rows, whereas Jet's TOP n also returns the rows that
                    ' tie with the last one in the ORDER BY, and TOP n PERCENT is not read as a
                    ' share of the rows here.
                    l.InsertRange(e, {MkW("LIMIT"), New Tok(TK.Num, n)})
                    If inUnion Then
                        l.Insert(e + 2, MkO(")"))
                        l.InsertRange(s, {MkW("SELECT"), MkO("*"), MkW("FROM"), MkO("(")})
                    End If
                End If
                i += 1
            End While
            ' ORDER BY inside a UNION branch: Jet ignores it, SQLite refuses it
            i = 0
            While i < l.Count
                If l(i).Is_("order") AndAlso i + 1 < l.Count AndAlso l(i + 1).Is_("by") Then
                    Dim e = LevelEnd(l, i)
                    If e < l.Count AndAlso l(e).Is_("union") Then
                        l.RemoveRange(i, e - i)
                        Continue While
                    End If
                End If
                i += 1
            End While
            ' ORDER BY after a UNION names the first branch's columns (Jet); SQLite wants their positions
            i = 0
            While i < l.Count
                If l(i).Is_("order") AndAlso i + 1 < l.Count AndAlso l(i + 1).Is_("by") Then
                    Dim st = i - 1, dep = 0, compound = False
                    While st >= 0
                        If l(st).Is_(")") Then dep += 1
                        If l(st).Is_("(") Then
                            If dep = 0 Then Exit While
                            dep -= 1
                        End If
                        If dep = 0 AndAlso l(st).Is_("union") Then compound = True
                        st -= 1
                    End While
                    If compound Then
                        ' output names of the first branch's select list
                        Dim names As New List(Of String), cur As New List(Of Tok), j = st + 2
                        dep = 0
                        While j < l.Count
                            If l(j).Is_("(") Then dep += 1
                            If l(j).Is_(")") Then dep -= 1
                            If dep = 0 AndAlso (l(j).Is_(",") OrElse l(j).Is_("from")) Then
                                Dim nm = ""
                                If cur.Count >= 2 AndAlso cur(cur.Count - 2).Is_("as") Then
                                    nm = cur(cur.Count - 1).Text
                                ElseIf cur.Count >= 1 AndAlso (cur(cur.Count - 1).Kind = TK.Word OrElse cur(cur.Count - 1).Kind = TK.Brk) Then
                                    nm = cur(cur.Count - 1).Text.Substring(cur(cur.Count - 1).Text.LastIndexOf("."c) + 1)
                                End If
                                names.Add(nm.Replace("[", "").Replace("]", "").ToLowerInvariant())
                                cur.Clear()
                                If l(j).Is_("from") Then Exit While
                            Else
                                cur.Add(l(j))
                            End If
                            j += 1
                        End While
                        Dim e = LevelEnd(l, i)
                        For k = i + 2 To e - 1
                            If (l(k).Kind = TK.Word OrElse l(k).Kind = TK.Brk) AndAlso l(k - 1).Is_(",", "by") AndAlso (k + 1 >= e OrElse l(k + 1).Is_(",", "asc", "desc")) Then
                                Dim p = names.IndexOf(l(k).Text.Replace("[", "").Replace("]", "").ToLowerInvariant())
                                If p >= 0 Then l(k) = New Tok(TK.Num, CStr(p + 1))
                            End If
                        Next
                    End If
                End If
                i += 1
            End While
            ' Jet compares text without regard to case: the statement's own values get the collation
            ' of the text columns (NOCASE in the schema), so an expression compared with one does too
            If Not (l.Count > 0 AndAlso l(0).Is_("create", "alter")) Then
                For i = l.Count - 1 To 0 Step -1
                    If (l(i).Kind = TK.Str OrElse l(i).Is_("?")) AndAlso Not (i > 0 AndAlso l(i - 1).Is_("as")) Then l.InsertRange(i + 1, {MkW("COLLATE"), MkW("NOCASE")})
                Next
            End If
            Dim sb As New StringBuilder()
            For Each t In l
                If sb.Length > 0 Then sb.Append(" "c)
                sb.Append(t.Text)
            Next
            Return sb.ToString()
        End Function

        ' ---------------------------------------------------------------- Jet functions

        Friend Function IsNull_(v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull
        End Function

        Friend Function Str_(v As Object) As String
            If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.InvariantCulture)
            Return v.ToString()
        End Function

        Friend Function Num(v As Object) As Double
            If TypeOf v Is String Then Return JetVal(CStr(v))
            If TypeOf v Is Byte() Then Return 0
            Return System.Convert.ToDouble(v, CultureInfo.InvariantCulture)
        End Function

        Friend Function Truth(v As Object) As Boolean
            If IsNull_(v) Then Return False
            If TypeOf v Is String Then
                Dim s = CStr(v).Trim()
                If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
                Return JetVal(s) <> 0
            End If
            Return Num(v) <> 0
        End Function

        ''' <summary>Jet Val: the number at the start of the text (spaces ignored), 0 if none.</summary>
        Friend Function JetVal(s As String) As Double
            s = s.Replace(" ", "").Replace(vbTab, "")
            ' Only decimal text is read here, and &H or &O numbers give 0, whereas Jet's Val, like
            ' VBA's, also reads those prefixes.
            Dim m = Regex.Match(s, "^[+-]?(\d+\.?\d*|\.\d+)([eEdD][+-]?\d+)?")
            If Not m.Success Then Return 0
            Dim r As Double
            Double.TryParse(m.Value.Replace("d", "e").Replace("D", "e"), NumberStyles.Float, CultureInfo.InvariantCulture, r)
            Return r
        End Function

        Friend Function AsDate(v As Object, ByRef d As Date) As Boolean
            If TypeOf v Is Date Then d = CDate(v) : Return True
            If TypeOf v Is String Then
                Dim s = CStr(v).Trim()
                If TryIso(s, d) Then Return True
                If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return True
                Return ParseJetDate(s, d)
            End If
            If TypeOf v Is Double OrElse TypeOf v Is Long Then d = Date.FromOADate(Num(v)) : Return True
            Return False
        End Function

    End Module

    ''' <summary>A Jet function: an error in it (Jet's "Invalid procedure call", "Data type mismatch")
    ''' fails the statement once SQLite is done with it, as .NET exceptions may not cross SQLite.</summary>
    Friend MustInherit Class JetScalar
        Inherits SqliteFunction
        Public NotOverridable Overrides Function Invoke(args() As Object) As Object
            Try
                Return Calc(args)
            Catch ex As Exception
                If PendingError Is Nothing Then PendingError = ex
                Return DBNull.Value
            End Try
        End Function
        Protected MustOverride Function Calc(args() As Object) As Object
    End Class

    <SqliteFunction(Name:="val", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetValFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            If IsNull_(args(0)) Then Return DBNull.Value
            Return If(TypeOf args(0) Is String, JetVal(CStr(args(0))), Num(args(0)))
        End Function
    End Class

    <SqliteFunction(Name:="iif", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetIifFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            ' Jet's IIf takes three arguments, the third being the value when the condition is
            ' false; this one takes two and gives Null when the condition is false.
            Return If(Truth(args(0)), args(1), DBNull.Value)
        End Function
    End Class

    <SqliteFunction(Name:="jet_isnull", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetIsNullFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            Return If(IsNull_(args(0)), -1L, 0L)
        End Function
    End Class

    <SqliteFunction(Name:="format", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetFormatFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            Dim v = args(0)
            If IsNull_(v) Then Return DBNull.Value
            ' Registered for exactly two arguments, so a Format call with only the value, or with
            ' Jet's first-day-of-week and first-week-of-year arguments, finds no matching function
            ' here.
            Dim f = If(IsNull_(args(1)), "", CStr(args(1)))
            Dim d As Date
            ' Strings.Format reads the pattern as a .NET format, where mm is minutes and MM is
            ' months, whereas Jet's Format, like VBA's, reads mm as the month unless it follows an
            ' hour and uses nn for minutes, so a pattern such as dd/mm/yyyy gives a different
            ' result here.
            If TypeOf v Is String AndAlso TryIso(CStr(v), d) Then Return Strings.Format(d, f)
            If TypeOf v Is String Then
                Dim x As Double
                If Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, x) Then Return Strings.Format(x, f)
                ' text that holds a date is read as one, as Jet does
                If AsDate(v, d) Then Return Strings.Format(d, f)
                Return Strings.Format(v, f)
            End If
            Return Strings.Format(Num(v), f)
        End Function
    End Class

    <SqliteFunction(Name:="ucase", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetUCaseFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            If IsNull_(args(0)) Then Return DBNull.Value
            Return Str_(args(0)).ToUpperInvariant()
        End Function
    End Class

    <SqliteFunction(Name:="lcase", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetLCaseFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            If IsNull_(args(0)) Then Return DBNull.Value
            Return Str_(args(0)).ToLowerInvariant()
        End Function
    End Class

    <SqliteFunction(Name:="mid", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class JetMidFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            If IsNull_(args(0)) Then Return DBNull.Value
            Dim s = Str_(args(0))
            Dim st = CInt(Num(args(1)))
            If args.Length > 2 Then Return Strings.Mid(s, st, CInt(Num(args(2))))
            Return Strings.Mid(s, st)
        End Function
    End Class

    <SqliteFunction(Name:="jet_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetLeftFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            If IsNull_(args(0)) Then Return DBNull.Value
            Return Strings.Left(Str_(args(0)), CInt(Num(args(1))))
        End Function
    End Class

    <SqliteFunction(Name:="len", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetLenFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            If IsNull_(args(0)) Then Return DBNull.Value
            Return CLng(Str_(args(0)).Length)
        End Function
    End Class

    <SqliteFunction(Name:="instr", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetInStrFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            If IsNull_(args(0)) OrElse IsNull_(args(1)) Then Return DBNull.Value
            ' Takes exactly two arguments here, whereas Jet's InStr also accepts an optional start
            ' position before the strings and a compare argument after them.
            Return CLng(Str_(args(0)).IndexOf(Str_(args(1)), StringComparison.OrdinalIgnoreCase) + 1)
        End Function
    End Class

    <SqliteFunction(Name:="cdate", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetCDateFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            If IsNull_(args(0)) Then Return DBNull.Value
            Dim d As Date
            If Not AsDate(args(0), d) Then Throw New InvalidCastException("Data type mismatch in criteria expression.")
            ' Returns the date as ISO text, whereas Jet's CDate returns a Date value.
            Return IsoDate(d)
        End Function
    End Class

    <SqliteFunction(Name:="year", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetYearFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            Dim d As Date
            ' Text that is not a date gives Null here, for Month as well, whereas Jet's Year and
            ' Month report a data type mismatch.
            If IsNull_(args(0)) OrElse Not AsDate(args(0), d) Then Return DBNull.Value
            Return CLng(d.Year)
        End Function
    End Class

    <SqliteFunction(Name:="month", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetMonthFunction
        Inherits JetScalar
        Protected Overrides Function Calc(args() As Object) As Object
            Dim d As Date
            If IsNull_(args(0)) OrElse Not AsDate(args(0), d) Then Return DBNull.Value
            Return CLng(d.Month)
        End Function
    End Class

    ''' <summary>Jet First(): the value of the first row of the group.</summary>
    <SqliteFunction(Name:="jet_first", Arguments:=1, FuncType:=FunctionType.Aggregate)>
    Friend Class JetFirstFunction
        Inherits SqliteFunction
        Public Overrides Sub [Step](args() As Object, stepNumber As Integer, ByRef contextData As Object)
            If stepNumber = 1 Then contextData = New Object() {args(0)}
        End Sub
        Public Overrides Function Final(contextData As Object) As Object
            If contextData Is Nothing Then Return DBNull.Value
            Return CType(contextData, Object())(0)
        End Function
    End Class

    ''' <summary>Jet Last(): the value of the last row of the group.</summary>
    <SqliteFunction(Name:="jet_last", Arguments:=1, FuncType:=FunctionType.Aggregate)>
    Friend Class JetLastFunction
        Inherits SqliteFunction
        Public Overrides Sub [Step](args() As Object, stepNumber As Integer, ByRef contextData As Object)
            contextData = New Object() {args(0)}
        End Sub
        Public Overrides Function Final(contextData As Object) As Object
            If contextData Is Nothing Then Return DBNull.Value
            Return CType(contextData, Object())(0)
        End Function
    End Class

End Namespace
