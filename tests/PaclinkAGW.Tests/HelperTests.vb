''' <summary>
''' The text and date helpers that the message code rests on (Global and Utilities).
''' </summary>
Public Class HelperTests

    ''' <summary>
    ''' Each row pairs a callsign with the verdict IsValidHamCall must give: case is ignored, an
    ''' SSID suffix passes at 7 and 15 but not at 0 or 16, and length, where the digits sit and any
    ''' character other than a letter or digit decide the rest.
    ''' </summary>
    <Theory>
    <InlineData("n0abc", True)>
    <InlineData("N0ABC-7", True)>
    <InlineData("N0ABC-15", True)>
    <InlineData("N0ABC-16", False)>
    <InlineData("N0ABC-0", False)>
    <InlineData("N0-1", False)>
    <InlineData("N0ABC-1-2", False)>
    <InlineData("NOCALL", False)>
    <InlineData("N00ABC", True)>
    <InlineData("N000AB", False)>
    <InlineData("N0A", True)>
    <InlineData("N0ABCDEFGHI", False)>
    <InlineData("N0_AB", False)>
    Public Sub CallsignRulesWithAndWithoutSsid(ByVal sCall As String, ByVal bValid As Boolean)
        Assert.Equal(bValid, Utilities.IsValidHamCall(sCall))
    End Sub

    <Fact>
    Public Sub DatesConvertToAndFromRfc822()
        ' No weekday, and an offset east of UTC.
        Assert.Equal(New Date(2024, 3, 12, 8, 0, 0), RFC822DateToDate("12 Mar 2024 10:00:00 +0200"))
        ' An offset with minutes west of UTC, and a named zone.
        Assert.Equal(New Date(2024, 3, 12, 14, 30, 0), RFC822DateToDate("Tue, 12 Mar 2024 10:00:00 -0430"))
        ' Offsets are taken off to reach UTC: 10:00 at +0200 gives 08:00, 10:00 at -0430 gives
        ' 14:30, and EST counts as five hours behind, so 15:00.
        Assert.Equal(New Date(2024, 3, 12, 15, 0, 0), RFC822DateToDate("Tue, 12 Mar 2024 10:00:00 EST"))
        Dim dt As New Date(2024, 3, 5, 7, 8, 9)
        ' The formatter pads day and time to two digits and writes the fixed offset -0000, so
        ' parsing its own output on the next line gives the same Date back.
        Assert.Equal("Tue, 05 Mar 2024 07:08:09 -0000", DateToRFC822Date(dt))
        Assert.Equal(dt, RFC822DateToDate(DateToRFC822Date(dt)))
        ' A bad month gives the current time, not an exception.
        Assert.True(Math.Abs((RFC822DateToDate("12 Foo 2024 10:00:00 Z") - Date.UtcNow).TotalMinutes) < 1)
        ' The input is trimmed and month/day/year becomes year/month/day, while the time keeps its
        ' own fields, so 10:00 gets no seconds added.
        Assert.Equal("2024/3/12 10:00", ReformatDate(" 3/12/2024 10:00 "))
        ' A 12-hour time becomes 24-hour form: 2:30:15 PM gives 14:30:15, and 12:05:00 AM gives
        ' 0:05:00 on the next line.
        Assert.Equal("2024/3/12 14:30:15", ReformatDate("3/12/2024 2:30:15 PM"))
        Assert.Equal("2024/3/12 0:05:00", ReformatDate("3/12/2024 12:05:00 AM"))
        Assert.Equal("2024/3/12", Utilities.ReformatDate("3/12/2024"))
        Assert.Equal("2024/3/12 14:30", Utilities.ReformatDate("3/12/2024 2:30 PM"))
        ' Text that does not parse as a date comes back unchanged rather than raising.
        Assert.Equal("not a date", ReformatDate("not a date"))
    End Sub

    <Fact>
    Public Sub AddressesLoseDisplayNamesCommentsAndGroups()
        ' Only the bare address is kept: the quoted display name, the angle brackets and the
        ' parenthesised comment are all removed.
        Assert.Equal("n0def@winlink.org", ParseAddress("""Jane Roe"" <n0def@winlink.org> (home)"))
        Assert.Equal("n0def@winlink.org", ParseAddress("n0def@winlink.org (Jane)"))
        ' A group name before the colon is dropped, and its members come back as one
        ' comma-separated string.
        Assert.Equal("a@b.c, d@e.f", ParseAddress("friends: a@b.c, d@e.f"))
        ' A quote that never closes yields an empty string.
        Assert.Equal("", ParseAddress("""unclosed quote"))
        ' For this address the radio form is the callsign in upper case, without the domain.
        Assert.Equal("N0DEF", Router.MakeRadioAddress(ParseAddress("Jane <n0def@Winlink.org>")))
    End Sub

    <Fact>
    Public Sub PhraseIsReplacedOnceOrEverywhere()
        Dim sIn As String = Path.GetTempFileName()
        Dim sOut As String = sIn & ".out"
        File.WriteAllText(sIn, "one two one two one")
        ' Without the last argument only the first match is replaced, so the count is 1.
        Assert.Equal(1, Utilities.ReplacePhraseInFile(sIn, sOut, "one", "1"))
        Assert.Equal("1 two one two one", File.ReadAllText(sOut))
        ' With True every match is replaced, here writing back over the input file itself.
        Assert.Equal(3, Utilities.ReplacePhraseInFile(sIn, sIn, "one", "1", True))
        Assert.Equal("1 two 1 two 1", File.ReadAllText(sIn))
        ' A replacement that holds the phrase is not searched again, and an empty phrase is found
        ' nowhere (each once made the search run for ever).
        Dim t As Threading.Tasks.Task(Of Integer) = Threading.Tasks.Task.Run(Function() Utilities.ReplacePhraseInFile(sIn, sOut, "1", "11", True))
        ' Waiting with a timeout turns a search that never ends into a failed assertion instead of
        ' a hung test run.
        Assert.True(t.Wait(10000))
        Assert.Equal(3, t.Result)
        Assert.Equal("11 two 11 two 11", File.ReadAllText(sOut))
        t = Threading.Tasks.Task.Run(Function() Utilities.ReplacePhraseInFile(sIn, sOut, "", "x", True))
        Assert.True(t.Wait(10000))
        Assert.Equal(0, t.Result)
        ' A missing input file gives -1 rather than an exception.
        Assert.Equal(-1, Utilities.ReplacePhraseInFile(sIn & ".missing", sOut, "a", "b"))
    End Sub

    <Fact>
    Public Sub BytesStringsAndMids()
        ' Each character becomes one byte of its code, so Chr(0) gives 0 and Chr(200) gives 200.
        Dim bin() As Byte = Utilities.GetBytes("A" & Chr(0) & Chr(200))
        Assert.Equal(New Byte() {65, 0, 200}, bin)
        ' Turning the bytes back into text drops the zero byte but keeps the bytes on both sides
        ' of it.
        Assert.Equal("A" & Chr(200), Utilities.GetString(bin))
        Assert.Equal(bin, GetBytes("A" & Chr(0) & Chr(200)))
        ' A MID is twelve upper-case letters or digits, and two calls in a row give different
        ' values.
        Assert.Matches("^[0-9A-Z]{12}$", GetNewRandomMid())
        Assert.NotEqual(GetNewRandomMid(), Utilities.GetNewRandomMid())
    End Sub

End Class
