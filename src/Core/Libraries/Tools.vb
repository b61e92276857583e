Imports Core.Bals
Imports System
Imports System.Data
Imports System.Collections
Imports System.Web
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports System.DateTime
Imports System.Globalization
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.Caching
Imports System.Net.Mail
Imports System.Web.UI.WebControls
Imports System.Data.StringJoinExtension
Imports System.Collections.Generic

Namespace Global.Core.Libraries

Public Class Tools
    ''' <summary>
    ''' Read only through the EncryptionKey property below; nothing else in this class uses it.
    ''' </summary>
    Private Const ENCRYPTKEY As String = "REPLACE_WITH_24CHAR_KEY_"

    ''' <summary>
    ''' Declared without an As clause, so under Visual Basic rules the property's type is Object
    ''' even though it always returns the string constant.
    ''' </summary>
    Public Shared ReadOnly Property EncryptionKey()
        Get
            Return ENCRYPTKEY
        End Get
    End Property

    Public Shared Function ParseHTMLString(ByVal s As String, ByVal contentType As StringType) As String

        ' The html and body tags, with or without attributes, are dropped on their own, so their
        ' inner content stays in place.
        s = Regex.Replace(s, "<( )*html([^>])*>", String.Empty, RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "(<( )*(/)( )*html( )*>)", String.Empty, RegexOptions.IgnoreCase)

        s = Regex.Replace(s, "<( )*body([^>])*>", String.Empty, RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "(<( )*(/)( )*body( )*>)", String.Empty, RegexOptions.IgnoreCase)

        ' Head, script and style tags are first reduced to bare tags so the removal pattern can
        ' match them. With Singleline, "." crosses line breaks, so blocks spanning several lines
        ' are removed too; the lazy match ends each block at its own closing tag.
        s = Regex.Replace(s, "<( )*head([^>])*>", "<head>", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "(<( )*(/)( )*head( )*>)", "</head>", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "(<head>).*?(</head>)", String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        s = Regex.Replace(s, "<( )*script([^>])*>", "<script>", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "(<( )*(/)( )*script( )*>)", "</script>", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "(<script>).*?(</script>)", String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        s = Regex.Replace(s, "<( )*style([^>])*>", "<style>", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "(<( )*(/)( )*style( )*>)", "</style>", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "(<style>).*?(</style>)", String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        If contentType = StringType.Text Then
            ' s1 is only copied back into s after every replacement has succeeded. If any step
            ' throws, s keeps its state from after style removal and the newline handling below
            ' still runs.
            Try
                Dim s1 As String = s
                s1 = Regex.Replace(s1, "<( )*td([^>])*>", String.Empty, RegexOptions.IgnoreCase)
                ' A br tag, self-closing or not, followed by a newline is reduced to the tag alone
                ' first, so the next step turns it into one line break instead of two.
                s1 = Regex.Replace(s1, "<( )*br( )*(/)?>" & Environment.NewLine, "<br>", RegexOptions.IgnoreCase)
                s1 = Regex.Replace(s1, "<( )*br( )*(/)?>", Environment.NewLine, RegexOptions.IgnoreCase)
                ' Opening li, div, tr and p tags become line breaks. The p pattern also matches
                ' any tag whose name starts with p, such as pre. Closing tags are left for the
                ' catch-all removal below.
                s1 = Regex.Replace(s1, "<( )*li( )*>", Environment.NewLine, RegexOptions.IgnoreCase)
                s1 = Regex.Replace(s1, "<( )*div([^>])*>", Environment.NewLine, RegexOptions.IgnoreCase)
                s1 = Regex.Replace(s1, "<( )*tr([^>])*>", Environment.NewLine, RegexOptions.IgnoreCase)
                s1 = Regex.Replace(s1, "<( )*p([^>])*>", Environment.NewLine, RegexOptions.IgnoreCase)
                ' Every remaining tag is deleted here, including closing tags.
                s1 = Regex.Replace(s1, "<[^>]*>", String.Empty, RegexOptions.IgnoreCase)
                s = s1
            Catch
            End Try

            Dim replaced As Boolean

            replaced = True

            ' The loop repeats until no triple newline is left, so any run of three or more ends
            ' as exactly two. For example, five newlines become four, then three, then two over
            ' three passes.
            While replaced
                replaced = False

                If s.Contains(Environment.NewLine & Environment.NewLine & Environment.NewLine) Then
                    s = s.Replace(Environment.NewLine & Environment.NewLine & Environment.NewLine, Environment.NewLine & Environment.NewLine)
                    replaced = True
                End If
            End While

            ' The Text result is still HTML, because line breaks come back as "<br/>". A lone
            ' carriage return or line feed also becomes one tag each.
            s = Replace(s, Environment.NewLine, "<br/>")
            s = Replace(s, Chr(13), "<br/>")
            s = Replace(s, Chr(10), "<br/>")
        Else
            ' In HTML mode only link tags are removed beyond the common steps above; all other
            ' markup is kept.
            s = Regex.Replace(s, "<( )*link([^>])*>", String.Empty, RegexOptions.IgnoreCase)
        End If

        Return s
    End Function

    Public Shared Function ReplaceString(ByVal value As String, ByVal s1 As String, ByVal s2 As String) As String
        Try
            ' s1 and s2 are escaped, so they are taken as plain text, and matching ignores case.
            ' Matches are replaced left to right in one pass and do not overlap. If the pattern
            ' fails to build, the literal Replace fallback is case-sensitive by default.
            Dim pattern As New Regex(Regex.Escape(s1), RegexOptions.IgnoreCase)
            value = pattern.Replace(value, s2.Replace("$", "$$"))
            Return value
        Catch ex As Exception
            Return Replace(value, s1, s2)
        End Try
    End Function

    Public Shared Function GetNextCharacter(ByVal c As Char) As String
        Dim charList As New List(Of String)
        For i As Integer = Asc("A") To Asc("Z")
            charList.Add(Chr(i))
        Next
        ' The Char is compared as a one-letter string against uppercase A to Z only. So "B" gives
        ' "C", "Z" gives "ZA", and lowercase letters or any other character give "A".
        Dim index As Integer = charList.IndexOf(c)
        If index > -1 Then
            If charList.Count > (index + 1) Then
                Return charList(index + 1)
            Else
                Return c & charList(0)
            End If
        Else
            Return charList(0)
        End If
    End Function

    Public Shared Function GetLocaleDateFormat(ByVal locale As String, ByVal mydate As Date) As Date
        Dim mydatestring As Date

        ' DateSerial rebuilds the value from year, month and day only, so the time of day is
        ' dropped. The en-CA branch produces the same value.
        mydatestring = DateSerial(DateAndTime.Year(mydate), DateAndTime.Month(mydate), DateAndTime.Day(mydate))

        If locale = "en-CA" Then
            Dim provider As IFormatProvider = New CultureInfo("en-CA", True)
            mydatestring = DateSerial(DateAndTime.Year(mydate), DateAndTime.Month(mydate), DateAndTime.Day(mydate))
        End If

        Return mydatestring
    End Function

    ''' <summary>
    ''' minutes counts from midnight. In 12-hour mode, 810 gives hour 13 and minute 30, so "1:30
    ''' PM"; both 0 and 1440 give "12:00 AM". With ampm False, 810 gives "13:30". Minutes are always
    ''' padded to two digits.
    ''' </summary>
    Public Shared Function GetTimeInString(ByVal minutes As Integer, Optional ByVal ampm As Boolean = True) As String
        Dim hour As Integer = Math.Floor(minutes / 60)
        Dim min As Integer = minutes Mod 60
        Dim result As String = ""

        If ampm Then
            If (minutes = 0) Or (minutes = 24 * 60) Then
                result = "12:00 AM"
            ElseIf minutes = 720 Then
                result = "12:00 PM"
            ElseIf hour = 0 Then
                result = "12:" & IIf(Len(min.ToString()) = 1, "0" & min.ToString(), min.ToString()) & " AM"
            ElseIf hour = 12 Then
                result = "12:" & IIf(Len(min.ToString()) = 1, "0" & min.ToString(), min.ToString()) & " PM"
            ElseIf hour > 12 Then
                result = (hour - 12) & ":" & IIf(Len(min.ToString()) = 1, "0" & min.ToString(), min.ToString()) & " PM"
            Else
                result = hour & ":" & IIf(Len(min.ToString()) = 1, "0" & min.ToString(), min.ToString()) & " AM"
            End If
        Else
            result = hour & ":" & IIf(Len(min.ToString()) = 1, "0" & min.ToString(), min.ToString())
        End If

        Return result
    End Function

    Public Shared Function GetContentType(ByVal FileExtension As String) As String
        ' The table is rebuilt on every call.
        Dim contenttypes As New Dictionary(Of String, String)

        contenttypes.Add(".bmp", "image/bmp")
        contenttypes.Add(".gif", "image/gif")
        contenttypes.Add(".jpeg", "image/jpeg")
        contenttypes.Add(".jpg", "image/jpeg")
        contenttypes.Add(".png", "image/png")
        contenttypes.Add(".tif", "image/tiff")
        contenttypes.Add(".tiff", "image/tiff")
        contenttypes.Add(".doc", "application/msword")
        contenttypes.Add(".docx", "application/vnd.openxmlformats-officedocument.wordprocessingml.document")
        contenttypes.Add(".pdf", "application/pdf")
        contenttypes.Add(".ppt", "application/vnd.ms-powerpoint")
        contenttypes.Add(".pptx", "application/vnd.openxmlformats-officedocument.presentationml.presentation")
        contenttypes.Add(".xlsx", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
        contenttypes.Add(".xls", "application/vnd.ms-excel")
        contenttypes.Add(".csv", "text/csv")
        contenttypes.Add(".xml", "text/xml")
        contenttypes.Add(".txt", "text/plain")
        contenttypes.Add(".zip", "application/zip")
        contenttypes.Add(".ogg", "application/ogg")
        contenttypes.Add(".mp3", "audio/mpeg")
        contenttypes.Add(".wma", "audio/x-ms-wma")
        contenttypes.Add(".wav", "audio/x-wav")
        contenttypes.Add(".wmv", "audio/x-ms-wmv")
        contenttypes.Add(".swf", "application/x-shockwave-flash")
        contenttypes.Add(".avi", "video/avi")
        contenttypes.Add(".mp4", "video/mp4")
        contenttypes.Add(".mpeg", "video/mpeg")
        contenttypes.Add(".mpg", "video/mpeg")
        contenttypes.Add(".qt", "video/quicktime")

        ' Lookup is exact and case-sensitive and needs the leading dot. ".jpg" maps to image/jpeg,
        ' but ".JPG", "jpg" or an unlisted extension returns an empty string.
        If contenttypes.ContainsKey(FileExtension) Then
            Return contenttypes.Item(FileExtension)
        End If

        Return ""
    End Function

    Public Shared Function GetParsedDateTime(ByVal datetimestring As String) As DateTime
        Try
            ' Parsing uses the current culture. On failure the method returns the fixed DateTime
            ' below instead of throwing, so callers cannot tell a failed parse from a real value
            ' equal to that date.
            Dim mydate As DateTime = DateTime.Parse(datetimestring)
            Return mydate
        Catch ex As Exception
            Dim defaultdate As New DateTime(1900, 1, 1)
            Return defaultdate
        End Try
    End Function

    Public Shared Function GetFormattedPhone(ByVal phonenumber As String) As String
        Dim value As String = phonenumber

        ' Dashes, spaces, parentheses, asterisks and exclamation marks are removed before the
        ' digit test. Any other separator, such as a dot, makes the test fail.
        Dim rphone As New System.Text.RegularExpressions.Regex("[- ()\*\!]", RegexOptions.IgnoreCase)
        value = rphone.Replace(value, String.Empty)

        Dim regex As Regex = New Regex("^\d{10}$")
        ' Exactly ten digits are regrouped, so "416.555.0123" is returned unchanged while
        ' "416-555-0123" becomes "(416) 555-0123".
        If regex.Match(value).Success Then
            Return "(" & value.Substring(0, 3) & ") " & value.Substring(3, 3) & "-" & value.Substring(6, 4)
        End If

        Return phonenumber
    End Function

    Public Shared Function GetFormattedNameString(ByVal value As String) As String
        Dim result As String = value

        Dim rNonAlphaNum As New System.Text.RegularExpressions.Regex("[^A-Za-z0-9]", RegexOptions.IgnoreCase)
        ' "Annual Report (Draft)" becomes "Annual Report  Draft " here, then
        ' "Annual_Report__Draft" after trimming and the first swap, then "Annual_Report_Draft".
        ' The collapse is one non-overlapping pass, so a run of three separators ends as two.
        result = rNonAlphaNum.Replace(result, " ")
        result = Trim(result)
        result = ReplaceString(result, " ", "_")
        result = ReplaceString(result, "__", "_")

        Return result
    End Function

    Public Shared Function GetFormattedURLString(ByVal value As String) As String
        Dim result As String = value

        Dim rNonAlphaNum As New System.Text.RegularExpressions.Regex("[^A-Za-z0-9]", RegexOptions.IgnoreCase)
        ' This follows the same steps as GetFormattedNameString but uses hyphens, so "Annual
        ' Report (Draft)" becomes "Annual-Report-Draft".
        result = rNonAlphaNum.Replace(result, " ")
        result = Trim(result)
        result = ReplaceString(result, " ", "-")
        result = ReplaceString(result, "--", "-")

        Return result
    End Function

    Public Shared Function GetPhoneAreaCode(ByVal phonenumber As String) As String
        ' For "(416) 555-0123" this takes the three characters after the first "(", giving "416".
        ' Without a parenthesis it takes the first three characters, so "4165550123" also gives
        ' "416". Trimmed input of three characters or fewer returns an empty string.
        If phonenumber.IndexOf("(") > -1 And Len(Trim(phonenumber)) > 4 Then
            Return phonenumber.Substring(phonenumber.IndexOf("(") + 1, 3)
        ElseIf Len(Trim(phonenumber)) > 3 Then
            Return phonenumber.Substring(0, 3)
        End If

        Return ""
    End Function

    Public Shared Function GetDurationFormattedTime(ByVal value As String) As String
        'value is seconds

        Dim seconds As Integer = 0

        ' Non-numeric input leaves seconds at 0, so the result is "00:00:00". A numeric value must
        ' fit an Integer when it is converted.
        If IsNumeric(value) Then
            seconds = value
        End If

        Dim emptystring As String = ""
        Dim duration As New TimeSpan(0, 0, seconds)

        ' Years are counted as whole blocks of 365 days. Above one day, whole days are shown, so
        ' 200000 seconds (about 2.3 days) gives "2 Days". Otherwise the result is clock style, so
        ' 3661 gives "01:01:01".
        If duration.TotalDays > 365 Then
            emptystring = Math.Floor(duration.TotalDays / 365) & " Year" & IIf(duration.TotalDays > 1, "s", "")
        ElseIf duration.TotalDays > 1 Then
            emptystring = Math.Floor(duration.TotalDays) & " Day" & IIf(duration.TotalDays > 1, "s", "")
        Else
            emptystring = String.Format("{0:00}:{1:00}:{2:00}", duration.Hours, duration.Minutes, duration.Seconds)
        End If

        Return emptystring
    End Function

    Public Shared Function GetCurrentQuarterStartDate() As Date
        Dim days_per_quarter As Date
        ' For August, (8 - 1) / 3 is about 2.33, which floors to 2, so quarter 3 starts in month 3
        ' * 3 - 2 = 7. The result is the first of that month at midnight in the current year.
        Dim quarter As Integer = Math.Floor((Now.Month - 1) / 3) + 1

        days_per_quarter = New Date(Now.Year, quarter * 3 - 2, 1)

        Return days_per_quarter
    End Function

    Public Shared Function GetMonthStartDate(ByVal mydate As Date) As Date
        Dim monthstart As New Date(mydate.Year, mydate.Month, 1)

        Return monthstart
    End Function

    Public Shared Function GetMonthEndDate(ByVal mydate As Date, Optional ByVal addmonth As Integer = 0) As Date
        Dim monthstart As New Date(mydate.Year, mydate.Month, 1)

        ' The method takes the first of the month, moves ahead addmonth + 1 months, then steps
        ' back one day. For any February date in a leap year, addmonth 0 gives February 29 and
        ' addmonth 1 gives March 31.
        Return GetMonthStartDate(mydate).AddMonths(addmonth + 1).AddDays(-1)
    End Function

    Public Shared Function GetWeekStartDate(ByVal mydate As DateTime) As DateTime
        ' DayOfWeek counts Sunday as 0, so a Wednesday moves back three days to Sunday. The time
        ' of day is kept unchanged.
        Return mydate.AddDays(-mydate.DayOfWeek)
    End Function

    Public Shared Function IsValidEmail(ByVal EmailAddress As String) As Boolean
        Dim result As Boolean = False

        Dim regex As Regex = New Regex("^.+@{1}.+\.{1}.+$")
        If (regex.Match(Trim(EmailAddress)).Success) Then
            'check for character`
            If EmailAddress.IndexOf("'") = -1 Then
                result = True
            End If
        End If

        Return result
    End Function

    Public Shared Function IsValidDate(ByVal datetimestring As String) As Boolean
        Dim result As Boolean = False

        Try
            ' This uses the same current-culture parse as GetParsedDateTime, so it returns True
            ' exactly when that method would not fall back.
            Dim mydate As DateTime = DateTime.Parse(datetimestring)
            result = True
        Catch ex As Exception

        End Try

        Return result
    End Function

    Public Shared Function IsValidPhone(ByVal phonenumber As String) As Boolean
        Dim value As String = phonenumber

        Dim rphone As New System.Text.RegularExpressions.Regex("[- ()\*\!]", RegexOptions.IgnoreCase)
        value = rphone.Replace(value, String.Empty)
        Dim regex As Regex = New Regex("^\d{10}$")
        ' This is the same strip-and-ten-digit test as GetFormattedPhone, so it returns True
        ' exactly when that method would reformat the number.
        If regex.Match(value).Success Then
            Return True
        End If

        Return False
    End Function

    Public Shared Function GetExportToCSVContent(ByVal connectionstring As String, ByVal currentuserID As Integer, ByVal dv As DataView, ByVal fileName As String, ByVal fields As FieldHelperCollection, Optional ByVal nodecimal As Boolean = False, Optional ByVal header As String = "") As String
        Dim fb As FieldHelper
        Dim fdata As Object
        ' The user object supplies the per-user date conversion and formatting used by the
        ' Datetime and Fulldate cases.
        Dim myuser As New Core.Bals.User(currentuserID, connectionstring, currentuserID)
        Dim sb As New StringBuilder

        ' The header is written verbatim with nothing after it, so a caller wanting it on its own
        ' line must end it with a newline.
        sb.Append(header)

        ' Fields are fetched by 1-based index. A field that comes back Nothing is skipped in both
        ' the label row and the data rows, so columns stay aligned.
        For i As Integer = 1 To fields.Count
            fb = fields.GetFilterHelper(i)
            If fb Is Nothing = False Then
                sb.Append("""" & fb.FieldLabel & """,")
            End If
        Next

        'remove the last comma
        If sb.Length > 0 Then
            ' This drops the final character, which is the trailing comma whenever at least one
            ' label or value was written.
            sb.Remove(sb.Length - 1, 1)
            sb.Append(Environment.NewLine)
        End If

        For Each drv As DataRowView In dv
            Dim dr As DataRow = drv.Row
            For i As Integer = 1 To fields.Count
                fb = fields.GetFilterHelper(i)
                If fb Is Nothing = False Then
                    ' fb.FieldName must name a column of the view's table, or the lookup throws.
                    fdata = dr(fb.FieldName)

                    ' Only String-typed columns get their quotes doubled. Other types rely on
                    ' their formatted text containing no quotes.
                    If dv.Table.Columns(fb.FieldName).DataType Is System.Type.GetType("System.String") Then
                        If Not IsDBNull(fdata) Then
                            fdata = CType(fdata, String).Replace("""", """""")
                        End If
                    End If

                    If fb.FieldCheck Is Nothing = False Then
                        ' FieldCheck receives the already escaped value, and whatever it returns,
                        ' including DBNull, is what gets formatted.
                        fdata = fb.FieldCheck.Invoke(fdata)
                    End If

                    If IsDBNull(fdata) Then
                        sb.Append("""""" & ",")
                    Else
                        Select Case fb.FieldFormat
                            Case FieldHelper.FormatTypes.String
                                'insert a space before negative value
                                If fdata.ToString.StartsWith("-") Then fdata = " " & fdata
                                sb.Append("""" & fdata & """" & ",")
                            Case FieldHelper.FormatTypes.Currency
                                If nodecimal Then
                                    ' With nodecimal the number is rounded to a whole value with
                                    ' group separators, so 1234.4 becomes "$1,234". Otherwise
                                    ' Format uses the current culture's currency style.
                                    sb.Append("""$" & CType(fdata, Double).ToString("N0") & """" & ",")
                                Else
                                    sb.Append("""" & Format(fdata, "Currency") & """" & ",")
                                End If
                            Case FieldHelper.FormatTypes.Datetime
                                sb.Append("""" & myuser.GetLocaleDateTimeString(fdata) & """" & ",")

                            Case FieldHelper.FormatTypes.Fulldate
                                If IsValidDate(fdata) Then
                                    ' Only values that parse as dates go through the user's local
                                    ' conversion; any value is then formatted by the user's
                                    ' method.
                                    fdata = myuser.GetLocalDateTime(fdata)
                                End If

                                sb.Append("""" & myuser.GetLocaleDateTimeString(fdata) & """" & ",")
                            Case FieldHelper.FormatTypes.Percent
                                If nodecimal Then
                                    sb.Append("""" & CType(fdata, Double).ToString("N0") & "%""" & ",")
                                Else
                                    ' The Percent format multiplies by 100, so the stored 12.5 is
                                    ' divided first and prints as "12.50%". With nodecimal the
                                    ' value is printed as a whole number followed by "%".
                                    sb.Append("""" & Format(fdata / 100, "Percent") & """" & ",")
                                End If
                            Case FieldHelper.FormatTypes.Shortdate
                                ' The output ignores user settings except that "/" in a custom
                                ' format is replaced by the current culture's date separator.
                                sb.Append("""" & CType(fdata, DateTime).ToString("M/d/yyyy") & """" & ",")
                            Case FieldHelper.FormatTypes.Number
                                If nodecimal Then
                                    sb.Append("""" & CType(fdata, Double).ToString("N0") & """" & ",")
                                Else
                                    sb.Append("""" & CType(fdata, Double).ToString("N2") & """" & ",")
                                End If
                            Case FieldHelper.FormatTypes.Time
                                ' The value is treated as minutes after midnight, so 810 exports
                                ' as "1:30 PM".
                                sb.Append("""" & GetTimeInString(fdata, True) & """" & ",")
                            Case Else
                                ' Unlisted formats behave like String.
                                If fdata.ToString.StartsWith("-") Then fdata = " " & fdata
                                sb.Append("""" & fdata & """" & ",")
                        End Select
                    End If
                End If
            Next

            'remove the last comma
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
                sb.Append(Environment.NewLine)
            End If
        Next

        Return sb.ToString()
    End Function

    Public Shared Function GetExportSPToCSVContentString(ByVal connectionstring As String, ByVal currentuserID As Integer, ByVal dv As DataView, ByVal fileName As String, Optional ByVal replaceCharSet As Hashtable = Nothing, Optional ByVal nodecimal As Boolean = False) As String

        Dim sb As New StringBuilder
        If replaceCharSet Is Nothing Then
            replaceCharSet = New Hashtable
        End If
        'get the file headers
        Dim colname, newcolname, key As String

        ' String columns are cleaned in place in the underlying table, across all of its rows and
        ' not only the view's filtered ones. The caller's data is therefore changed, and calling
        ' the method again on the same table doubles the quotes a second time.
        For col As Integer = 0 To dv.Table.Columns.Count - 1
            If dv.Table.Columns(col).DataType Is System.Type.GetType("System.String") Then
                For Each dr As DataRow In dv.Table.Rows
                    If Not IsDBNull(dr(col)) Then
                        dr(col) = CType(dr(col), String).Replace("""", """""")
                        dr(col) = Trim(dr(col))
                    End If
                Next
            End If

            colname = dv.Table.Columns(col).ColumnName
            newcolname = colname

            ' Every key is replaced by its value in Hashtable order, which is unordered. For
            ' example, {"_" to " "} turns "First_Name" into "First Name". Header names are not
            ' quote-escaped.
            For Each key In replaceCharSet.Keys
                newcolname = newcolname.ToString().Replace(key, replaceCharSet.Item(key))
            Next

            sb.Append("""" & newcolname & """,")
        Next

        'remove the last comma
        If sb.Length > 0 Then
            sb.Remove(sb.Length - 1, 1)
            sb.Append(Environment.NewLine)
        End If

        For Each drv As DataRowView In dv
            Dim dr As DataRow = drv.Row
            For col As Integer = 0 To dv.Table.Columns.Count - 1

                ' With nodecimal, any value that IsNumeric accepts, including numeric-looking
                ' text, is rounded and grouped. So a string column holding "00123" exports as
                ' "123".
                If IsNumeric(dr(col)) And nodecimal Then
                    sb.Append("""" & CType(dr(col), Double).ToString("N0") & """" & ",")
                Else
                    ' A DBNull value prints as an empty quoted field.
                    sb.Append("""" & dr(col).ToString() & """" & ",")
                End If
            Next

            'remove the last comma
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
                sb.Append(Environment.NewLine)
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Text selects the plain-text path of ParseHTMLString; any other value keeps the markup.
    ''' </summary>
    Public Enum StringType
        Text
        HTML
    End Enum

    Public Class CustomStringComparer
        Implements IComparer(Of String)

        ''' <summary>
        ''' When both strings parse as dates or times they are compared chronologically; otherwise
        ''' they are compared as text. So "9:00 AM" sorts before "10:00 AM", although a text
        ''' comparison would put "10:00 AM" first.
        ''' </summary>
        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements System.Collections.Generic.IComparer(Of String).Compare
            Try
                Return DateTime.Parse(x).CompareTo(DateTime.Parse(y))
            Catch ex As Exception
                Return x.CompareTo(y)
            End Try
        End Function
    End Class

    Public Class CustomListItemComparer
        Implements IComparer(Of TextValueItem)

        ''' <summary>
        ''' This uses the same date-first, text-fallback rule as CustomStringComparer, applied to
        ''' each item's Text.
        ''' </summary>
        Public Function Compare(ByVal x As TextValueItem, ByVal y As TextValueItem) As Integer Implements System.Collections.Generic.IComparer(Of TextValueItem).Compare
            Try
                Return DateTime.Parse(x.Text).CompareTo(DateTime.Parse(y.Text))
            Catch ex As Exception
                Return x.Text.CompareTo(y.Text)
            End Try
        End Function
    End Class

End Class

End Namespace
