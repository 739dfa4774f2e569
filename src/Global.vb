Option Compare Text
Option Explicit On

Imports System.Text

Public Module [Global]
    Public MainWindow As Main
    Public SiteCallsign As String = ""
    Public PollOnReceivedMessage As Boolean
    Public AutoPoll As Boolean
    Public AutoPollInterval As Integer
    Public SitePassword As String
    Public PaclinkDataPath As String
    Public PaclinkPendingPath As String
    Public PaclinkInProcessPath As String
    Public PaclinkLogsPath As String
    Public PaclinkAccountsPath As String
    Public PaclinkChannelsPath As String
    Public AGWPath As String
    Public AGWHost As String
    Public AGWLocal As Boolean
    Public AGWPassword As String
    Public AGWTCPPort As Integer
    Public AGWUserId As String
    Public ScriptTimeout, ConnectionTimeout As Integer
    Public objRouter As Router
    ''' <summary>
    ''' These strings serve only as SyncLock targets; reassigning one would change the lock identity
    ''' and break mutual exclusion.
    ''' </summary>
    Public strDataToDisplay As String = "lock me"
    Public strErrorLog As String = "lock me"

    '*************************************************************
    '***** Converts ASCII string to LSB ordered byte array *****
    '*************************************************************
    Public Function GetBytes(ByVal sText As String) As Byte()

        ' An empty string gives a zero-length array.
        Dim Bytes(sText.Length - 1) As Byte     'Declare new array by length of string argument

        For i = 0 To Bytes.Length - 1         'Loop through the string building a LSB order byte array
            ' Each character must map to a value from 0 to 255; a larger Asc result does not fit
            ' in a Byte and throws.
            Bytes(i) = Asc(sText.Substring(i, 1))   'Use substring to step through string
        Next
        Return Bytes
    End Function
    '*************************************************************
    '*****Convert byte array in LSB order to ASCII string*********
    '*************************************************************
    Public Function GetString(ByVal bin() As Byte) As String
        Dim sbdOutput As New StringBuilder
        Dim bt As Byte

        For Each bt In bin
            ' Dropping NULs means a string containing Chr(0) does not round-trip through GetBytes.
            If bt <> 0 Then sbdOutput.Append(Chr(bt))   'Convert byte to ascii and append to string. Skip NULL bytes
        Next

        Return sbdOutput.ToString
    End Function

    '****************************************************************
    '***** Generate a random alphanumeric Mid of 12 characters ******
    '****************************************************************
    Public Function GetNewRandomMid() As String
        Const sValidCharacters As String = "1234567890ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim RGen As System.Security.Cryptography.RNGCryptoServiceProvider = New System.Security.Cryptography.RNGCryptoServiceProvider()
        ' A bound of 11 gives 12 elements and therefore a 12-character id.
        Dim bytBytes(11) As Byte    'Make sure that array lengh is 1 less than desired returned string Mid.Length
        RGen.GetBytes(bytBytes)
        Dim sbdMid As New StringBuilder
        For Each bt As Byte In bytBytes
            ' Each random byte picks one of the 36 characters; a byte of 200 gives 200 Mod 36 =
            ' 20, which is "K".
            sbdMid.Append(sValidCharacters.Substring(bt Mod 36, 1))   'Modulo 36 byte 
        Next
        Return sbdMid.ToString
    End Function
    ''' <summary>A time with its AM or PM designator in the 24-hour form: "2:30:15", "PM" gives
    ''' "14:30:15"; "12:05", "AM" gives "0:05".</summary>
    Public Function To24Hour(ByVal sTime As String, ByVal sDesignator As String) As String
        Return CStr(CInt(sTime.Split(":"c)(0)) Mod 12 + If(sDesignator = "PM", 12, 0)) & sTime.Substring(sTime.IndexOf(":"))
    End Function
    '***************************************************************
    '***** Re-format date into MILITARY format for FBB compatibility *****
    '***************************************************************
    Public Function ReformatDate(ByVal sSource As String) As String
        sSource = Trim(sSource)
        If IsDate(sSource) Then
            Dim parts() As String
            Dim timeparts() As String
            Try
                ' Split a string delimited by characters and place items 
                ' into an array.
                Dim charSeparators() As Char = New Char() {"/"c}
                ' For "M/D/YYYY hh:mm" the parts are month, day and "YYYY hh:mm", and the result
                ' is "YYYY/M/D hh:mm"; a trailing AM or PM is turned into the 24-hour form.
                parts = sSource.Split(charSeparators)
                ' A first field above 12 falls through and returns the trimmed input unchanged; a
                ' non-numeric one throws into the Catch.
                If CLng(parts(0)) <= 12 Then 'Probably a month number. If not, return the original date string
                    '1st dimension  is month, 2nd is day and 3rd is year and possibly time after the year
                    charSeparators(0) = " "c
                    timeparts = parts(2).Split(charSeparators)  'check for time entry
                    ' With no time part the second element is Nothing, which concatenates as
                    ' empty, and Trim drops the trailing space.
                    If UBound(timeparts) = 0 Then ReDim Preserve timeparts(1)
                    If UBound(timeparts) = 2 AndAlso (timeparts(2) = "AM" Or timeparts(2) = "PM") Then timeparts(1) = To24Hour(timeparts(1), timeparts(2))
                    Return Trim(timeparts(0) & "/" & parts(0) & "/" & parts(1) & " " & timeparts(1))
                End If
            Catch
                Return sSource
            End Try
        End If
        Return sSource
    End Function

    '*************************************************************
    '***** Display bytes in ASCII in a byte array            *****
    '*************************************************************
    Public Sub ShowBytes(ByVal bin() As Byte)
        For Each bt As Byte In bin
            ShowByte(bt)
        Next
    End Sub
    '*************************************************************
    '***** Display single byte in ASCII                      *****
    '*************************************************************
    Public Sub ShowByte(ByVal bt As Byte)
        If bt = 13 Then
            bt = 60
        ElseIf bt = 10 Then
            bt = 61
        End If
        If bt >= 32 And bt <= 126 Then
        End If
    End Sub
    '******************************************************************
    '***** Converts RFC822 string to a date in UTC.               *****
    '******************************************************************
    Public Function RFC822DateToDate(ByVal sDate As String) As Date
        ' The placeholder weekday keeps the field positions fixed after splitting on single
        ' spaces: 1 day, 2 month, 3 year, 4 time, 5 zone.
        If sDate.IndexOf(",") < 0 Then sDate = "---, " & sDate  'Account for no day of the week in message (seen from some MTA's
        ' Three leading spaces put JAN at index 3, so index \ 3 gives 1 through 12 (DEC at 36
        ' gives 12); a miss gives -1 \ 3 = 0.
        Const sMonths As String = "   JANFEBMARAPRMAYJUNJULAUGSEPOCTNOVDEC"
        Dim RFC822() As String = sDate.Split(" ")
        Dim HourOffset As Integer = 0
        Dim MinuteOffset As Integer = 0
        Dim bPositiveOffset As Boolean = True
        Try
            Dim nMonth As Integer = sMonths.IndexOf(RFC822(2).ToUpper) \ 3 'each month abrev. takes 3 characters
            If nMonth < 1 Then Return Date.UtcNow  'Get out if we don't find a valid 3 letter month abreviation somehow
            ' CDate parses the rebuilt year/month/day string with the current culture's rules.
            Dim GMTDate As Date = CDate((RFC822(3) & "/" & nMonth & "/" & RFC822(1) & " " & RFC822(4)))

            'Take care of time zone offset.
            Select Case RFC822(5)
                Case "UT", "GMT", "Z"
                    'Nothing to do here.
                Case "A"
                    HourOffset = 1
                Case "M"
                    HourOffset = 12
                Case "N"
                    bPositiveOffset = False
                    HourOffset = 1
                Case "Y"
                    bPositiveOffset = False
                    HourOffset = 12
                Case "EDT"
                    HourOffset = 4
                Case "EST", "CDT"
                    HourOffset = 5
                Case "CST", "MDT"
                    HourOffset = 6
                Case "MST", "PDT"
                    HourOffset = 7
                Case "PST"
                    HourOffset = 8
                Case Else   'Assume a time that is in hours from GMT without punctuation
                    ' The sign is inverted to convert local time to UTC: "-0430" adds 4 h 30 m and
                    ' "+0200" subtracts 2 h.
                    If RFC822(5).Substring(0, 1) <> "-" Then bPositiveOffset = False
                    ' Only a fixed sign-hhmm form is accepted; a shorter or non-numeric zone
                    ' throws and returns the current time.
                    HourOffset = CInt(RFC822(5).Substring(1, 2))
                    MinuteOffset = CInt(RFC822(5).Substring(3, 2))
            End Select

            If bPositiveOffset Then
                GMTDate = GMTDate.AddHours(HourOffset)
                GMTDate = GMTDate.AddMinutes(MinuteOffset)
            Else
                GMTDate = GMTDate.AddHours(-HourOffset)
                GMTDate = GMTDate.AddMinutes(-MinuteOffset)
            End If
            Return GMTDate
        Catch
            ' Any parse failure yields the current UTC time rather than an error, so callers
            ' cannot tell a bad header from a fresh one.
            Return Date.UtcNow
        End Try
    End Function
    '******************************************************************
    '***** Converts date object (assume UTC) to RFC822 string.    *****
    '******************************************************************
    Public Function DateToRFC822Date(ByVal dtUTCDate As Date) As String
        Const sWeekDays As String = "SunMonTueWedThuFriSat"
        Const sMonths As String = "JanFebMarAprMayJunJulAugSepOctNovDec"
        ' DayOfWeek runs from Sunday = 0 to Saturday = 6, giving offsets 0 to 18 in steps of 3.
        Dim sDayOfWeek As String = sWeekDays.Substring(3 * dtUTCDate.DayOfWeek, 3) & ", "
        Dim sMonth As String = " " & sMonths.Substring(3 * (dtUTCDate.Month - 1), 3) & " "
        ' No time zone conversion is done; the value must already be UTC.
        Return sDayOfWeek & Format(dtUTCDate, "dd") & sMonth & Format(dtUTCDate, "yyyy") & " " & Format(dtUTCDate, "HH:mm:ss") & " -0000"
    End Function

    '*****************************************************************
    '***** Extracts the address from a full address line        ******
    '***** as indicated by RFC822.                              ******
    '***** Address descriptor strings are eliminated and the    ******
    '***** address-spec is isolated and separated by commas    ******
    '***** in the case of multiple addresses.                  ******
    '*****************************************************************
    Public Function ParseAddress(ByVal strLine As String) As String

        'Remove any address descriptor
        Try
            Dim nPos As Integer
            Dim nLenStr As Integer
            nPos = strLine.IndexOf(Chr(34))
            If nPos > -1 Then
                nLenStr = strLine.Substring(nPos + 1).IndexOf(Chr(34))
                If nLenStr > -1 Then
                    strLine = strLine.Replace(strLine.Substring(nPos, nLenStr + 2), "").Trim
                ElseIf strLine.IndexOf("<") = -1 Then
                    ' An unmatched quote with no angle bracket is treated as unparseable.
                    Return ""
                End If
            End If

            ' Remove comments.
            nPos = strLine.IndexOf("(")
            If nPos > -1 Then
                nLenStr = strLine.Substring(nPos + 1).IndexOf(")")
                If nLenStr > -1 Then
                    strLine = strLine.Replace(strLine.Substring(nPos, nLenStr + 2), "").Trim
                ElseIf strLine.IndexOf("<") = -1 Then
                    Return ""
                End If
            End If

            ' Find an address spec between '<' and '>'.
            strLine = strLine.Trim
            nPos = strLine.IndexOf("<")
            If nPos <> -1 Then
                nPos += 1
                nLenStr = strLine.IndexOf(">")
                If nLenStr <> -1 Then
                    ' Only the text between the first "<" and the first ">" is kept.
                    strLine = strLine.Substring(nPos, nLenStr - nPos).Trim
                Else
                    Return ""
                End If
            End If

            If strLine.IndexOf(":") = -1 Then Return strLine.Trim 'There is no group address to strip

            'Assume we have an address group so strip out group designator produced by address book
            'Return only address list here separated by commas
            Return strLine.Substring(strLine.IndexOf(":") + 1).Trim
        Catch
            ' Any exception yields an empty address.
            Return ""
        End Try

    End Function
End Module
