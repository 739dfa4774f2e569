' Builds an email message file from header fields, a body and optional binary attachments. The Hdr
' property setters mark the cached header as stale, and both the Header getter and Encode rebuild
' it through MakeHeader, which folds long To and Cc values with FoldField and ParseHeader. Encode
' writes a plain-text message directly when there are no attachments. Otherwise the IPWorks Mime
' component writes the multipart body, and AddHeaderToFile then puts the headers in front of it.
' MIMEFileName must be set before Encode is called; on an exception Encode returns False.
Option Compare Text

Imports System.IO
Imports nsoftware.IPWorks


Public Class MIMEEncode

    Sub New()
        MyBase.New()

    End Sub


    Public WithEvents Mime1 As nsoftware.IPWorks.Mime = New nsoftware.IPWorks.Mime()

    Private sMsgBody As String
    Private sTo As String
    Private sCc As String
    Private sFrom As String
    Private dUTCDate As DateTime
    Private sSubject As String
    Private sMsgID As String

    ''' <summary>
    ''' False means sHeader no longer matches the Hdr fields. It becomes True after MakeHeader runs
    ''' or after Header is assigned directly.
    ''' </summary>
    Private bHeaderCurrent As Boolean
    Private sHeader As String

    Private sMIMEFileName As String
    Private nAttachmentCount As Integer
    Private Structure Attachment
        Dim Filename As String
        Dim binImage() As Byte
    End Structure
    ''' <summary>
    ''' Attachment is a Structure, so attachments.Add boxes a copy and reusing this variable leaves
    ''' stored entries unchanged.
    ''' </summary>
    Private scratchAttachment As Attachment
    Private attachments As New ArrayList


    ReadOnly Property AttachmentCount() As Integer
        Get
            Return nAttachmentCount
        End Get
    End Property

    Property MIMEFileName() As String
        Get
            Return sMIMEFileName
        End Get
        Set(ByVal Value As String)
            sMIMEFileName = Value

        End Set
    End Property

    Property MsgBody() As String
        Get
            Return sMsgBody
        End Get
        Set(ByVal Value As String)
            sMsgBody = Value

        End Set
    End Property

    Property HdrTo() As String
        Get
            Return sTo
        End Get
        Set(ByVal Value As String)
            sTo = Value
            bHeaderCurrent = False
        End Set
    End Property

    Property HdrCc() As String
        Get
            Return sCc
        End Get
        Set(ByVal Value As String)
            sCc = Value
            bHeaderCurrent = False
        End Set
    End Property

    Property HdrSubject() As String
        Get
            Return sSubject
        End Get
        Set(ByVal Value As String)
            sSubject = Value
            bHeaderCurrent = False
        End Set
    End Property

    Property HdrFrom() As String
        Get
            Return sFrom
        End Get
        Set(ByVal Value As String)
            sFrom = Value
            bHeaderCurrent = False
        End Set
    End Property

    Property HdrMsgID() As String
        Get
            Return sMsgID
        End Get
        Set(ByVal Value As String)
            sMsgID = Value
            bHeaderCurrent = False
        End Set
    End Property

    Property HdrUTCDate() As DateTime
        Get
            Return dUTCDate
        End Get
        Set(ByVal Value As DateTime)
            dUTCDate = Value
            bHeaderCurrent = False
        End Set
    End Property

    Property Header() As String
        Get
            If Not bHeaderCurrent Then MakeHeader()
            Return sHeader
        End Get
        Set(ByVal Value As String)
            sHeader = Value
            ' A header assigned here is used as given until an Hdr setter marks it stale, and
            ' MakeHeader then replaces it.
            bHeaderCurrent = True
        End Set
    End Property


    ''' <summary>
    ''' Arrays are reference types, so the caller's byte array is kept rather than copied, and
    ''' changes the caller makes to it before Encode appear in the output.
    ''' </summary>
    Public Sub AddAttachment(ByVal sFilename As String, ByVal bImage() As Byte)
        scratchAttachment.binImage = bImage
        scratchAttachment.Filename = sFilename
        attachments.Add(scratchAttachment)
        nAttachmentCount += 1
    End Sub

    Private Sub MakeHeader()
        sHeader = ""
        ' VB treats Nothing as equal to "", so unset fields are also left out of the header.
        If sFrom <> "" Then sHeader &= "From: " & sFrom & vbCrLf
        If sTo <> "" Then sHeader &= "To: " & FoldField(sTo) & vbCrLf
        If sCc <> "" Then sHeader &= "Cc: " & FoldField(sCc) & vbCrLf
        If sSubject <> "" Then sHeader &= "Subject: " & sSubject & vbCrLf
        If IsDate(dUTCDate) Then
            sHeader &= "Date: " & [Global].DateToRFC822Date(dUTCDate) & vbCrLf
        End If

        If sMsgID <> "" Then sHeader &= "Message-ID: " & sMsgID & vbCrLf

        bHeaderCurrent = True
    End Sub

    Private Function RFC822Datex(ByVal dtUTCDate As DateTime) As String
        Const sDays As String = "SunMonTueWedThuFriSat"
        Const sMonths As String = "JanFebMarAprMayJunJulAugSepOctNovDec"
        Dim sDayOfWeek As String
        Dim sMonth As String

        ' DayOfWeek counts from Sunday as 0, so each day picks a three-letter slice; for example
        ' Wednesday (3) gives Substring(9, 3) = "Wed", and month 3 gives Substring(6, 3) = "Mar".
        sDayOfWeek = sDays.Substring(3 * dtUTCDate.DayOfWeek, 3) & ", "
        sMonth = " " & sMonths.Substring(3 * (dtUTCDate.Month - 1), 3) & " "

        RFC822Datex = sDayOfWeek & Format(dtUTCDate, "dd") & sMonth &
            Format(dtUTCDate, "yyyy") & " " & Format(dtUTCDate, "HH:mm:ss") & " -0000"

    End Function

    Function Encode() As Boolean

        ' Uses the IP*Works MIME library.
        Const nMPTXTMIME As Integer = 1
        Const nMPBASE64MIME As Integer = 2
        Dim I As Integer

        Encode = True

        Try
            ' Dir returns an empty string when no file matches, so Kill runs only when an earlier
            ' output file exists.
            If Dir(sMIMEFileName) <> "" Then Kill(sMIMEFileName)

            ' Both branches put sHeader first, so it must be rebuilt before either one runs.
            If Not bHeaderCurrent Then MakeHeader()

            'The message has no attachments and must be processed as plain text.
            If nAttachmentCount = 0 Then
                MakePlainTextMessage()
                ' Exit Try skips the multipart path, and Encode keeps the True it was given above.
                Exit Try
            End If

            Mime1.ResetData()

            ' Part 0 holds the body and parts 1 to N hold the attachments; for example, two
            ' attachments give PartCount 3.
            Mime1.PartCount = nAttachmentCount + 1  'Add one for the message body.

            Mime1.PartDecodedString(0) = sMsgBody
            Mime1.PartEncoding(0) = nMPTXTMIME
            Mime1.PartContentType(0) = "text/plain"

            If nAttachmentCount <> 0 Then 'Process attachments

                For I = 1 To nAttachmentCount

                    scratchAttachment = CType(attachments(I - 1), Attachment)
                    Mime1.PartFilename(I) = scratchAttachment.Filename
                    Mime1.PartEncoding(I) = nMPBASE64MIME
                    Mime1.PartContentType(I) = "application/octet-stream"
                    ' The filename is quoted both here and in the disposition attribute.
                    Mime1.PartContentTypeAttr(I) = "name=""" & scratchAttachment.Filename & """"
                    Mime1.PartContentDisposition(I) = "attachment"
                    Mime1.PartContentDispositionAttr(I) = "filename=""" & scratchAttachment.Filename & """"

                    Mime1.PartDecodedStringB(I) = scratchAttachment.binImage

                Next
            End If


            Mime1.Message = sMIMEFileName

            Mime1.EncodeToFile()
            ' The library returns the multipart headers in MessageHeaders rather than in the file,
            ' so AddHeaderToFile puts them after the header built from the Hdr properties, leaving
            ' that header as it was for a later Encode.
            AddHeaderToFile()


        Catch ex As Exception
            ' The exception text goes to ErrorLog.Write, and the caller only sees False.
            Encode = False
            ErrorLog.Write("Protocls [5005] " & ex.ToString)
            Exit Function
        End Try


    End Function

    Private Sub AddHeaderToFile()
        'Adds the RFC822-formatted message header and the MIME headers to the file Mime1 has written.
        Dim sr As StreamReader = New StreamReader(sMIMEFileName)
        Dim sData As String = sr.ReadToEnd()
        ' The vbCrLf separates the combined headers from the encoded parts read back from the
        ' file.
        sData = sHeader & Mime1.MessageHeaders & vbCrLf & sData
        sr.Close()
        sr = Nothing
        ' The reader is closed before Kill, which lets the file be deleted and rewritten with the
        ' combined text.
        Kill(sMIMEFileName)
        Dim sw As StreamWriter = New StreamWriter(sMIMEFileName)
        sw.Write(sData)
        sw.Close()
        sw = Nothing
    End Sub

    Private Sub MakePlainTextMessage()
        Dim sMessage As String
        ' Each line of sHeader already ends with vbCrLf, so the MIME lines follow directly after
        ' it.
        sMessage = sHeader & "MIME-Version: 1.0" & vbCrLf
        ' StreamWriter writes UTF-8, so that is the charset named.
        sMessage &= "Content-Type: text/plain; charset = ""utf-8""" & vbCrLf
        ' The empty line ends the header block, and everything after it is the body.
        sMessage &= "Content-Transfer-Encoding: 8bit" & vbCrLf & vbCrLf
        sMessage &= sMsgBody
        Dim sw As StreamWriter = New StreamWriter(sMIMEFileName)
        sw.Write(sMessage)
        sw.Close()
        sw = Nothing

    End Sub

    ''' <summary>
    ''' Splits a long address list after the last comma or semicolon in each 72-character window and
    ''' starts each new line with vbCrLf and a tab. For example, in a 100-character field with
    ''' commas at 30 and 70, the first window gives nEnd = 70, so characters 1 to 70 become the
    ''' first line. The window starting at 71 has no separator, so ParseHeader returns 0 and the
    ''' loop ends, and characters 71 to 100 become the second line.
    ''' </summary>
    Private Function FoldField(ByVal sField As String) As String
        Dim nStart As Integer
        Dim nEnd As Integer
        If sField.Length <= 72 Then Return sField.Trim
        'Locate a comma or semi-colon in the next 72 characters
        nStart = 1
        nEnd = ParseHeader(Mid(sField, nStart, 72))
        ' ParseHeader returns 0 when the window has no separator, which makes nEnd equal nStart -
        ' 1 and stops the loop; a stretch with no separator is left unbroken.
        Do While nEnd <> (nStart - 1)
            FoldField &= Mid(sField, nStart, 1 + nEnd - nStart).Trim & vbCrLf & vbTab
            nStart = nEnd + 1
            nEnd = nStart - 1 + ParseHeader(Mid(sField, nStart, 72))
        Loop
        If nStart <= sField.Length Then FoldField &= Mid(sField, nStart).Trim


    End Function


    Private Function ParseHeader(ByVal sText As String) As Integer
        'Returns the offset to the nearest prior semicolon or comma, or zero if not found.
        ' Called by FoldField
        Dim nSemicolon As Integer
        Dim nComma As Integer
        ' InStrRev returns a 1-based position or 0, so the larger of the two results is the later
        ' separator in the window.
        nSemicolon = InStrRev(sText, ";", , CompareMethod.Text)
        nComma = InStrRev(sText, ",", , CompareMethod.Text)
        If nComma > nSemicolon Then nSemicolon = nComma
        Return nSemicolon
    End Function

End Class
