''' <summary>
''' Defines what every channel kind offers the rest of the program: its settings as properties, its
''' progress through State, its output through an IDisplay, and the calls that drive it, namely
''' Initialize, Connect, DataToSend, Disconnect or CloseChannel, and SaveChannelToFile to persist
''' it. The enums name the channel kinds, the direction of a link and the forwarding modes.
''' </summary>
Public Enum IChannelType
    AGWPacket
    Telnet
    SCAMP
End Enum

''' <summary>
''' TelnetChannel passes OutboundConnection with the remote callsign to its protocol when the link
''' comes up, and Disconnected with an empty callsign on each teardown path.
''' </summary>
Public Enum IConnection
    Disconnected
    OutboundConnection
    InboundConnection
End Enum

Public Enum IForwardingMode
    Unassigned
    Keyboard
    FBB
    WL2K
    WL2KOnly
    WL2KnonAuto
End Enum

Public Interface IChannel

    ReadOnly Property ChannelType() As IChannelType
    Property LocalCallsign() As String
    Property RemoteCallsign() As String
    Property Directory() As String
    ReadOnly Property Display() As IDisplay
    Property ForwardingMode() As IForwardingMode
    ReadOnly Property SIDTag() As String
    Property Enabled() As Boolean
    Property Listen() As Boolean
    Property ChannelName() As String
    Property Priority() As Integer
    ReadOnly Property State() As IStates

    Sub Initialize(Optional ByVal Filename As String = "")
    Function Connect() As Boolean
    Function Listening() As Boolean
    Sub Disconnect()
    Sub DataToSend(ByVal sData As String)
    Sub DataToSend(ByVal binBytes() As Byte)
    Sub DataFromTNC(ByVal binBytes() As Byte)
    Sub CloseChannel()
    Sub SaveChannelToFile()

    Property PacketLength() As Integer
    Property MaxFrames() As Integer
    Property ConnectScript() As String()
    Property InactivityTimeout() As Integer
    Property ScriptTimeout() As Integer
    Property AGWPEPort() As Integer

    ''' <summary>
    ''' TelnetChannel stores only RemoteHost, RemotePort, Password and IPConnection from this group;
    ''' the rest return their type's default there.
    ''' </summary>
    Property RemoteHost() As String
    Property RemotePort() As Integer
    Property Password() As String
    Property IPConnection() As String
    Property SoundCard() As String
    Property CtrlPort() As String
    Property PTT() As String
    Property XmtLevel() As Integer
    Property RDFTMode() As Integer
    Property RejectLimit() As Integer
    Property DeferLimit() As Integer
    Property LocalTRdelay() As Integer
    Property BusyDetectThreshold() As Integer

End Interface
