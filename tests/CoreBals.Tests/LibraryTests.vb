Imports Core.Libraries
Imports Xunit

' Jobs 72, 74 and 75: the library's helpers that need no database.
Public Class LibraryTests

    <Fact>
    Public Sub EncryptorRoundTrips()
        ' Each symmetric pair is checked by a round trip, so the test holds whatever cipher text
        ' is produced; it only has to come back to the input.
        Dim cipher As String = Encryptor.EncryptText("secret text")
        ' A cipher equal to the input would mean nothing was encrypted, so this rules out a
        ' pass-through.
        Assert.NotEqual("secret text", cipher)
        Assert.Equal("secret text", Encryptor.DecryptText(cipher))
        ' AES is given a 16-character key and DES an 8-character key; both must come back to the
        ' original text.
        Assert.Equal("s3cret", Encryptor.AESDecrypt(Encryptor.AESEncrypt("s3cret", "0123456789abcdef"), "0123456789abcdef"))
        Assert.Equal("plain", Encryptor.DESDecrypt(Encryptor.DESEncrypt("plain", "8bytekey"), "8bytekey"))
        ' The MD5 result is compared as uppercase hexadecimal byte pairs joined by hyphens.
        Assert.Equal("5D-41-40-2A-BC-4B-2A-76-B9-71-9D-91-10-17-C5-92", Encryptor.MD5Encrypt("hello"))
    End Sub

    <Fact>
    Public Sub EncryptSecureTextUsesTheKeyHeldInTheSecureKey()
        ' The secure key is a data key encrypted with the master key; the master key itself stays hidden.
        Dim securekey As String = "dLci13DQXFUmw+RWDlwJTYPumJzF5krk+WdCwoYYRuk="
        ' Matching a direct AESEncrypt under the named data key shows that EncryptSecureText first
        ' decrypts the secure key and then encrypts with what it yields; the check relies on
        ' AESEncrypt giving the same output for the same text and key.
        Dim cipher As String = Encryptor.EncryptSecureText("pa55word", securekey)
        Assert.Equal(Encryptor.AESEncrypt("pa55word", "CoreDataKey_0001"), cipher)
        ' A secure key that does not decrypt throws, so no empty password is stored or compared.
        Assert.Throws(Of FormatException)(Function() Encryptor.EncryptSecureText("pa55word", "not base64"))
        ' Unlike EncryptSecureText, DecryptText does not throw on input that is not a valid
        ' cipher; it returns an empty string.
        Assert.Equal("", Encryptor.DecryptText("garbage"))
    End Sub

    <Fact>
    Public Sub TextHelpersCleanAndFormat()
        ' Text mode drops the script block and the tags, leaving breaks as "<br/>"; the Replace
        ' and TrimStart normalise doubled and leading breaks before the comparison.
        Assert.Equal("Hello<br/>World", Tools.ParseHTMLString("<html><body><p>Hello</p><script>x()</script><br>World</body></html>", Tools.StringType.Text).Replace("<br/><br/>", "<br/>").TrimStart("<br/>".ToCharArray()))
        ' HTML mode keeps ordinary tags and removes the link element.
        Assert.Equal("<b>x</b>", Tools.ParseHTMLString("<link rel='a'><b>x</b>", Tools.StringType.HTML))
        ' Blocks that span lines go, each on its own; self-closing breaks stay breaks.
        Assert.Equal("<b>x</b>", Tools.ParseHTMLString("<script>a()</script><b>x</b><script>" & vbLf & "b()" & vbLf & "</script>", Tools.StringType.HTML))
        ' Both "<br/>" and "<br />" come out as "<br/>".
        Assert.Equal("a<br/>b<br/>c", Tools.ParseHTMLString("a<br/>b<br />c", Tools.StringType.Text))
        ' A hyphenated ten-digit number gets its area code in parentheses, while the dotted form
        ' is returned unchanged.
        Assert.Equal("(416) 555-0123", Tools.GetFormattedPhone("416-555-0123"))
        Assert.Equal("416.555.0123", Tools.GetFormattedPhone("416.555.0123"))
        Assert.Equal("416", Tools.GetPhoneAreaCode("(416) 555-0123"))
        ' Spaces are accepted as separators, but seven digits with no area code are rejected.
        Assert.True(Tools.IsValidPhone("(416) 555 0123"))
        Assert.False(Tools.IsValidPhone("555-0123"))
        Assert.True(Tools.IsValidEmail("a.b@example.com"))
        ' The apostrophe alone makes this address invalid.
        Assert.False(Tools.IsValidEmail("o'neil@example.com"))
        Assert.False(Tools.IsValidEmail("nobody"))
        Assert.Equal("image/jpeg", Tools.GetContentType(".jpg"))
        ' Extension lookup is case-sensitive: ".JPG" finds no type and gives an empty string.
        Assert.Equal("", Tools.GetContentType(".JPG"))
        ' Spaces become underscores in names and hyphens in URL strings, and the parentheses are
        ' dropped in both.
        Assert.Equal("Annual_Report_Draft", Tools.GetFormattedNameString("Annual Report (Draft)"))
        Assert.Equal("Annual-Report-Draft", Tools.GetFormattedURLString("Annual Report (Draft)"))
        Assert.Equal("C", Tools.GetNextCharacter("B"c))
        ' Z does not wrap round to A; a second letter is appended instead.
        Assert.Equal("ZA", Tools.GetNextCharacter("Z"c))
        ' The search ignores case and the replacement keeps its own case, so the lower-case "y"
        ' becomes "Y".
        Assert.Equal("x-Y-x", Tools.ReplaceString("x-y-x", "Y", "Y"))
        ' The dot is matched literally: as a pattern wildcard ".0" would first match the "10". The
        ' "{#p#}" search also finds the upper-case "{#P#}" token.
        Assert.Equal("v10.2 at $0.99", Tools.ReplaceString(Tools.ReplaceString("v10.0 at {#P#}", ".0", ".2"), "{#p#}", "$0.99"))
    End Sub

    <Fact>
    Public Sub DateHelpersCountAndFallBack()
        ' The argument counts minutes since midnight: 810 is 13 h 30 min, shown as 1:30 PM; 725 is
        ' 12 h 5 min, shown as 12:05 PM.
        Assert.Equal("1:30 PM", Tools.GetTimeInString(810))
        Assert.Equal("12:00 AM", Tools.GetTimeInString(0))
        Assert.Equal("12:05 PM", Tools.GetTimeInString(725))
        ' False selects the 24-hour form with a two-digit hour.
        Assert.Equal("13:30", Tools.GetTimeInString(810, False))
        ' The argument counts seconds: 3661 is 1 h 1 min 1 s; 200000 seconds, about 2.3 days, is
        ' shown as whole days; text that is not a number gives zeros.
        Assert.Equal("01:01:01", Tools.GetDurationFormattedTime("3661"))
        Assert.Equal("2 Days", Tools.GetDurationFormattedTime("200000"))
        Assert.Equal("00:00:00", Tools.GetDurationFormattedTime("abc"))
        ' 2024 is a leap year, so February ends on the 29th; an offset of 1 moves forward one
        ' month, to the end of March.
        Assert.Equal(New Date(2024, 2, 29), Tools.GetMonthEndDate(New Date(2024, 2, 10)))
        Assert.Equal(New Date(2024, 3, 31), Tools.GetMonthEndDate(New Date(2024, 2, 10), 1))
        Assert.Equal(New Date(2024, 5, 1), Tools.GetMonthStartDate(New Date(2024, 5, 17)))
        ' 15 May 2024 is a Wednesday; the week starts on Sunday the 12th, and the time of day is
        ' kept.
        Assert.Equal(New Date(2024, 5, 12, 8, 0, 0), Tools.GetWeekStartDate(New Date(2024, 5, 15, 8, 0, 0)))
        ' Text that cannot be parsed falls back to 1 January 1900 instead of throwing.
        Assert.Equal(New Date(1900, 1, 1), Tools.GetParsedDateTime("not a date"))
        Assert.False(Tools.IsValidDate("31/31/2020"))
        ' Only the day is checked, because which quarter this is depends on today's date.
        Assert.Equal(1, Tools.GetCurrentQuarterStartDate().Day)
        ' Date-aware sorting: dates and times compare chronologically, anything else as text.
        Dim times As New List(Of String) From {"10:00 AM", "9:00 AM", "1/2/2020"}
        ' Plain text order would put "10:00 AM" before "9:00 AM"; the comparer puts the date first
        ' and then the times in clock order.
        times.Sort(New Tools.CustomStringComparer())
        Assert.Equal({"1/2/2020", "9:00 AM", "10:00 AM"}, times.ToArray())
        Dim items As New List(Of TextValueItem) From {New TextValueItem("beta", "2"), New TextValueItem("alpha", "1")}
        ' The item that was added second comes first after the sort.
        items.Sort(New Tools.CustomListItemComparer())
        Assert.Equal("alpha", items(0).Text)
    End Sub

End Class
