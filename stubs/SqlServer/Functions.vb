' Stand-in for SQL Server that hands the work to SQLite.
' This file: T-SQL functions and semantics added to SQLite (NEWID, GETDATE, LEN, LIKE, implicit
' conversions), and the conversions between SQLite values and SQL Server types.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Registers T-SQL-style functions on a SQLite connection and converts values between SQLite
''' storage and SQL Server types. Dates are stored as invariant text in DateFormat, and LIKE
''' patterns are turned into cached regular expressions.
''' </summary>
Public Module Functions
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly UsDate As New Regex("^\s*\d{1,2}/\d{1,2}/\d{4}(\s+\d{1,2}:\d{2}(:\d{2}(\.\d+)?)?\s*([AaPp][Mm])?)?\s*$")
    Private ReadOnly LikeCache As New ConcurrentDictionary(Of String, Regex)

    Public Sub Register(c As SqliteConnection)
        c.CreateFunction("newid", Function() Guid.NewGuid().ToString())
        ' GETDATE here returns UTC time, the same as GETUTCDATE, unlike SQL Server, where GETDATE
        ' returns the server's local time.
        c.CreateFunction("getdate", Function() Date.UtcNow.ToString(DateFormat, Inv))
        c.CreateFunction("getutcdate", Function() Date.UtcNow.ToString(DateFormat, Inv))
        c.CreateFunction(Of Object, Object)("len", Function(v) If(IsNull(v), Nothing, CObj(CLng(ToText(v).TrimEnd(" "c).Length))), True)
        c.CreateFunction(Of Object, Object)("tsqldate", Function(v) If(IsNull(v), Nothing, ToStorageDate(v)), True)
        c.CreateFunction(Of Object, Object, Object)("like", Function(p, v) LikeMatch(p, v), True)
        ' The escape argument is ignored in this stub, so a pattern written with ESCAPE still
        ' treats %, _ and [ as wildcards, unlike SQL Server, which matches the character after the
        ' escape literally.
        c.CreateFunction(Of Object, Object, Object, Object)("like", Function(p, v, e) LikeMatch(p, v), True)
        c.CreateFunction(Of Object, String, Object, Object)("sqlcmp", AddressOf SqlCompare, True)
        c.CreateFunction(Of String, String)("tsql_type", AddressOf TsqlType, True)
        c.CreateFunction(Of String, Object)("tsql_len", AddressOf TsqlLen, True)
    End Sub

    Public Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Private Function BaseType(t As String) As String
        t = If(t, "").Trim()
        Dim p = t.IndexOf("("c)
        Return If(p < 0, t, t.Substring(0, p)).Trim().ToLowerInvariant()
    End Function

    Public Function IsText(t As String) As Boolean
        Return {"nvarchar", "varchar", "nchar", "char", "text", "ntext", "uniqueidentifier", "sysname", "xml"}.Contains(BaseType(t))
    End Function

    ' T-SQL LIKE: case-insensitive, % _ and [...] / [^...] classes.
    Private Function LikeMatch(p As Object, v As Object) As Object
        If IsNull(p) OrElse IsNull(v) Then Return Nothing
        Dim re = LikeCache.GetOrAdd(ToText(p), Function(pat)
                                                  Dim sb As New StringBuilder("^")
                                                  Dim i = 0
                                                  While i < pat.Length
                                                      Dim c = pat(i), close = If(c = "["c, pat.IndexOf("]"c, i + 2), -1)
                                                      If c = "%"c Then
                                                          sb.Append(".*")
                                                      ElseIf c = "_"c Then
                                                          sb.Append("."c)
                                                      ElseIf close > 0 Then
                                                          Dim inner = pat.Substring(i + 1, close - i - 1)
                                                          Dim neg = inner.StartsWith("^") AndAlso inner.Length > 1
                                                          If neg Then inner = inner.Substring(1)
                                                          sb.Append(If(neg, "[^", "[") & Regex.Escape(inner).Replace("]", "\]") & "]")
                                                          i = close
                                                      Else
                                                          sb.Append(Regex.Escape(c.ToString()))
                                                      End If
                                                      i += 1
                                                  End While
                                                  Return New Regex(sb.Append("$"c).ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                                              End Function)
        Return If(re.IsMatch(ToText(v)), 1L, 0L)
    End Function

    ' a <op> b with SQL Server's implicit conversions: a number against text compares as numbers,
    ' text against text without regard to case or trailing blanks.
    Private Function SqlCompare(a As Object, op As String, b As Object) As Object
        If IsNull(a) OrElse IsNull(b) Then Return Nothing
        Dim c As Integer, x, y As Double
        ' When one side is text that does not parse as a number, this stub falls back to comparing
        ' both sides as text, unlike SQL Server, which raises a conversion error when such text is
        ' compared with a numeric value.
        If (TypeOf a Is String AndAlso TypeOf b Is String) OrElse Not (ToNumber(a, x) AndAlso ToNumber(b, y)) Then
            c = String.Compare(ToText(a).TrimEnd(), ToText(b).TrimEnd(), StringComparison.OrdinalIgnoreCase)
        Else
            c = x.CompareTo(y)
        End If
        Dim r As Boolean
        Select Case op
            Case "=" : r = c = 0
            Case "<>", "!=" : r = c <> 0
            Case "<" : r = c < 0
            Case ">" : r = c > 0
            Case "<=" : r = c <= 0
            Case Else : r = c >= 0
        End Select
        Return If(r, 1L, 0L)
    End Function

    Private Function ToNumber(v As Object, ByRef d As Double) As Boolean
        If TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Integer Then d = CDbl(v) : Return True
        Dim s = ToText(v).Trim()
        If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then d = 1 : Return True
        If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then d = 0 : Return True
        Return Double.TryParse(s, NumberStyles.Float, Inv, d)
    End Function

    ' INFORMATION_SCHEMA.COLUMNS: T-SQL type name and length from a SQLite declared type.
    Private Function TsqlType(t As String) As String
        Select Case BaseType(t)
            Case "int", "integer" : Return "int"
            Case "real", "double" : Return "float"
            Case "", "text", "blob", "num", "any" : Return "nvarchar"
            Case Else : Return BaseType(t)
        End Select
    End Function

    Private Function TsqlLen(t As String) As Object
        If TsqlType(t) <> "nvarchar" AndAlso Not IsText(t) Then Return Nothing
        Dim m = Regex.Match(If(t, ""), "\(\s*(\d+)\s*\)")
        Return If(m.Success, CLng(m.Groups(1).Value), -1L)
    End Function

    ' A request's parameter value as SQLite stores it (bit as 1/0, dates as text, en-US date text as dates).
    Public Function Normalize(v As Object) As Object
        If IsNull(v) Then Return DBNull.Value
        Select Case True
            Case TypeOf v Is Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeOf v Is Date : Return CDate(v).ToString(DateFormat, Inv)
            Case TypeOf v Is Guid : Return v.ToString()
            Case TypeOf v Is Decimal, TypeOf v Is Single, TypeOf v Is Double : Return CDbl(v)
            Case TypeOf v Is String : Return If(UsDate.IsMatch(CStr(v)), ToStorageDate(v), v)
            Case TypeOf v Is Byte() : Return v
            Case Else : Return Convert.ToInt64(v)
        End Select
    End Function

    Public Function ToStorageDate(v As Object) As Object
        Dim d = ToDate(v)
        Return If(d.HasValue, CObj(d.Value.ToString(DateFormat, Inv)), v)
    End Function

    ' A value assigned to a variable of a declared T-SQL type.
    Public Function Coerce(v As Object, type As String) As Object
        If IsNull(v) Then Return DBNull.Value
        Select Case KindOf(type, Nothing)
            ' Text that cannot be converted yields NULL in this stub, unlike SQL Server, which
            ' raises a conversion error when such text is assigned to an int or bigint.
            Case ColKind.Int, ColKind.BigInt : Return If(ToLong(v), CObj(DBNull.Value))
            Case ColKind.Bit : Return If(ToBool(v).HasValue, CObj(If(ToBool(v).Value, 1L, 0L)), DBNull.Value)
            Case ColKind.Float, ColKind.Dec : Return If(ToDouble(v), CObj(DBNull.Value))
            Case ColKind.DateTime : Return ToStorageDate(v)
            Case ColKind.Text : Return If(type Is Nothing, v, ToText(v))
        End Select
        Return v
    End Function

    ' The SQL Server type of a result column from its declared type; expressions (no declared type,
    ' SQLite's fallback names in capitals) are typed from their values.
    Public Function KindOf(decl As String, values As IEnumerable(Of Object)) As ColKind
        If values IsNot Nothing AndAlso (decl Is Nothing OrElse {"", "INTEGER", "REAL", "TEXT", "BLOB"}.Contains(decl)) Then
            Dim vs = values.Where(Function(v) Not IsNull(v)).ToList()
            If vs.Count = 0 Then Return If(decl = "INTEGER", ColKind.Int, If(decl = "REAL", ColKind.Float, ColKind.Text))
            If vs.Any(Function(v) TypeOf v Is String OrElse TypeOf v Is Byte()) Then Return ColKind.Text
            If vs.Any(Function(v) TypeOf v Is Double) Then Return ColKind.Float
            Return If(vs.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), ColKind.Int, ColKind.BigInt)
        End If
        Select Case BaseType(decl)
            Case "int", "integer", "smallint", "tinyint" : Return ColKind.Int
            Case "bigint" : Return ColKind.BigInt
            Case "bit" : Return ColKind.Bit
            Case "datetime", "datetime2", "date", "smalldatetime" : Return ColKind.DateTime
            Case "float", "real", "double" : Return ColKind.Float
            Case "decimal", "numeric", "money", "smallmoney" : Return ColKind.Dec
            Case Else : Return ColKind.Text
        End Select
    End Function

    Public Function ScaleOf(v As Object) As Integer
        Dim d = ToDecimal(v)
        Return If(d.HasValue, Math.Min(10, (Decimal.GetBits(d.Value)(3) >> 16) And &HFF), 0)
    End Function

    ' Conversions of stored values for sending; Nothing when NULL or not convertible.
    Public Function ToText(v As Object) As String
        If IsNull(v) Then Return Nothing
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        If TypeOf v Is Byte() Then Return Convert.ToHexString(CType(v, Byte()))
        Return Convert.ToString(v, Inv)
    End Function

    Public Function ToLong(v As Object) As Long?
        If IsNull(v) Then Return Nothing
        If TypeOf v Is Long Then Return CLng(v)
        Dim d = ToDouble(v)
        Return If(d.HasValue, CLng(Math.Truncate(d.Value)), New Long?())
    End Function

    Public Function ToDouble(v As Object) As Double?
        Dim d As Double
        If IsNull(v) OrElse Not ToNumber(v, d) Then Return Nothing
        Return d
    End Function

    Public Function ToDecimal(v As Object) As Decimal?
        Dim d = ToDouble(v)
        If Not d.HasValue OrElse Math.Abs(d.Value) > 1.0E+28 Then Return Nothing
        Return CDec(d.Value)
    End Function

    Public Function ToBool(v As Object) As Boolean?
        Dim d = ToDouble(v)
        Return If(d.HasValue, d.Value <> 0, New Boolean?())
    End Function

    Public Function ToDate(v As Object) As Date?
        If IsNull(v) Then Return Nothing
        If TypeOf v Is Date Then Return CDate(v)
        Dim d As Date
        If TypeOf v Is String AndAlso Date.TryParse(CStr(v), Inv, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function
End Module
