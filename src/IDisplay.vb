''' <summary>
''' Output surface a channel writes to: formatted text lines, status messages, byte counters and
''' visibility controls.
''' </summary>
Public Interface IDisplay

    Sub Initialize(ByVal Channel As IChannel)
    Sub KeyboardEnabled(ByVal bEnabled As Boolean)
    ''' <summary>
    ''' TelnetChannel passes tags such as "*** " or "*" and the colors RED, BLACK or BLUE, and sets
    ''' bNoNewLine for raw received text.
    ''' </summary>
    Sub DataToDisplay(ByVal sData As String, Optional ByVal sTag As String = " ", _
        Optional ByVal bNoNewLine As Boolean = False, Optional ByVal sColor As String = "RED")
    Sub StatusToDisplay(ByVal sStatus As String)
    Sub View()
    Sub Invisible()
    Sub CloseDisplay()

    Sub BytesToReceive(ByVal intToReceive As Integer)
    Sub BytesReceived(ByVal intReceived As Integer)
    Sub BytesToSend(ByVal intToSend As Integer)
    Sub BytesSent(ByVal intSent As Integer)
    Sub LogStats()
    Sub Clear()

End Interface
