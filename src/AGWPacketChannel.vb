Option Compare Text

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' A packet-radio channel through the AGW Packet Engine's TCP/IP interface at AGWHost:AGWTCPPort.
''' Saved whole by SaveChannelToFile through SoapFormatter, like TelnetChannel. NonSerialized fields
''' are not written and a restored instance has them at their type default, so Connect makes them.
''' </summary>
<Serializable()> _
Public Class AGWPacketChannel
    Implements IChannel

#Region "TCPModule"

    ''' <summary>
    ''' The link to the engine. A new client is made on every Connect and set to Nothing when the
    ''' packet link ends, so it is Nothing whenever no link is open.
    ''' </summary>
    <NonSerialized()> Private tcp As TCPIPClient
    ''' <summary>
    ''' Ticks once a second while a link is open, for the script, inactivity and disconnect timeouts
    ''' and for asking the engine again about frames outstanding.
    ''' </summary>
    <NonSerialized()> Private tmrTick As Timers.Timer

#End Region

#Region "Global Variables"

    Private Const eChannelType As IChannelType = IChannelType.AGWPacket
    Private eForwardingMode As IForwardingMode = IForwardingMode.Unassigned

    ''' <summary>
    ''' Placeholder name. SaveChannelToFile writes nothing while the channel still has this name or
    ''' an empty one.
    ''' </summary>
    Private sChannelName As String = "<Add New Channel>"
    Private nPriority As Integer = 1
    Private bEnabled As Boolean = True
    Private bListen As Boolean = False
    Private sDirectory As String
    Private sSIDTag As String
    Private sLocalCallsign As String = ""
    Private sRemoteCallsign As String = ""

    ''' <summary>
    ''' Zero means never set: the Channels dialog then shows its defaults, and AGWPEPort 0 selects no
    ''' port. AGWPEPort is 1-based, the engine's port index plus one.
    ''' </summary>
    Private nPacketLength As Integer
    Private nMaxFrames As Integer
    Private sConnectScript() As String
    Private nScriptTimeout As Integer    ' seconds
    Private nInactivityTimeout As Integer    ' minutes
    Private nAGWPEPort As Integer

    ''' <summary>
    ''' Not persisted, so a restored channel reads Undefined until Initialize runs.
    ''' </summary>
    <NonSerialized()> Private eState As IStates = IStates.Undefined
    ''' <summary>
    ''' One per connection: created in Connect and released when the link ends.
    ''' </summary>
    <NonSerialized()> Private Protocol As InitialProtocol
    <NonSerialized()> Private binIn As List(Of Byte)        ' Engine bytes not yet a whole frame
    <NonSerialized()> Private queOut As Queue(Of Byte())    ' Data frames not yet handed to the engine
    <NonSerialized()> Private nOutstanding As Integer       ' Engine's last count plus frames sent since
    <NonSerialized()> Private bQueryPending As Boolean      ' A 'Y' query is unanswered
    <NonSerialized()> Private sConnectCall As String        ' The station connected to (script or remote)
    <NonSerialized()> Private bLinkUp As Boolean            ' The engine reported the connection
    <NonSerialized()> Private nScriptLine As Integer        ' Next script line: odd ones are waited for
    <NonSerialized()> Private sbScript As StringBuilder     ' Station text while a script wait is pending
    <NonSerialized()> Private dtWait As DateTime            ' Start of the current script wait
    <NonSerialized()> Private dtActivity As DateTime        ' Last data either way
    <NonSerialized()> Private bDisconnecting As Boolean     ' Disconnect asked for
    <NonSerialized()> Private bDisconnectSent As Boolean    ' ...and the 'd' frame sent
    <NonSerialized()> Private dtDisconnect As DateTime

#End Region

#Region "Accessors"

    ReadOnly Property ChannelType() As IChannelType Implements IChannel.ChannelType
        Get
            Return eChannelType
        End Get
    End Property

    Property LocalCallsign() As String Implements IChannel.LocalCallsign
        Get
            Return sLocalCallsign
        End Get
        Set(ByVal Value As String)
            sLocalCallsign = Value
        End Set
    End Property

    Property RemoteCallsign() As String Implements IChannel.RemoteCallsign
        Get
            Return sRemoteCallsign
        End Get
        Set(ByVal Value As String)
            sRemoteCallsign = Value
        End Set
    End Property

    Property Directory() As String Implements IChannel.Directory
        Get
            Return sDirectory
        End Get
        Set(ByVal Value As String)
            sDirectory = Value
        End Set
    End Property

    ReadOnly Property Display() As IDisplay Implements IChannel.Display
        Get
            Return MainWindow
        End Get
    End Property

    Property ForwardingMode() As IForwardingMode Implements IChannel.ForwardingMode
        Get
            Return eForwardingMode
        End Get
        Set(ByVal Value As IForwardingMode)
            eForwardingMode = Value
        End Set
    End Property

    ReadOnly Property SIDTag() As String Implements IChannel.SIDTag
        Get
            Return sSIDTag
        End Get
    End Property

    Property Enabled() As Boolean Implements IChannel.Enabled
        Get
            Return bEnabled
        End Get
        Set(ByVal Value As Boolean)
            bEnabled = Value
        End Set
    End Property

    Property Listen() As Boolean Implements IChannel.Listen
        Get
            Return bListen
        End Get
        Set(ByVal Value As Boolean)
            bListen = Value
        End Set
    End Property

    Property ChannelName() As String Implements IChannel.ChannelName
        Get
            Return sChannelName
        End Get
        Set(ByVal Value As String)
            sChannelName = Value
        End Set
    End Property

    Property Priority() As Integer Implements IChannel.Priority
        Get
            Return nPriority
        End Get
        Set(ByVal Value As Integer)
            nPriority = Value
        End Set
    End Property

    ''' <summary>
    ''' The most data bytes in one frame handed to the engine.
    ''' </summary>
    Property PacketLength() As Integer Implements IChannel.PacketLength
        Get
            Return nPacketLength
        End Get
        Set(ByVal Value As Integer)
            nPacketLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Data frames are held while the engine has this many or more outstanding on the connection.
    ''' </summary>
    Property MaxFrames() As Integer Implements IChannel.MaxFrames
        Get
            Return nMaxFrames
        End Get
        Set(ByVal Value As Integer)
            nMaxFrames = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing for a direct connect to RemoteCallsign. Otherwise line 1 is
    ''' "C[ONNECT] call [V[IA] digi ...]", then pairs of a text to wait for and a line to send.
    ''' </summary>
    Property ConnectScript() As String() Implements IChannel.ConnectScript
        Get
            Return sConnectScript
        End Get
        Set(ByVal Value() As String)
            sConnectScript = Value
        End Set
    End Property

    Property AGWPEPort() As Integer Implements IChannel.AGWPEPort
        Get
            Return nAGWPEPort
        End Get
        Set(ByVal Value As Integer)
            nAGWPEPort = Value
        End Set
    End Property

    Property ScriptTimeout() As Integer Implements IChannel.ScriptTimeout
        Get
            Return nScriptTimeout
        End Get
        Set(ByVal Value As Integer)
            nScriptTimeout = Value
        End Set
    End Property

    Property InactivityTimeout() As Integer Implements IChannel.InactivityTimeout
        Get
            Return nInactivityTimeout
        End Get
        Set(ByVal Value As Integer)
            nInactivityTimeout = Value
        End Set
    End Property

    Property RemoteHost() As String Implements IChannel.RemoteHost
        Get

        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Property RemotePort() As Integer Implements IChannel.RemotePort
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property Password() As String Implements IChannel.Password
        Get

        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Property IPConnection() As String Implements IChannel.IPConnection
        Get

        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Property SoundCard() As String Implements IChannel.SoundCard
        Get

        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Property XmtLevel() As Integer Implements IChannel.XmtLevel
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property PTT() As String Implements IChannel.PTT
        Get

        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Property CtrlPort() As String Implements IChannel.CtrlPort
        Get

        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Property RDFTMode() As Integer Implements IChannel.RDFTMode
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property RejectLimit() As Integer Implements IChannel.RejectLimit
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property DeferLimit() As Integer Implements IChannel.DeferLimit
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property LocalTRdelay() As Integer Implements IChannel.LocalTRdelay
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property BusyDetectThreshold() As Integer Implements IChannel.BusyDetectThreshold
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    ReadOnly Property State() As IStates Implements IChannel.State
        Get
            Return eState
        End Get
    End Property

#End Region

#Region "Public Channel Methods"

    ''' <summary>
    ''' Must run before Connect. It sets SIDTag and replaces any restored Directory with
    ''' PaclinkDataPath.
    ''' </summary>
    Sub Initialize(Optional ByVal Filename As String = "") Implements IChannel.Initialize

        sSIDTag = "Paclink-" & Application.ProductVersion.Substring(0, _
                Application.ProductVersion.LastIndexOf(".")) & "-"
        eState = IStates.Initialized
        sDirectory = PaclinkDataPath

    End Sub

    ''' <summary>
    ''' True only means the link to the engine is open; login, port check, registration and the
    ''' connect carry on from the engine's answers. False when the channel is disabled, the engine
    ''' can't be reached (LinkFailed) or an exception occurs.
    ''' </summary>
    Overridable Function Connect() As Boolean Implements IChannel.Connect

        If Enabled Then

            Try

                ' Events of an earlier client that arrive late find tcp changed and are dropped.
                Dim client As New TCPIPClient
                tcp = client
                AddHandler client.Connected, Sub() OnWindowThread(Sub() If client Is tcp Then OnConnect())
                AddHandler client.DataIn, Sub() OnWindowThread(Sub() If client Is tcp Then OnDataIn())
                AddHandler client.Disconnected, Sub() OnWindowThread(Sub() If client Is tcp Then OnEngineClosed())
                AddHandler client.LinkFailed, Sub() OnWindowThread(Sub() If client Is tcp Then OnEngineClosed())

                Protocol = New InitialProtocol
                Protocol.Initialize(Me)
                binIn = New List(Of Byte)
                queOut = New Queue(Of Byte())
                sbScript = New StringBuilder
                nOutstanding = 0
                bQueryPending = False
                bLinkUp = False
                bDisconnecting = False
                bDisconnectSent = False
                sConnectCall = sRemoteCallsign

                Display.Clear()
                Display.DataToDisplay("Requesting connection to " & sRemoteCallsign & " through the AGW Packet Engine at " & _
                    AGWHost & ":" & AGWTCPPort.ToString, "*** ", False, "RED")
                eState = IStates.Connecting
                If Not client.Connect(AGWHost, CShort(AGWTCPPort)) Then
                    tcp = Nothing
                    MainWindow.DataToDisplay("Connection to the AGW Packet Engine failed at " & _
                        Format(Date.UtcNow, "yyyy/MM/dd HH:mm UTC"), "*** ", False, "RED")
                    eState = IStates.LinkFailed
                    Protocol.LinkState(IConnection.Disconnected, "")
                    Return False
                End If

                tmrTick = New Timers.Timer(1000)
                AddHandler tmrTick.Elapsed, Sub() OnWindowThread(AddressOf OnTick)
                tmrTick.Start()
                Return True

            Catch ex As Exception

                ErrorLog.Write("AGW" & Application.ProductVersion & " [101] " & ex.ToString)
                MainWindow.StatusToDisplay("[101] " & Err.Description)
                Return False

            End Try
        Else
            MainWindow.StatusToDisplay("[102] Check parameters...")
            Return False

        End If

    End Function

    Overridable Function Listening() As Boolean Implements IChannel.Listening
    End Function

    ''' <summary>
    ''' Counts the bytes as sent and queues them as frames of at most PacketLength bytes, which go to
    ''' the engine as MaxFrames allows. Ignored when no link is open.
    ''' </summary>
    Overridable Sub DataToSend(ByVal sData As String) Implements IChannel.DataToSend

        DataToSend(Utilities.GetBytes(sData))

    End Sub

    Overridable Sub DataToSend(ByVal binBytes() As Byte) Implements IChannel.DataToSend

        OnWindowThread(Sub()
                           If tcp Is Nothing Then Exit Sub
                           Display.BytesSent(binBytes.Length)
                           QueueData(binBytes)
                       End Sub)

    End Sub

    ''' <summary>
    ''' Bytes from the engine as they arrive. A read may end inside a frame or hold several, so they
    ''' are gathered, and each whole frame (a 36-byte header, then the data length that header gives
    ''' at offset 28) is handled in turn.
    ''' </summary>
    Sub DataFromTNC(ByVal binBytes() As Byte) Implements IChannel.DataFromTNC

        binIn.AddRange(binBytes)
        Do While binIn.Count >= 36 And Not IsNothing(tcp)
            Dim binHeader() As Byte = binIn.GetRange(0, 36).ToArray
            Dim nLength As Integer = BitConverter.ToInt32(binHeader, 28)
            If binIn.Count < 36 + nLength Then Exit Do
            Dim binData() As Byte = binIn.GetRange(36, nLength).ToArray
            binIn.RemoveRange(0, 36 + nLength)
            EngineFrame(ChrW(binHeader(4)), binData)
        Loop

    End Sub

    ''' <summary>
    ''' Asks the engine to disconnect once the held frames are out; the link ends on its answer (or
    ''' ScriptTimeout seconds later without one). Before the engine reported the connection, the
    ''' attempt is dropped at once as failed.
    ''' </summary>
    Overridable Sub Disconnect() Implements IChannel.Disconnect

        OnWindowThread(AddressOf RequestDisconnect)

    End Sub

    Overridable Sub CloseChannel() Implements IChannel.CloseChannel

        OnWindowThread(AddressOf RequestDisconnect)

    End Sub

