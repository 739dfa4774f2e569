''' <summary>
''' States a channel moves through; TelnetChannel goes from Initialized through Connecting, Callsign
''' and Password to Connected, and ends in Disconnected or LinkFailed.
''' </summary>
Public Enum IStates
    Undefined
    Initialized
    Connecting
    Callsign
    Password
    Connected
    Disconnected
    LinkFailed
    Listening
End Enum
