' A stand-in for the Winlink message server (CMS), written for this project; it is not the real server.
' One connection: the sign-in (telnet side) or the caller's callsign line (packet side), the SID and
' prompt, then the answering side of B2F. The caller speaks first: its SID, "; " comment lines, then a
' block of "FC EM" proposals closed by "F> <checksum>", or "FF". A block is answered with "FS" (a MID
' already held is refused) and the accepted messages are received and kept. Then this side proposes
' the caller's waiting messages (five at most) or says "FF". On the caller's "FF" it proposes the next
' block or says "FQ"; on "FQ" it closes. Each line sent and received is written to the console.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Class Session

    Const SOH As Integer = 1
    Const STX As Integer = 2
    Const EOT As Integer = 4

    Private client As TcpClient
    Private stream As NetworkStream
    Private bPacket As Boolean
    Private sTag As String
    Private sCall As String = ""
    Private buffer(4095) As Byte
    Private nBuffered As Integer
    Private nNext As Integer
    Private bSkipLF As Boolean
    ''' <summary>Files proposed in this session (not proposed again, so deferred ones end the turn).</summary>
    Private proposed As New List(Of String)
    ''' <summary>Files sent or refused: removed when the caller's next command shows the block went through.</summary>
    Private done As New List(Of String)

    Public Sub New(ByVal tcp As TcpClient, ByVal bPacketSide As Boolean)
        client = tcp
        stream = tcp.GetStream
        bPacket = bPacketSide
        sTag = If(bPacket, "packet:", "telnet:") & CType(tcp.Client.RemoteEndPoint, IPEndPoint).Port.ToString
    End Sub

    Public Sub Run()
        Dim bWait As Boolean = False
        Try
            Log("connected")
            If bPacket Then
                sCall = Mailbox(ReadLine())
            Else
                SendLine("Callsign :")
                sCall = Mailbox(ReadLine())
                SendLine("Password :")
                If Not CheckAccount(sCall, ReadLine(False)) Then
                    SendLine("*** Login failed: wrong callsign or password")
                    Return
                End If
            End If
            sTag &= " " & sCall
            SendLine("[CMS-1.0-B2FIHM$]")
            SendLine("CMS>")
            bWait = Forward()
        Catch ex As EndOfStreamException
            Log("closed by the caller")
        Catch ex As Exception
            Log("ended: " & ex.Message)
        Finally
            Close(bWait)
        End Try
    End Sub

    ''' <summary>The B2F exchange. True when it ended with this side's FQ.</summary>
    Private Function Forward() As Boolean
        Dim proposals As New List(Of String)
        Dim nSum As Integer
        Do
            Dim sLine As String = ReadLine()
            Dim sUp As String = sLine.ToUpperInvariant
            If sLine = "" OrElse sLine.StartsWith(";") OrElse (sLine.StartsWith("[") AndAlso sLine.EndsWith("]")) Then
                Continue Do
            ElseIf sLine.StartsWith("***") Then
                Return False
            End If
            RemoveDone()
            If sUp.StartsWith("FC") Then
                proposals.Add(sLine)
                For Each b As Byte In Latin1.GetBytes(sLine & vbCr)
                    nSum += b
                Next
            ElseIf sUp.StartsWith("F>") Then
                If proposals.Count = 0 OrElse Not ChecksumMatches(sLine.Substring(2), nSum) Then Fail("Proposal checksum error")
                ReceiveBlock(proposals)
                proposals.Clear()
                nSum = 0
                If Not Propose() Then SendLine("FF")
            ElseIf sUp.StartsWith("FF") Then
                If Not Propose() Then
                    SendLine("FQ")
                    Return True
                End If
            ElseIf sUp.StartsWith("FQ") Then
                Return False
            Else
                SendLine("Unknown command: " & sLine)
                SendLine("CMS>")
            End If
        Loop
    End Function

    Private Function ChecksumMatches(ByVal sHex As String, ByVal nSum As Integer) As Boolean
        Try
            Return ((nSum + Convert.ToInt32(sHex.Trim, 16)) And &HFF) = 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Answers a block of proposals with FS, then receives and keeps the accepted messages.</summary>
    Private Sub ReceiveBlock(ByVal proposals As List(Of String))
        Dim accepted As New List(Of String)
        Dim sAnswers As String = ""
        For Each sProposal As String In proposals
            Dim parts() As String = sProposal.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length >= 6 AndAlso parts(1).ToUpperInvariant = "EM" AndAlso Not accepted.Contains(parts(2)) _
                    AndAlso Not IsHeld(parts(2)) Then
                accepted.Add(parts(2))
                sAnswers &= "+"
            Else
                sAnswers &= "-"
            End If
        Next
        SendLine("FS " & sAnswers)
        For Each sMid As String In accepted
            Dim message() As Byte = Lzhuf.Decode(ReadMessage(sMid), True)
            If message Is Nothing Then Fail("Message " & sMid & " does not decompress")
            Log("kept " & sMid & " (" & message.Length.ToString & " bytes) for" & Store(sMid, message))
        Next
    End Sub

    ''' <summary>One message in B2 framing: SOH, length, title NUL, offset NUL, STX blocks, EOT checksum.</summary>
    Private Function ReadMessage(ByVal sMid As String) As Byte()
        Dim b As Integer = ReadByte()
        While b = 13 OrElse b = 10
            b = ReadByte()
        End While
        If b <> SOH Then Fail("Framing error in " & sMid)
        ReadByte()
        Dim sTitle As String = ReadField()
        Dim sOffset As String = ReadField()
        Dim image As New MemoryStream
        Dim nSum As Integer
        Do
            b = ReadByte()
            If b = EOT Then Exit Do
            If b <> STX Then Fail("Framing error in " & sMid)
            Dim n As Integer = ReadByte()
            If n = 0 Then n = 256
            For i As Integer = 1 To n
                b = ReadByte()
                image.WriteByte(CByte(b))
                nSum += b
            Next
        Loop
        If ((nSum + ReadByte()) And &HFF) <> 0 Then Fail("Checksum error in " & sMid)
        Log("< [" & sMid & " """ & sTitle & """ offset " & sOffset & ", " & image.Length.ToString & " bytes]")
        Return image.ToArray
    End Function

    Private Function ReadField() As String
        Dim s As String = ""
        Dim b As Integer = ReadByte()
        While b <> 0
            s &= ChrW(b)
            b = ReadByte()
        End While
        Return s
    End Function

    ''' <summary>
    ''' Proposes up to five waiting messages not proposed before in this session and sends the ones
    ''' the caller accepts. False when none remain.
    ''' </summary>
    Private Function Propose() As Boolean
        Dim files As New List(Of String)
        For Each sFile As String In Waiting(sCall)
            If files.Count < 5 AndAlso Not proposed.Contains(sFile) Then files.Add(sFile)
        Next
        If files.Count = 0 Then Return False
        proposed.AddRange(files)
        Dim messages As New List(Of Byte())
        Dim images As New List(Of Byte())
        Dim nSum As Integer
        For Each sFile As String In files
            messages.Add(File.ReadAllBytes(sFile))
            images.Add(Lzhuf.Encode(messages(messages.Count - 1), True))
            Dim sLine As String = "FC EM " & Path.GetFileNameWithoutExtension(sFile) & " " & _
                messages(messages.Count - 1).Length.ToString & " " & images(images.Count - 1).Length.ToString & " 0"
            SendLine(sLine)
            For Each b As Byte In Latin1.GetBytes(sLine & vbCr)
                nSum += b
            Next
        Next
        SendLine("F> " & ((-nSum) And &HFF).ToString("X2"))

        Dim sAnswer As String = ReadLine()
        While sAnswer = "" OrElse sAnswer.StartsWith(";")
            sAnswer = ReadLine()
        End While
        If sAnswer.StartsWith("***") Then Throw New IOException("the caller reported an error")
        If Not sAnswer.ToUpperInvariant.StartsWith("FS") Then Fail("FS expected")
        Dim s As String = sAnswer.Substring(2).Replace(" ", "").ToUpperInvariant
        Dim i As Integer = 0
        For n As Integer = 0 To files.Count - 1
            If i >= s.Length Then Fail("Too few answers in FS")
            Dim c As Char = s(i)
            i += 1
            Select Case c
                Case "+"c, "Y"c
                    SendMessage(files(n), messages(n), images(n), 0)
                Case "!"c, "A"c
                    Dim nStart As Integer = i
                    While i < s.Length AndAlso Char.IsDigit(s(i))
                        i += 1
                    End While
                    If i = nStart Then Fail("Bad offset in FS")
                    SendMessage(files(n), messages(n), images(n), Math.Min(CInt(s.Substring(nStart, i - nStart)), images(n).Length))
                Case "-"c, "N"c, "R"c
                    Log("refused " & Path.GetFileName(files(n)))
                    done.Add(files(n))
                Case "="c, "L"c, "H"c
                    Log("deferred " & Path.GetFileName(files(n)))
                Case Else
                    Fail("Bad answer in FS")
            End Select
        Next
        Return True
    End Function

    ''' <summary>Sends a compressed image in B2 framing as EMessage.B2Output does (250-byte blocks).</summary>
    Private Sub SendMessage(ByVal sFile As String, ByVal message() As Byte, ByVal image() As Byte, ByVal nOffset As Integer)
        Dim sTitle As String = "---"
        For Each s As String In HeaderValues(message, "Subject")
            If s <> "" Then sTitle = If(s.Length > 80, s.Substring(0, 80), s)
        Next
        Dim frame As New MemoryStream
        Dim head() As Byte = Latin1.GetBytes(sTitle & ChrW(0) & nOffset.ToString & ChrW(0))
        frame.WriteByte(SOH)
        frame.WriteByte(CByte(head.Length))
        frame.Write(head, 0, head.Length)
        Dim data As New List(Of Byte)
        If nOffset > 0 Then data.AddRange(New ArraySegment(Of Byte)(image, 0, Math.Min(6, image.Length)))
        data.AddRange(New ArraySegment(Of Byte)(image, nOffset, image.Length - nOffset))
        Dim nSum As Integer
        For nStart As Integer = 0 To data.Count - 1 Step 250
            Dim n As Integer = Math.Min(250, data.Count - nStart)
            frame.WriteByte(STX)
            frame.WriteByte(CByte(n))
            For i As Integer = nStart To nStart + n - 1
                frame.WriteByte(data(i))
                nSum += data(i)
            Next
        Next
        frame.WriteByte(EOT)
        frame.WriteByte(CByte((-nSum) And &HFF))
        stream.Write(frame.ToArray, 0, CInt(frame.Length))
        Log("> [" & Path.GetFileNameWithoutExtension(sFile) & " """ & sTitle & """ offset " & nOffset.ToString & ", " & _
            image.Length.ToString & " bytes]")
        done.Add(sFile)
    End Sub

    Private Sub RemoveDone()
        For Each sFile As String In done
            Remove(sFile)
            Log("removed " & Path.GetFileName(sFile))
        Next
        done.Clear()
    End Sub

    ''' <summary>Sends "*** reason" and ends the session.</summary>
    Private Sub Fail(ByVal sReason As String)
        SendLine("*** " & sReason)
        Throw New IOException(sReason)
    End Sub

    ''' <summary>
    ''' Closes the link. After this side's FQ it first waits (30 s at most) for the caller to disconnect;
    ''' otherwise it ends its sending side and reads until the caller closes (5 s at most), so that
    ''' nothing sent last is lost to a reset.
    ''' </summary>
    Private Sub Close(ByVal bWaitForCaller As Boolean)
        Try
            If Not bWaitForCaller Then client.Client.Shutdown(SocketShutdown.Send)
            client.ReceiveTimeout = If(bWaitForCaller, 30000, 5000)
            While stream.Read(buffer, 0, buffer.Length) > 0
            End While
        Catch
        End Try
        client.Close()
        Log("link closed")
    End Sub

    Private Function ReadByte() As Integer
        If nNext >= nBuffered Then
            nBuffered = stream.Read(buffer, 0, buffer.Length)
            nNext = 0
            If nBuffered <= 0 Then Throw New EndOfStreamException
        End If
        nNext += 1
        Return buffer(nNext - 1)
    End Function

    ''' <summary>A line ended by CR, LF or CR LF, without its ending.</summary>
    Private Function ReadLine(Optional ByVal bShow As Boolean = True) As String
        Dim s As String = ""
        Do
            Dim b As Integer = ReadByte()
            Dim bSkip As Boolean = bSkipLF AndAlso b = 10
            bSkipLF = (b = 13)
            If bSkip Then Continue Do
            If b = 13 OrElse b = 10 Then Exit Do
            s &= ChrW(b)
        Loop
        Log("< " & If(bShow, s, "(password)"))
        Return s
    End Function

    Private Sub SendLine(ByVal s As String)
        Log("> " & s)
        Dim bytes() As Byte = Latin1.GetBytes(s & vbCr)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Sub Log(ByVal s As String)
        Console.WriteLine(Format(Now, "HH:mm:ss") & " " & sTag & " " & s)
    End Sub

End Class
