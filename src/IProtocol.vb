''' <summary>
''' Contract for a protocol handler that a channel initializes, feeds with received text or bytes,
''' and closes.
''' </summary>
Public Interface IProtocol

    Sub Initialize(ByVal Channel As IChannel, ByVal ConnectedCallsign As String, _
            ByRef PendingCollection As Collection, ByVal Inbound As Boolean)
    Sub ChannelInput(ByVal sData As String)
    Sub ChannelInput(ByVal binBytes() As Byte)
    Sub CloseProtocol()

End Interface
