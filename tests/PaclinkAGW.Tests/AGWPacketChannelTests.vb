Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' AGWPacketChannel as Main drives it, with the window's thread (this one) pumping its messages: a
''' whole session through the engine and message-server stand-ins, then its rules against an engine
''' played here (frame reassembly, packet length and max frames, connect script and its timeout).
''' </summary>
Public Class AGWPacketChannelTests

    ''' <summary>
    ''' One frame as the channel sent it, taken apart from the 36-byte header the engine side reads:
    ''' the kind character, the two 10-byte callsign fields and the data bytes that follow.
    ''' </summary>
    Private Class Frame
        Public Kind As Char
        Public CallFrom, CallTo As String
        Public Data() As Byte
    End Class

    ''' <summary>The engine's side of its TCP/IP interface on a loopback port, played by the test.</summary>
    Private Class Engine
        ''' <summary>
        ''' Every frame received so far, in arrival order. The reader thread adds to it and the test
        ''' thread reads it, so both lock on the list itself.
        ''' </summary>
        Public ReadOnly All As New List(Of Frame)
        ''' <summary>
        ''' Set by Open to the frame that follows the 'X' answer: the channel's connect request, 'C'
        ''' when direct or 'v' when via digipeaters.
        ''' </summary>
        Public ConnectFrame As Frame
        ''' <summary>Answer each 'Y' at once with no frames outstanding.</summary>
        Public AnswerY As Boolean = True
        ''' <summary>
        ''' The listener stops after its first accept, so each Engine serves exactly one channel
        ''' connection.
        ''' </summary>
        Private ReadOnly listener As New TcpListener(IPAddress.Loopback, FreePort())
        Private stream As NetworkStream
        ''' <summary>
        ''' Index of the next frame that Next hands out. Only the test thread reads or changes it.
        ''' </summary>
        Private nNext As Integer

        ''' <summary>
        ''' The listener is started and AGWHost and AGWTCPPort are pointed at it before any Connect,
        ''' so the channel finds the port already open. The background thread does not keep the test
        ''' process alive.
        ''' </summary>
        Public Sub New()
            listener.Start()
            AGWHost = "127.0.0.1"
            AGWTCPPort = CType(listener.LocalEndpoint, IPEndPoint).Port
            Dim th As New Thread(AddressOf Reader)
            th.IsBackground = True
            th.Start()
        End Sub

        Private Sub Reader()
            ' Write and Send need this stream. The tests only call them after Open has seen the
            ' channel's first frame, which means this line has already run.
            stream = listener.AcceptTcpClient.GetStream
            listener.Stop()
            Dim r As New BinaryReader(stream)
            Try
                Do
                    ' A closed stream makes ReadBytes return a short or empty array. Indexing that
                    ' array then throws, which ends the loop through the empty Catch.
                    Dim h() As Byte = r.ReadBytes(36)
                    Dim f As New Frame With {.Kind = ChrW(h(4)), .CallFrom = CallAt(h, 8), .CallTo = CallAt(h, 18)}
                    ' The data length is the Int32 at header offset 28. For example, the Int32 at
                    ' offset 28 of a 41-byte frame from Build holds 5, so 5 data bytes are read
                    ' after the header.
                    f.Data = r.ReadBytes(BitConverter.ToInt32(h, 28))
                    SyncLock All
                        All.Add(f)
                    End SyncLock
                    ' When AnswerY is set, each 'Y' query gets an Int32 0 reply, meaning no frames
                    ' outstanding, with the same From and To. DataGoesInFrames... clears AnswerY
                    ' and plays these replies itself.
                    If AnswerY And f.Kind = "Y"c Then Send("Y"c, f.CallFrom, f.CallTo, BitConverter.GetBytes(0))
                Loop
            Catch
            End Try
        End Sub

        Private Shared Function CallAt(ByVal h() As Byte, ByVal n As Integer) As String
            ' Turns the 10 bytes that start at offset n into a string through GetString.
            Return GetString(h.Skip(n).Take(10).ToArray)
        End Function

        ''' <summary>The next frame the channel sent.</summary>
        Public Function [Next](Optional ByVal nSeconds As Integer = 10) As Frame
            ' WaitFor pumps the window's messages while it waits, and fails the test if no new
            ' frame arrives within nSeconds. The lock is needed because the reader thread may be
            ' appending at the same time.
            WaitFor(Function()
                        SyncLock All
                            Return nNext < All.Count
                        End SyncLock
                    End Function, nSeconds)
            nNext += 1
            SyncLock All
                Return All(nNext - 1)
            End SyncLock
        End Function

        ''' <summary>The next frame of a kind, passing over others.</summary>
        Public Function Await(ByVal cKind As Char, Optional ByVal nSeconds As Integer = 10) As Frame
            Dim f As Frame
            Do
                ' Each frame passed over is still consumed, so a later Next will not return it.
                ' The nSeconds limit applies to each frame separately, not to the whole wait.
                f = [Next](nSeconds)
            Loop Until f.Kind = cKind
            Return f
        End Function

        Public Shared Function Build(ByVal cKind As Char, ByVal sFrom As String, ByVal sTo As String, ByVal binData() As Byte) As Byte()
            ' VB sizes the array by its upper bound, so 35 plus the length gives 36 header bytes
            ' plus the data. With 5 data bytes the array is 41 long: the length sits at bytes 28
            ' to 31 and the data at 36 to 40, and every byte not written stays zero.
            Dim bin(35 + binData.Length) As Byte
            bin(4) = CByte(AscW(cKind))
            GetBytes(sFrom).CopyTo(bin, 8)
            GetBytes(sTo).CopyTo(bin, 18)
            BitConverter.GetBytes(binData.Length).CopyTo(bin, 28)
            binData.CopyTo(bin, 36)
            Return bin
        End Function

        Public Sub Write(ByVal bin() As Byte)
            ' Locking here stops a 'Y' answer from the reader thread and a write from the test
            ' thread from interleaving inside one frame.
            SyncLock listener
                stream.Write(bin, 0, bin.Length)
            End SyncLock
        End Sub

        Public Sub Send(ByVal cKind As Char, ByVal sFrom As String, ByVal sTo As String, ByVal binData() As Byte)
            Write(Build(cKind, sFrom, sTo, binData))
        End Sub
    End Class

    ''' <summary>Pumps the window's messages until the condition holds (or fails the test).</summary>
    Private Shared Sub WaitFor(ByVal bDone As Func(Of Boolean), Optional ByVal nSeconds As Integer = 10)
        Dim dtEnd As Date = Now.AddSeconds(nSeconds)
        ' DoEvents delivers the channel's events, which are raised on this thread. The condition
        ' is tested once more after the deadline so the assert reports the final state.
        While Not bDone() And Now < dtEnd
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(10)
        End While
        Assert.True(bDone())
    End Sub

    Private Shared Function NewChannel(Optional ByVal sScript As String = Nothing) As AGWPacketChannel
        Window()
        AGWLocal = True
        ' PacketLength 64 and MaxFrames 2 are the limits the data test checks. A script is given
        ' as its lines joined by '|'.
        Dim c As New AGWPacketChannel With {.ChannelName = "packet", .LocalCallsign = "N0ABC", .RemoteCallsign = "N0CMS",
            .AGWPEPort = 1, .PacketLength = 64, .MaxFrames = 2, .ScriptTimeout = 10, .InactivityTimeout = 5,
            .ForwardingMode = IForwardingMode.Keyboard}
        If sScript IsNot Nothing Then c.ConnectScript = sScript.Split("|"c)
        c.Initialize()
        Return c
    End Function

    ''' <summary>Connects the channel and answers as the engine does, up to the connection report.</summary>
    Private Shared Function Open(ByVal c As AGWPacketChannel) As Engine
        Dim e As New Engine
        ' The handshake runs in order. 'G' is answered with a one-port list, and 'X' (registering
        ' N0ABC) is answered with a 1 byte. The connect request is then recorded, and a 'C'
        ' connection report is sent from the station that was called.
        Assert.True(c.Connect())
        e.Await("G"c)
        e.Send("G"c, "", "", GetBytes("1;Port1 test;" & Chr(0)))
        Assert.Equal("N0ABC", e.Await("X"c).CallFrom)
        e.Send("X"c, "N0ABC", "", {1})
        e.ConnectFrame = e.Next()
        ' The station the channel actually called. With a script this is the script's first hop,
        ' not RemoteCallsign.
        Dim sTo As String = e.ConnectFrame.CallTo
        e.Send("C"c, sTo, "N0ABC", GetBytes("*** CONNECTED With Station " & sTo & vbCr & Chr(0)))
        Return e
    End Function

    ''' <summary>Disconnects as Main does and answers as the engine does; returns the channel's 'd'.</summary>
    Private Shared Function Close(ByVal c As AGWPacketChannel, ByVal e As Engine) As Frame
        c.Disconnect()
        ' The channel's 'd' goes to the station it is linked to, so the engine's report names
        ' d.CallTo as the station.
        Dim d As Frame = e.Await("d"c)
        e.Send("d"c, d.CallTo, "N0ABC", GetBytes("*** DISCONNECTED From Station " & d.CallTo & vbCr & Chr(0)))
        WaitFor(Function() c.State = IStates.Disconnected)
        Return d
    End Function

    Private Shared Function LogText() As String
        ' The log for the current UTC date, which the tests search for text the channel received.
        Return File.ReadAllText(PaclinkLogsPath & "Paclink " & Format(Date.UtcNow, "yyyyMMdd") & ".log")
    End Function

    Private Shared ReadOnly rnd As New Random

    ''' <summary>A free loopback port below 32768 (TCPIPClient takes the port as a Short).</summary>
    Private Shared Function FreePort() As Integer
        Do
            ' Random.Next excludes its upper bound, so ports fall between 20000 and 31999. A port
            ' already in use makes Start throw, and another port is drawn.
            Dim n As Integer = rnd.Next(20000, 32000)
            Try
                Dim l As New TcpListener(IPAddress.Loopback, n)
                l.Start()
                l.Stop()
                Return n
            Catch
            End Try
        Loop
    End Function

    <Fact>
    Public Sub SessionThroughTheEngineStandInSendsAndReceives()
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "agw-" & Guid.NewGuid.ToString("N")) & "/"
        Directory.CreateDirectory(sRoot & "Pending")
        Directory.CreateDirectory(sRoot & "In Process")
        Directory.CreateDirectory(sRoot & "cms/mail/N0ABC")
        Directory.CreateDirectory(sRoot & "agw")
        Window()
        Dim sOut As String = GetNewRandomMid(), sIn As String = GetNewRandomMid()
        Dim m As New MIMEEncode With {.MIMEFileName = sRoot & "Pending\" & sOut & ".mime", .HdrMsgID = sOut,
            .HdrFrom = "<N0ABC@winlink.org>", .HdrTo = "<N0DEF@winlink.org>", .HdrSubject = "out", .HdrUTCDate = Date.UtcNow,
            .MsgBody = "Sent over packet"}
        Assert.True(m.Encode)
        ' An incoming message waiting in N0ABC's mailbox. Body: 8 matches the 8 characters of
        ' "Received".
        File.WriteAllText(sRoot & "cms/mail/N0ABC/" & sIn & ".b2", "Mid: " & sIn & vbCrLf & "Date: 2024/03/12 10:00" & vbCrLf &
            "Type: Private" & vbCrLf & "From: N0DEF" & vbCrLf & "To: N0ABC" & vbCrLf & "Subject: in" & vbCrLf & "Mbo: N0DEF" &
            vbCrLf & "Body: 8" & vbCrLf & vbCrLf & "Received")
        Dim nCms As Integer = FreePort(), nPacket As Integer = FreePort(), nEngine As Integer = FreePort()
        ' stations.txt maps N0CMS to nPacket, which is also the second port given to CMS.exe.
        File.WriteAllText(sRoot & "agw/stations.txt", "N0CMS 127.0.0.1:" & nPacket & vbLf)
        File.WriteAllText(sRoot & "agw/AGWPE.INI", "[MAIN]" & vbCrLf & "PORTS=1" & vbCrLf)
        File.WriteAllText(sRoot & "agw/PORT0.INI", "TYPE=TEST" & vbCrLf & "FREQUENCY=145.050" & vbCrLf)
        Dim sBin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim cms As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(sBin, "CMS.exe") & """ " & nCms & " " & nPacket & " " & sRoot & "cms") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim agw As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(sBin, "AGWPE.exe") & """ " & nEngine & " " & sRoot & "agw") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        cms.BeginOutputReadLine()
        agw.BeginOutputReadLine()
        Try
            For Each nPort As Integer In {nCms, nEngine}
                WaitFor(Function()
                            Try
                                Using t As New TcpClient("127.0.0.1", nPort)
                                End Using
                                Return True
                            Catch
                                Return False
                            End Try
                        End Function, 20)
            Next
            Dim c As AGWPacketChannel = NewChannel()
            c.ForwardingMode = IForwardingMode.WL2KOnly
            c.Directory = sRoot
            AGWHost = "127.0.0.1"
            AGWTCPPort = nEngine
            Assert.True(c.Connect())
            ' The wait also ends on LinkFailed, so a failed session shows up at the next assert
            ' instead of running out the 90 seconds.
            WaitFor(Function() c.State = IStates.Disconnected Or c.State = IStates.LinkFailed, 90)
            Assert.Equal(IStates.Disconnected, c.State)
            ' The outgoing message has reached N0DEF's mailbox, Pending has been emptied, and the
            ' incoming one has been saved as MIME in In Process.
            Assert.True(File.Exists(sRoot & "cms/mail/N0DEF/" & sOut & ".b2"))
            Assert.Empty(Directory.GetFiles(sRoot & "Pending"))
            Assert.True(File.Exists(sRoot & "In Process/" & sIn & ".mime"))
        Finally
            For Each p As Process In {cms, agw}
                If Not p.HasExited Then p.Kill()
            Next
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub FrameSplitAcrossReadsAndFramesJoinedInOneAreEachHandled()
        Dim c As AGWPacketChannel = NewChannel()
        Dim e As Engine = Open(c)
        WaitFor(Function() c.State = IStates.Connected)
        Dim sLine As String = "Line " & Guid.NewGuid.ToString("N")
        Dim binData() As Byte = Engine.Build("D"c, "N0CMS", "N0ABC", GetBytes(sLine & vbCr))
        ' Part of the header alone, then the rest with the whole disconnect report after it.
        e.Write(binData.Take(20).ToArray)
        Thread.Sleep(1200)
        WaitFor(Function() c.State = IStates.Connected)
        e.Write(binData.Skip(20).Concat(Engine.Build("d"c, "N0CMS", "N0ABC", GetBytes("*** DISCONNECTED From Station N0CMS" & vbCr & Chr(0)))).ToArray)
        WaitFor(Function() c.State = IStates.Disconnected)
        Assert.Contains(sLine, LogText())
    End Sub

    <Fact>
    Public Sub DataGoesInFramesOfPacketLengthHeldWhileMaxFramesOutstanding()
        Dim c As AGWPacketChannel = NewChannel()
        ' These are set after Initialize but before Connect. The 'P' frame checked below carries
        ' these values.
        AGWLocal = False
        AGWUserId = "user"
        AGWPassword = "pw"
        Dim e As Engine = Open(c)
        e.AnswerY = False
        Dim p As Frame = e.All.First(Function(f) f.Kind = "P"c)
        ' The user id is read from the first 255 data bytes and the password from the rest.
        Assert.Equal({"user", "pw"}, {GetString(p.Data.Take(255).ToArray), GetString(p.Data.Skip(255).ToArray)})
        WaitFor(Function() c.State = IStates.Connected)
        ' With 300 bytes and PacketLength 64 there are 4 full frames and one of 44. At most 2
        ' frames go out before each 'Y' query, so the batches are 2, 2 and 1, which is why nBatch
        ' ends at 3.
        Dim sText As String = String.Concat(Enumerable.Range(0, 300).Select(Function(i) ChrW(65 + i Mod 26)))
        c.DataToSend(sText)
        Dim sGot As String = ""
        Dim nBatch As Integer
        Do While sGot.Length < sText.Length
            Dim f As Frame = e.Next()
            Dim nFrames As Integer = 0
            Do While f.Kind = "D"c
                Assert.InRange(f.Data.Length, 1, 64)
                Assert.Equal("N0CMS", f.CallTo)
                sGot &= GetString(f.Data)
                nFrames += 1
                f = e.Next()
            Loop
            Assert.Equal("Y"c, f.Kind)
            Assert.InRange(nFrames, 1, 2)
            If nBatch = 0 Then
                ' Still two outstanding: the channel only asks again.
                e.Send("Y"c, "N0ABC", "N0CMS", BitConverter.GetBytes(2))
                Assert.Equal("Y"c, e.Next().Kind)
            End If
            e.Send("Y"c, "N0ABC", "N0CMS", BitConverter.GetBytes(0))
            nBatch += 1
        Loop
        Assert.Equal(sText, sGot)
        Assert.Equal(3, nBatch)
        e.AnswerY = True
        Close(c, e)
    End Sub

    <Fact>
    Public Sub ScriptConnectsViaDigipeatersWaitsForTextAndSendsLines()
        Dim c As AGWPacketChannel = NewChannel("C N0NODE V DIGI1,DIGI2|CONNECTED|C N0CMS|CONNECTED TO N0CMS")
        Dim e As Engine = Open(c)
        Dim v As Frame = e.ConnectFrame
        ' Data byte 0 counts the digipeaters, and each digipeater callsign then takes 10 bytes
        ' from offset 1.
        Assert.Equal({"v", "N0NODE", "DIGI1", "DIGI2"}, {v.Kind.ToString, v.CallTo, GetString(v.Data.Skip(1).Take(10).ToArray), GetString(v.Data.Skip(11).ToArray)})
        Assert.Equal(2, v.Data(0))
        ' The engine's connection report counts as the awaited text of line 2.
        Assert.Equal("C N0CMS" & vbCr, GetString(e.Await("D"c).Data))
        e.Send("D"c, "N0NODE", "N0ABC", GetBytes("Welcome to the node" & vbCr))
        ' The node's greeting lacks the awaited text, so after the pause the script still waits
        ' and the state stays Connecting.
        Thread.Sleep(1200)
        WaitFor(Function() c.State = IStates.Connecting)
        ' The test expects this to match "CONNECTED TO N0CMS" despite the different case.
        e.Send("D"c, "N0NODE", "N0ABC", GetBytes("*** Connected to N0CMS" & vbCr & "[CMS-1.0-B2FIHM$]" & vbCr))
        WaitFor(Function() c.State = IStates.Connected)
        WaitFor(Function() LogText().Contains("[CMS-1.0-B2FIHM$]"))
        ' The link being closed is the one to the first hop, so the 'd' goes to N0NODE.
        Assert.Equal("N0NODE", Close(c, e).CallTo)
    End Sub

    <Fact>
    Public Sub ScriptWaitLongerThanScriptTimeoutFailsTheLink()
        Dim c As AGWPacketChannel = NewChannel("C N0NODE|CONNECTED|C N0CMS|CONNECTED TO N0CMS")
        c.ScriptTimeout = 1
        Dim e As Engine = Open(c)
        Assert.Equal("C"c, e.ConnectFrame.Kind)
        e.Await("D"c)
        Dim dtSent As Date = Now
        Dim d As Frame = e.Await("d"c)
        Assert.True(Now.Subtract(dtSent).TotalSeconds >= 1)
        Assert.Equal(IStates.Connecting, c.State)
        e.Send("d"c, "N0NODE", "N0ABC", GetBytes("*** DISCONNECTED From Station N0NODE" & vbCr & Chr(0)))
        WaitFor(Function() c.State = IStates.LinkFailed)
    End Sub

End Class
