Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports nsoftware.IPWorks

''' <summary>
''' Holds one mail message and converts it between a MIME file on disk and the B2 binary form. The
''' B2 form is a text header, the body and the attachment bytes, compressed by an external program
''' and framed in SOH/STX/EOT blocks. The public address, subject, body and attachment fields are
''' shared by every conversion path, so Clear or LoadFromFile should run before reusing an instance.
''' </summary>
Public Class EMessage

#Region " Class Declarations "
    ''' <summary>
    ''' States of the BinaryInput receiver, listed in the order an inbound frame is read.
    ''' GetDataBlock and GetStartOfBlock alternate until an EOT byte moves the receiver to
    ''' GetChecksum.
    ''' </summary>
    Private Enum DecodeState
        GetStartOfHeader
        GetHeaderCount
        GetSubject
        GetOffset
        GetStartOfBlock
        GetBlockCount
        GetDataBlock
        GetChecksum
    End Enum

    ''' <summary>
    ''' FileSize is kept as text because it is written straight into the B2 "File:" header line.
    ''' FileImage holds the raw attachment bytes.
    ''' </summary>
    Private Structure MessageAttachment
        Dim FileName As String
        Dim FileSize As String
        Dim FileImage As Byte()
    End Structure

    ''' <summary>
    ''' Framing bytes for the binary transfer. SOH opens the subject header, NUL ends each header
    ''' string, STX opens a data block and EOT comes just before the checksum byte.
    ''' </summary>
    Const NUL As Byte = 0
    Const SOH As Byte = 1
    Const STX As Byte = 2
    Const EOT As Byte = 4

#End Region

#Region " Variable Declarations "
    ''' <summary>
    ''' Owner object passed to the constructor. New messages built from this one receive it or this
    ''' instance as their parent.
    ''' </summary>
    Public Parent As Object

    Public Mid As String
    Public SendersCallsign As String
    Public LocalCallsign As String
    Public MessageDate As Date
    Public From As String
    ''' <summary>
    ''' ToAddresses, CcAddresses and Attachments are 1-based VB Collections, and Clear replaces them
    ''' with new empty ones.
    ''' </summary>
    Public ToAddresses As New Collection
    Public CcAddresses As New Collection
    Public Subject As String
    Public Body As String
    Public Attachments As New Collection
    ''' <summary>
    ''' Number of compressed data bytes received so far by BinaryInput. It is also the next write
    ''' index into binCompressed.
    ''' </summary>
    Public Progress As Integer

    Private FilePath As String
    ''' <summary>
    ''' Base directory given to the constructor. Paths are built by plain concatenation, so it needs
    ''' a trailing separator.
    ''' </summary>
    Private sDirectory As String
    ''' <summary>
    ''' Current position of the BinaryInput state machine. Clear resets it to GetStartOfHeader.
    ''' </summary>
    Private state As DecodeState
    ''' <summary>
    ''' Space-separated proposal text that ParseASCIIHeader splits. Clear empties it.
    ''' </summary>
    Private ProposalHeader As String

    Private Inbound As New StringBuilder

    Private B2Header As String
    Private B2Image As Byte()
    ''' <summary>
    ''' binUncompressed holds the B2 image before compression or after decompression. binCompressed
    ''' holds it compressed, and binFormatted holds the framed output built from binCompressed.
    ''' </summary>
    Private binUncompressed As Byte()
    Private binCompressed As Byte()
    Private binFormatted As Byte()
#End Region


    ''' <summary>
    ''' Takes the last segment after any slash or backslash and returns the text before its first
    ''' dot, so "x/ABC123.mime" gives "ABC123". A name with no dot makes IndexOf return -1, and
    ''' Substring then throws.
    ''' </summary>
    Private Function ExtractMidFromFilePath(ByVal sFilePath As String) As String
        Dim sArray() As String = sFilePath.Split("\"c, "/"c)
        Dim sFileName As String
        sFileName = sArray(UBound(sArray))
        Return sFileName.Substring(0, sFileName.IndexOf("."))
    End Function

#Region " B2 Protocol Routines "
    ''' <summary>
    ''' Builds the B2 text header that EncodeB2Message writes first and DecodeB2Message reads back.
    ''' Each line ends in CRLF, and a final empty line marks the end of the header. The "Body:"
    ''' count is the body length in characters, which DecodeB2Message uses to know where the body
    ''' stops. Any exception, such as a null Body, returns False.
    ''' </summary>
    Private Function MakeB2Header() As Boolean
        Dim sb As StringBuilder
        Dim nIndex As Integer

        Try
            sb = New StringBuilder()
            sb.Append("Mid: " & Mid & vbCrLf)
            sb.Append("Date: " & Format(MessageDate, "yyyy/MM/dd HH:mm") & vbCrLf)
            sb.Append("Type: Private" & vbCrLf)
            sb.Append("From: " & From & vbCrLf)
            For Each s As String In ToAddresses
                sb.Append("To: " & s & vbCrLf)
            Next
            For Each s As String In CcAddresses
                sb.Append("Cc: " & s & vbCrLf)
            Next
            sb.Append("Subject: " & Subject & vbCrLf)
            ' The Mbo line uses the uppercased part of From before any "@".
            sb.Append("Mbo: " & UCase(ExtractCall(From)) & vbCrLf)
            sb.Append("Body: " & Body.Length.ToString & vbCrLf)
            If Attachments.Count > 0 Then
                Dim ma As MessageAttachment
                For nIndex = 1 To Attachments.Count
                    ma = CType(Attachments.Item(nIndex), MessageAttachment)
                    sb.Append("File: " & ma.FileSize.ToString & " " & ma.FileName & vbCrLf)
                Next
            End If
            sb.Append(vbCrLf)

            B2Header = sb.ToString
            Return True

        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Concatenates the B2 header, the body and each attachment into binUncompressed. Each
    ''' attachment is written as CRLF followed by its bytes, which is the layout DecodeB2Message
    ''' expects. The buffer starts at 10001 bytes and grows by 10000 whenever the index reaches its
    ''' upper bound, and it is trimmed to the written length at the end. It returns True only when
    ''' more than 5 bytes were produced.
    ''' </summary>
    Private Function EncodeB2Message() As Boolean

        Dim n As Integer
        Dim nSize As Integer = 10000
        ReDim binUncompressed(nSize)
        Try
            Dim c As Char
            Dim cUnsigned As Char
            For Each c In B2Header
                ' Asc gives the character code in the system code page, so each character becomes
                ' one byte.
                binUncompressed(n) = Asc(c)
                ' The check runs after the write, so the array is always enlarged before the next
                ' write could go past its end.
                If n = UBound(binUncompressed) Then
                    nSize = nSize + 10000
                    ReDim Preserve binUncompressed(nSize)
                End If
                n += 1
            Next

            For Each cUnsigned In Body
                binUncompressed(n) = Asc(cUnsigned)
                If n = UBound(binUncompressed) Then
                    nSize = nSize + 10000
                    ReDim Preserve binUncompressed(nSize)
                End If
                n += 1
            Next

            Dim nIndex As Integer
            If Attachments.Count > 0 Then
                Dim ma As MessageAttachment
                For nIndex = 1 To Attachments.Count
                    binUncompressed(n) = 13
                    If n = UBound(binUncompressed) Then
                        nSize = nSize + 10000
                        ReDim Preserve binUncompressed(nSize)
                    End If
                    n += 1
                    binUncompressed(n) = 10
                    If n = UBound(binUncompressed) Then
                        nSize = nSize + 10000
                        ReDim Preserve binUncompressed(nSize)
                    End If
                    n += 1
                    ma = CType(Attachments.Item(nIndex), MessageAttachment)
                    Dim b As Byte
                    For Each b In ma.FileImage
                        binUncompressed(n) = b
                        If n = UBound(binUncompressed) Then
                            nSize = nSize + 10000
                            ReDim Preserve binUncompressed(nSize)
                        End If
                        n += 1
                    Next
                Next
            End If
            ' n is the count of bytes written, so this trims the array to exactly n bytes.
            ReDim Preserve binUncompressed(n - 1)

            If binUncompressed.Length > 5 Then
                Return True
            End If
            ReDim B2Image(0)
            Return False
        Catch
            ReDim B2Image(0)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lays out binFormatted as SOH, a count byte, the subject, NUL, the offset as decimal text,
    ''' and NUL. Then come STX-count-data blocks of at most 250 bytes taken from binCompressed
    ''' starting at nOffset, then EOT and a checksum. It returns True only if the checksum lands
    ''' exactly on the last array slot, which confirms the size precomputed from the formula.
    ''' </summary>
    Private Function FormatForBinaryTransmission(ByVal nOffset As Integer) As Boolean

        Dim nCheckSum As Integer
        Dim nBytesInMessage As Integer
        Dim nPosition As Integer
        ' For 600 bytes at offset 0: nBlocks = 600\250+1 = 3 and nBytesInLastBlock = 100. For 500
        ' bytes: nBlocks = 3 and the last block is 0, and that empty third block is skipped in the
        ' loop.
        Dim nBlocks As Integer = ((UBound(binCompressed) + 1 - nOffset) \ 250) + 1
        Dim nIndex As Integer = nOffset
        Dim nBytesInLastBlock As Integer = (UBound(binCompressed) + 1 - nOffset) Mod 250

        'Initialize the binFormatted array holding message image to be transmitted
        '4 bytes for subject header block (soh+bytecount+subjectNUL+compressed255)
        Dim sOffset As String
        sOffset = nOffset.ToString()
        ' Size check for 600 bytes, offset 0 and a subject of length s. The formula gives
        ' 6+s+6+1+599 = s+612 as the upper bound. The real layout is 5+s header bytes, 6 block
        ' header bytes, 600 data bytes and EOT plus checksum, which is s+613 bytes. When the last
        ' block is empty, the base drops to 4 because one fewer block header is written.
        If nBytesInLastBlock <> 0 Then
            nBytesInMessage = 6 + Subject.Length + (nBlocks * 2) + sOffset.Length + UBound(binCompressed) - nOffset
        Else
            nBytesInMessage = 4 + Subject.Length + (nBlocks * 2) + sOffset.Length + UBound(binCompressed) - nOffset
        End If

        'if resuming at an offset we are sending an extra block of 6 compressed bytes
        If nOffset > 0 Then
            nBytesInMessage += 8
        End If

        ' ReDim takes an upper bound, so the array holds nBytesInMessage+1 bytes.
        ReDim binFormatted(nBytesInMessage)

        'Setup the subject and byte count for the 1st block
        binFormatted(nPosition) = SOH
        nPosition += 1
        ' The count covers the subject, the offset digits and the two NUL terminators.
        binFormatted(nPosition) = CByte(Subject.Length + sOffset.Length + 2)
        nPosition += 1
        For Each c As Char In Subject
            binFormatted(nPosition) = Asc(c)
            nPosition += 1
        Next
        binFormatted(nPosition) = NUL
        nPosition += 1
        For Each c As Char In sOffset
            binFormatted(nPosition) = Asc(c)
            nPosition += 1
        Next
        binFormatted(nPosition) = NUL
        nPosition += 1

        'send the first 6 compressed bytes when resuming at an offset
        If nOffset > 0 Then
            ' On a resumed transfer an extra 8-byte block (STX, 6, then compressed bytes 0 to 5)
            ' is sent before the data at nOffset. Those 6 bytes count in the checksum.
            binFormatted(nPosition) = STX
            nPosition += 1
            binFormatted(nPosition) = 6
            nPosition += 1
            For i As Integer = 0 To 5
                binFormatted(nPosition) = binCompressed(i)
                nPosition += 1
                nCheckSum += binCompressed(i)
            Next
        End If

        Dim nFinalIndex As Integer
        Dim n As Integer
        Try
            ' Each pass writes one block and decrements nBlocks. The loop only leaves through the
            ' return once nBlocks reaches 0.
            While True
                ' This happens when the data is an exact multiple of 250. The counted final block
                ' would be empty, so it is dropped without writing a header.
                If nBlocks = 1 And nBytesInLastBlock = 0 Then
                    nBlocks = 0
                Else
                    'Set the data block header (STX + BlkByteCount)
                    binFormatted(nPosition) = STX
                    nPosition += 1
                    ' Every block but the last carries 250 bytes. The last carries the remainder.
                    If nBlocks > 1 Then
                        binFormatted(nPosition) = 250
                        nFinalIndex = 249
                    Else
                        binFormatted(nPosition) = CByte(nBytesInLastBlock)
                        nFinalIndex = (nBytesInLastBlock - 1)
                    End If
                    nBlocks -= 1
                    nPosition += 1

                    'Transfer a block of data from the compressed output file to the binary message
                    For n = 0 To nFinalIndex
                        binFormatted(nPosition) = binCompressed(nIndex)
                        nCheckSum += binCompressed(nIndex)
                        nPosition += 1
                        nIndex += 1
                    Next
                End If
                If nBlocks = 0 Then
                    binFormatted(nPosition) = EOT
                    nPosition += 1
                    ' The checksum is the two's complement of the low byte of the data sum. For a
                    ' sum ending in &H37 it is &HC9, so the sum plus the checksum is 0 mod 256.
                    ' BinaryInput applies the same formula.
                    binFormatted(nPosition) = CByte((nCheckSum And &HFF) * -1 And &HFF)
                    If nPosition = UBound(binFormatted) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End While
        Catch
            Return False
        End Try

    End Function
#End Region

#Region " General In/External Routines "
    Private Function MakeInternetAddress(ByVal sText As String) As String
        Dim i As Integer = sText.ToUpper.IndexOf("SMTP:")
        If i >= 0 Then sText = sText.Substring(i + 5)
        sText = sText.Replace("<", "")
        sText = sText.Replace(">", "")
        i = sText.IndexOf("@")
        If i = -1 Then
            Return "<" & sText & "@winlink.org>;"
        Else
            Return "<" & sText & ">;"
        End If
    End Function
    ''' <summary>
    ''' Returns three strings: mid, from and to. The mid is the text after "$", or a new random mid
    ''' if there is no "$". From is pieces 1 and 3 joined with "@" when an "@" appears. To is the
    ''' text between "&lt;" and "$", or from "&lt;" to the end.
    ''' </summary>
    Private Function ParseASCIIHeader() As String()
        Dim sArray(2) As String
        Dim n As Integer
        Dim m As Integer
        Dim k As Integer
        ' Example: "SP AAA @ BBB < CCC $ XYZ" gives mid "XYZ", from "<AAA@BBB>;" and to "<CCC"
        ' plus the fixed domain plus ">;".
        Dim sPieces() As String = ProposalHeader.Split(" ")

        k = ProposalHeader.IndexOf("$")
        If k > 0 Then
            sArray(0) = ProposalHeader.Substring(k + 1).Trim() 'mid
        Else
            sArray(0) = GetNewRandomMid()
        End If

        n = ProposalHeader.IndexOf("@")
        If n > 0 Then
            sArray(1) = MakeInternetAddress(sPieces(1) & "@" & sPieces(3)) 'from
        Else
            sArray(1) = MakeInternetAddress(sPieces(1))
        End If

        ' If there is no "<", element 2 stays Nothing.
        m = ProposalHeader.IndexOf("<")
        If m > 0 Then
            If k > 0 Then
                sArray(2) = MakeInternetAddress(ProposalHeader.Substring(m + 1, k - m - 1).Trim) 'To
            Else
                sArray(2) = MakeInternetAddress(ProposalHeader.Substring(m + 1).Trim) 'To
            End If
        End If

        Return sArray
    End Function
    ''' <summary>
    ''' Reverse of MakeInternetAddress. An address in the fixed mail domain is returned uppercased
    ''' with the domain removed. Any other address keeps its case and gets an "SMTP:" prefix.
    ''' </summary>
    Public Shared Function MakeRadioAddress(ByVal sAddress As String) As String
        Dim sTemp As String = UCase(sAddress)
        ' IndexOf is not affected by Option Compare Text, so the address is uppercased first to
        ' make this match ignore case.
        If sTemp.IndexOf("@WINLINK.ORG") <> -1 Then
            Return sTemp.Replace("@WINLINK.ORG", "")
        Else
            Return "SMTP:" & sAddress
        End If
    End Function
    ''' <summary>
    ''' Returns the text before the first "@", or the whole string if there is none.
    ''' </summary>
    Private Function ExtractCall(ByVal sAddress As String) As String
        Dim n As Integer = sAddress.IndexOf("@")
        If n <> -1 Then
            Return sAddress.Substring(0, n)
        Else
            Return sAddress
        End If
    End Function
    ''' <summary>
    ''' Normalises line endings to CRLF and caps blank lines at one. For example, "a" followed by
    ''' four CRLF pairs and "b" has its LFs dropped, its CRs expanded to CRLF, and then collapses to
    ''' "a", two CRLFs and "b".
    ''' </summary>
    Private Sub ReformatBody()
        Body = Body.Trim.Replace(vbLf, "")
        Body = Body.Replace(vbCr, vbCrLf)
        While Body.IndexOf(vbCrLf & vbCrLf & vbCrLf) <> -1
            Body = Body.Replace(vbCrLf & vbCrLf & vbCrLf, vbCrLf & vbCrLf)
        End While
    End Sub
    ''' <summary>
    ''' Runs only when there is more than one To address or any Cc address. It then saves a warning
    ''' message from "System" back to this message's sender. The warning repeats the original
    ''' recipients, date, subject and body, and is written into the "In Process" folder under
    ''' sDirectory.
    ''' </summary>
    Private Sub MakeReturnWarningMessage()
        If ToAddresses.Count > 1 Or CcAddresses.Count > 0 Then
            Dim sb As New StringBuilder
            sb.Append("WARNING: An attempt to send a message with multiple addresses was made" & vbCrLf)
            sb.Append("to a packet station that can only accept single address messages. The" & vbCrLf)
            sb.Append("message was only sent to " & CType(ToAddresses.Item(1), String) & "." & vbCrLf & vbCrLf & "To: ")
            For Each s As String In ToAddresses
                sb.Append(s & ";")
            Next
            If CcAddresses.Count > 0 Then
                sb.Append(vbCrLf & "Cc: ")
                For Each s As String In CcAddresses
                    sb.Append(s & ";")
                Next
            End If
            sb.Append(vbCrLf & "Message date: " & MessageDate.ToString & vbCrLf)
            sb.Append(Subject & vbCrLf & vbCrLf)
            sb.Append(Body.Trim)
            ' The new instance's collections come from their field initialisers, so no Clear call
            ' is needed before filling them.
            Dim LoadedMess As New EMessage(Parent, sDirectory)
            With LoadedMess
                .Mid = GetNewRandomMid()
                .MessageDate = DateTime.UtcNow
                .From = "System"
                .ToAddresses.Add(Me.From)
                .Subject = "System Warning Message"
                .Body = sb.ToString
                .SaveToFile(sDirectory & "In Process\" & .Mid & ".mime")
            End With
        End If
    End Sub

#End Region

#Region " EMessage Methods (external) "
    Public Sub New(ByVal sender As Object, ByVal Directory As String)
        Parent = sender
        sDirectory = Directory
    End Sub

    'Clear() - Clears all EMessage elements to accept new data
    Public Sub Clear()
        ' Resets the decoder to wait for SOH, and stamps the current UTC time as the default date.
        state = DecodeState.GetStartOfHeader
        MessageDate = DateTime.UtcNow
        FilePath = ""
        Mid = ""
        SendersCallsign = ""
        LocalCallsign = ""
        From = ""
        ToAddresses = Nothing : ToAddresses = New Collection
        CcAddresses = Nothing : CcAddresses = New Collection
        Subject = ""
        Body = ""
        Attachments = Nothing : Attachments = New Collection
        ProposalHeader = ""
        Inbound.Length = 0
        Progress = 0
    End Sub

    'Delete() - Deletes the file and then clears EMessage elements
    Public Function [Delete]() As Boolean
        Try
            ' A non-zero length converts to True. An empty FilePath returns False without touching
            ' the disk.
            If FilePath.Length Then
                File.Delete(FilePath)
                Clear()
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    'ReturnToSender - Sends a rejected message back to sender
    Public Sub ReturnToSender(ByVal sMimeOutPath As String)

        Dim sr As StreamReader
        Dim sRecord As String
        Dim binRecord As Byte()
        Dim attachment As MessageAttachment

        ' Builds a "Rejected Message" addressed to this message's sender. It lists the original
        ' recipients and subject and attaches the text of this message's file, then saves it as
        ' "<new mid>.mime" in sMimeOutPath. FilePath must be set, because the file is read outside
        ' any Try.
        Dim msg As New EMessage(Me, sDirectory)
        msg.Clear()
        msg.Mid = GetNewRandomMid()
        msg.SendersCallsign = "System"
        msg.LocalCallsign = "System"
        msg.From = "System"
        msg.ToAddresses.Add(Me.From)
        msg.Subject = "Rejected Message"
        Dim sb As New StringBuilder()
        sb.Append("The attached message addressed to:" & vbCrLf)
        For Each s As String In ToAddresses
            sb.Append("   " & s & vbCrLf)
        Next
        For Each s As String In CcAddresses
            sb.Append("   " & s & vbCrLf)
        Next
        sb.Append("Subject:" & vbCrLf)
        sb.Append("   " & Subject & vbCrLf & vbCrLf)
        sb.Append("was rejected by the receiving BBS/MBO. It may have been a duplicate message, ")
        sb.Append("have an invalid address, or there may have been a system error." & vbCrLf & vbCrLf)
        sb.Append("Contact the sysop at your BBS/MBO if you need assistance." & vbCrLf)
        msg.Body = sb.ToString

        'Create attachment from the file associated with this EMessage class
        sr = New StreamReader(FilePath)
        sRecord = sr.ReadToEnd
        sr.Close()
        ' The attachment is named with this message's mid. Its bytes are the file text re-encoded
        ' as UTF-8.
        attachment.FileName = Mid
        Dim enc As New UTF8Encoding()
        binRecord = enc.GetBytes(sRecord)
        attachment.FileImage = binRecord
        ' FileSize records the character count of the text read, not the byte count of the image.
        attachment.FileSize = CType(Len(sRecord), String)
        msg.Attachments.Add(attachment)

        'Save the message in the tosend directory.
        msg.SaveToFile(sMimeOutPath & msg.Mid & ".mime")
    End Sub
    'LoadFromFile(sFile,sLocalCallsign) - Loads data from a .mime file
    Public Function LoadFromFile(ByVal sFile As String, Optional ByVal sLocalCallsign As String = "") As Boolean
        ' Clear runs first so values from an earlier load do not carry over into the collections.
        Clear()
        LocalCallsign = sLocalCallsign
        FilePath = sFile
        ' The file's creation time and its name give the default date and mid. A "Date:" header
        ' overrides the date below.
        MessageDate = System.IO.File.GetCreationTimeUtc(FilePath)
        ' This call is outside the Try, so a file name with no dot throws to the caller.
        Mid = ExtractMidFromFilePath(FilePath)
        Try
            Dim mime As New MIMEDecode
            If mime.Decode(FilePath) Then
                ' Folded header continuations after "," or ";" are joined with ";". This lets a To
                ' or Cc header be split into single addresses on ";".
                Dim sHdr As String = mime.sHeader.Replace("," & vbCrLf & vbTab, ";").Replace(";" & vbCrLf & vbTab, ";")
                For Each s As String In Regex.Split(sHdr, vbCrLf)
                    If s.StartsWith("From:") Then
                        From = MakeRadioAddress(ParseAddress(Trim(s.Substring(6))))
                        SendersCallsign = ExtractCall(From.ToUpper)
                    ElseIf s.StartsWith("To:") Then
                        s = Trim(s.Substring(3))
                        For Each sTo As String In s.Split(";")
                            ToAddresses.Add(MakeRadioAddress(ParseAddress(sTo)))
                        Next
                    ElseIf s.StartsWith("Cc:") Then
                        s = Trim(s.Substring(3))
                        For Each sCc As String In s.Split(";")
                            CcAddresses.Add(MakeRadioAddress(ParseAddress(sCc)))
                        Next
                    ElseIf s.StartsWith("Subject:") Then
                        Subject = Trim(s.Substring(8))
                        If Subject = "" Then Subject = "---"
                    ElseIf s.StartsWith("Date:") Then
                        MessageDate = RFC822DateToDate(Trim(s.Substring(5)))
                    End If
                Next
                Body = mime.sMsgBody
                ReformatBody()
                If Body = "" Then Body = "---"
                ' A non-zero attachment count converts to True.
                If mime.nAttachmentCount Then
                    For i As Integer = 1 To mime.nAttachmentCount
                        Dim fa As New MessageAttachment
                        fa.FileName = mime.AttachmentFileName(i)
                        fa.FileImage = mime.AttachmentImage(i)
                        fa.FileSize = fa.FileImage.Length.ToString
                        Attachments.Add(fa)
                    Next
                End If
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    'SaveToFile(sFile) - Saves data to a MIME file
    Public Function SaveToFile(ByVal sFile As String) As Boolean
        ' FilePath is set before encoding, so later Delete or ReturnToSender calls use this file.
        FilePath = sFile
        Dim Mime As New MIMEEncode

        With Mime
            .MIMEFileName = sFile
            .HdrMsgID = Mid
            'This strips the ";" after the From address. Otherwise the address just after it doesn't
            'get parsed correctly.
            .HdrFrom = MakeInternetAddress(From)
            Try
                If .HdrFrom.EndsWith(";") Then .HdrFrom = .HdrFrom.Substring(0, .HdrFrom.Length - 1)
            Catch
            End Try
            Dim sVal As String
            Dim sCcVal As String
            For Each s As String In ToAddresses
                sVal &= MakeInternetAddress(s)
            Next
            Try
                If sVal.EndsWith(";") Then sVal = sVal.Substring(0, sVal.Length - 1)
            Catch
            End Try
            .HdrTo = sVal
            For Each s As String In CcAddresses
                sCcVal &= MakeInternetAddress(s)
            Next
            Try
                If sCcVal.EndsWith(";") Then sCcVal = sCcVal.Substring(0, sCcVal.Length - 1)
            Catch
            End Try
            .HdrCc = sCcVal
            ' An empty subject or body is stored as "---", and the same placeholder is used when
            ' loading.
            If Subject = "" Then Subject = "---"
            .HdrSubject = Subject
            ' A date at or before the cutoff in the code, such as an unset Date (year 1), is
            ' replaced with the current UTC time.
            If MessageDate.CompareTo(CDate("2002/01/01")) <= 0 Then MessageDate = DateTime.UtcNow
            .HdrUTCDate = MessageDate
            ' ReformatBody rewrites the Body field itself, not just the copy handed to the
            ' encoder.
            ReformatBody()
            If Body = "" Then Body = "---"
            .MsgBody = Body

            ' For Each over the Collection unboxes each item as a MessageAttachment copy.
            For Each attachment As MessageAttachment In Attachments
                .AddAttachment(attachment.FileName, attachment.FileImage)
            Next

            'Encode the mail message in MIME
            If Not .Encode Then
                Return False
            End If
        End With

        'If Encode returns True the file should exist already.
        If File.Exists(FilePath) Then
            Return True
        Else
            Return False
        End If
    End Function

    'B2Proposal() - returns an EM type B2 mail proposal command
    Public Function B2Proposal() As String
        ' Each step must succeed for the next to run. An empty mid (length 0 is False) skips them
        ' all. The header is built, then the image is encoded, then it is compressed with the "1"
        ' option. With mid "ABC", a 1200-byte image and an 800-byte compressed image, the result
        ' is "FC EM ABC 1200 800 0".
        If (Mid.Length) AndAlso (MakeB2Header) AndAlso (EncodeB2Message) AndAlso (Compress(True)) Then
            Return "FC EM " & Mid & " " & binUncompressed.Length.ToString & " " & binCompressed.Length.ToString & " 0"
        Else
            Return ""
        End If
    End Function

    'BinaryInput(b) - state machine to assemble compressed data from a binary stream
    Public Function BinaryInput(ByVal b As Byte) As Integer
        ' Static locals keep their values between calls for this instance and hold the receiver's
        ' progress through a frame. The return value is 2 at the end of the header or of a data
        ' block, 1 when the checksum matches, -1 for a byte other than STX or EOT at a block
        ' start, -2 for a bad checksum, and 0 otherwise.
        Static sb As New StringBuilder
        Static nCompressSize As Integer = 100000
        Static nBytesInBlock As Integer
        Static strOffset As String
        Static nCheckSum As Integer
        Static nBytesInCompressedImage As Integer

        Select Case state
            Case DecodeState.GetStartOfHeader
                ' Bytes before SOH are ignored. SOH resets the per-frame values and allocates
                ' 100001 bytes for the compressed data.
                If b = SOH Then
                    sb.Length = 0
                    strOffset = ""
                    nCheckSum = 0
                    Progress = 0
                    ReDim binCompressed(nCompressSize)
                    state = DecodeState.GetHeaderCount
                End If
            Case DecodeState.GetHeaderCount
                ' The header count byte is stored but framing is driven by the NUL terminators.
                nBytesInCompressedImage = b
                state = DecodeState.GetSubject

            Case DecodeState.GetSubject
                ' A non-zero byte is True, so bytes are appended until the NUL terminator.
                If b Then
                    sb.Append(Chr(b))
                Else
                    Subject = sb.ToString
                    If Subject = "" Then Subject = "---"
                    state = DecodeState.GetOffset
                End If

            Case DecodeState.GetOffset
                ' The offset digits are collected until NUL. Return value 2 marks the end of the
                ' header block.
                If b Then
                    strOffset &= Chr(b)
                Else
                    state = DecodeState.GetStartOfBlock
                    Return 2
                End If

            Case DecodeState.GetStartOfBlock
                If b = STX Then
                    state = DecodeState.GetBlockCount
                ElseIf b = EOT Then
                    state = DecodeState.GetChecksum
                Else
                    Return -1
                End If

            Case DecodeState.GetBlockCount
                nBytesInBlock = b
                ' A count byte of 0 stands for a 256-byte block.
                If nBytesInBlock = 0 Then nBytesInBlock = 256
                state = DecodeState.GetDataBlock

            Case DecodeState.GetDataBlock
                binCompressed(Progress) = b
                nCheckSum += b
                Progress += 1
                ' The buffer grows by 10000 when Progress passes its upper bound, so the next byte
                ' always has room.
                If Progress > UBound(binCompressed) Then
                    nCompressSize = nCompressSize + 10000
                    ReDim Preserve binCompressed(nCompressSize)
                End If
                nBytesInBlock -= 1
                If nBytesInBlock = 0 Then
                    state = DecodeState.GetStartOfBlock
                    Return 2
                Else
                    Return 0
                End If

            Case DecodeState.GetChecksum
                ' Trims binCompressed to exactly the Progress bytes received. Decompress then
                ' writes out only the real data.
                ReDim Preserve binCompressed(Progress - 1)
                ' Same two's-complement checksum as FormatForBinaryTransmission, compared with the
                ' received byte.
                nCheckSum = (nCheckSum And &HFF) * -1 And &HFF
                If b = nCheckSum Then
                    Return 1
                Else
                    Return -2
                End If
        End Select
    End Function

    'B2Output() - returns the binary image for B2 protocol
    Public Function B2Output(ByVal nOffset As Integer) As Byte()
        ' On failure a single zero byte is returned instead of the framed image.
        If FormatForBinaryTransmission(nOffset) Then
            Return binFormatted
        Else
            Return New Byte(0) {}
        End If
    End Function

    'Decompress(bCRC) - Decompresses an image using the B2Compress program
    Public Function Decompress(ByVal bCRC As Boolean) As Boolean
        Dim outfile As BinaryWriter
        Dim infile As BinaryReader
        Dim filestream As FileStream
        Dim sFileToExpand As String
        Dim sTemp As String
        ' Decompress writes binCompressed to a temporary file, runs the external program hidden
        ' with a 30-second wait, and reads the output into binUncompressed. Both temporary files
        ' are then deleted. Each failure returns False, and some also log and show a message box.
        ReDim binUncompressed(0)

' The GoTo loop repeats until neither candidate file exists in the current directory.
FindTempFiles:
        'Find 2 unique compression/uncompression file names
        'If one exists, they both more than likely exist. Try new names.
        sTemp = GetNewRandomMid.Substring(0, 7)
        ' Both names share the same 7 characters of a new random mid and differ only in the C or U
        ' prefix.
        sFileToExpand = "C" & sTemp & ".tmp"
        sTemp = "U" & sTemp & ".tmp"
        If File.Exists(sFileToExpand) Or File.Exists(sTemp) Then
            GoTo FindTempFiles
        End If

        'Write the compressed byte array to disk
        filestream = New FileStream(sFileToExpand, FileMode.Create)
        outfile = New BinaryWriter(filestream)
        Try
            outfile.Write(binCompressed)
        Catch
            outfile.Close()
            File.Delete(sFileToExpand)
            Return False
        End Try
        outfile.Close()
        filestream.Close()

        'Delete the uncompressed destination file
        Try
            File.Delete(sTemp)
        Catch
        End Try

        'Decompress the temporary file.
        Try
            If bCRC Then
                ' bCRC selects between the "d1" and "d" commands. True waits for the program to
                ' exit, up to 30000 ms.
                Shell("B2Compress d1 " & sFileToExpand & " " & sTemp, AppWinStyle.Hide, True, 30000)
            Else
                Shell("B2Compress d " & sFileToExpand & " " & sTemp, AppWinStyle.Hide, True, 30000)
            End If
        Catch e As Exception
            ErrorLog.Write("Protocls [720] " & e.ToString)
            MsgBox("[720] FATAL ERROR: Unable to access B2Compress.exe", MsgBoxStyle.Exclamation)
            Return False
        End Try
        'Read back the uncompressed temp file back into binUncompressed
        If File.Exists(sTemp) Then
            Try
                filestream = New FileStream(sTemp, FileMode.Open)
                infile = New BinaryReader(filestream)
                ' ReadBytes returns a new array of the file's length, which replaces the one sized
                ' here.
                ReDim binUncompressed(filestream.Length - 1)
                binUncompressed = infile.ReadBytes(filestream.Length)
            Catch e As Exception
                If infile IsNot Nothing Then infile.Close()
                filestream.Close()
                File.Delete(sFileToExpand)
                File.Delete(sTemp)
                infile = Nothing
                filestream = Nothing
                ErrorLog.Write("Protocls [721] " & e.ToString)
                MsgBox("[721] FATAL ERROR: Unable to complete message decompression", MsgBoxStyle.Exclamation)
                Return False
            End Try
            infile.Close()
            filestream.Close()
        Else
            Return False
        End If

        'Delete both the compressed and uncompressed temporary files.
        Try
            ' Errors here return False even though binUncompressed already holds the result.
            File.Delete(sFileToExpand)
            File.Delete(sTemp)
        Catch e As Exception
            ErrorLog.Write("Protocls [722] " & e.ToString)
            MsgBox("[722] FATAL ERROR: Unable to delete temporary compression files", MsgBoxStyle.Exclamation)
            Return False
        End Try
        Return True
    End Function

    'Compress(bCRC) - Compresses an image using the B2Compress program
    Public Function Compress(ByVal bCRC As Boolean) As Boolean
        Dim infile As BinaryReader
        Dim outfile As BinaryWriter
        Dim newFileStream As FileStream
        Dim sCompressedFile As String
        Dim sUnCompressedFile As String
        Dim sTemp As String
        ' Mirror of Decompress. binUncompressed goes to the U file, the program writes the C file,
        ' and the C file is read back into binCompressed.
        ReDim binCompressed(0)

FindTempFiles:
        'Find 2 unique compression/uncompression file names
        'If one exists, they both more than likely exist. Try new names.
        sTemp = GetNewRandomMid.Substring(0, 7)
        sCompressedFile = "C" & sTemp & ".tmp"
        sUnCompressedFile = "U" & sTemp & ".tmp"
        ' The same retry as in Decompress picks a fresh pair of names until neither file exists.
        If File.Exists(sCompressedFile) Or File.Exists(sUnCompressedFile) Then
            GoTo FindTempFiles
        End If

        'Write the uncompressed byte array to disk
        newFileStream = New FileStream(sUnCompressedFile, FileMode.Create)
        outfile = New BinaryWriter(newFileStream)
        Try
            outfile.Write(binUncompressed)
        Catch
            outfile.Close()
            File.Delete(sUnCompressedFile)
            Return False
        End Try
        outfile.Close()
        newFileStream.Close()

        'Delete the compressed destination file
        Try
            File.Delete(sCompressedFile)
        Catch
        End Try

        'Compress the temporary file.
        Try
            If bCRC Then
                ' bCRC selects between the "e1" and "e" commands. B2Proposal always passes True.
                Shell("B2Compress e1 " & sUnCompressedFile & " " & sCompressedFile, AppWinStyle.Hide, True, 30000)
            Else
                Shell("B2Compress e " & sUnCompressedFile & " " & sCompressedFile, AppWinStyle.Hide, True, 30000)
            End If
        Catch e As Exception
            ReDim binCompressed(0)
            ErrorLog.Write("Protocls [710] " & e.ToString)
            MsgBox("[710] FATAL ERROR: Unable to access B2Compress.exe", MsgBoxStyle.Exclamation)
            Return False
        End Try

        'Read back the compressed temp file back into binCompressed
        Try
            newFileStream = New FileStream(sCompressedFile, FileMode.Open)
            infile = New BinaryReader(newFileStream)
            ' If the output file is missing, opening it throws and the Catch returns False.
            ReDim binCompressed(newFileStream.Length - 1)
            binCompressed = infile.ReadBytes(newFileStream.Length)
        Catch e As Exception
            If infile IsNot Nothing Then infile.Close()
            newFileStream.Close()
            ErrorLog.Write("Protocls [711] " & e.ToString)
            MsgBox("[711] FATAL ERROR: Unable to complete message compression", MsgBoxStyle.Exclamation)
            Return False
        End Try
        infile.Close()
        newFileStream.Close()

        'Delete both the compressed and uncompressed temporary files.
        Try
            File.Delete(sCompressedFile)
            File.Delete(sUnCompressedFile)
        Catch e As Exception
            ErrorLog.Write("Protocls [712] " & e.ToString)
            MsgBox("[712] FATAL ERROR: Unable to delete temporary compression files", MsgBoxStyle.Exclamation)
            Return False
        End Try
        Return True
    End Function
#End Region

#Region " Section for editing proposal routines. "

    'This subroutine parses the binUncompressed image in order to extract
    'the inbound message attributes (header, attachment and body counts) and files
    Public Function DecodeB2Message() As Boolean

        ' Parses binUncompressed in the layout EncodeB2Message produces. Header lines run up to
        ' the first empty line, the body is exactly the "Body:" count of bytes, and each
        ' attachment is CRLF plus its "File:" size in bytes. Any parse error returns False.
        Dim n As Integer
        Dim nIndex As Integer

        ' The guard is on binCompressed, so it needs a received or compressed image of at least 11
        ' bytes.
        If UBound(binCompressed) < 10 Then Return False
        Try
            Dim sb As New StringBuilder()
            Dim fileNames, sizes As Collection
            Dim c As Byte

            fileNames = New Collection
            sizes = New Collection

            'Get the header info from the 1st header block
            For Each c In binUncompressed
                ' nIndex counts the bytes consumed, including the current one. At the blank line
                ' it stops just past that line's CR, at the index of its LF.
                nIndex += 1
                Select Case c
                    ' LF is skipped. CR ends a line and triggers the match below.
                    Case 10
                    Case 13
                        ' Matching uses an uppercased copy, but values are cut from the original
                        ' text so their case is kept. The mid is the one exception and is taken
                        ' from the uppercased copy.
                        Dim s As String = sb.ToString.ToUpper
                        ' An empty line ends the header. This depends on the CRLF order, so the LF
                        ' before the blank line's CR has already been skipped.
                        If s = "" Then Exit For
                        If s.IndexOf("MID:") = 0 Then
                            Mid = Trim(s.Substring(4))
                        ElseIf s.IndexOf("DATE:") = 0 Then
                            MessageDate = CDate(Trim(sb.ToString.Substring(5)))
                        ElseIf s.IndexOf("FROM:") = 0 Then
                            From = Trim(sb.ToString.Substring(5))
                        ElseIf s.IndexOf("TO:") = 0 Then
                            ToAddresses.Add(Trim(sb.ToString.Substring(3)))
                        ElseIf s.IndexOf("CC:") = 0 Then
                            CcAddresses.Add(Trim(sb.ToString.Substring(3)))
                        ElseIf s.IndexOf("BODY:") = 0 Then
                            ' n temporarily holds the body length. The For below reads it for its
                            ' upper bound before reusing n as the loop index.
                            n = CType(s.Substring(5), Integer)
                        ElseIf s.IndexOf("FILE:") = 0 Then
                            ' For "File: 123 a.txt", v(1) is "123" and the name starts at 7+3 =
                            ' 10, just after "File: 123 ".
                            Dim v() As String = s.Split(" ")
                            fileNames.Add(Trim(sb.ToString.Substring(7 + v(1).Length)))
                            sizes.Add(CType(v(1), Integer))
                        End If
                        sb.Length = 0
                    Case Else
                        sb.Append(Chr(c))
                End Select
            Next

            'get the message and check for more attachments
            sb.Length = 0
            ' Starts one past the blank line's LF. With nIndex 40 and a 5-byte body it reads bytes
            ' 41 to 45 and leaves n at 46, the first byte after the body.
            For n = nIndex + 1 To nIndex + n
                sb.Append(Chr(binUncompressed(n)))
            Next
            Body = sb.ToString
            ' With no attachments, any bytes after the body are left unread.
            If fileNames.Count = 0 Then Return True

            'Collect the attachments
            Dim finfo As MessageAttachment
            For x As Integer = 1 To fileNames.Count
                finfo = New MessageAttachment
                finfo.FileName = CType(fileNames.Item(x), String)
                finfo.FileSize = CType(sizes.Item(x), String)
                Dim nFileSize As Integer = CType(sizes.Item(x), Integer)
                ' The size must fit in what remains after the 2-byte CRLF separator. Otherwise the
                ' whole decode returns False.
                If nFileSize < 0 OrElse nFileSize > binUncompressed.Length - (n + 2) Then Return False
                ReDim finfo.FileImage(nFileSize - 1)
                ' Skips the CRLF that EncodeB2Message writes before each attachment.
                n += 2
                For nIndex = 0 To nFileSize - 1
                    finfo.FileImage(nIndex) = binUncompressed(n)
                    n += 1
                Next
                Attachments.Add(finfo)
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

End Class
