Option Compare Text

Imports System.IO
Imports System.Text
Imports nsoftware.IPWorks

Public Class MIME

    Public WithEvents Netcode1 As nsoftware.IPWorks.Netcode

    ' Create the MIME and Netcode components
    Public Sub New()
        MyBase.New()
        Me.Mime1 = New nsoftware.IPWorks.Mime()
        Me.Netcode1 = New nsoftware.IPWorks.Netcode()
    End Sub

    Public WithEvents Mime1 As nsoftware.IPWorks.Mime

    ''' <summary>
    ''' Conversion type code passed to CONVERTER_DoFileConvert_Ptr to request plain-text output.
    ''' </summary>
    Const CT_CONVERT_TO_TEXT As Integer = 7

    ''' <summary>
    ''' These detagger.dll entry points take ANSI strings; a handle from CONVERTER_Allocate must be
    ''' released with CONVERTER_Free.
    ''' </summary>
    Private Declare Ansi Function CONVERTER_Allocate Lib "detagger.dll" () As Integer
    Private Declare Ansi Function CONVERTER_SetPolicyValue_Ptr Lib "detagger.dll" (ByVal handle As Integer, _
        ByVal policyname As String, ByVal policyvalue As String, ByRef result As Integer) As Integer
    Private Declare Ansi Function CONVERTER_DoFileConvert_Ptr Lib "detagger.dll" (ByVal ConverterHandle As Integer, _
        ByVal ConvType As Integer, ByVal inputfilename As String, ByVal outputfilename As String, _
        ByRef result As Integer) As Integer
    Private Declare Ansi Function CONVERTER_Free Lib "detagger.dll" (ByRef handle As Integer) As Integer

    Dim MIMEDecode As MIMEDecode

    ''' <summary>
    ''' Decodes one MIME file, appending text and attachment notes to sBody and handing attachments
    ''' to FormRef. Nested parts reuse the same sBody, so all levels build one body.
    ''' </summary>
    Public Function DecodeMIME(ByVal sMIMEFileName As String, ByRef sHeader As String, _
            ByVal lRecurseCounter As Long, ByVal FormRef As MIMEDecode, ByRef sBody As String) As Boolean
        MIMEDecode = FormRef
        '   lRecurseCounter limits the depth of recursion into embedded messages.
        Dim i As Integer
        Dim sPartContentTypeLC As String
        Dim sDecodedFileName As String
        '   Declare a byte array to hold attachment binary
        Dim bytImage As Byte()
        Dim lSize As Long
        Dim bTextIsPresent As Boolean
        bTextIsPresent = False
        Dim sScratchHeader As String

        Dim lHeaderFlag As Long

        DecodeMIME = True
        ' Decode starts at 10 and each nested part passes one less, so at most 10 levels are
        ' decoded; a call reaching 0 returns False without touching sBody.
        If lRecurseCounter <= 0 Then
            DecodeMIME = False
            Exit Function
        End If

        Dim subMime As MIME
        '   sMIMEFileName is the name of the file containing the MIME encoded data

        '   This fixes space-stripping where a ";" separates the "multipart/mix" statement from
        '   the "boundary" statement.
        lHeaderFlag = ReadHeader(sMIMEFileName, sHeader, sDecodedFileName, sBody)

        ' ReadHeader codes: -1 header unreadable, 0 multipart (split into parts below), 1
        ' unrecognised single part (body kept as read), 2 quoted-printable text, 3 HTML, 4 base64
        ' attachment, 5 uuencoded (left raw), 6 base64 text.
        Select Case lHeaderFlag
            Case -1 ' This indicates something went badly wrong
                DecodeMIME = False
                Exit Function
            Case 1
            Case 2 ' Text/Plain, quoted-printable encoding
                Netcode1.EncodedData = sBody
                Netcode1.Format = NetcodeFormats.fmQP
                Netcode1.Action = NetcodeActions.acDecode
                sBody = Netcode1.DecodedData
            Case 3 ' Text/html
                sBody = ReformatMessageBody(HTMLToText(sBody) & vbCrLf _
                    & "[Converted from HTML to plain text by Paclink to minimize bulk.]")
            Case 4 ' base64 attachment
                Netcode1.EncodedData = sBody
                Netcode1.Format = NetcodeFormats.fmBase64
                Netcode1.Action = NetcodeActions.acDecode
                sBody = Netcode1.DecodedData
                ' Pass the attachment name on in an X-Paclink-Attached-File line.
                ' If individual filenames have commas in them, that won't work.
                Dim sFilteredFileName As String
                ' CR and LF are stripped so the name stays on the one appended line.
                sFilteredFileName = FilterFileName(sDecodedFileName)
                sBody = sBody & vbCrLf & "X-Paclink-Attached-File: name=""" _
                    & sFilteredFileName
            Case 5 ' Text/uuencoded.  Not permitted by Paclink
            Case 6 ' Text/Plain with base64 encoding
                Netcode1.EncodedData = sBody
                Netcode1.Format = NetcodeFormats.fmBase64
                Netcode1.Action = NetcodeActions.acDecode
                sBody = Netcode1.DecodedData

        End Select

        ' Only multipart messages reach the part loop; every other code has already finished sBody
        ' above.
        If lHeaderFlag = 0 Then
            ' This indicates a single part message with no parts
            Mime1.ResetData()
            Mime1.Message = sMIMEFileName
            Try
                Mime1.DecodeFromFile()
            Catch exp As Exception

            End Try
            ' Sometimes spurious zero-count attachment messages occur
            If Mime1.PartCount = 0 Then
                '   There is a problem with procesing and exiting in this condition.  Try once again:
                Mime1.ResetData()
                Mime1.Message = sMIMEFileName
                ' This second attempt has no Try, so a failure here propagates to
                ' MIMEDecode.Decode, which catches it.
                Mime1.DecodeFromFile()
            End If

            '   Execute a recursion procedure for each part in the MIME record
            '   If it recurses again, the lRecurseCounter is reduced by 1
            sHeader = Mime1.MessageHeaders
            i = 0
            Do
                sDecodedFileName = Mime1.PartDecodedFile(i)
                sPartContentTypeLC = LCase(Mime1.PartContentType(i))
                Select Case sPartContentTypeLC
                    Case "multipart/mixed", "message/rfc822"
                        subMime = New MIME()
                        ' Results are ANDed, so one failing sub-part makes the whole decode False
                        ' while the remaining parts are still processed. The sub-part header goes
                        ' to a scratch variable and only the top header is returned. The nested
                        ' body is decoded on its own and appended to the body built so far.
                        Dim sNestedBody As String = ""
                        DecodeMIME = DecodeMIME And subMime.DecodeMIME(sDecodedFileName, sScratchHeader, _
                            lRecurseCounter - 1, FormRef, sNestedBody)
                        If sBody <> "" And sNestedBody <> "" Then sBody &= vbCrLf
                        sBody &= sNestedBody
                    Case "multipart/alternative"
                        '   Rebuild a header so that the part can be decoded again as a multipart message
                        sScratchHeader = "MIME-Version: 1.0" & vbCrLf _
                            & "Content-Type: multipart/alternative;"
                        sScratchHeader = sScratchHeader & vbCrLf & " " _
                            & Mime1.PartContentTypeAttr(i) & vbCrLf
                        Call AddHeaderToFile(sScratchHeader, sDecodedFileName)
                        subMime = New MIME()
                        DecodeMIME = DecodeMIME And subMime.DecodeMIME(sDecodedFileName, _
                            sScratchHeader, lRecurseCounter - 1, MIMEDecode, sBody)
                    Case Else
                        ' A plain text part without a file name is the message body
                        If (sPartContentTypeLC = "text/plain") And (Mime1.PartFilename(i) = "") Then
                            sBody = Mime1.PartDecodedString(i)
                            bTextIsPresent = True
                        ElseIf (sPartContentTypeLC = "text/html") And (Mime1.PartFilename(i) = "") And _
                                Not bTextIsPresent Then
                            sBody = ReformatMessageBody(HTMLToText(Mime1.PartDecodedString(i)) _
                                & vbCrLf & "[Converted from HTML to plain text by Paclink to minimize bulk.]")
                        Else
                            sDecodedFileName = Mime1.PartDecodedFile(i)
                            Dim sFileName As String = GetFileName(i)
                            ' A part with no usable name is neither stored nor listed, though its
                            ' temporary file is still deleted below.
                            If sFileName <> "" Then
                                bytImage = Mime1.PartDecodedStringB(i)
                                lSize = Mime1.PartSize(i)
                                '   Create a new attachment in the MIMEDecode class
                                MIMEDecode.CreateNewAttachment(sFileName, bytImage)
                                '   Here also, the body is augmented.
                                sBody = sBody _
                                    & vbCrLf & "[Attached file: " _
                                    & sFileName & "   Size: " & Str(lSize) & "]"
                            End If
                        End If
                End Select
                '   Delete the MIME decoded file, which is not needed here.
                Try
                    ' A failed delete is shown and logged, and the loop continues with the next
                    ' part.
                    Kill(sDecodedFileName)
                Catch exp As Exception
                    MsgBox(exp.ToString)
                    ErrorLog.Write("Protocls [5001] " & exp.ToString())
                End Try
                i = i + 1
            Loop While i < Mime1.PartCount
        End If


    End Function

    ''' <summary>
    ''' Returns the classification codes listed in DecodeMIME. sExtractedHeader ends with the blank
    ''' line that ends the header.
    ''' </summary>
    Private Function ReadHeader(ByVal sTempFileName As String, ByRef sExtractedHeader As String, _
        ByRef sDecodedFileName As String, ByRef sBody As String) As Long
        Dim nHeaderEnd As Integer, nContentType As Integer
        Dim nType, nField, nNameStart, nNameLength As Integer

        ReadHeader = -1

        sExtractedHeader = ""
        sDecodedFileName = ""
        Dim sr As StreamReader = New StreamReader(sTempFileName)
        Dim sw As StreamWriter
        ' Read all the header into sExtractedHeader
        Try
            ' At end of file ReadLine returns Nothing, which appends an empty line and produces
            ' the CRLF CRLF that ends the loop.
            Do
                sExtractedHeader = sExtractedHeader + sr.ReadLine() + vbCrLf
                nHeaderEnd = InStr(sExtractedHeader, vbCrLf & vbCrLf)
            Loop Until nHeaderEnd
        Catch e As IOException
            ErrorLog.Write("Protocls [5002] " & e.ToString)
            sr.Close()
            Exit Function
        End Try
        nContentType = InStr(sExtractedHeader.ToLower, vbCrLf & "content-type:")
        ' With Option Compare Text, InStr here is case-insensitive. Either marker after
        ' Content-Type is taken as multipart.
        If (nContentType <> 0) AndAlso ((InStr(nContentType, sExtractedHeader.ToLower, "boundary=") <> 0) _
            Or (InStr(nContentType, sExtractedHeader.ToLower, "multipart/") <> 0)) Then
            '   A boundary statement signifies a multipart message
            '   A "multipart/" statement works in the absence of the statement
            '   If there is a space before the "=", Paclink can't handle it.
            nField = InStr(nContentType, sExtractedHeader.ToLower, "boundary = ")
            ' "boundary = " is 11 characters, so Mid from nField + 11 turns boundary = "x" into
            ' boundary="x". The file is rewritten because Mime1 decodes from the file, not from
            ' this string.
            If nField Then
                '   Remove the spaces around the "=" of the boundary statement.
                sExtractedHeader = Mid(sExtractedHeader, 1, nField - 1) & "boundary=" _
                    & Mid(sExtractedHeader, nField + 11)
                sBody = sExtractedHeader & sr.ReadToEnd()
                ' The reader must be closed before the StreamWriter reopens the same file.
                sr.Close()
                sw = New StreamWriter(sTempFileName)
                sw.Write(sBody)
                sw.Flush()
                sw.Close()
            Else
                sr.Close()
            End If

            ReadHeader = 0
        Else
            ReadHeader = 1
            '   We assume utf-8/base64 attachment.  Kludge for a message with both
            '   base-64 and plain text parts but no boundary
            nType = InStr(sExtractedHeader.ToLower, vbCrLf & "content-type:")
            nField = InStr(sExtractedHeader.ToLower, vbCrLf & "content-transfer-encoding:")
            If nType Then
                If InStr(nType, sExtractedHeader.ToLower, "text/plain") Then
                    If nField Then
                        If InStr(nField, sExtractedHeader.ToLower, "quoted-printable") Then
                            ReadHeader = 2
                        ElseIf InStr(nField, sExtractedHeader.ToLower, "base64") Then
                            ReadHeader = 6
                        End If
                    End If
                ElseIf InStr(nType, sExtractedHeader.ToLower, "text/html") Then
                    ReadHeader = 3
                ElseIf nField > 0 Then
                    If InStr(nField, sExtractedHeader.ToLower, "base64") Then
                        ReadHeader = 4
                        '   Get the file name of the attachment by finding the "name=" statement
                        nNameStart = InStr(nType, sExtractedHeader, "name=") + 6
                        '   Base64 attachments are quoted. uuencoded are not
                        nNameLength = InStr(nNameStart, sExtractedHeader, """") - nNameStart
                        sDecodedFileName = Mid(sExtractedHeader, nNameStart, nNameLength)
                    ElseIf InStr(nField, sExtractedHeader.ToLower, "uuencode") Then
                        ReadHeader = 5
                        nNameStart = InStr(nType, sExtractedHeader, "name=") + 5
                        '   Base64 attachments are quoted. uuencoded are not, so the name runs to the line's end
                        nNameLength = InStr(nNameStart, sExtractedHeader, vbCrLf) - nNameStart
                        sDecodedFileName = Mid(sExtractedHeader, nNameStart, nNameLength)
                    End If
                End If
            End If
            ' Everything after the header is the encoded body that DecodeMIME decodes according to
            ' the returned code.
            sBody = sr.ReadToEnd
            sr.Close()
        End If

    End Function

    ' Remove line breaks from a file name taken from a MIME header.
    Public Function FilterFileName(ByVal sFileName As String) As String
        Dim sFiltName As String

        ' Example: " a.txt" followed by CRLF becomes "a.txt".
        sFiltName = Replace(Trim(sFileName), vbCr, "")
        sFiltName = Replace(Trim(sFiltName), vbLf, "")

        Return sFiltName

    End Function

    ''' <summary>
    ''' Converts HTML to text through temporary .in/.out files in the pending folder. On any failure
    ''' it logs and returns whatever text was read so far, possibly "".
    ''' </summary>
    Private Function HTMLToText(ByVal strBody As String) As String
        Dim TextOnly As New StringBuilder
        Dim AppTitle As String = ""
        Dim result As Integer


        ' A random name keeps concurrent conversions from sharing work files.
        Dim sWorkFileName As String = _
                PaclinkPendingPath & GetNewRandomMid()
        Dim sInputFilename As String = sWorkFileName & ".in"
        Dim sOutputFileName As String = sWorkFileName & ".out"

        Dim sTmpSW As New StreamWriter(sInputFilename, False) 'put this temp file in the same directory
        sTmpSW.Write(strBody)
        sTmpSW.Close()


        Try
            ' Allocate converter handle
            Dim iConvHandle As Integer = CONVERTER_Allocate

            ' Set the conversion policies
            CONVERTER_SetPolicyValue_Ptr(iConvHandle, "default font", AppTitle, result)
            CONVERTER_SetPolicyValue_Ptr(iConvHandle, "Omit local hyperlinks from the output", "Yes", result)
            CONVERTER_SetPolicyValue_Ptr(iConvHandle, "Omit email hyperlinks from the output", "Yes", result)
            CONVERTER_SetPolicyValue_Ptr(iConvHandle, "Remove all horizontal rules and lines", "Yes", result)
            CONVERTER_SetPolicyValue_Ptr(iConvHandle, "Add URL references at end of file", "No", result)
            CONVERTER_SetPolicyValue_Ptr(iConvHandle, "create a log file", "No", result)
            CONVERTER_SetPolicyValue_Ptr(iConvHandle, "Remove all horizontal rules and lines", "Yes", result)

            'Set policy to convert result as text only
            result = 0

            ' SDK call to convert file
            CONVERTER_DoFileConvert_Ptr(iConvHandle, CT_CONVERT_TO_TEXT, sInputFilename, sOutputFileName, result)

            ' SDK call to free Converter Handle at the end of processing no longer
            ' needed or failure to do so may result in memory leak
            CONVERTER_Free(iConvHandle)
            ' -- > Completed processing

            ' Read the converted text
            Dim sTmpSR As New StreamReader(sOutputFileName)
            ' dump the text
            Try
                Do
                    ' delete trailing spaces in the line before display.
                    TextOnly.Append(sTmpSR.ReadLine.TrimEnd(" "c) & vbCrLf)
                Loop
            Catch 'line is null nothing more to read
            End Try

            sTmpSR.Close()

            IO.File.Delete(sInputFilename) ' delete this temp file
            IO.File.Delete(sOutputFileName)
            Return TextOnly.ToString()
        Catch ex As Exception
            ErrorLog.Write("Error In HTMLToText: " & ex.ToString)
            IO.File.Delete(sInputFilename)
            Return TextOnly.ToString()
        End Try
    End Function


    ''' <summary>
    ''' Falls back to a quoted name=" value in the part headers. A name longer than 64 characters
    ''' yields "", so that part is skipped.
    ''' </summary>
    Private Function GetFileName(ByVal nPartCount As Integer) As String

        Dim sFileName As String
        sFileName = FilterFileName(Mime1.PartFilename(nPartCount))

        If sFileName = "" Then

            Dim phdr As String = Mime1.PartHeaders(nPartCount)
            Dim nPos As Integer = InStr(phdr, "name=""")
            If nPos Then
                Dim sName As String = Mid(phdr, nPos + 6)
                If InStr(sName, """") Then
                    sName = Trim(Mid(sName, 1, InStr(sName, """") - 1))
                    ' Now there might be a problem if the file name is over-long
                    If Len(sName) <= 64 Then
                        sFileName = sName
                    End If
                End If
            End If
        End If


        Return sFileName
    End Function


    Private Sub Mime1_OnProgress(ByVal sender As Object, ByVal e As nsoftware.IPWorks.MimeProgressEventArgs)

    End Sub

    ''' <summary>
    ''' Prepends sHeader plus CRLF. Since sHeader already ends in CRLF, this leaves the blank line
    ''' that separates header from body.
    ''' </summary>
    Private Sub AddHeaderToFile(ByVal sHeader As String, ByVal sFilename As String)
        '   To allow for decoding of multipart/alternative messages.
        '   Add the Header portion of the message to the MIME decoded file
        '   so that it can be processed once again as an RFC822/2 message.
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim sTextContent As String
        sr = New StreamReader(sFilename)
        sTextContent = sr.ReadToEnd
        sTextContent = sHeader & vbCrLf & sTextContent
        ' The reader must be closed before Kill, or the file is still open.
        sr.Close()
        ' apply paranoia to avoid accumulation of temporary files
        sr = Nothing
        Kill(sFilename)
        sw = New StreamWriter(sFilename)
        sw.Write(sTextContent)
        sw.Close()
        sw = Nothing
    End Sub

    ''' <summary>
    ''' Example: "a" + 4 CRLF + "b " becomes "a" + 2 CRLF + "b". A lone CR or LF also becomes CRLF.
    ''' </summary>
    Private Function ReformatMessageBody(ByVal strBody As String) As String

        ' All these contortions are to remove multiple EOLs and extraneous spaces

        ' first turn CRLF into LF
        strBody = strBody.Replace(vbCrLf, vbLf)
        ' then trim all the EOLs and rebuild them with CRLF from each CR and/or LF
        strBody = strBody.Trim.Replace(vbLf, vbCr)
        strBody = strBody.Replace(vbCr, vbCrLf)

        ' remove excessive spaces between lines
        While (strBody.IndexOf(vbCrLf + vbCrLf + vbCrLf) > -1)
            strBody = strBody.Replace(vbCrLf + vbCrLf + vbCrLf, vbCrLf + vbCrLf)
        End While

        Return strBody
    End Function

    Private Function RemoveDoubleSpace(ByVal strBody As String) As String
        ' remove excessive spaces between lines
        While (strBody.IndexOf(vbCrLf + vbCrLf) > -1)
            strBody = strBody.Replace(vbCrLf + vbCrLf, vbCrLf)
        End While
        Return strBody

    End Function
End Class
