' Stand-in for SQL Server that hands the work to SQLite.
' This file: a small T-SQL tokenizer and the translation of T-SQL statements into SQLite's dialect.
Imports System.Text

''' <summary>
''' Splits T-SQL text into tokens and rewrites each statement as SQLite text. Tokenize produces
''' Token records whose Kind and Text drive everything else. SplitStatements, MatchParen and
''' SplitCommas cut those lists by parenthesis depth. A Translator is built for one statement
''' together with a map of table variables. Its constructor plans the TOP rewrites before any Emit
''' call. Emit then fills Used and Hints for the caller to read.
''' </summary>
Public Enum TK
    Word    ' identifiers and keywords
    Quoted  ' [name] or "name" (Text holds the bare name)
    Str     ' 'text' or N'text' (Text holds the unescaped value)
    Var     ' @name
    Num
    Op      ' punctuation and operators
End Enum

Public Class Token
    Public Kind As TK
    Public Text As String
    Public Pos As Integer      ' offset of the token in the source text
    Public Function IsWord(ParamArray words() As String) As Boolean
        If Kind <> TK.Word Then Return False
        For Each w In words
            If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
    Public Function IsOp(s As String) As Boolean
        Return Kind = TK.Op AndAlso Text = s
    End Function
    ' A name, bracketed or not (for table, column and procedure names).
    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = TK.Word OrElse Kind = TK.Quoted
        End Get
    End Property
End Class

Public Module Sql
    Public Function Tokenize(s As String) As List(Of Token)
        Dim r As New List(Of Token)
        Dim i = 0
        While i < s.Length
            Dim c = s(i), st = i
            Dim nx = If(i + 1 < s.Length, s(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso nx = "-"c Then
                While i < s.Length AndAlso s(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso nx = "*"c Then
                Dim e = s.IndexOf("*/", i + 2)
                i = If(e < 0, s.Length, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                If c <> "'"c Then i += 1
                r.Add(New Token With {.Kind = TK.Str, .Text = ReadQuoted(s, i, "'"c), .Pos = st})
            ElseIf c = "["c Then
                r.Add(New Token With {.Kind = TK.Quoted, .Text = ReadQuoted(s, i, "]"c), .Pos = st})
            ElseIf c = """"c Then
                r.Add(New Token With {.Kind = TK.Quoted, .Text = ReadQuoted(s, i, """"c), .Pos = st})
            ElseIf c = "@"c Then
                i += 1
                While i < s.Length AndAlso IsWordChar(s(i)) : i += 1 : End While
                r.Add(New Token With {.Kind = TK.Var, .Text = s.Substring(st, i - st), .Pos = st})
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                If i < s.Length AndAlso (s(i) = "e"c OrElse s(i) = "E"c) Then
                    i += 1
                    If i < s.Length AndAlso (s(i) = "+"c OrElse s(i) = "-"c) Then i += 1
                    While i < s.Length AndAlso Char.IsDigit(s(i)) : i += 1 : End While
                End If
                r.Add(New Token With {.Kind = TK.Num, .Text = s.Substring(st, i - st), .Pos = st})
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While i < s.Length AndAlso IsWordChar(s(i)) : i += 1 : End While
                r.Add(New Token With {.Kind = TK.Word, .Text = s.Substring(st, i - st), .Pos = st})
            Else
                Dim two = If(i + 1 < s.Length, s.Substring(i, 2), "")
                Dim len = If(two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" OrElse two = "||", 2, 1)
                r.Add(New Token With {.Kind = TK.Op, .Text = s.Substring(i, len), .Pos = st})
                i += len
            End If
        End While
        Return r
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c OrElse c = "@"c
    End Function

    ' Reads a quoted run starting at s(i) (the opening quote); a doubled closing quote stands for itself.
    Private Function ReadQuoted(s As String, ByRef i As Integer, close As Char) As String
        Dim sb As New StringBuilder()
        i += 1
        While i < s.Length
            If s(i) = close Then
                If i + 1 < s.Length AndAlso s(i + 1) = close Then
                    sb.Append(close) : i += 2 : Continue While
                End If
                i += 1 : Return sb.ToString()
            End If
            sb.Append(s(i)) : i += 1
        End While
        Return sb.ToString()
    End Function

    ' Splits on ';' outside parentheses (strings and brackets are already single tokens).
    Public Function SplitStatements(toks As List(Of Token)) As List(Of List(Of Token))
        Dim r As New List(Of List(Of Token)), cur As New List(Of Token), depth = 0
        For Each t In toks
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then depth -= 1
            If t.IsOp(";") AndAlso depth <= 0 Then
                If cur.Count > 0 Then r.Add(cur)
                cur = New List(Of Token) : depth = 0
            Else
                cur.Add(t)
            End If
        Next
        If cur.Count > 0 Then r.Add(cur)
        Return r
    End Function

    ' Index of the parenthesis closing the one at toks(open).
    Public Function MatchParen(toks As List(Of Token), open As Integer) As Integer
        Dim depth = 0
        For i = open To toks.Count - 1
            If toks(i).IsOp("(") Then depth += 1
            If toks(i).IsOp(")") Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        Return toks.Count - 1
    End Function

    ' Splits toks(a..b-1) on commas at depth 0.
    Public Function SplitCommas(toks As List(Of Token), a As Integer, b As Integer) As List(Of List(Of Token))
        Dim r As New List(Of List(Of Token)), cur As New List(Of Token), depth = 0
        For i = a To b - 1
            Dim t = toks(i)
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then depth -= 1
            If t.IsOp(",") AndAlso depth = 0 Then
                r.Add(cur) : cur = New List(Of Token)
            Else
                cur.Add(t)
            End If
        Next
        If cur.Count > 0 Then r.Add(cur)
        Return r
    End Function

    Public Function QuoteName(n As String) As String
        Return """" & n.Replace("""", """""") & """"
    End Function

    ' SQLite type for CAST/CONVERT targets.
    Public Function CastType(t As String) As String
        Select Case t.ToLowerInvariant()
            Case "int", "integer", "bigint", "smallint", "tinyint", "bit" : Return "INTEGER"
            ' decimal, numeric and money become REAL, so casts to them yield floating-point values
            ' here, whereas SQL Server keeps them as exact decimals.
            Case "float", "real", "decimal", "numeric", "money", "smallmoney" : Return "REAL"
            Case Else : Return "TEXT"
        End Select
    End Function

    Public Function IsDateType(t As String) As Boolean
        Return {"datetime", "datetime2", "date", "smalldatetime"}.Contains(t.ToLowerInvariant())
    End Function
End Module

' Translates one statement (a token list) into SQLite text. Variables become SQLite parameters
' (lower-cased); table variables become the names of their temporary tables.
Public Class Translator
    Private ReadOnly toks As List(Of Token)
    Private ReadOnly tableVars As IDictionary(Of String, String)
    Private ReadOnly limits As New Dictionary(Of Integer, String)   ' token index -> " LIMIT n" to emit before it
    Private ReadOnly skip As New HashSet(Of Integer)                 ' TOP n tokens
    Public ReadOnly Used As New HashSet(Of String)                   ' parameters the text refers to
    Public ReadOnly Hints As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) ' CAST(.. AS t) AS alias: alias -> t

    Private Shared ReadOnly Compare As String() = {"=", "<>", "!=", "<", ">", "<=", ">="}
    Private Shared ReadOnly Arith As String() = {"+", "-", "*", "/", "%", "."}

    Public Sub New(toks As List(Of Token), tableVars As IDictionary(Of String, String))
        Me.toks = toks : Me.tableVars = tableVars
        For i = 0 To toks.Count - 2
            If toks(i).IsWord("TOP") AndAlso i > 0 AndAlso toks(i - 1).IsWord("SELECT", "DISTINCT", "ALL") Then PlanTop(i)
        Next
    End Sub

    ' TOP n (or TOP (n)) is dropped and " LIMIT n" goes to the end of that SELECT: before the ')' that
    ' closes it, before a UNION at its level, or at the end of the statement.
    Private Sub PlanTop(i As Integer)
        Dim n As String, j As Integer
        If toks(i + 1).IsOp("(") Then
            n = toks(i + 2).Text : j = i + 4
        Else
            n = toks(i + 1).Text : j = i + 2
        End If
        If n.StartsWith("@") Then n = n.ToLowerInvariant() : Used.Add(n)
        For k = i To j - 1 : skip.Add(k) : Next
        Dim depth = 0
        While j < toks.Count
            Dim t = toks(j)
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then
                If depth = 0 Then Exit While
                depth -= 1
            End If
            If depth = 0 AndAlso t.IsWord("UNION", "EXCEPT", "INTERSECT") Then Exit While
            j += 1
        End While
        limits(j) = If(limits.ContainsKey(j), limits(j), "") & " LIMIT " & n
    End Sub

    Public Function Emit() As String
        Return Emit(0, toks.Count)
    End Function

    ' Emits toks(a..b-1); inner = a part of a larger emission (no LIMIT for the statement's end).
    Public Function Emit(a As Integer, b As Integer, Optional inner As Boolean = False) As String
        Dim sb As New StringBuilder()
        Dim i = a
        While i < b
            If limits.ContainsKey(i) Then sb.Append(limits(i))
            If skip.Contains(i) Then i += 1 : Continue While
            Dim t = toks(i)
            Dim nx = If(i + 1 < toks.Count, toks(i + 1), Nothing)
            sb.Append(" "c)
            If IsOperand(i) AndAlso i + 2 < b AndAlso toks(i + 1).Kind = TK.Op AndAlso Compare.Contains(toks(i + 1).Text) _
               AndAlso IsOperand(i + 2) AndAlso (toks(i).Kind = TK.Var OrElse toks(i + 2).Kind = TK.Var) _
               AndAlso Not (i > 0 AndAlso toks(i - 1).Kind = TK.Op AndAlso Arith.Contains(toks(i - 1).Text)) _
               AndAlso Not (i + 3 < toks.Count AndAlso toks(i + 3).Kind = TK.Op AndAlso Arith.Contains(toks(i + 3).Text)) Then
                ' value <op> value with a variable: compare with SQL Server's implicit conversions (see sqlcmp)
                sb.Append("sqlcmp(" & Emit(i, i + 1, True) & ",'" & toks(i + 1).Text & "'," & Emit(i + 2, i + 3, True) & ")")
                i += 3 : Continue While
            End If
            Select Case t.Kind
                Case TK.Quoted
                    ' The dbo schema prefix is dropped, so dbo.T and T name the same table here.
                    ' Any other schema prefix passes through unchanged.
                    If t.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso nx IsNot Nothing AndAlso nx.IsOp(".") Then
                        i += 2 : Continue While
                    End If
                    ' Any INFORMATION_SCHEMA.x, not only COLUMNS, becomes the single name
                    ' information_schema_columns, consuming the schema name, the dot and the view
                    ' name. SQL Server has a separate view for each name.
                    If t.Text.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) Then
                        sb.Append("information_schema_columns") : i += 3 : Continue While
                    End If
                    sb.Append(QuoteName(t.Text))
                Case TK.Str
                    sb.Append("'" & t.Text.Replace("'", "''") & "'")
                Case TK.Var
                    Dim key = t.Text.ToLowerInvariant()
                    If key = "@@rowcount" Then key = "@__rowcount"
                    If tableVars.ContainsKey(key) Then
                        sb.Append(QuoteName(tableVars(key)))
                    Else
                        sb.Append(key) : Used.Add(key)
                    End If
                Case TK.Op
                    ' Only a + next to a string literal becomes ||. Between two columns or
                    ' variables it stays +, which SQLite treats as numeric addition, whereas SQL
                    ' Server concatenates string operands.
                    If t.Text = "+" AndAlso ((i > 0 AndAlso toks(i - 1).Kind = TK.Str) OrElse (nx IsNot Nothing AndAlso nx.Kind = TK.Str)) Then
                        sb.Append("||")
                    Else
                        sb.Append(t.Text)
                    End If
                Case TK.Word
                    Dim u = t.Text.ToUpperInvariant()
                    Dim isCall = nx IsNot Nothing AndAlso nx.IsOp("(")
                    If u = "DBO" AndAlso nx IsNot Nothing AndAlso nx.IsOp(".") Then
                        i += 2 : Continue While
                    ElseIf u = "INFORMATION_SCHEMA" Then
                        sb.Append("information_schema_columns") : i += 3 : Continue While
                    ElseIf u = "CLUSTERED" OrElse u = "NONCLUSTERED" Then
                        ' no such thing in SQLite
                    ElseIf u = "ISNULL" AndAlso isCall Then
                        sb.Append("ifnull")
                    ElseIf u = "SCOPE_IDENTITY" AndAlso isCall Then
                        sb.Append("@__scope_identity") : Used.Add("@__scope_identity")
                        i += 3 : Continue While
                    ElseIf (u = "CAST" OrElse u = "CONVERT") AndAlso isCall Then
                        Dim close = MatchParen(toks, i + 1)
                        Dim expr As String, typ As String
                        If u = "CAST" Then
                            Dim asAt = i + 2, depth = 0
                            While asAt < close AndAlso Not (depth = 0 AndAlso toks(asAt).IsWord("AS"))
                                If toks(asAt).IsOp("(") Then depth += 1
                                If toks(asAt).IsOp(")") Then depth -= 1
                                asAt += 1
                            End While
                            expr = Emit(i + 2, asAt, True) : typ = toks(asAt + 1).Text
                        Else
                            Dim parts = SplitCommas(toks, i + 2, close)
                            Dim start = toks.IndexOf(parts(1)(0))
                            expr = Emit(start, start + parts(1).Count, True) : typ = toks(i + 2).Text
                        End If
                        sb.Append(If(IsDateType(typ), "tsqldate(" & expr & ")", "CAST(" & expr & " AS " & CastType(typ) & ")"))
                        If close + 2 < toks.Count AndAlso toks(close + 1).IsWord("AS") Then Hints(toks(close + 2).Text) = typ
                        i = close + 1 : Continue While
                    Else
                        sb.Append(t.Text)
                    End If
                Case Else
                    sb.Append(t.Text)
            End Select
            i += 1
        End While
        If Not inner AndAlso b = toks.Count AndAlso limits.ContainsKey(b) Then sb.Append(limits(b))
        Return sb.ToString()
    End Function

    Private Function IsOperand(i As Integer) As Boolean
        If i >= toks.Count Then Return False
        Dim t = toks(i)
        Return (t.Kind = TK.Var AndAlso Not tableVars.ContainsKey(t.Text.ToLowerInvariant())) OrElse t.Kind = TK.Num OrElse t.Kind = TK.Str
    End Function
End Class
