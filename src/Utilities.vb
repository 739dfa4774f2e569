Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class Utilities

    ''' <summary>
    ''' One byte per character via Asc, so the length always equals sText.Length and an empty string
    ''' gives an empty array.
    ''' </summary>
    Public Shared Function GetBytes(ByVal sText As String) As Byte()

        Dim binBytes(sText.Length - 1) As Byte

        For N As Integer = 0 To binBytes.Length - 1
            binBytes(N) = Asc(sText.Substring(N, 1))
        Next

        Return binBytes

    End Function

    ''' <summary>
    ''' Counterpart of GetBytes, except that NUL bytes are dropped.
    ''' </summary>
    Public Shared Function GetString(ByVal bin() As Byte) As String

        Dim sb As New StringBuilder

        For Each bt As Byte In bin
            If bt = 0 Then Continue For
            sb.Append(Chr(bt))
        Next

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Twelve characters drawn from 36 symbols. bt Mod 36 spreads the 256 byte values so that the
    ''' first four symbols get eight values each and the rest get seven.
    ''' </summary>
    Public Shared Function GetNewRandomMid() As String

        Dim sCodeSet As String = "1234567890ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim cKey As New RNGCryptoServiceProvider
        Dim btRandom(11) As Byte
        cKey.GetBytes(btRandom)
        Dim sb As New StringBuilder
        For Each bt As Byte In btRandom
            sb.Append(sCodeSet.Substring(bt Mod 36, 1))
        Next
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Turns month-first "m/d/yyyy hh:mm" into "yyyy/m/d hh:mm" and keeps the fields as written.
    ''' Text that IsDate rejects, has a first field above 12, or does not split into three parts
    ''' comes back trimmed but otherwise unchanged.
    ''' </summary>
    Public Shared Function ReformatDate(ByVal sSource As String) As String

        sSource = Trim(sSource)
        If IsDate(sSource) Then

            Try
                ' Convert nnn/nnn/nnnn to yyyy/nn/nn nn:nn nnn like FBB style

                Dim saParts() As String = sSource.Split("/"c) ' mm/dd/yyyy xx:yy or dd/mm/yyyy xx:yy
                If CType(saParts(0), Long) <= 12 Then

                    Dim saTime() As String = saParts(2).Split(" "c) ' yyyy xx:yy

                    ' With no time part, an empty slot is added and Trim removes the trailing
                    ' space.
                    If UBound(saTime) = 0 Then ReDim Preserve saTime(1)
                    ' A trailing AM or PM is turned into the 24-hour form.
                    If UBound(saTime) = 2 AndAlso (saTime(2) = "AM" Or saTime(2) = "PM") Then saTime(1) = To24Hour(saTime(1), saTime(2))

                    Return Trim(saTime(0) & "/" & saParts(0) & "/" & saParts(1) & " " & saTime(1))

                End If

            Catch
                Return sSource

            End Try

        End If

        Return sSource

    End Function

    Public Shared Sub ShowBytes(ByVal bin() As Byte)

        For Each b As Byte In bin

            ShowByte(b)
        Next

    End Sub

    Public Shared Sub ShowByte(ByVal bt As Byte)

        If bt = 13 Then
            bt = 60
        ElseIf bt = 10 Then
            bt = 61
        End If

        If bt < 32 Or bt > 126 Then

        Else

        End If

    End Sub

    ''' <summary>
    ''' Parses "Day, dd Mon yyyy hh:mm[:ss] zone" and shifts it to UTC. Fields must be separated by
    ''' single spaces. A missing weekday gets a dummy one so the indexes stay put. Any failure
    ''' returns DateTime.UtcNow instead of throwing.
    ''' </summary>
    Public Shared Function RFC822DateToDate(ByVal sDate As String) As DateTime

        If sDate.IndexOf(",") < 0 Then sDate = "---, " & sDate

        ' FBB Style date is RFC 822 Compliant with day, mm month yyyy, hh:mm  UCT
        ' Here we have day, dd yy hh:mm:ss z Offset
        ' Offset is +hhnn, -hhnn or one of the military/abbreviated US Time Zones (a aligned with UCT)

        Dim sMonths As String = "   JANFEBMARAPRMAYJUNJULAUGSEPOCTNOVDEC"
        Dim saDate() As String = sDate.Split(" "c)

        Dim iHours As Integer = 0
        Dim iMinutes As Integer = 0

        Dim bPlus As Boolean = True

        Try
            ' The three leading spaces put JAN at index 3, so index \ 3 gives 1 to 12 (MAR at 9
            ' gives 3). A month that is not found gives -1 \ 3 = 0, which is rejected below.
            Dim iMonth As Integer = sMonths.IndexOf(saDate(2).ToUpper) \ 3

            ' Catches illegal values (mis-spelled months) and -1 from Trim Op

            If iMonth < 1 Then Return DateTime.UtcNow

            Dim sDateRebuild As String = saDate(3) & "/" & iMonth & "/" & saDate(1) & " " & saDate(4)

            Dim dRFC822 As DateTime = CDate(sDateRebuild) ' Commits an exception if date is not legitimate

            Dim sOffset As String = saDate(5)

            ' Option Compare Text makes these matches case-insensitive. Zone hours are added to
            ' reach UTC, so EST adds 5 hours.
            Select Case sOffset

                Case "UT", "GMT", "Z"
                    ' Simple case
                Case "A" ' Alpha Zone
                    iHours = 1
                Case "M" ' Mike Zone
                    iHours = 12
                Case "N" ' November Zone
                    bPlus = False
                    iHours = 1
                Case "Y" ' Yankee Zone
                    bPlus = False
                    iHours = 12

                Case "EDT"
                    iHours = 4
                Case "EST", "CDT"
                    iHours = 5
                Case "CST", "MDT"
                    iHours = 6
                Case "MST", "PDT"
                    iHours = 7
                Case "PST"
                    iHours = 8

                Case Else
                    ' Handles the +/- form
                    ' Catch illegal values( namely invalid time zone names)
                    If saDate(5).Substring(0, 1) <> "-" Then bPlus = False
                    iHours = CType(saDate(5).Substring(1, 2), Integer)
                    iMinutes = CType(saDate(5).Substring(3, 2), Integer)

            End Select

            If bPlus Then
                dRFC822 = dRFC822.AddHours(iHours)
                dRFC822 = dRFC822.AddMinutes(iMinutes)
            Else
                dRFC822 = dRFC822.AddHours(-iHours)
                dRFC822 = dRFC822.AddMinutes(-iMinutes)
            End If

            Return dRFC822

        Catch
            Return DateTime.UtcNow

        End Try

    End Function

    ''' <summary>
    ''' The input must already be UTC. Nothing is converted, and the zone is always written as
    ''' "-0000", which RFC822DateToDate reads back as a zero offset.
    ''' </summary>
    Public Shared Function DateToRFC822Date(ByVal dtUTCDate As Date) As String

        ' FBB Style date is RFC 822 Compliant with day, mm month yyyy, hh:mm  UCT
        ' Here we have day, dd yy hh:mm:ss z Offset
        ' Offset is +hhnn, -hhnn or one of the military/abbreviated US Time Zones (a aligned with UCT)

        Dim sDateComponent As String = "SunMonTueWedThuFriSat"
        Dim sDayPfx As String = sDateComponent.Substring(3 * dtUTCDate.DayOfWeek, 3) & ", "

        sDateComponent = "JanFebMarAprMayJunJulAugSepOctNovDec"
        Dim sMonth As String = " " & sDateComponent.Substring(3 * (dtUTCDate.Month - 1), 3) & " "

        Return sDayPfx & Format(dtUTCDate, "dd") & sMonth & Format(dtUTCDate, "yyyy") & _
            " " & Format(dtUTCDate, "HH:mm:ss") & " -0000"

    End Function

    ''' <summary>
    ''' Returns the number of replacements (0 if none), or -1 on any exception. Only the first match
    ''' is replaced unless All is True.
    ''' </summary>
    Public Shared Function ReplacePhraseInFile(Source As String, Dest As String, ByVal sOld As String, ByVal sNew As String, Optional All As Boolean = False) As Integer

        ' returns -1 if fails
        ' returns # of replacements if success

        Try
            ' Get the file
            Dim fsIn As New FileStream(Source, FileMode.Open)
            Dim srIn As New StreamReader(fsIn)

            ' loop for replace
            Dim sIn As String = srIn.ReadToEnd
            ' The source is read fully and closed before Dest is deleted, so Source and Dest may
            ' be the same file.
            fsIn.Close()

            Dim Counter As Integer = 0

            ' An empty phrase matches nowhere. Each further search starts after the replacement
            ' just made, so a replacement that contains the phrase is not replaced again.
            Dim N As Integer = If(sOld = "", -1, sIn.IndexOf(sOld))
            While N <> -1
                sIn = sIn.Substring(0, N) & sNew & sIn.Substring(N + sOld.Length)
                Counter += 1
                If Not All Then Exit While
                N = sIn.IndexOf(sOld, N + sNew.Length)
            End While

            ' Save it to forward file. The text is converted first, so a character that fails
            ' conversion leaves Dest as it was and no file open.
            Dim binOut() As Byte = GetBytes(sIn)
            File.Delete(Dest)
            Dim fsOut As New FileStream(Dest, FileMode.Create)
            fsOut.Write(binOut, 0, sIn.Length)
            fsOut.Flush()
            fsOut.Close()

            ReplacePhraseInFile = Counter

        Catch
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' After trimming and upper-casing, the name must be 3 to 10 characters overall. An optional
    ''' single "-" at index 3 or later must be followed by an SSID of 1 to 15. Before the dash only
    ''' A-Z and 0-9 are allowed, with one or two digits.
    ''' </summary>
    Public Shared Function IsValidHamCall(ByVal sName As String) As Boolean

        Dim sTest As String
        Dim N As Integer
        Dim NumericQty As Integer = 0
        sName = sName.ToUpper.Trim

        If sName.Length < 3 Or sName.Length > 10 Then Return False

        Dim SSIDIndex As Integer = sName.IndexOf("-")

        If (SSIDIndex >= 0) And (SSIDIndex < 3) Then Return False
        If SSIDIndex > 0 Then

            'Suffix is multiple dashes
            If SSIDIndex <> sName.LastIndexOf("-") Then Return False

            Dim SSID As Integer
            Try
                SSID = sName.Substring(SSIDIndex + 1)
                If SSID < 1 Or SSID > 15 Then Return False
            Catch ex As Exception
                Return False
            End Try
        End If

        If SSIDIndex = -1 Then SSIDIndex = sName.Length

        For N = 0 To SSIDIndex - 1
            sTest = sName.Substring(N, 1)
            If (sTest.CompareTo("A") >= 0 And sTest.CompareTo("Z") <= 0) Or (sTest.CompareTo("0") >= 0 _
                    And sTest.CompareTo("9") <= 0) Then
                If sTest.CompareTo("0") >= 0 And sTest.CompareTo("9") <= 0 Then NumericQty += 1
            Else
                Return False
            End If
        Next

        Return ((NumericQty > 0) And (NumericQty < 3))

    End Function

End Class
