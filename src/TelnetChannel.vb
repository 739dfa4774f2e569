' Runs a channel over a TCP connection. Connect builds a fresh client and InitialProtocol, hooks
' the client's events and requests a link to the stored host and port. OnDataIn drains received
' chunks: before sign-in ends they go to SignInLine, which answers the Callsign and Password
' prompts and advances eState, and once Connected they go to the protocol as bytes. A disconnect
' or link failure tells the protocol the link is down, closes the client and clears tcp. Settings
' persist through SoapFormatter, and NonSerialized fields such as the client, state and protocol
' are not written.
Option Compare Text

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Text
Imports System.Windows.Forms
Imports nsoftware.IPWorks

<Serializable()> _
Public Class TelnetChannel
    Implements IChannel

#Region "TCPModule"

    ''' <summary>
    ''' Replaced on every Connect and set to Nothing after a refused connection, a disconnect or a
    ''' link failure; Disconnect and CloseChannel check for Nothing, while DataToSend and SignInLine
    ''' need a live client.
    ''' </summary>
    <NonSerialized()> WithEvents tcp As IPWorksTCPClient

#End Region

#Region "Global Variables"

    Private Const eChannelType As IChannelType = IChannelType.Telnet
    Private eForwardingMode As IForwardingMode = IForwardingMode.Unassigned
    Private eConnectionStatus As IConnection

    ''' <summary>
    ''' Placeholder name of an unsaved channel; SaveChannelToFile writes nothing while the name is
    ''' this or empty.
    ''' </summary>
    Private sChannelName As String = "<Add New Channel>"
    Private nPriority As Integer = 1
    Private bEnabled As Boolean = True
    Private bListen As Boolean = False
    ''' <summary>
    ''' Run-time times, not persisted: Mono's SoapFormatter cannot read a DateTime field back.
    ''' </summary>
    <NonSerialized()> Private dtConnectionTimer As DateTime
    <NonSerialized()> Private dtLastFailedConnection As DateTime
    ''' <summary>
    ''' Initialize overwrites this with the data path, so a value read from a saved file does not
    ''' survive it.
    ''' </summary>
    Private sDirectory As String
    Private sSIDTag As String
    Private sLocalCallsign As String = ""
    Private sRemoteCallsign As String = ""
    Private sRemoteHost As String = ""
    Private nRemotePort As Integer = 12001
    Private sPassword As String = "TELNET_PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' Copied to the client's IPConnection on each Connect, so a change takes effect on the next
    ''' connection.
    ''' </summary>
    Private strIPConnection As String = "localhost"

    ''' <summary>
    ''' Not persisted; a channel read back from file holds the enum's first value, Undefined, until
    ''' Initialize sets Initialized.
    ''' </summary>
    <NonSerialized()> Private eState As IStates = IStates.Undefined
    ''' <summary>
    ''' Created anew on each Connect and cleared by the disconnect and link-failure handlers.
    ''' </summary>
    <NonSerialized()> Private Protocol As InitialProtocol
    <NonSerialized()> Private sb As New StringBuilder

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

    Property IPConnection() As String Implements IChannel.IPConnection
        Get
            Return strIPConnection
        End Get
        Set(ByVal Value As String)
            strIPConnection = Value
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

    ''' <summary>
    ''' Returns the shared MainWindow, so Display and the direct MainWindow calls in this class
    ''' write to the same window.
    ''' </summary>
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

    ''' <summary>
    ''' Empty until Initialize builds it.
    ''' </summary>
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

    Property RemoteHost() As String Implements IChannel.RemoteHost
        Get
            Return sRemoteHost
        End Get
        Set(ByVal Value As String)
            sRemoteHost = Value
        End Set
    End Property

    Property RemotePort() As Integer Implements IChannel.RemotePort
        Get
            Return nRemotePort
        End Get
        Set(ByVal Value As Integer)
            nRemotePort = Value
        End Set
    End Property

    Property Password() As String Implements IChannel.Password
        Get
            Return sPassword
        End Get
        Set(ByVal Value As String)
            sPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' This setting and every one below down to BusyDetectThreshold keep no value in this class:
    ''' each getter returns its type's default (0 or Nothing) and each setter discards the value.
    ''' </summary>
    Property PacketLength() As Integer Implements IChannel.PacketLength
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property MaxFrames() As Integer Implements IChannel.MaxFrames
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property ConnectScript() As String() Implements IChannel.ConnectScript
        Get

        End Get
        Set(ByVal Value() As String)

        End Set
    End Property

    Property AGWPEPort() As Integer Implements IChannel.AGWPEPort
        Get
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property ScriptTimeout() As Integer Implements IChannel.ScriptTimeout
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property InactivityTimeout() As Integer Implements IChannel.InactivityTimeout
        Get

        End Get
        Set(ByVal Value As Integer)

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

    ''' <summary>
    ''' SignInLine and OnDataIn branch on this value to decide whether received data is sign-in text
    ''' or protocol input.
    ''' </summary>
    ReadOnly Property State() As IStates Implements IChannel.State
        Get
            Return eState
        End Get
    End Property

#End Region

