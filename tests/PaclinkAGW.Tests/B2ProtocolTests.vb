''' <summary>
''' B2F forwarding (B2Protocol) driven as InitialProtocol drives it, against a peer scripted in the
''' test: the F> checksum, the FS answers, blocks of five, turns (FF/FQ), MIDs already seen, error
''' paths and a whole exchange.
''' </summary>
Public Class B2ProtocolTests

    ''' <summary>
    ''' The link and its display: keeps what the protocol sends and whether it asked to disconnect.
    ''' </summary>
    Private Class Link
        Implements IChannel, IDisplay

        ''' <summary>
        ''' Every byte the protocol hands to either DataToSend overload is appended here in order;
        ''' Take reads it incrementally rather than clearing it.
        ''' </summary>
        Public Sent As New List(Of Byte)
        ''' <summary>
        ''' Set only by Disconnect, so the tests can check whether the protocol ended the session.
        ''' </summary>
        Public Disconnected As Boolean
        ''' <summary>
        ''' These add up the counts the protocol reports through IDisplay; once every accepted image
        ''' has arrived, the whole-exchange test expects the two totals to be equal.
        ''' </summary>
        Public ToReceive, Received As Integer
        ''' <summary>
        ''' The number of bytes in Sent that Take has already returned.
        ''' </summary>
        Private nTaken As Integer

        ''' <summary>The bytes sent since the last call.</summary>
        Public Function Take() As Byte()
            ' Skips what earlier calls returned, so each assertion sees only the output produced
            ' since the last one; if nothing new was sent, the array is empty.
            Dim bin() As Byte = Sent.Skip(nTaken).ToArray
            nTaken = Sent.Count
            Return bin
        End Function

        ''' <summary>
        ''' Splits on CR alone and drops empty entries, so a trailing CR gives no empty string: "FS
        ''' +Y" &amp; CR gives {"FS +Y"}. It calls Take, so reading the lines consumes that output.
        ''' </summary>
        Public Function Lines() As String()
            Return GetString(Take).Split(New Char() {ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        Public Sub DataToSend(ByVal sData As String) Implements IChannel.DataToSend
            ' Converts the string with GetBytes and passes it to the byte overload, so both paths
            ' end in Sent.
            DataToSend(GetBytes(sData))
        End Sub
        Public Sub DataToSend(ByVal binBytes() As Byte) Implements IChannel.DataToSend
            Sent.AddRange(binBytes)
        End Sub
        Public Sub Disconnect() Implements IChannel.Disconnect
            ' Only records the request; nothing is closed.
            Disconnected = True
        End Sub
        Public Sub BytesToReceive(ByVal n As Integer) Implements IDisplay.BytesToReceive
            ToReceive += n
        End Sub
        Public Sub BytesReceived(ByVal n As Integer) Implements IDisplay.BytesReceived
            Received += n
        End Sub

        Public ReadOnly Property ChannelType As IChannelType Implements IChannel.ChannelType
        Public Property LocalCallsign As String = "N0ABC" Implements IChannel.LocalCallsign
        Public Property RemoteCallsign As String = "N0CMS" Implements IChannel.RemoteCallsign
        Public Property Directory As String Implements IChannel.Directory
        Public ReadOnly Property Display As IDisplay Implements IChannel.Display
            Get
                ' The link is its own display, so the byte counts the protocol reports land on the
                ' same object the test reads.
                Return Me
            End Get
        End Property
        ''' <summary>
        ''' Defaults to WL2KOnly; the inbound test changes it to Keyboard before building a fresh
        ''' InitialProtocol.
        ''' </summary>
        Public Property ForwardingMode As IForwardingMode = IForwardingMode.WL2KOnly Implements IChannel.ForwardingMode
        ''' <summary>
        ''' The inbound test expects "[Test-1.0-B2FIHM$]", which is this tag followed by the feature
        ''' letters and brackets.
        ''' </summary>
        Public ReadOnly Property SIDTag As String = "Test-1.0-" Implements IChannel.SIDTag
        Public Property Enabled As Boolean Implements IChannel.Enabled
        Public Property Listen As Boolean Implements IChannel.Listen
        Public Property ChannelName As String Implements IChannel.ChannelName
        Public Property Priority As Integer Implements IChannel.Priority
        Public ReadOnly Property State As IStates Implements IChannel.State
        Public Property PacketLength As Integer Implements IChannel.PacketLength
        Public Property MaxFrames As Integer Implements IChannel.MaxFrames
        Public Property ConnectScript As String() Implements IChannel.ConnectScript
        Public Property InactivityTimeout As Integer Implements IChannel.InactivityTimeout
        Public Property ScriptTimeout As Integer Implements IChannel.ScriptTimeout
        Public Property AGWPEPort As Integer Implements IChannel.AGWPEPort
        Public Property RemoteHost As String Implements IChannel.RemoteHost
        Public Property RemotePort As Integer Implements IChannel.RemotePort
        Public Property Password As String Implements IChannel.Password
        Public Property IPConnection As String Implements IChannel.IPConnection
        Public Property SoundCard As String Implements IChannel.SoundCard
        Public Property CtrlPort As String Implements IChannel.CtrlPort
        Public Property PTT As String Implements IChannel.PTT
        Public Property XmtLevel As Integer Implements IChannel.XmtLevel
        Public Property RDFTMode As Integer Implements IChannel.RDFTMode
        Public Property RejectLimit As Integer Implements IChannel.RejectLimit
        Public Property DeferLimit As Integer Implements IChannel.DeferLimit
        Public Property LocalTRdelay As Integer Implements IChannel.LocalTRdelay
        Public Property BusyDetectThreshold As Integer Implements IChannel.BusyDetectThreshold
        ''' <summary>
        ''' The members from here down are empty, so any call to them has no effect in these tests.
        ''' </summary>
        Public Sub Initialize(Optional ByVal Filename As String = "") Implements IChannel.Initialize
        End Sub
        Public Function Connect() As Boolean Implements IChannel.Connect
        End Function
        Public Function Listening() As Boolean Implements IChannel.Listening
        End Function
        Public Sub DataFromTNC(ByVal binBytes() As Byte) Implements IChannel.DataFromTNC
        End Sub
        Public Sub CloseChannel() Implements IChannel.CloseChannel
        End Sub
        Public Sub SaveChannelToFile() Implements IChannel.SaveChannelToFile
        End Sub
        Public Sub Initialize(ByVal Channel As IChannel) Implements IDisplay.Initialize
        End Sub
        Public Sub KeyboardEnabled(ByVal bEnabled As Boolean) Implements IDisplay.KeyboardEnabled
        End Sub
        Public Sub DataToDisplay(ByVal sData As String, Optional ByVal sTag As String = " ", Optional ByVal bNoNewLine As Boolean = False, Optional ByVal sColor As String = "RED") Implements IDisplay.DataToDisplay
        End Sub
        Public Sub StatusToDisplay(ByVal sStatus As String) Implements IDisplay.StatusToDisplay
        End Sub
        Public Sub View() Implements IDisplay.View
        End Sub
        Public Sub Invisible() Implements IDisplay.Invisible
        End Sub
        Public Sub CloseDisplay() Implements IDisplay.CloseDisplay
        End Sub
        Public Sub BytesToSend(ByVal n As Integer) Implements IDisplay.BytesToSend
        End Sub
        Public Sub BytesSent(ByVal n As Integer) Implements IDisplay.BytesSent
        End Sub
        Public Sub LogStats() Implements IDisplay.LogStats
        End Sub
        Public Sub Clear() Implements IDisplay.Clear
        End Sub
    End Class

    ''' <summary>A data folder of the link's own (the router of another test polls the shared one).</summary>
    Private Function NewLink() As Link
        DataFolder()
        ' Each link gets a GUID-named folder under the temp path, so tests never share Pending or
        ' In Process. The trailing "/" lets callers append subfolder names directly, as NewLink
        ' and Pending do.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "b2-" & Guid.NewGuid.ToString("N")) & "/"
        Directory.CreateDirectory(sDir & "Pending")
        Directory.CreateDirectory(sDir & "In Process")
        Return New Link With {.Directory = sDir}
    End Function

    ''' <summary>Writes a message as the post-office program leaves it; returns its MID.</summary>
    Private Function WriteMessage(ByVal sFolder As String, ByVal sBody As String, Optional ByVal binFile() As Byte = Nothing) As String
        ' One MID serves as both the file name and the Message-ID, so Load, Pending and the
        ' received copies can all be found by MID alone.
        Dim sMid As String = GetNewRandomMid()
        Directory.CreateDirectory(sFolder)
        Dim m As New MIMEEncode
        m.MIMEFileName = sFolder & "\" & sMid & ".mime"
        m.HdrMsgID = sMid
        m.HdrFrom = "<N0ABC@winlink.org>"
        m.HdrTo = "<N0DEF@winlink.org>"
        m.HdrSubject = "Subject " & sMid
        m.HdrUTCDate = Date.UtcNow
        m.MsgBody = sBody
        ' An attachment is added only when bytes are given; the other messages are text only.
        If binFile IsNot Nothing Then m.AddAttachment("data.bin", binFile)
        ' Fails the test here if encoding fails, rather than later at Load.
        Assert.True(m.Encode)
        Return sMid
    End Function

    Private Function Load(ByVal sFolder As String, ByVal sMid As String) As EMessage
        Dim EM As New EMessage(Me, sFolder)
        ' The path is built the same way WriteMessage builds it, from folder and MID.
        Assert.True(EM.LoadFromFile(sFolder & "\" & sMid & ".mime"))
        Return EM
    End Function

    ''' <summary>Body and attachments (name and bytes) of a MIME file.</summary>
    Private Function Content(ByVal sFile As String) As String
        Dim d As New MIMEDecode
        Assert.True(d.Decode(sFile))
        Dim s As String = d.sMsgBody
        ' Attachments are numbered from 1 to nAttachmentCount; each adds "|", its entry d(i), "|"
        ' and the Base64 of its bytes, so two files compare equal only if their body and every
        ' attachment match.
        For i As Integer = 1 To d.nAttachmentCount
            s &= "|" & d(i) & "|" & Convert.ToBase64String(d.AttachmentImage(i))
        Next
        Return s
    End Function

    ''' <summary>Content of the message as EMessage writes it after loading it from sFile.</summary>
    Private Function Expected(ByVal sFile As String) As String
        ' The sender's file is loaded and saved through EMessage first, so the comparison with the
        ' received copy ignores whatever EMessage changes when it writes a file.
        Dim EM As New EMessage(Me, "")
        Assert.True(EM.LoadFromFile(sFile))
        ' GetTempFileName creates an empty file, which SaveToFile then writes over.
        Dim sCopy As String = Path.GetTempFileName
        Assert.True(EM.SaveToFile(sCopy))
        Return Content(sCopy)
    End Function

    ''' <summary>The F> line for proposal lines, computed here from the rule.</summary>
    Private Function FLine(ByVal sProposals As IEnumerable(Of String)) As String
        Dim nSum As Integer
        For Each s As String In sProposals
            For Each c As Char In s & vbCr
                ' Adds the character code of every proposal character, plus one CR per proposal
                ' line.
                nSum += AscW(c)
            Next
        Next
        ' Mod binds tighter than minus, so this is 256 - (nSum Mod 256), reduced again mod 256.
        ' For example, a sum of 499 leaves 243 and gives 13, written "0D"; a sum divisible by 256
        ' gives 256 Mod 256 = 0, written "00".
        Return "F> " & ((256 - nSum Mod 256) Mod 256).ToString("X2")
    End Function

    ''' <summary>The peer's side of receiving: decodes the images back to back and saves them.</summary>
    Private Function ReceiveImages(ByVal bin() As Byte, ByVal sFolder As String) As List(Of String)
        Dim mids As New List(Of String)
        Directory.CreateDirectory(sFolder)
        Dim EM As New EMessage(Me, sFolder)
        ' Images are fed one byte at a time, so message boundaries are found inside the stream the
        ' way the protocol must find them.
        For Each b As Byte In bin
            Dim n As Integer = EM.BinaryInput(b)
            ' A negative result means the image was rejected, which fails the test.
            Assert.True(n >= 0)
            ' A result of 1 means a whole message has arrived. It is decompressed, decoded and
            ' saved, and a new EMessage takes the next image.
            If n = 1 Then
                Assert.True(EM.Decompress(True) AndAlso EM.DecodeB2Message)
                Assert.True(EM.SaveToFile(sFolder & "\" & EM.Mid & ".mime"))
                mids.Add(EM.Mid)
                EM = New EMessage(Me, sFolder)
            End If
        Next
        Return mids
    End Function

    Private Function Pending(ByVal l As Link) As String()
        ' Backslashes are turned into "/" first, so the MID is extracted correctly whether or not
        ' "\" is a path separator. Sorting allows comparison that does not depend on order.
        Return Directory.GetFiles(l.Directory & "Pending").Select(Function(s) Path.GetFileNameWithoutExtension(s.Replace("\", "/"))).OrderBy(Function(s) s).ToArray
    End Function

    Private Shared Function Text(ByVal s As String) As Byte()
        ' Test text is written with LF line endings; the protocol's lines end in CR.
        Return GetBytes(s.Replace(vbLf, vbCr))
    End Function

    <Fact>
    Public Sub WholeExchangeSendsAndReceivesTwoMessagesEach()
        Dim l As Link = NewLink()
        Dim sPeer As String = l.Directory & "peer"
        ' The fixed seed keeps the attachment and the long text the same on every run.
        Dim rnd As New Random(6)
        Dim binFile(2999) As Byte
        rnd.NextBytes(binFile)
        ' Two hundred distinct lines give a body much longer than the other messages.
        Dim sLong As String = String.Join(vbCrLf, Enumerable.Range(1, 200).Select(Function(i) "Line " & i & " of a long text, " & rnd.Next))
        Dim outMids() As String = {WriteMessage(l.Directory & "Pending", "Short text"), _
            WriteMessage(l.Directory & "Pending", "See attached", binFile)}
        Dim inMids() As String = {WriteMessage(sPeer, sLong), WriteMessage(sPeer, "Binary inside", binFile), WriteMessage(sPeer, "Seen")}
        ' Recording the third peer MID as already received makes the protocol refuse it, giving
        ' the "-" in "FS ++-" below.
        MidsSeen.RecordReceivedMid(inMids(2))

        ' InitialProtocol hands over after the peer's SID and prompt; the calling side proposes first.
        Dim ip As New InitialProtocol
        ip.Initialize(l)
        ' An outbound connection to the remote callsign; the peer's SID and its "CMS>" prompt
        ' follow.
        ip.LinkState(IConnection.OutboundConnection, "N0CMS")
        ip.ChannelInput(Text("[WL2K-2.0-B2FWIHJM$]" & vbLf & "CMS>" & vbLf))
        Dim sLines() As String = l.Lines
        ' The MID is the third space-separated field of an "FC EM" line. Both lists are sorted
        ' before comparing, so proposal order does not matter.
        Dim fc() As String = sLines.Where(Function(s) s.StartsWith("FC EM ")).ToArray
        Assert.Equal(outMids.OrderBy(Function(s) s), fc.Select(Function(s) s.Split(" "c)(2)).OrderBy(Function(s) s))
        ' The F> line must come last and carry the checksum of exactly the FC lines sent.
        Assert.Equal(FLine(fc), sLines.Last)

        ' Both accepted: sent back to back, kept in Pending until the peer's next turn.
        ip.ChannelInput(Text("FS +Y" & vbLf))
        ' The images are compared in proposal order, unsorted, so they must be sent in the order
        ' proposed.
        Dim got As List(Of String) = ReceiveImages(l.Take, sPeer & "\got")
        Assert.Equal(fc.Select(Function(s) s.Split(" "c)(2)), got)
        For Each sMid As String In got
            Assert.Equal(Expected(l.Directory & "Pending\" & sMid & ".mime"), Content(sPeer & "\got\" & sMid & ".mime"))
        Next

        ' The peer's block: a MID already seen is refused; the accepted images arrive split anywhere.
        Dim props As New List(Of String)
        Dim images As New List(Of Byte)
        For Each sMid As String In inMids
            Dim EM As EMessage = Load(sPeer, sMid)
            ' As elsewhere in this file, B2Output is taken only after B2Proposal on the same
            ' EMessage.
            props.Add(EM.B2Proposal)
            ' The message already seen is proposed but sends no image, because the protocol will
            ' refuse it.
            If sMid <> inMids(2) Then images.AddRange(EM.B2Output(0))
        Next
        ip.ChannelInput(Text(String.Join(vbLf, props) & vbLf & FLine(props) & vbLf))
        ' Two accepted, the third refused.
        Assert.Equal({"FS ++-"}, l.Lines)
        ' The peer's proposals count as its turn, so the two messages we sent are now gone from
        ' Pending.
        Assert.Empty(Pending(l))
        ' The images are fed in 97-byte slices, so message and block boundaries fall in the middle
        ' of an input; Take simply returns fewer bytes at the end.
        For i As Integer = 0 To images.Count - 1 Step 97
            ip.ChannelInput(images.Skip(i).Take(97).ToArray)
        Next
        For i As Integer = 0 To 1
            ' Accepted messages are saved under In Process by MID, with the same content the peer
            ' holds.
            Assert.Equal(Expected(sPeer & "\" & inMids(i) & ".mime"), Content(l.Directory & "In Process\" & inMids(i) & ".mime"))
        Next
        Assert.Equal(l.ToReceive, l.Received)

        ' Nothing left: FF; the peer's FQ ends the session.
        Assert.Equal({"FF"}, l.Lines)
        ' Sending FF alone does not end the link; the peer's FQ does.
        Assert.False(l.Disconnected)
        ip.ChannelInput(Text("FQ" & vbLf))
        Assert.True(l.Disconnected)
    End Sub

    <Fact>
    Public Sub InboundStationGetsThePromptAndKeyboardModeStartsNoProtocol()
        ' A station other than the remote callsign: nothing pending for it, QTC 0.
        Dim l As Link = NewLink()
        Dim ip As New InitialProtocol
        ip.Initialize(l)
        ' The station is not the remote callsign, so nothing is pending for it.
        ip.LinkState(IConnection.InboundConnection, "N0XYZ")
        Assert.Equal({"[Test-1.0-B2FIHM$]", "N0CMS DE N0ABC QTC 0>"}, l.Lines)
        ' Keyboard mode: the station's SID starts no protocol and typed lines go out.
        l.ForwardingMode = IForwardingMode.Keyboard
        ' A fresh InitialProtocol is needed for the new ForwardingMode to take effect.
        ip = New InitialProtocol
        ip.Initialize(l)
        ip.LinkState(IConnection.InboundConnection, "N0CMS")
        ip.ChannelInput(Text("[FBB-1.0-B2FHM$]" & vbLf))
        ip.KeyboardInput("Hello")
        ' After the peer's SID, the only new line is the typed text, so no proposals or F> line
        ' were sent.
        Assert.Equal({"[Test-1.0-B2FIHM$]", "N0CMS DE N0ABC QTC 0>", "Hello"}, l.Lines)
    End Sub

    <Fact>
    Public Sub AnswersBlocksOfFiveAndTurns()
        Dim l As Link = NewLink()
        Dim sDir As String = l.Directory & "Pending"
        ' Six messages, so one is left over after the first block of five.
        Dim mids() As String = Enumerable.Range(1, 6).Select(Function(i) WriteMessage(sDir, "Message " & i)).ToArray
        Dim col As New Collection
        For Each sMid As String In mids
            col.Add(Load(sDir, sMid))
        Next
        Dim pt As New B2Protocol
        pt.Initialize(l, "N0CMS", col, False)
        Dim sLines() As String = l.Lines
        ' Five FC lines plus the F> line.
        Assert.Equal(6, sLines.Length)
        ' The block follows the collection's order.
        Assert.Equal(mids.Take(5), sLines.Take(5).Select(Function(s) s.Split(" "c)(2)))
        Assert.Equal(FLine(sLines.Take(5)), sLines(5))

        ' Refused: back to its sender through In Process and deleted; deferred: kept; !10: the image
        ' from offset 10; Y: whole.
        pt.ChannelInput(Text("FS -=!10+Y" & vbLf))
        Dim expected As New List(Of Byte)
        ' The answers map as follows: mids(0) is refused "-", mids(1) deferred "=", mids(2) "!10",
        ' mids(3) "+" and mids(4) "Y". So only mids(2) to mids(4) send images, and mids(2) starts
        ' at offset 10.
        For i As Integer = 2 To 4
            Dim EM As EMessage = Load(sDir, mids(i))
            EM.B2Proposal()
            expected.AddRange(EM.B2Output(If(i = 2, 10, 0)))
        Next
        ' The three images arrive back to back, with nothing sent between them.
        Assert.Equal(expected.ToArray, l.Take)
        Dim returned() As String = Directory.GetFiles(l.Directory & "In Process")
        ' Only the refused message produces a file, the rejection notice for its sender.
        Assert.Single(returned)
        Dim d As New MIMEDecode
        Assert.True(d.Decode(returned(0)))
        Assert.Contains("Rejected Message", d.sHeader)
        Assert.Contains("N0ABC@winlink.org", d.sHeader)
        ' Only the refused message has left Pending; the sent and deferred ones stay until the
        ' peer's FF.
        Assert.Equal(mids.Skip(1).OrderBy(Function(s) s), Pending(l))

        ' The peer's FF confirms the messages sent and gives the turn back: the sixth is proposed.
        pt.ChannelInput(Text("FF" & vbLf))
        ' After FF, the three sent messages are deleted. The deferred mids(1) stays, and so does
        ' mids(5), which is only proposed.
        Assert.Equal({mids(1), mids(5)}.OrderBy(Function(s) s), Pending(l))
        sLines = l.Lines
        ' One FC line plus its F> line.
        Assert.Equal(2, sLines.Length)
        Assert.StartsWith("FC EM " & mids(5) & " ", sLines(0))
        ' The peer defers the sixth and then has nothing to send, so the protocol has nothing more
        ' to propose and answers FQ.
        pt.ChannelInput(Text("FS =" & vbLf & "FF" & vbLf))
        Assert.Equal({"FQ"}, l.Lines)
        ' Deferred messages are never deleted; they stay for a later session.
        Assert.Equal({mids(1), mids(5)}.OrderBy(Function(s) s), Pending(l))
    End Sub

    <Theory>
    <InlineData("F>", "*** Proposal checksum error")>
    <InlineData("STX", "*** Message framing error")>
    <InlineData("EOT", "*** Message checksum error")>
    <InlineData("CRC", "*** Unable to decompress message {0}")>
    <InlineData("***", Nothing)>
    Public Sub ErrorsEndTheSession(ByVal sFault As String, ByVal sReply As String)
        Dim l As Link = NewLink()
        Dim sPeer As String = l.Directory & "peer"
        Dim sMid As String = WriteMessage(sPeer, "Some text to spoil")
        Dim EM As EMessage = Load(sPeer, sMid)
        Dim sProposal As String = EM.B2Proposal
        Dim bin() As Byte = EM.B2Output(0)
        ' The image starts with a header of 2 + bin(1) bytes. For example, bin(1) = 20 puts the
        ' first STX at offset 22.
        Dim h As Integer = 2 + bin(1)       'The first STX
        Select Case sFault
            ' Any byte other than STX there breaks the framing.
            Case "STX" : bin(h) = 9
            ' The last byte is the block checksum; adding 1 mod 256 makes it wrong.
            Case "EOT" : bin(bin.Length - 1) = CByte((bin(bin.Length - 1) + 1) And 255)
            Case "CRC"                      'Block checksum kept, CRC spoilt
                ' Adding 1 to one byte and subtracting 1 from the next (adding 255 mod 256) keeps
                ' the byte sum the same. The block checksum still passes, but the data no longer
                ' decompresses. For example, 10h,20h becomes 11h,1Fh.
                bin(h + 2) = CByte((bin(h + 2) + 1) And 255)
                bin(h + 3) = CByte((bin(h + 3) + 255) And 255)
        End Select

        Dim pt As New B2Protocol
        ' With Nothing to propose, the protocol sends nothing first and waits for the peer's
        ' block.
        pt.Initialize(l, "N0CMS", Nothing, True)
        Assert.Empty(l.Take)
        If sFault = "***" Then
            ' A line from the peer starting with "***" ends the session with no reply at all.
            pt.ChannelInput("*** Something went wrong")
        Else
            ' As InitialProtocol passes them: lines without their CR, then raw bytes.
            pt.ChannelInput(sProposal)
            ' In the F> case the checksum is computed over the proposal with "x" appended, so it
            ' cannot match what was received.
            pt.ChannelInput(FLine({sProposal & If(sFault = "F>", "x", "")}))
            If sFault <> "F>" Then
                ' The peer's one proposal is accepted before its image is spoilt.
                Assert.Equal({"FS +"}, l.Lines)
                pt.ChannelInput(bin)
            End If
        End If
        Assert.True(l.Disconnected)
        ' Each fault sends exactly one line, formatted with the MID for the decompress error, then
        ' disconnects.
        Assert.Equal(If(sReply Is Nothing, New String() {}, {String.Format(sReply, sMid)}), l.Lines)
        ' A failed message leaves no partial file in In Process.
        Assert.Empty(Directory.GetFiles(l.Directory & "In Process"))
    End Sub

End Class
