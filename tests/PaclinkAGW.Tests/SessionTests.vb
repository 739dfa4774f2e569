Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Telnet sessions through TelnetChannel against the message-server stand-in, the automatic
''' sequence's fall-over to the next channel, and the router's delivery to the local accounts.
''' </summary>
Public Class SessionTests

    ''' <summary>The message-server stand-in on a free loopback port with a data folder of its own.</summary>
    Private Class Cms
        Implements IDisposable
        ''' <summary>
        ''' Ends in "/" so subfolders are appended directly; each Cms gets a folder of its own.
        ''' </summary>
        Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cms-" & Guid.NewGuid.ToString("N")) & "/"
        Public ReadOnly Port As Integer = FreePort()
        Private ReadOnly p As Process
        Private bUp As Boolean

        Public Sub New()
            Directory.CreateDirectory(Folder & "mail/" & Site)
            ' The accounts file gives Site the password secret, which the sessions below log in
            ' with.
            File.WriteAllText(Folder & "accounts.txt", Site & " secret" & vbLf)
            ' Runs CMS.exe under mono with the telnet port, a second free port that differs from
            ' it, and the data folder.
            p = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} {2} {3}", _
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CMS.exe"), Port, FreePort(Port), Folder)) _
                With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' bUp latches once the process prints its start-up line; OrElse keeps it True for
            ' later lines and for the Nothing that ends the output.
            AddHandler p.OutputDataReceived, Sub(s, e) bUp = bUp OrElse (e.Data IsNot Nothing AndAlso e.Data.StartsWith("CMS stand-in"))
            p.BeginOutputReadLine()
            ' Waits up to 20 seconds for that line, so no session connects before the server has
            ' announced itself.
            Pump(Function() bUp, 20)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kill is only called while the process runs, since killing one that has exited
            ' throws; the wait lets the folder be released before it is deleted.
            If Not p.HasExited Then p.Kill()
            p.WaitForExit(5000)
            Directory.Delete(Folder, True)
        End Sub
    End Class

    ''' <summary>
    ''' Shared, so all FreePort calls draw from one sequence.
    ''' </summary>
    Private Shared ReadOnly rnd As New Random

    ''' <summary>A free loopback port below 32768 (the channel passes the port as a Short).</summary>
    Private Shared Function FreePort(Optional ByVal nNot As Integer = 0) As Integer
        Do
            ' From 20000 to 31999, well below the 32767 limit of a Short.
            Dim n As Integer = rnd.Next(20000, 32000)
            Try
                ' Start fails if the port is held; the listener is stopped at once, so the port is
                ' free when returned but not reserved.
                Dim l As New TcpListener(IPAddress.Loopback, n)
                l.Start()
                l.Stop()
                ' nNot lets a caller pick a second port that cannot be the first one.
                If n <> nNot Then Return n
            Catch
            End Try
        Loop
    End Function

    ''' <summary>Pumps this thread's messages (the channel's events, the window's timer) until done.</summary>
    Private Shared Sub Pump(ByVal bDone As Func(Of Boolean), ByVal nSeconds As Integer)
        Dim dtEnd As Date = Now.AddSeconds(nSeconds)
        While Not bDone() And Now < dtEnd
            ' DoEvents delivers the socket and timer events that run on this thread; the 10 ms
            ' sleep keeps the loop from spinning.
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        ' Checked again after the loop, so running out of time fails the test.
        Assert.True(bDone(), "Timed out")
    End Sub

    ''' <summary>
    ''' A main window made on this thread (its timer ticks here), as the channels' display; the
    ''' globals that Main_Load reads are left off so the timer starts no poll by itself.
    ''' </summary>
    Private Shared Function NewWindow() As Main
        DataFolder()
        AutoPoll = False
        PollOnReceivedMessage = False
        MainWindow = New Main
        ' Reading Handle forces the window's handle to be made now, on this thread.
        Dim h As IntPtr = MainWindow.Handle
        Return MainWindow
    End Function

    Private Shared Function SessionText(ByVal w As Main) As String
        Return w.Controls.Find("txtChannel", True)(0).Text
    End Function

    Private Shared Function LogText() As String
        ' One log per UTC day; a file that does not exist yet counts as empty text.
        Dim sLog As String = PaclinkLogsPath & "Paclink " & Format(Date.UtcNow, "yyyyMMdd") & ".log"
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function

    Private Shared Function NewChannel(ByVal sName As String, ByVal nPort As Integer, ByVal sPassword As String) As TelnetChannel
        ' Every channel logs in as Site, the account that the Cms process is given.
        Return New TelnetChannel With {.ChannelName = sName, .ForwardingMode = IForwardingMode.WL2KOnly, .LocalCallsign = Site, _
            .RemoteCallsign = "N0CMS", .RemoteHost = "127.0.0.1", .RemotePort = nPort, .Password = sPassword}
    End Function

    ''' <summary>Joins a channel as the program does and pumps until the link has ended.</summary>
    Private Shared Function Session(ByVal nPort As Integer, ByVal sPassword As String) As TelnetChannel
        Dim c As TelnetChannel = NewChannel("cms", nPort, sPassword)
        c.Initialize("")
        ' Connect returns before the session runs, so Pump waits up to 60 seconds for Disconnected
        ' or LinkFailed.
        Assert.True(c.Connect())
        Pump(Function() c.State = IStates.Disconnected Or c.State = IStates.LinkFailed, 60)
        Return c
    End Function

    ''' <summary>Writes a MIME message as the post-office program does; returns its MID.</summary>
    Private Shared Function WriteMime(ByVal sFolder As String, ByVal sTo As String, Optional ByVal sCc As String = "") As String
        Dim sMid As String = GetNewRandomMid()
        ' The MID is also the Message-ID, the file name and part of the subject and body, so each
        ' message can be traced by it.
        Dim m As New MIMEEncode With {.MIMEFileName = sFolder & sMid & ".mime", .HdrMsgID = sMid, .HdrFrom = "<N0ABC@winlink.org>", _
            .HdrTo = sTo, .HdrCc = sCc, .HdrSubject = "Subject " & sMid, .HdrUTCDate = Date.UtcNow, .MsgBody = "Text of " & sMid}
        Assert.True(m.Encode)
        Return sMid
    End Function

    ''' <summary>Runs a router (it polls at once, then every 10 s) until done, then stops it.</summary>
    Private Shared Sub Route(ByVal bDone As Func(Of Boolean))
        ' Making the Router is what starts it; Finally aborts its thread even when Pump fails, so
        ' no router outlives the test.
        Dim r As New Router
        Try
            Pump(bDone, 15)
        Finally
            r.MessageProcessThread.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub TelnetSessionSendsPendingFetchesWaitingAndEndsOnWrongPassword()
        ' MainWindow is global; the previous window is restored in Finally.
        Dim previous As Main = MainWindow
        Dim w As Main = NewWindow()
        Try
            Using cms As New Cms
                ' A pending message for N0DEF, which the session should deliver to the N0DEF
                ' mailbox on the server.
                Dim sOut As String = WriteMime(PaclinkPendingPath, "<N0DEF@winlink.org>")
                Dim sIn As String = GetNewRandomMid()
                ' A message waiting in Site's mailbox on the server; Body: 8 is the length of
                ' "Received".
                File.WriteAllText(cms.Folder & "mail/" & Site & "/" & sIn & ".b2", "Mid: " & sIn & vbCrLf & "Date: 2024/03/12 10:00" & _
                    vbCrLf & "Type: Private" & vbCrLf & "From: N0DEF" & vbCrLf & "To: N0ABC" & vbCrLf & "Subject: in" & vbCrLf & _
                    "Mbo: N0DEF" & vbCrLf & "Body: 8" & vbCrLf & vbCrLf & "Received")

                Dim c As TelnetChannel = Session(cms.Port, "secret")
                Assert.Equal(IStates.Disconnected, c.State)
                Dim sShown As String = SessionText(w)
                ' The server's SID in the window shows that the handshake ran.
                Assert.Contains("[CMS-1.0-B2FIHM$]", sShown)
                Assert.Contains("Telnet link disconnected", sShown)
                ' The outgoing message has left Pending and reached N0DEF's mailbox; the incoming
                ' one has left the server and waits as MIME in In Process.
                Assert.False(File.Exists(PaclinkPendingPath & sOut & ".mime"))
                Assert.True(File.Exists(cms.Folder & "mail/N0DEF/" & sOut & ".b2"))
                Assert.Empty(Directory.GetFiles(cms.Folder & "mail/" & Site))
                Assert.True(File.Exists(PaclinkInProcessPath & sIn & ".mime"))
                ' The router then moves the received message to N0ABC's account folder.
                Route(Function() File.Exists(PaclinkAccountsPath & "N0ABC_Account\" & sIn & ".mime"))

                ' The server refuses and closes: the channel records Disconnected, not LinkFailed.
                c = Session(cms.Port, "wrong")
                Assert.Contains("Login failed", SessionText(w))
                Assert.Equal(IStates.Disconnected, c.State)
                ' Disconnect and close on a link already closed do nothing.
                c.Disconnect()
                c.CloseChannel()
            End Using
        Finally
            MainWindow = previous
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AutoConnectFallsOverFromAFailedChannelToTheNextAndEnds()
        Dim previous As Main = MainWindow
        ' Saved so Finally can put the channel folder back.
        Dim sChannels As String = PaclinkChannelsPath
        Dim w As Main = NewWindow()
        ' 60 minutes between polls, the span the next-poll checks expect.
        AutoPollInterval = 60
        ' Only log text written after this offset is examined.
        Dim nLog As Integer = LogText().Length
        Try
            Using cms As New Cms
                PaclinkChannelsPath = cms.Folder & "Channels\"
                Directory.CreateDirectory(PaclinkChannelsPath)
                ' Nothing listens on this port, so the first channel's connect fails; passing
                ' cms.Port keeps it from being the server's port.
                NewChannel("Closed Port", FreePort(cms.Port), "secret").SaveChannelToFile()
                Dim second As TelnetChannel = NewChannel("Stand-in", cms.Port, "secret")
                ' Priority 2 makes the sequence try this channel after Closed Port, as the log
                ' check below requires.
                second.Priority = 2
                second.SaveChannelToFile()
                Channels.LoadChannels()
                ' The menu handler is private, so it is invoked through reflection, as a click
                ' would.
                GetType(Main).GetMethod("mnuAutoConnect_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(w, {Nothing, EventArgs.Empty})
                Pump(Function() SessionText(w).Contains("Autoforwarding ended"), 90)

                ' The window is cleared on each connect; the session log keeps the whole sequence.
                Dim sLog As String = LogText().Substring(nLog)
                Assert.Matches("(?s)Trying forwarding on channel Closed Port.*Connection request to N0CMS failed" & _
                    ".*Trying forwarding on channel Stand-in.*\[CMS-1.0-B2FIHM\$\].*Telnet link disconnected.*Autoforwarding ended", sLog)
                ' The run is not reported as unsuccessful, even though the first channel failed.
                Assert.DoesNotContain("not successful", sLog)
                Assert.Equal(IStates.Disconnected, CType(Channels.ChannelsList("Stand-in"), IChannel).State)
                Dim nextPoll As FieldInfo = GetType(Main).GetField("dtNextPoll", BindingFlags.NonPublic Or BindingFlags.Instance)
                ' Once autoforwarding ends, the next poll is one interval ahead: now plus 60
                ' minutes, with a minute's margin either side.
                Assert.InRange(CDate(nextPoll.GetValue(w)), Now.AddMinutes(59), Now.AddMinutes(61))

                ' A due auto poll with no automatic channel says so once, then waits an interval.
                PaclinkChannelsPath = cms.Folder & "None\"
                Directory.CreateDirectory(PaclinkChannelsPath)
                Channels.LoadChannels()
                AutoPoll = True
                ' Setting dtNextPoll to now makes a poll due on the next tick.
                nextPoll.SetValue(w, Now)
                nLog = LogText().Length
                ' Two ticks: the first reports and moves dtNextPoll an interval ahead, so the
                ' second finds nothing due.
                For i As Integer = 1 To 2
                    GetType(Main).GetMethod("tmrPoll_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(w, {Nothing, EventArgs.Empty})
                Next
                ' The message appears once in the new log text, so the second tick did not repeat
                ' it.
                Assert.Equal(1, Regex.Matches(LogText().Substring(nLog), "No autoforward channels configured").Count)
                Assert.InRange(CDate(nextPoll.GetValue(w)), Now.AddMinutes(59), Now.AddMinutes(61))
            End Using
        Finally
            AutoPoll = False
            PaclinkChannelsPath = sChannels
            Channels.LoadChannels()
            MainWindow = previous
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub RouterDeliversToEachLocalAccountElseTheSiteAndRecordsTheMid()
        DataFolder()
        ' One message to two local accounts, and one to a callsign with no account.
        Dim sBoth As String = WriteMime(PaclinkInProcessPath, "<N0ABC@winlink.org>", "<N0DEF@winlink.org>")
        Dim sNone As String = WriteMime(PaclinkInProcessPath, "<N0XYZ@winlink.org>")
        Route(Function() Not File.Exists(PaclinkInProcessPath & sBoth & ".mime") And Not File.Exists(PaclinkInProcessPath & sNone & ".mime"))
        For Each sAccount As String In {"N0ABC", "N0DEF"}
            Assert.True(File.Exists(PaclinkAccountsPath & sAccount & "_Account\" & sBoth & ".mime"), sAccount)
        Next
        ' The message to the unknown callsign goes to the site's account, N0ABC, and not to N0DEF.
        Assert.True(File.Exists(PaclinkAccountsPath & "N0ABC_Account\" & sNone & ".mime"))
        Assert.False(File.Exists(PaclinkAccountsPath & "N0DEF_Account\" & sNone & ".mime"))
        ' Both MIDs are recorded, and saving writes each one followed by a space to Mids.log.
        Assert.True(MidsSeen.IsExistingMid(sBoth) And MidsSeen.IsExistingMid(sNone))
        MidsSeen.SaveMidCollection()
        Dim sMids As String = File.ReadAllText(PaclinkLogsPath & "Mids.log")
        Assert.Contains(sBoth & " ", sMids)
        Assert.Contains(sNone & " ", sMids)

        ' A copy that fails (the account's folder is missing) leaves the file and its MID unrecorded,
        ' and the router polls on: the next pass tries it again.
        Dim sLost As String = WriteMime(PaclinkInProcessPath, "<N0DEF@winlink.org>")
        ' With the folder renamed away, the copy into N0DEF's account fails.
        Directory.Move(PaclinkAccountsPath & "N0DEF_Account", PaclinkAccountsPath & "N0DEF_Away")
        Try
            Using mb As New MessageBoxAnswerer("OK")
                ' Two boxes mean two passes, about ten seconds apart, ran within Route's 15
                ' seconds.
                Route(Function() mb.Texts.Count >= 2)
            End Using
        Finally
            ' Restored in Finally, so later tests find the account folder where it was.
            Directory.Move(PaclinkAccountsPath & "N0DEF_Away", PaclinkAccountsPath & "N0DEF_Account")
        End Try
        Assert.True(File.Exists(PaclinkInProcessPath & sLost & ".mime"))
        Assert.False(MidsSeen.IsExistingMid(sLost))
        ' Removed so that later router runs do not pick it up.
        File.Delete(PaclinkInProcessPath & sLost & ".mime")
    End Sub

End Class
