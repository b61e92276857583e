' Stand-in for SQL Server that hands the work to SQLite.
' This file: catalogs (one SQLite file each), running T-SQL batches and procedures, typing results.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Data.Sqlite

Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(message As String, Optional number As Integer = 50000)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Enum ColKind
    Int
    BigInt
    Bit
    DateTime
    Float
    Dec
    Text
End Enum

Public Class Column
    Public Name As String
    Public Kind As ColKind
    Public Scale As Integer      ' decimals
    Public Plp As Boolean        ' text sent as nvarchar(max)
End Class

Public Class ResultSet
    Public Columns As List(Of Column)    ' Nothing: a statement without rows (only Count)
    Public Rows As New List(Of Object())
    Public Count As Long
End Class

' One database: a SQLite file <data>/<catalog>.db, built from the schema script on first use.
Public Class Catalog
    Public Shared DataDir As String
    Public Shared Script As String = ""
    Private Shared ReadOnly Opened As New ConcurrentDictionary(Of String, Catalog)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Locks As New ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public Conn As SqliteConnection   ' shared by all sessions; lock the Catalog while using it

    Public Shared Function Open(name As String) As Catalog
        Dim c As Catalog = Nothing
        If Opened.TryGetValue(name, c) Then Return c
        SyncLock Locks.GetOrAdd(name, Function(k) New Object())
            If Opened.TryGetValue(name, c) Then Return c
            Dim path = IO.Path.Combine(DataDir, name & ".db")
            If Not File.Exists(path) Then Build(path)
            c = New Catalog With {.Conn = Connect(path)}
            Exec(c.Conn, "PRAGMA journal_mode=WAL; PRAGMA synchronous=OFF")
            Opened(name) = c
            Return c
        End SyncLock
    End Function

    Private Shared Function Connect(path As String) As SqliteConnection
        Dim conn As New SqliteConnection("Data Source=" & path & ";Pooling=False;Default Timeout=30")
        conn.Open()
        Functions.Register(conn)
        Return conn
    End Function

    ' Builds into a temporary file, then renames it into place.
    Private Shared Sub Build(path As String)
        Dim tmp = path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            Using conn = Connect(tmp)
                Exec(conn, "BEGIN")
                Exec(conn, "CREATE TABLE __procs (name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT)")
                Exec(conn, "CREATE VIEW information_schema_columns AS SELECT m.name COLLATE NOCASE AS TABLE_NAME, " &
                     "p.name COLLATE NOCASE AS COLUMN_NAME, tsql_type(p.type) COLLATE NOCASE AS DATA_TYPE, " &
                     "p.cid + 1 AS ORDINAL_POSITION, tsql_len(p.type) AS CHARACTER_MAXIMUM_LENGTH " &
                     "FROM sqlite_master m JOIN pragma_table_xinfo(m.name) p WHERE m.type IN ('table','view') " &
                     "AND m.name NOT IN ('__procs','information_schema_columns','sqlite_sequence')")
                For Each part In Regex.Split(Script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If part.Trim() = "" Then Continue For
                    Dim b As New Batch(conn)
                    Try
                        b.Run(part)
                    Catch ex As Exception
                        Throw New SqlError("The schema script failed: " & ex.Message & " In: " & If(b.Current, Left(part.Trim(), 300)))
                    End Try
                Next
                Exec(conn, "COMMIT")
            End Using
            Try
                File.Move(tmp, path)
            Catch ex As IOException When File.Exists(path)
                ' another process built it meanwhile: use theirs
            End Try
        Finally
            If File.Exists(tmp) Then File.Delete(tmp)
            If File.Exists(tmp & "-journal") Then File.Delete(tmp & "-journal")
        End Try
    End Sub

    Public Shared Sub Exec(conn As SqliteConnection, sql As String)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class

' One run of a T-SQL batch (or a procedure body): its variables, table variables and SCOPE_IDENTITY.
Public Class Batch
    Private ReadOnly db As SqliteConnection
    Public ReadOnly Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)     ' "@name" -> value
    Public ReadOnly VarTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly tableVars As New Dictionary(Of String, String)    ' "@t" (lower case) -> temp table
    Private scopeIdentity As Object = DBNull.Value
    Private rowCount As Long        ' @@ROWCOUNT: the rows the last statement read or changed
    Private tranDepth As Integer    ' open BEGIN TRANSACTIONs, each a SQLite savepoint
    Public ReadOnly Results As New List(Of ResultSet)
    Public Current As String          ' the statement running (for the schema script's error message)
    Private Shared counter As Integer

    Public Sub New(db As SqliteConnection)
        Me.db = db
    End Sub

    Public Sub Run(text As String)
        Dim toks = Tokenize(text)
        If toks.Count > 1 AndAlso toks(0).IsWord("CREATE") AndAlso toks(1).IsWord("PROC", "PROCEDURE", "TRIGGER") Then
            CreateProcedure(toks, text) : Return
        End If
        Dim stmts = SplitStatements(toks)
        CheckVariables(stmts)
        Try
            For Each s In stmts
                Current = text.Substring(s(0).Pos, Math.Min(300, text.Length - s(0).Pos))
                RunStatement(s)
            Next
            Current = Nothing
        Catch When tranDepth > 0
            ' an error undoes the open transaction, as SQL Server does under SET XACT_ABORT ON
            For i = 1 To tranDepth
                Catalog.Exec(db, "ROLLBACK TO tsql_tran; RELEASE tsql_tran")
            Next
            Throw
        Finally
            For Each t In tableVars.Values
                Catalog.Exec(db, "DROP TABLE IF EXISTS temp." & QuoteName(t))
            Next
            tableVars.Clear()
        End Try
    End Sub

    ' SQL Server refuses the whole batch when it uses a variable nobody declared or passed.
    Private Sub CheckVariables(stmts As List(Of List(Of Token)))
        Dim known As New HashSet(Of String)(Vars.Keys, StringComparer.OrdinalIgnoreCase)
        For Each s In stmts.Where(Function(x) x(0).IsWord("DECLARE"))
            Dim depth = 0
            For Each t In s
                If t.IsOp("(") Then depth += 1
                If t.IsOp(")") Then depth -= 1
                If depth = 0 AndAlso t.Kind = TK.Var Then known.Add(t.Text)
            Next
        Next
        For Each s In stmts
            For i = 0 To s.Count - 1
                Dim t = s(i)
                If s(0).IsWord("EXEC", "EXECUTE") AndAlso i + 1 < s.Count AndAlso s(i + 1).IsOp("=") Then Continue For ' a parameter name
                If t.Kind = TK.Var AndAlso Not t.Text.StartsWith("@@") AndAlso Not known.Contains(t.Text) Then
                    Throw New SqlError("Must declare the scalar variable """ & t.Text & """.", 137)
                End If
            Next
        Next
    End Sub

    Private Sub RunStatement(s As List(Of Token))
        Dim first = s(0)
        If first.IsWord("DECLARE") Then
            DeclareVars(s)
        ElseIf first.IsWord("SET") Then
            ' SET @v = expr; other SETs (NOCOUNT, IDENTITY_INSERT ...) change nothing here
            If s.Count > 2 AndAlso s(1).Kind = TK.Var AndAlso s(2).IsOp("=") Then
                Assign(s(1).Text, Scalar(s, 3, s.Count))
            End If
        ElseIf first.IsWord("SELECT") AndAlso s.Count > 2 AndAlso s(1).Kind = TK.Var AndAlso s(2).IsOp("=") Then
            AssignSelect(s)
        ElseIf first.IsWord("CREATE") AndAlso s.Count > 2 AndAlso s(1).IsWord("TABLE") Then
            Dim open = s.FindIndex(Function(t) t.IsOp("("))
            Catalog.Exec(db, "CREATE TABLE " & QuoteName(s(open - 1).Text) & ColumnDefs(s, open))
        ElseIf first.IsWord("EXEC", "EXECUTE") Then
            Execute(s)
        ElseIf first.IsWord("BEGIN") AndAlso s.Count > 1 AndAlso s(1).IsWord("TRAN", "TRANSACTION") Then
            Catalog.Exec(db, "SAVEPOINT tsql_tran") : tranDepth += 1
        ElseIf first.IsWord("COMMIT") AndAlso tranDepth > 0 Then
            Catalog.Exec(db, "RELEASE tsql_tran") : tranDepth -= 1
        ElseIf first.IsWord("BEGIN", "END", "PRINT", "USE", "ALTER", "GRANT", "COMMIT", "ROLLBACK") Then
            ' nothing to do in the stand-in
        Else
            Dim tr As New Translator(s, tableVars)
            Dim dml = first.IsWord("INSERT", "UPDATE", "DELETE")
            Using cmd = Command(tr.Emit(), tr.Used), r = cmd.ExecuteReader()
                If r.FieldCount > 0 Then
                    Results.Add(ReadRows(r, tr.Hints))
                ElseIf dml Then
                    Results.Add(New ResultSet With {.Count = Math.Max(0, r.RecordsAffected)})
                End If
                rowCount = If(r.FieldCount > 0, Results.Last().Rows.Count, Math.Max(0, r.RecordsAffected))
            End Using
            If first.IsWord("CREATE") AndAlso s(1).IsWord("VIEW") Then
                ' SQL Server checks a view's tables and columns when it is created; SQLite only on use
                Catalog.Exec(db, "SELECT * FROM " & QuoteName(s(s.FindIndex(Function(t) t.IsWord("AS")) - 1).Text) & " LIMIT 0")
            End If
            ' Triggers run only when the statement changed at least one row, whereas SQL Server
            ' fires an AFTER trigger once per statement even when no rows are affected.
            If dml AndAlso Results.Last().Count > 0 Then
                Dim k = If(s(1).IsWord("INTO", "FROM"), 2, 1)
                While k + 2 < s.Count AndAlso s(k + 1).IsOp(".") : k += 2 : End While
                If s(k).Kind = TK.Var Then Return ' a table variable
                ' SCOPE_IDENTITY: only inserts into real tables that inserted rows
                If first.IsWord("INSERT") Then scopeIdentity = Query("SELECT last_insert_rowid()")
                Dim trigger = "__trigger_" & first.Text.ToLowerInvariant() & "_" & s(k).Text
                If CLng(Query("SELECT count(*) FROM __procs WHERE name = '" & trigger.Replace("'", "''") & "'")) > 0 Then
                    Call New Batch(db).RunProcedure(trigger, New List(Of RpcParam))
                End If
            End If
        End If
    End Sub

    ' EXEC (@sql) runs the text as a batch of its own; EXEC proc @p = value, ... runs a procedure.
    Private Sub Execute(s As List(Of Token))
        Dim inner As New Batch(db)
        If s(1).IsOp("(") Then
            inner.Run(If(ToText(Scalar(s, 2, MatchParen(s, 1))), ""))
        Else
            Dim k = 1
            While k + 1 < s.Count AndAlso s(k + 1).IsOp(".") : k += 2 : End While
            Dim args As New List(Of RpcParam)
            For Each item In SplitCommas(s, k + 1, s.Count)
                Dim n = item.FindLastIndex(Function(t) Not t.IsWord("OUTPUT", "OUT")) + 1
                args.Add(New RpcParam With {.Name = item(0).Text, .Value = Scalar(item, 2, n)})
            Next
            inner.RunProcedure(s(k).Text, args)
        End If
        Results.AddRange(inner.Results)
    End Sub

    Private Function Command(sql As String, used As IEnumerable(Of String)) As SqliteCommand
        Dim cmd = db.CreateCommand()
        cmd.CommandText = sql
        For Each name In used
            Dim v As Object = Nothing
            If name = "@__scope_identity" Then
                v = scopeIdentity
            ElseIf name = "@__rowcount" Then
                v = rowCount
            ElseIf Not Vars.TryGetValue(name, v) Then
                Throw New SqlError("Must declare the scalar variable """ & name & """.", 137)
            End If
            cmd.Parameters.AddWithValue(name, If(v, DBNull.Value))
        Next
        Return cmd
    End Function

    Private Function Query(sql As String, Optional used As IEnumerable(Of String) = Nothing) As Object
        Using cmd = Command(sql, If(used, New String() {}))
            Return If(cmd.ExecuteScalar(), DBNull.Value)
        End Using
    End Function

    ' The value of toks(a..b-1) as an expression (a scalar sub-query works too).
    Private Function Scalar(s As List(Of Token), a As Integer, b As Integer) As Object
        Dim tr As New Translator(s, tableVars)
        Return Query("SELECT " & tr.Emit(a, b), tr.Used)
    End Function

    Public Function Eval(tsql As String) As Object
        Dim toks = Tokenize(tsql)
        Return Scalar(toks, 0, toks.Count)
    End Function

    Private Sub Assign(name As String, value As Object)
        Dim t As String = Nothing
        VarTypes.TryGetValue(name, t)
        Vars(name) = Coerce(value, t)
    End Sub

    ' DECLARE @v [AS] type [= expr], ...  or  DECLARE @t TABLE (columns): a temp table dropped after the batch.
    Private Sub DeclareVars(s As List(Of Token))
        Dim k = If(s.Count > 2 AndAlso s(2).IsWord("AS"), 3, 2)
        If s.Count > k AndAlso s(k).IsWord("TABLE") Then
            Dim name = "tv" & Interlocked.Increment(counter) & "_" & s(1).Text.Substring(1)
            tableVars(s(1).Text.ToLowerInvariant()) = name
            Catalog.Exec(db, "CREATE TEMP TABLE " & QuoteName(name) & ColumnDefs(s, k + 1))
            Return
        End If
        For Each item In SplitCommas(s, 1, s.Count)
            Dim i = If(item(1).IsWord("AS"), 2, 1)
            VarTypes(item(0).Text) = item(i).Text
            Dim eq = item.FindIndex(Function(t) t.IsOp("="))
            Assign(item(0).Text, If(eq > 0, Scalar(item, eq + 1, item.Count), DBNull.Value))
        Next
    End Sub

    ' SELECT @a = expr, @b = expr [FROM ...]: assigns from the last row; sends no result set.
    Private Sub AssignSelect(s As List(Of Token))
        Dim endList = s.Count, depth = 0
        For i = 1 To s.Count - 1
            If s(i).IsOp("(") Then depth += 1
            If s(i).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso s(i).IsWord("FROM", "WHERE", "GROUP", "ORDER", "UNION") Then endList = i : Exit For
        Next
        Dim tr As New Translator(s, tableVars)
        Dim items = SplitCommas(s, 1, endList)
        Dim exprs = items.Select(Function(it)
                                     Dim a = s.IndexOf(it(2))
                                     Return tr.Emit(a, a + it.Count - 2, True)
                                 End Function).ToList()
        Dim sql = "SELECT " & String.Join(",", exprs) & tr.Emit(endList, s.Count)
        Using cmd = Command(sql, tr.Used), r = cmd.ExecuteReader()
            While r.Read()
                For i = 0 To items.Count - 1
                    Assign(items(i)(0).Text, r.GetValue(i))
                Next
            End While
        End Using
    End Sub

    ' The column list of CREATE TABLE / DECLARE @t TABLE, starting at the '(' at s(open).
    Private Function ColumnDefs(s As List(Of Token), open As Integer) As String
        Dim items = SplitCommas(s, open + 1, MatchParen(s, open))
        Dim hasIdentity = items.Any(Function(it) it.Any(Function(t) t.IsWord("IDENTITY")))
        Dim defs As New List(Of String)
        For Each it In items
            If it(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX") Then
                ' table constraints; the identity column already is the primary key
                If it(0).IsWord("INDEX") OrElse (hasIdentity AndAlso it.Any(Function(t) t.IsWord("PRIMARY"))) Then Continue For
                defs.Add(New Translator(it, tableVars).Emit())
            ElseIf it.Count > 2 AndAlso it(1).IsWord("AS") Then
                ' computed column
                defs.Add(QuoteName(it(0).Text) & " nvarchar GENERATED ALWAYS AS (" & New Translator(it, tableVars).Emit(2, it.Count) & ") VIRTUAL COLLATE NOCASE")
            ElseIf it.Any(Function(t) t.IsWord("IDENTITY")) Then
                ' Any seed and increment given to IDENTITY are ignored: values come from SQLite's
                ' AUTOINCREMENT, so IDENTITY(100,5) still starts at 1 and steps by 1, unlike SQL
                ' Server.
                defs.Add(QuoteName(it(0).Text) & " INTEGER PRIMARY KEY AUTOINCREMENT")
            Else
                ' keep the declared type (nvarchar(max) as nvarchar(-1)), drop COLLATE, text gets NOCASE
                Dim typ = it(1).Text, k = 2
                If k < it.Count AndAlso it(k).IsOp("(") Then
                    Dim c = MatchParen(it, k)
                    typ &= "(" & String.Join(",", it.GetRange(k + 1, c - k - 1).Where(Function(t) Not t.IsOp(",")).
                        Select(Function(t) If(t.IsWord("max"), "-1", t.Text))) & ")"
                    k = c + 1
                End If
                Dim rest As New List(Of Token)
                While k < it.Count
                    If it(k).IsWord("COLLATE") Then
                        k += 2
                    Else
                        If Not it(k).IsWord("ROWGUIDCOL", "SPARSE") Then rest.Add(it(k))
                        k += 1
                    End If
                End While
                defs.Add(QuoteName(it(0).Text) & " " & typ & New Translator(rest, tableVars).Emit() &
                         If(Functions.IsText(typ), " COLLATE NOCASE", ""))
            End If
        Next
        Return " (" & String.Join(", ", defs) & ")"
    End Function

    ' CREATE PROC[EDURE] name [(] @p type [= default] [OUTPUT], ... [)] AS [BEGIN] body [END]
    ' CREATE TRIGGER name ON table AFTER|FOR INSERT|UPDATE|DELETE[, ...] AS body (runs after such a statement)
    ' The definitions go into the table __procs; a body runs as a batch on each call.
    Private Sub CreateProcedure(toks As List(Of Token), text As String)
        Dim i = 2
        While toks(i + 1).IsOp(".") : i += 2 : End While
        Dim names As New List(Of String) From {toks(i).Text}
        If toks(1).IsWord("TRIGGER") Then
            i = toks.FindIndex(Function(t) t.IsWord("ON")) + 1
            While toks(i + 1).IsOp(".") : i += 2 : End While
            Dim table = toks(i).Text
            ' Only the words INSERT, UPDATE and DELETE before AS count, so an INSTEAD OF trigger
            ' is stored like an AFTER trigger and runs after the statement has changed the rows,
            ' whereas SQL Server runs it in place of the statement.
            names = toks.Skip(i + 1).TakeWhile(Function(t) Not t.IsWord("AS")).Where(Function(t) t.IsWord("INSERT", "UPDATE", "DELETE")).
                Select(Function(t) "__trigger_" & t.Text.ToLowerInvariant() & "_" & table).ToList()
        End If
        Dim asAt = i + 1, depth = 0
        While Not (depth = 0 AndAlso toks(asAt).IsWord("AS") AndAlso toks(asAt - 1).Kind <> TK.Var)
            If toks(asAt).IsOp("(") Then depth += 1
            If toks(asAt).IsOp(")") Then depth -= 1
            asAt += 1
        End While
        Dim a = i + 1, b = If(toks(1).IsWord("TRIGGER"), i + 1, asAt)
        If a < b AndAlso toks(a).IsOp("(") AndAlso MatchParen(toks, a) = b - 1 Then a += 1 : b -= 1
        Dim params As New List(Of String)
        For Each p In SplitCommas(toks, a, b)
            Dim k = If(p(1).IsWord("AS"), 2, 1)
            Dim eq = p.FindIndex(Function(t) t.IsOp("="))
            Dim isOut = p.Any(Function(t) t.IsWord("OUTPUT", "OUT"))
            Dim def = ""
            If eq > 0 Then
                def = String.Join(" ", p.Skip(eq + 1).TakeWhile(Function(t) Not t.IsWord("OUTPUT", "OUT", "READONLY")).
                    Select(Function(t) If(t.Kind = TK.Str, "'" & t.Text.Replace("'", "''") & "'", t.Text)))
            End If
            params.Add(String.Join(vbTab, p(0).Text, p(k).Text, If(eq > 0, "1", "0"), def, If(isOut, "1", "0")))
        Next
        Dim first = asAt + 1, last = toks.Count - 1
        While last > first AndAlso toks(last).IsOp(";") : last -= 1 : End While
        Dim body As String
        If toks(first).IsWord("BEGIN") AndAlso toks(last).IsWord("END") Then
            body = text.Substring(toks(first + 1).Pos, toks(last).Pos - toks(first + 1).Pos)
        Else
            body = text.Substring(toks(first).Pos)
        End If
        For Each name In names
            Using cmd = db.CreateCommand()
                cmd.CommandText = "INSERT OR REPLACE INTO __procs (name, params, body) VALUES ($n, $p, $b)"
                cmd.Parameters.AddWithValue("$n", name)
                cmd.Parameters.AddWithValue("$p", String.Join(vbLf, params))
                cmd.Parameters.AddWithValue("$b", body)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' Runs a stored procedure: arguments by name (case-insensitive), defaults for missing ones.
    ' Output arguments read their values back from Vars afterwards.
    Public Sub RunProcedure(name As String, args As List(Of RpcParam))
        name = name.Split("."c).Last().Trim("["c, "]"c)
        Dim paramText As String = Nothing, body As String = Nothing
        Using cmd = db.CreateCommand()
            cmd.CommandText = "SELECT params, body FROM __procs WHERE name = $n"
            cmd.Parameters.AddWithValue("$n", name)
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Throw New SqlError("Could not find stored procedure '" & name & "'.", 2812)
                paramText = r.GetString(0) : body = r.GetString(1)
            End Using
        End Using
        For Each line In paramText.Split(vbLf).Where(Function(l) l <> "")
            Dim f = line.Split(vbTab)
            VarTypes(f(0)) = f(1)
            ' An argument whose name matches no stored parameter is silently ignored here, whereas
            ' SQL Server rejects the call with an error saying it is not a parameter of the
            ' procedure.
            Dim arg = args.FirstOrDefault(Function(x) String.Equals(x.Name, f(0), StringComparison.OrdinalIgnoreCase))
            If arg IsNot Nothing AndAlso Not arg.IsDefault Then
                Assign(f(0), arg.Value)
            ElseIf f(2) = "1" Then
                Assign(f(0), Eval(f(3)))
            ElseIf f(4) = "1" Then
                Assign(f(0), DBNull.Value)
            Else
                Throw New SqlError("Procedure or function '" & name & "' expects parameter '" & f(0) & "', which was not supplied.", 201)
            End If
        Next
        Run(body)
    End Sub

    ' Buffers a result set and gives each column its SQL Server type.
    Private Shared Function ReadRows(r As SqliteDataReader, hints As Dictionary(Of String, String)) As ResultSet
        Dim n = r.FieldCount
        Dim decl = Enumerable.Range(0, n).Select(Function(i) If(hints.ContainsKey(r.GetName(i)), hints(r.GetName(i)), r.GetDataTypeName(i))).ToArray()
        Dim rs As New ResultSet With {.Columns = New List(Of Column)}
        While r.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                row(i) = r.GetValue(i)
            Next
            rs.Rows.Add(row)
        End While
        For j = 0 To n - 1
            Dim i = j
            Dim name = r.GetName(i)
            If Regex.IsMatch(name, "[()*+\-/'"",=<>|@.]") Then name = ""   ' an expression: SQL Server leaves it unnamed
            Dim col As New Column With {.Name = name, .Kind = Functions.KindOf(decl(i), rs.Rows.Select(Function(x) x(i)))}
            If col.Kind = ColKind.Dec Then col.Scale = rs.Rows.Select(Function(x) Functions.ScaleOf(x(i))).DefaultIfEmpty(0).Max()
            If col.Kind = ColKind.Text Then col.Plp = rs.Rows.Any(Function(x) If(Functions.ToText(x(i)), "").Length > 4000)
            rs.Columns.Add(col)
        Next
        rs.Count = rs.Rows.Count
        Return rs
    End Function
End Class