#Region "Public Channel Methods"

    ''' <summary>
    ''' The Filename argument is not used. A ProductVersion with no dot makes LastIndexOf return -1,
    ''' and Substring then throws.
    ''' </summary>
    Sub Initialize(Optional ByVal Filename As String = "") Implements IChannel.Initialize

        ' Keeps the version up to, but not including, its last dot, then adds a trailing dash; a
        ' four-part version thus contributes its first three parts.
        sSIDTag = "Paclink-" & Application.ProductVersion.Substring(0, _
                Application.ProductVersion.LastIndexOf(".")) & "-"
        eState = IStates.Initialized
        sDirectory = PaclinkDataPath

    End Sub

    ''' <summary>
    ''' Returns True once the client has accepted the request, and the sign-in then runs in the
    ''' event handlers; a disabled channel or any exception returns False.
    ''' </summary>
    Overridable Function Connect() As Boolean Implements IChannel.Connect

        If Enabled Then

            Try

                tcp = Nothing
                tcp = New IPWorksTCPClient

                tcp.Hide()

                ' OnLinkFailed is reached only through this AddHandler, since its declaration
                ' carries no Handles clause.
                AddHandler tcp.Connected, AddressOf Me.OnConnect
                AddHandler tcp.DataIn, AddressOf Me.OnDataIn
                AddHandler tcp.Disconnected, AddressOf Me.OnDisconnected
                AddHandler tcp.LinkFailed, AddressOf Me.OnLinkFailed

                tcp.IPConnection = strIPConnection

                ' The protocol is created before the request is made, so the Connected and failure
                ' handlers have one to notify as soon as events arrive.
                Protocol = New InitialProtocol
                Protocol.Initialize(Me)

                Display.Clear()
                Display.DataToDisplay("Requesting connection to " & sRemoteHost & ":" & nRemotePort.ToString, "*** ", False, "RED")
                dtConnectionTimer = Now
                ' SignInLine has no case for Connecting, so any text that arrives before the
                ' Connected event is neither shown nor answered.
                eState = IStates.Connecting
                ' On refusal, LinkFailed stops the disconnect and link-failed handlers from
                ' printing a second message, the protocol is told the link is down and the
                ' client is closed, so tcp is Nothing again.
                If Not tcp.Connect(sRemoteHost, nRemotePort) Then
                    MainWindow.DataToDisplay("Connection request to " & sRemoteCallsign & " failed at " & _
                        Format(Date.UtcNow, "yyyy/MM/dd HH:mm UTC"), "*** ", False, "RED")
                    eState = IStates.LinkFailed
                    Protocol.LinkState(IConnection.Disconnected, "")
                    tcp.Close()
                    tcp = Nothing
                    Return False
                End If

                Return True

            Catch ex As Exception

                ' Any exception while building the client or requesting the link is logged with
                ' code 101 and shown on the status line.
                ErrorLog.Write("SCD" & Application.ProductVersion & " [101] " & ex.ToString)
                MainWindow.StatusToDisplay("[101] " & Err.Description)
                Return False

            End Try
        Else
            ' A disabled channel never creates a client and only reports code 102.
            MainWindow.StatusToDisplay("[102] Check parameters...")
            Return False

        End If

    End Function

    ''' <summary>
    ''' A function with no body returns False, so this channel never reports that it is listening.
    ''' </summary>
    Overridable Function Listening() As Boolean Implements IChannel.Listening
    End Function

    Overridable Sub DataToSend(ByVal sData As String) Implements IChannel.DataToSend

        ' GetBytes yields one byte per character, so the character count equals the number of
        ' bytes handed to the client.
        Display.BytesSent(sData.Length)
        tcp.Send(Utilities.GetBytes(sData))

    End Sub

    Overridable Sub DataToSend(ByVal binBytes() As Byte) Implements IChannel.DataToSend

        Display.BytesSent(binBytes.Length)
        tcp.Send(binBytes)
    End Sub

    ''' <summary>
    ''' Bytes passed here are ignored by this channel.
    ''' </summary>
    Sub DataFromTNC(ByVal binBytes() As Byte) Implements IChannel.DataFromTNC
    End Sub

    ''' <summary>
    ''' Only asks the client to close, and does nothing to a link already closed. State, protocol
    ''' and tcp are torn down in OnDisconnected.
    ''' </summary>
    Overridable Sub Disconnect() Implements IChannel.Disconnect

        If Not IsNothing(tcp) Then tcp.Disconnect()
        dtConnectionTimer = Now

    End Sub

    ''' <summary>
    ''' Makes the same request as Disconnect but leaves the connection timer unchanged.
    ''' </summary>
    Overridable Sub CloseChannel() Implements IChannel.CloseChannel

        If Not IsNothing(tcp) Then tcp.Disconnect()

    End Sub

#End Region

#Region "TCPModule Events"

    ''' <summary>
    ''' Handles text received before sign-in ends, one chunk at a time. Only the Callsign and
    ''' Password states act: each shows the chunk and looks for its prompt word anywhere in it. In
    ''' any other state the chunk is dropped.
    ''' </summary>
    Private Sub SignInLine(ByVal sData As String)

        Select Case State() ' What level in the telnet sign-in are we at?

            Case IStates.Callsign
                ' Waiting for a "Callsign: "

                Display.DataToDisplay(sData, "", True, "BLACK")
                ' InStr returns the 1-based position or 0, so any chunk holding the word in any
                ' letter case counts as the prompt.
                If InStr(sData, "Callsign", CompareMethod.Text) Then
                    ' Have it. Send the local callsign
                    tcp.Send(Utilities.GetBytes("." & sLocalCallsign & vbCrLf))
                    ' The reply sent is a dot, the callsign and CR LF, while only the callsign is
                    ' echoed.
                    MainWindow.DataToDisplay(sLocalCallsign, "*", False, "BLUE")
                    ' Later chunks are now searched for the Password prompt instead.
                    eState = IStates.Password

                End If

            Case IStates.Password
                ' Waiting for the "Password: " prompt
                Display.DataToDisplay(sData, "", True, "BLACK")
                If InStr(sData, "Password", CompareMethod.Text) Then
                    ' Have it. Send the password
                    tcp.Send(Utilities.GetBytes(sPassword & vbCrLf))
                    MainWindow.DataToDisplay(sPassword, "*", False, "BLUE")
                    ' From here OnDataIn hands every chunk to the protocol as bytes, so no later
                    ' text reaches this method.
                    eState = IStates.Connected

                End If
        End Select

    End Sub

    Private Sub OnConnect() Handles tcp.Connected

        ' A Connected event that arrives while the state is already Callsign is ignored, so the
        ' message and the protocol notice are not repeated.
        If eState = IStates.Callsign Then Exit Sub
        MainWindow.DataToDisplay("Connected to " & sRemoteCallsign & " (" & sRemoteHost & _
            ") at " & Format(Date.UtcNow, "yyyy/MM/dd HH:mm UTC"), "*** ", False, "RED")
        ' Sign-in starts: received text is now searched for the Callsign prompt.
        eState = IStates.Callsign
        Protocol.LinkState(IConnection.OutboundConnection, sRemoteCallsign)

    End Sub

    ''' <summary>
    ''' Drains every chunk the client holds in one event. The state is checked per chunk, so once
    ''' the password has gone out, later chunks in the same loop go to the protocol.
    ''' </summary>
    Private Sub OnDataIn() Handles tcp.DataIn

        While True
            Dim binBytes As Byte() = tcp.Receive

            ' A Nothing result means nothing is left to read.
            If IsNothing(binBytes) Then Exit Sub

            If eState = IStates.Connected Then
                Protocol.ChannelInput(binBytes)

            Else
                ' GetString drops zero bytes before the prompt matching in SignInLine.
                SignInLine(Utilities.GetString(binBytes))
            End If

        End While

    End Sub

    Private Sub OnDisconnected() Handles tcp.Disconnected

        ' Any exception inside, for example when Protocol or tcp is already Nothing, skips the
        ' rest of the block, but tcp is still cleared below.
        Try
            ' The message is shown only if no earlier path, whether a refused Connect, a link
            ' failure or a previous call, has already set Disconnected or LinkFailed.
            If eState <> IStates.Disconnected And eState <> IStates.LinkFailed Then
                MainWindow.DataToDisplay("Telnet link disconnected", "*** ", False, "RED")
                eState = IStates.Disconnected
            End If
            ' The protocol is told the link is down even when the message was suppressed.
            Protocol.LinkState(IConnection.Disconnected, "")
            Protocol = Nothing
            tcp.Close()
        Catch
        End Try
        tcp = Nothing

    End Sub

    ''' <summary>
    ''' Mirrors OnDisconnected but records LinkFailed, so a Disconnected event that follows prints
    ''' no second message.
    ''' </summary>
    Private Sub OnLinkFailed()

        Try
            If eState <> IStates.Disconnected And eState <> IStates.LinkFailed Then
                MainWindow.DataToDisplay("Telnet link failed", "*** ", False, "RED")
                eState = IStates.LinkFailed
            End If
            Protocol.LinkState(IConnection.Disconnected, "")
            Protocol = Nothing
            tcp.Close()
        Catch
        End Try
        tcp = Nothing

    End Sub

#End Region

#Region "Channel Storage"

    ''' <summary>
    ''' Writes every serializable field, including host, port, callsigns and password, to a SOAP
    ''' file named after the channel with a .telnet extension, replacing any earlier file of that
    ''' name.
    ''' </summary>
    Sub SaveChannelToFile() Implements IChannel.SaveChannelToFile

        If sChannelName = "<Add New Channel>" Or sChannelName = "" Then Exit Sub
        Dim sfFormatter As New SoapFormatter
        ' A channel name containing characters not allowed in a path makes FileStream throw before
        ' anything is written.
        Dim fsFileStream As New FileStream(PaclinkChannelsPath & _
            sChannelName & ".telnet", FileMode.Create)
        sfFormatter.Serialize(fsFileStream, Me)
        fsFileStream.Close()

    End Sub

#End Region

    Private Sub tcp_LinkFailed() Handles tcp.LinkFailed

    End Sub
End Class