#End Region

#Region "TCPModule Events"

    ''' <summary>
    ''' TCPIPClient and the timer call from their own threads, but the display may only be touched
    ''' on the window's thread (under Mono a RichTextBox touched from another thread hangs), so their
    ''' work is posted there. Once the window is gone the engine link is closed, so its thread ends.
    ''' An exception in the work is logged and fails the link.
    ''' </summary>
    Private Sub OnWindowThread(ByVal Work As MethodInvoker)

        Dim Guarded As MethodInvoker = Sub()
                                           Try
                                               Work()
                                           Catch ex As Exception
                                               ErrorLog.Write("AGW" & Application.ProductVersion & " [103] " & ex.ToString)
                                               EndLink(True)
                                           End Try
                                       End Sub
        Try
            If Not MainWindow.IsHandleCreated Then
                If Not IsNothing(tcp) Then tcp.Disconnect()
            ElseIf MainWindow.InvokeRequired Then
                MainWindow.BeginInvoke(Guarded)
            Else
                Guarded()
            End If
        Catch
            If Not IsNothing(tcp) Then tcp.Disconnect()
        End Try

    End Sub

    ''' <summary>
    ''' The engine link is open: log in when the engine is not local and a user id is set, ask its
    ''' version and its ports. Registration follows the port answer.
    ''' </summary>
    Private Sub OnConnect()

        MainWindow.DataToDisplay("Connected to the AGW Packet Engine at " & Format(Date.UtcNow, "yyyy/MM/dd HH:mm UTC"), _
            "*** ", False, "RED")
        Dim ms As New MemoryStream
        If Not AGWLocal And AGWUserId <> "" Then
            ' User id and password, each in a 255-byte field.
            Dim binLogin(509) As Byte
            Encoding.ASCII.GetBytes(Left(AGWUserId, 255)).CopyTo(binLogin, 0)
            Encoding.ASCII.GetBytes(Left(AGWPassword, 255)).CopyTo(binLogin, 255)
            AddFrame(ms, "P"c, "", "", binLogin)
        End If
        AddFrame(ms, "R"c, "", "", Nothing)
        AddFrame(ms, "G"c, "", "", Nothing)
        tcp.Send(ms.ToArray)

    End Sub

    Private Sub OnDataIn()

        Dim client As TCPIPClient = tcp
        While client Is tcp
            Dim binBytes As Byte() = client.Receive
            If IsNothing(binBytes) Then Exit Sub
            DataFromTNC(binBytes)
        End While

    End Sub

    Private Sub OnEngineClosed()

        MainWindow.DataToDisplay("The AGW Packet Engine closed the link", "*** ", False, "RED")
        EndLink(eState <> IStates.Connected)

    End Sub

    ''' <summary>
    ''' One frame from the engine: version, ports, registration, the connection report, data, the
    ''' disconnect report and the count of frames outstanding.
    ''' </summary>
    Private Sub EngineFrame(ByVal cKind As Char, ByVal binData() As Byte)

        Select Case cKind
            Case "R"c
                MainWindow.DataToDisplay("AGW Packet Engine version " & BitConverter.ToInt32(binData, 0) & "." & _
                    BitConverter.ToInt32(binData, 4), "*** ", False, "RED")

            Case "G"c
                ' "count;Port1 description;Port2 description;..."
                Dim sPorts() As String = Utilities.GetString(binData).Split(";"c)
                If nAGWPEPort < 1 Or nAGWPEPort > Val(sPorts(0)) Then
                    MainWindow.DataToDisplay("The AGW Packet Engine has no port " & nAGWPEPort, "*** ", False, "RED")
                    EndLink(True)
                    Exit Sub
                End If
                MainWindow.DataToDisplay(sPorts(nAGWPEPort), "*** ", False, "RED")
                Dim ms As New MemoryStream
                AddFrame(ms, "X"c, sLocalCallsign, "", Nothing)
                tcp.Send(ms.ToArray)

            Case "X"c
                ' One byte: 1 registered, 0 refused.
                If binData(0) = 1 Then
                    StartConnect()
                Else
                    MainWindow.DataToDisplay("The AGW Packet Engine refused to register " & sLocalCallsign, "*** ", False, "RED")
                    EndLink(True)
                End If

            Case "C"c
                bLinkUp = True
                dtActivity = Now
                MainWindow.DataToDisplay("Connected to " & sConnectCall & " at " & Format(Date.UtcNow, "yyyy/MM/dd HH:mm UTC"), _
                    "*** ", False, "RED")
                If Not IsNothing(sConnectScript) AndAlso sConnectScript.Length > 1 Then
                    ' The engine's "*** CONNECTED With Station ..." counts as text for line 2.
                    nScriptLine = 1
                    dtWait = Now
                    ScriptInput(Utilities.GetString(binData), False)
                Else
                    LinkConnected()
                End If

            Case "D"c
                dtActivity = Now
                If eState = IStates.Connected Then
                    Protocol.ChannelInput(binData)
                ElseIf bLinkUp And Not bDisconnecting Then
                    Display.DataToDisplay(Utilities.GetString(binData), "", True, "BLACK")
                    ScriptInput(Utilities.GetString(binData), True)
                End If

            Case "d"c
                ' "*** DISCONNECTED From Station ..." or, when the station never answered,
                ' "*** DISCONNECTED RETRYOUT With ...". Before the link was up it failed.
                MainWindow.DataToDisplay(Utilities.GetString(binData).TrimEnd(ControlChars.Cr, ControlChars.Lf), "", False, "RED")
                EndLink(eState <> IStates.Connected)

            Case "Y"c
                nOutstanding = BitConverter.ToInt32(binData, 0)
                bQueryPending = False
                SendHeld()
        End Select

    End Sub

    ''' <summary>
    ''' Asks the engine for the connection: with no script to RemoteCallsign, with one to the call
    ''' its first line names, through the digipeaters it names after V or VIA.
    ''' </summary>
    Private Sub StartConnect()

        Dim sDigis() As String = {}
        If Not IsNothing(sConnectScript) AndAlso sConnectScript.Length > 0 Then
            Dim sWords() As String = sConnectScript(0).Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            sConnectCall = sWords(1)
            If sWords.Length > 3 Then
                ReDim sDigis(sWords.Length - 4)
                Array.Copy(sWords, 3, sDigis, 0, sDigis.Length)
            End If
        End If

        Dim ms As New MemoryStream
        If sDigis.Length = 0 Then
            MainWindow.DataToDisplay("Connecting to " & sConnectCall, "*** ", False, "RED")
            AddFrame(ms, "C"c, sLocalCallsign, sConnectCall, Nothing)
        Else
            MainWindow.DataToDisplay("Connecting to " & sConnectCall & " via " & Join(sDigis, ","), "*** ", False, "RED")
            ' The number of digipeaters, then each in a 10-byte field.
            Dim binVia(sDigis.Length * 10) As Byte
            binVia(0) = CByte(sDigis.Length)
            For N As Integer = 0 To sDigis.Length - 1
                Encoding.ASCII.GetBytes(sDigis(N)).CopyTo(binVia, 1 + N * 10)
            Next
            AddFrame(ms, "v"c, sLocalCallsign, sConnectCall, binVia)
        End If
        tcp.Send(ms.ToArray)

    End Sub

    ''' <summary>
    ''' Connect script after its first line: odd lines are text to wait for from the station (any
    ''' case, anywhere in what arrived since the last line sent), even lines are sent to it. When
    ''' all lines are done the link is up; station data in later lines than the last awaited text
    ''' goes to the protocol.
    ''' </summary>
    Private Sub ScriptInput(ByVal sData As String, ByVal bStationData As Boolean)

        sbScript.Append(sData)
        Do While nScriptLine <= UBound(sConnectScript)
            Dim nAt As Integer = InStr(sbScript.ToString, sConnectScript(nScriptLine), CompareMethod.Text)
            If nAt = 0 Then Exit Sub
            sbScript.Remove(0, nAt - 1 + sConnectScript(nScriptLine).Length)
            nScriptLine += 1
            If nScriptLine <= UBound(sConnectScript) Then
                MainWindow.DataToDisplay(sConnectScript(nScriptLine), "*", False, "BLUE")
                QueueData(Utilities.GetBytes(sConnectScript(nScriptLine) & vbCr))
                nScriptLine += 1
                sbScript.Length = 0
            End If
            dtWait = Now
        Loop
        ' The rest of the line holding the awaited text is dropped.
        Dim sRest As String = sbScript.ToString
        sbScript.Length = 0
        LinkConnected()
        If bStationData And InStr(sRest, vbCr) > 0 And Not sRest.EndsWith(vbCr) Then
            Protocol.ChannelInput(sRest.Substring(InStr(sRest, vbCr)))
        End If

    End Sub

    ''' <summary>
    ''' The station is reached: the protocol starts, as on TelnetChannel's connect.
    ''' </summary>
    Private Sub LinkConnected()

        eState = IStates.Connected
        Protocol.LinkState(IConnection.OutboundConnection, sRemoteCallsign)

    End Sub

    ''' <summary>
    ''' Splits data into frames of at most PacketLength bytes and sends what MaxFrames allows.
    ''' </summary>
    Private Sub QueueData(ByVal binBytes() As Byte)

        dtActivity = Now
        For nAt As Integer = 0 To binBytes.Length - 1 Step nPacketLength
            Dim binFrame(Math.Min(nPacketLength, binBytes.Length - nAt) - 1) As Byte
            Array.Copy(binBytes, nAt, binFrame, 0, binFrame.Length)
            queOut.Enqueue(binFrame)
        Next
        SendHeld()

    End Sub

    ''' <summary>
    ''' Hands held data frames to the engine while its last count of frames outstanding on the
    ''' connection, plus those sent since, stays below MaxFrames, then asks for a new count ('Y').
    ''' Nothing more goes out until it answers. A requested disconnect goes once nothing is held.
    ''' </summary>
    Private Sub SendHeld()

        If bQueryPending Then Exit Sub
        Dim ms As New MemoryStream
        Do While queOut.Count > 0 And nOutstanding < nMaxFrames
            AddFrame(ms, "D"c, sLocalCallsign, sConnectCall, queOut.Dequeue)
            nOutstanding += 1
            dtActivity = Now
        Loop
        If ms.Length > 0 Then
            AddFrame(ms, "Y"c, sLocalCallsign, sConnectCall, Nothing)
            bQueryPending = True
        ElseIf bDisconnecting And Not bDisconnectSent And queOut.Count = 0 Then
            AddFrame(ms, "d"c, sLocalCallsign, sConnectCall, Nothing)
            bDisconnectSent = True
        End If
        If ms.Length > 0 Then tcp.Send(ms.ToArray)

    End Sub

    ''' <summary>
    ''' Once a second: the disconnect answer wait (ScriptTimeout seconds), the script wait
    ''' (ScriptTimeout seconds), inactivity (InactivityTimeout minutes), and a new count of frames
    ''' outstanding while frames are held.
    ''' </summary>
    Private Sub OnTick()

        If IsNothing(tcp) Then Exit Sub
        If bDisconnecting Then
            If Now.Subtract(dtDisconnect).TotalSeconds > nScriptTimeout Then EndLink(eState <> IStates.Connected)
            If IsNothing(tcp) Then Exit Sub
        ElseIf eState = IStates.Connecting And bLinkUp Then
            If Now.Subtract(dtWait).TotalSeconds > nScriptTimeout Then
                MainWindow.DataToDisplay("Connect script: no """ & sConnectScript(nScriptLine) & """ within " & _
                    nScriptTimeout & " seconds", "*** ", False, "RED")
                RequestDisconnect()
            End If
        ElseIf eState = IStates.Connected Then
            If Now.Subtract(dtActivity).TotalMinutes >= nInactivityTimeout Then
                MainWindow.DataToDisplay("No activity for " & nInactivityTimeout & " minute(s)", "*** ", False, "RED")
                RequestDisconnect()
            End If
        End If
        If queOut.Count > 0 And Not bQueryPending Then
            Dim ms As New MemoryStream
            AddFrame(ms, "Y"c, sLocalCallsign, sConnectCall, Nothing)
            bQueryPending = True
            tcp.Send(ms.ToArray)
        End If

    End Sub

    Private Sub RequestDisconnect()

        If IsNothing(tcp) Or bDisconnecting Then Exit Sub
        bDisconnecting = True
        dtDisconnect = Now
        If bLinkUp Then
            SendHeld()
        Else
            Dim ms As New MemoryStream
            AddFrame(ms, "d"c, sLocalCallsign, sConnectCall, Nothing)
            tcp.Send(ms.ToArray)
            EndLink(True)
        End If

    End Sub

    ''' <summary>
    ''' Ends the link as LinkFailed or Disconnected: the protocol is told, the engine link closes
    ''' (after what is queued for it) and the timer stops. Runs once per link.
    ''' </summary>
    Private Sub EndLink(ByVal bFailed As Boolean)

        If IsNothing(tcp) Then Exit Sub
        Dim client As TCPIPClient = tcp
        tcp = Nothing
        client.Disconnect()
        If Not IsNothing(tmrTick) Then tmrTick.Stop()
        If bFailed Then
            MainWindow.DataToDisplay("Packet link failed", "*** ", False, "RED")
            eState = IStates.LinkFailed
        Else
            MainWindow.DataToDisplay("Packet link disconnected", "*** ", False, "RED")
            eState = IStates.Disconnected
        End If
        Protocol.LinkState(IConnection.Disconnected, "")
        Protocol = Nothing

    End Sub

    ''' <summary>
    ''' Appends one frame: port, kind and PID bytes, CallFrom and CallTo in 10-byte fields, the data
    ''' length as 4 bytes little-endian, 4 reserved bytes, then the data.
    ''' </summary>
    Private Sub AddFrame(ByVal ms As MemoryStream, ByVal cKind As Char, ByVal sFrom As String, _
            ByVal sTo As String, ByVal binData() As Byte)

        If IsNothing(binData) Then binData = New Byte() {}
        Dim binFrame(35 + binData.Length) As Byte
        binFrame(0) = CByte(nAGWPEPort - 1)
        binFrame(4) = CByte(AscW(cKind))
        If cKind = "D"c Then binFrame(6) = &HF0   ' No layer 3
        Encoding.ASCII.GetBytes(sFrom.ToUpper).CopyTo(binFrame, 8)
        Encoding.ASCII.GetBytes(sTo.ToUpper).CopyTo(binFrame, 18)
        BitConverter.GetBytes(binData.Length).CopyTo(binFrame, 28)
        binData.CopyTo(binFrame, 36)
        ms.Write(binFrame, 0, binFrame.Length)

    End Sub

#End Region

#Region "Channel Storage"

    ''' <summary>
    ''' Writes every field not marked NonSerialized to PaclinkChannelsPath &amp; name &amp; ".agwpe".
    ''' The path is joined directly, so it needs a trailing separator. FileMode.Create replaces an
    ''' existing file.
    ''' </summary>
    Sub SaveChannelToFile() Implements IChannel.SaveChannelToFile

        If sChannelName = "<Add New Channel>" Or sChannelName = "" Then Exit Sub
        Dim sfFormatter As New SoapFormatter
        Dim fsFileStream As New FileStream(PaclinkChannelsPath & _
            sChannelName & ".agwpe", FileMode.Create)
        sfFormatter.Serialize(fsFileStream, Me)
        fsFileStream.Close()

    End Sub

#End Region

End Class
