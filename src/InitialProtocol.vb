Option Compare Text
Option Explicit On

Imports System.Text

Imports System.Timers

''' <summary>
''' Handles a link from connect until a forwarding protocol takes over: it buffers incoming text
''' into lines, exchanges SIDs and prompts, then passes all further data to pt.
''' </summary>
Public Class InitialProtocol
    Private pt As IProtocol
    Private chnl As IChannel
    Public Enum States
        Disconnected
        NewInboundConnection
        NewOutboundConnection
        ConnectionEstablished
        KeyboardOnly
        Disconnecting
    End Enum
    Private State As States

    Private sSID As String      'Varies by variation of B2F in use.
    Private sConnectionCallsign As String       'Contains remote Sid callsign-ssid
    Private sBaseConnectedCall As String        'Contains callsign w/o ssid used in SSID compare during login
    Private bIFlag As Boolean   'Varies by I flag present or not
    Private bKeyboard As Boolean
    Private bWL2KForwarding As Boolean
    Private OutboundMessageCollection As New Collection
    Private tmrDisconnect As New Timers.Timer
    Private sbdInput As System.Text.StringBuilder = Nothing
    '*************************************************************
    '***** Converts ASCII string to LSB ordered byte array *****
    '*************************************************************
    Private Function GetBytes(ByVal sText As String) As Byte()

        Dim Bytes(sText.Length - 1) As Byte     'Declare new array by length of string argument

        For i = 0 To Bytes.Length - 1         'Loop through the string building a LSB order byte array
            Bytes(i) = Asc(sText.Substring(i, 1))   'Use substring to step through string
        Next
        Return Bytes
    End Function

    Public Sub ChannelInput(ByVal binBytes() As Byte)
        If State <> States.ConnectionEstablished Then
            Dim bt As Byte
            Dim sbdOutput As New StringBuilder
            For Each bt In binBytes
                If bt <> 0 Then sbdOutput.Append(Chr(bt))   'Convert byte to ascii and append to string. Skip NULL bytes
            Next
            ChannelInput(sbdOutput.ToString)
        Else
            ' Characters still buffered when the state switched to established are passed to the
            ' protocol ahead of the new bytes, preserving arrival order.
            If sbdInput.Length = 0 Then
                pt.ChannelInput(binBytes)
            Else
                Dim bytPrepend As Byte() = GetBytes(sbdInput.ToString)
                sbdInput.Length = 0
                AppendBuffer(bytPrepend, binBytes)
                pt.ChannelInput(bytPrepend)
            End If
        End If
    End Sub
    Public Sub ChannelInput(ByVal sData As String)
        If State <> States.ConnectionEstablished Then
            'Gather data here while we aren't connected and data doesn't belong to us
            Dim I As Integer

            For I = 0 To sData.Length - 1
                'Strip out any extraneous <NL> characters
                If sData.Chars(I) <> Chr(10) Then
                    If sData.Chars(I) = Chr(13) Then
                        Dim sLine As String = sbdInput.ToString     'Parse the line without the <CR> 
                        sbdInput.Length = 0 'Reset line buffer
                        ' ProtocolCommands can switch State partway through this loop, so the rest
                        ' of the chunk is still buffered here and forwarded on a later call.
                        ProtocolCommands(sLine, False)
                    Else
                        sbdInput.Append(sData.Chars(I))
                        'Check for SID and prompt at beginning of a "line".
                        If sData.Chars(I) = ">" AndAlso I = sData.Length - 1 Then
                            Dim sLine As String = sbdInput.ToString     'Parse the line without the <CR> 
                            sbdInput.Length = 0 'Reset line buffer
                            ProtocolCommands(sLine, False)
                        End If
                    End If
                End If
            Next
        Else
            ' Any partial line left from the handshake is prefixed to the first established data.
            If sbdInput.Length = 0 Then
                pt.ChannelInput(sData)
            Else
                pt.ChannelInput(sbdInput.ToString & sData)
                sbdInput.Length = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only drops the reference; pt.CloseProtocol is not called here.
    ''' </summary>
    Public Sub CloseProtocol()
        pt = Nothing
    End Sub
    Public Sub Initialize(ByVal Channel As IChannel)
        chnl = Channel

        ' A new instance already starts in Disconnected, so this call only logs and closes when
        ' State was something else.
        NewState(States.Disconnected)       'Let's face it, it's a lie so we'll make sure everything gets initialized

        'Determine the type of forwarding to be used based on the assignments in the channel configuration
        Select Case chnl.ForwardingMode
            Case IForwardingMode.Unassigned, IForwardingMode.Keyboard
                bKeyboard = True
                sSID = ""
            Case IForwardingMode.WL2KOnly
                ' A local callsign ending in "-7" gives "N07", so the SID becomes "[" + tag +
                ' "N07B2FIHM$]".
                sSID = ("[" & chnl.SIDTag & SSIDTag() & "B2FIHM$]")
            Case Else      'FBB, WL2K and any other option are all treated as outbound only in Paclink
                bKeyboard = True
                sSID = ""
        End Select
        pt = Nothing

    End Sub
    ''' <summary>
    ''' "-12" gives "N12"; a missing or non-numeric suffix gives "N00".
    ''' </summary>
    Private Function SSIDTag() As String
        Dim sCallSignParts() As String = chnl.LocalCallsign.Split(CChar("-"))
        With sCallSignParts
            If .Length < 2 Then
                Return "N00"
            ElseIf IsNumeric(.GetValue(1)) Then
                Return "N" & Format(CInt(.GetValue(1)), "0#")
            Else
                Return "N00"
            End If
        End With
    End Function
    Public Sub KeyboardInput(ByVal sData As String)
        If bKeyboard Then
            chnl.DataToSend(sData & Chr(13))        'Just display and send the command from the keyboard
            chnl.Display.DataToDisplay(sData, "*", False, "BLUE")
        End If
    End Sub
    Public Sub LinkState(ByVal eLink As IConnection, ByVal sRemoteCallsign As String)
        ' Must be stored before the state change, because GetPendingOutboundMessages reads it.
        sConnectionCallsign = sRemoteCallsign       'Get the remote station callsign
        Select Case eLink
            Case IConnection.Disconnected
                chnl.Display.StatusToDisplay("Disconnected")
                NewState(States.Disconnected)
            Case IConnection.InboundConnection
                GetPendingOutboundMessages()        'See if we have anything to send to the connecting station
                chnl.Display.StatusToDisplay("Connected to " & sRemoteCallsign & " inbound")
                NewState(States.NewInboundConnection)
            Case IConnection.OutboundConnection
                chnl.Display.StatusToDisplay("Connected to " & sRemoteCallsign)
                NewState(States.NewOutboundConnection)
        End Select
    End Sub
    Private Sub NewState(ByVal eNewState As States)
        ' Repeated link events for the same state do nothing, so the SID and prompt are not
        ' resent.
        If State <> eNewState Then                      'Only change states if the state is changing
            State = eNewState
            Select Case State
                Case States.Disconnected
                    chnl.Display.LogStats()
                    If IsNothing(pt) Then Return        'No active protocol
                    pt.CloseProtocol()
                    pt = Nothing
                Case States.NewInboundConnection
                    If Not IsNothing(pt) Then
                        pt.CloseProtocol()
                        pt = Nothing
                    End If
                    chnl.Display.BytesToSend(0)
                    chnl.Display.BytesToReceive(0)      'Initialize statistics
                    ' Order matters: a bare CR, then our SID, then the prompt ending in ">" that
                    ' the remote side waits for.
                    Me.Send("", True)                         'Send a <CR> to clear any garbage from the remote TNC
                    Me.Send("[" & chnl.SIDTag & "B2FIHM$]", True)     'Send our SID when connecting to a new station
                    If Not bKeyboard Then GetPendingOutboundMessages()
                    ' OutboundMessageCollection is refilled in GetPendingOutboundMessages only when
                    ' the base callsigns match; otherwise it stays empty and QTC is 0.
                    Send(chnl.RemoteCallsign & " DE " & chnl.LocalCallsign & " QTC " & OutboundMessageCollection.Count.ToString & ">", True)
                Case States.NewOutboundConnection
                    If Not IsNothing(pt) Then
                        pt.CloseProtocol()
                        pt = Nothing
                    End If
                    chnl.Display.BytesToSend(0)
                    chnl.Display.BytesToReceive(0)      'Initialize statistics
                    GetPendingOutboundMessages()
            End Select
        End If
    End Sub
    Private Sub Send(ByVal sText As String, Optional ByVal bCR As Boolean = True)
        chnl.Display.DataToDisplay(sText, "*", False, "BLUE")
        If bCR Then
            chnl.DataToSend(sText & Chr(13))
        Else
            chnl.DataToSend(sText)
        End If
    End Sub
    Private Sub ParseInboundSID(ByVal sText As String)
        'Call the protocol begining with the SID, starting with the "[" and ending with the "]".
        Dim sSSID As String = sText.Split(CChar("-")).GetValue(sText.Split(CChar("-")).Length - 1).ToString
        If sSSID.IndexOf("I") <> -1 Then
            bIFlag = True       'It is to be assumed that EVERY forwarding device supports the original B2F
            '... therefore the I flag informs us that the station can support additional protocols.
        Else
            bIFlag = False
        End If

        'Disconnect if B2F protocol is not supported and there is no keyboard forwarding parameter specified in the channel info.
        If Not bKeyboard AndAlso sSSID.IndexOf("B2") = -1 Then
            Send("B2F protocol required")
            ' The disconnect is deferred so the refusal text can be sent first.
            Disconnect()
        End If
    End Sub
    Private Sub GetPendingOutboundMessages()
        'queries the agent for messages to forward to the connected station
        'Check to see if the connection partner's callsign matches the outbound list recipient
        Dim bMatched As Boolean
        ' When no remote callsign is known, bMatched stays False and the previous message list is
        ' kept.
        If sConnectionCallsign.Length <> 0 Then
            'The following loop checks the base callsign of both the connected station and the remote station.
            'The SSIDs are not generally discriminated so messages pending for the call of another SSID will be sent
            'The exception is when PeerToPeer traffic is seen at which point individual callsigns are handled when 
            'received and SSID discrimination starts to make sense
            Dim sConnectedCallParts() As String
            Dim sRemoteCallParts() As String
            sConnectedCallParts = sConnectionCallsign.Split(CChar("-"))
            sRemoteCallParts = chnl.RemoteCallsign.Split(CChar("-"))
            sBaseConnectedCall = sConnectedCallParts(0)     'store the base callsign of the connected station for later use in loop prevention
            ' String.Equals is ordinal and case-sensitive despite Option Compare Text; "CALL-3"
            ' and "CALL-9" both match "CALL".
            If sConnectedCallParts(0).Equals(sRemoteCallParts(0)) Then
                bMatched = True
            Else
                bMatched = False
            End If
        End If

        If bMatched Then                                    'If remote station has outbound messages, add them to the collection
            OutboundMessageCollection = Nothing 'Throw away the old list and reset
            OutboundMessageCollection = New Collection

            If chnl.ForwardingMode <> IForwardingMode.Keyboard Then 'Traffic is handled on this channel
                ' chnl.Directory must end with a backslash.
                Dim FileList() As String = System.IO.Directory.GetFiles(chnl.Directory & "Pending\")
                Dim sFile As String
                For Each sFile In FileList
                    Dim EM As New EMessage(Me, chnl.Directory)
                    If EM.LoadFromFile(sFile, chnl.LocalCallsign) Then
                        ' Messages with an empty Mid are skipped and stay in Pending.
                        If EM.Mid.Length Then
                            OutboundMessageCollection.Add(EM)
                        End If
                    Else
                        chnl.Display.DataToDisplay("MIME Decode Failure! File: " & sFile.Substring(1 + sFile.LastIndexOf("\")) & " moved to \Pending\FailedMIME", "*** ", False, "RED")
                        ' Errors creating the folder or deleting an older copy are ignored so the
                        ' move can replace it; an exception from Move itself leaves this method.
                        Try : System.IO.Directory.CreateDirectory(chnl.Directory & "Pending\FailedMIME\") : Catch ex As Exception : End Try
                        Try : System.IO.File.Delete((sFile.Replace("Pending\", "Pending\FailedMIME\"))) : Catch : End Try
                        System.IO.File.Move(sFile, sFile.Replace("Pending\", "Pending\FailedMIME\"))
                    End If
                Next
            End If
        End If

    End Sub

    Private Sub ProtocolCommands(ByVal sText As String, ByVal bCrLf As Boolean)
        'Supress CRLFs and ">".  ">" can have other meanings depending on the context.
        'Intercept all of the setup commands and hold them here until we have a complete "line".

        chnl.Display.DataToDisplay(sText, "", False, "BLACK")
        If bCrLf Then chnl.Display.DataToDisplay(vbCrLf, " ", False, "RED")
        Dim sUpText As String = sText.ToUpper
        'This section is devoted to handling the initial connection conditions before any protocol involvment can commence
        Select Case State
            Case States.Disconnected
                'Should not be seeing any data at this point
            Case States.NewInboundConnection
                'Add any new inbound protocol option here.
                If sUpText.StartsWith("[") And sText.EndsWith("]") Then
                    ParseInboundSID(sText)
                    If State = States.Disconnecting Then
                        ' The SID was refused; the link closes when the disconnect timer fires.
                    ElseIf Not bKeyboard Then
                        pt = New B2Protocol
                        pt.Initialize(chnl, sConnectionCallsign, OutboundMessageCollection, True)
                        NewState(States.ConnectionEstablished)
                    Else
                        NewState(States.KeyboardOnly)
                    End If
                End If
            Case States.NewOutboundConnection
                'Add any new outbound protocol option here
                If sUpText.StartsWith("[") And sText.EndsWith("]") Then 'Get the Banner and instantiate the needed protocol
                    ParseInboundSID(sText)
                    If Not bKeyboard Then
                        pt = New B2Protocol
                    End If
                ElseIf sText.EndsWith(">") Then
                    If Not bKeyboard Then
                        If sSID <> "" Then
                            Send(sSID)
                        End If
                        If bIFlag Then Send("; " & chnl.RemoteCallsign & " DE " & chnl.LocalCallsign & " QTC " & OutboundMessageCollection.Count.ToString)
                    End If
                    ' pt is still Nothing when no SID line arrived before the prompt, or in
                    ' keyboard mode; later lines are then ignored.
                    If IsNothing(pt) Then
                        'There was no SSID or an SSID without a B2F option so must be keyboard only
                        NewState(States.KeyboardOnly)
                    Else
                        pt.Initialize(chnl, sConnectionCallsign, OutboundMessageCollection, False)
                        NewState(States.ConnectionEstablished)
                    End If
                End If
            Case States.ConnectionEstablished
                'This is a pass through since we're established and can switch to keyboard or incoming protocol commands
                pt.ChannelInput(sText)
            Case States.KeyboardOnly
                'We are not interpreting commands
        End Select

    End Sub
    Private Sub Disconnect()
        State = States.Disconnecting
        AddHandler tmrDisconnect.Elapsed, AddressOf OnDisconnectTimer
        tmrDisconnect.AutoReset = False
        ' Fires once after 5000 ms on a thread-pool thread, so chnl.Disconnect runs off the
        ' caller's thread.
        tmrDisconnect.Interval = 5000
        tmrDisconnect.Enabled = True
    End Sub
    Private Sub OnDisconnectTimer(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        chnl.Disconnect()
    End Sub
    Public Sub New()
        ' The line buffer must exist before the first ChannelInput call.
        sbdInput = New StringBuilder
    End Sub
    Private Sub AppendBuffer(ByRef Buffer() As Byte, ByVal Incoming() As Byte)
        Dim nPos As Integer = UBound(Buffer) + 1

        ReDim Preserve Buffer(UBound(Buffer) + 1 + UBound(Incoming))
        ' Incoming is copied starting at the old length of Buffer.
        Array.Copy(Incoming, 0, Buffer, nPos, UBound(Incoming) + 1)
    End Sub
End Class
