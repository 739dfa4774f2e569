Option Compare Text
Option Explicit On

Imports System.Text

''' <summary>
''' The B2F forwarding protocol (the FBB forward protocol carrying compressed B2 messages), handed
''' the link by InitialProtocol: proposes the pending messages in blocks of up to five, answers the
''' other side's proposals, sends and receives the messages, and ends the session with FF/FQ.
''' </summary>
Public Class B2Protocol
    Implements IProtocol

    Private Enum States
        WaitingProposals        'The other side's turn: its proposals, FF or FQ
        WaitingAnswer           'Our block is proposed; waiting for its FS line
        ReceivingMessage        'Bytes belong to the accepted message being received
        Disconnected
    End Enum
    Private State As States

    Private chnl As IChannel
    Private colOutbound As Collection           'Pending messages not yet proposed this session
    Private colProposed As New Collection       'Messages of our block waiting for the FS answer
    Private colSent As New Collection           'Messages sent, deleted once the other side takes its turn
    Private colProposals As New Collection      'FC lines of the other side's block
    Private colAccepted As New Collection       'MIDs of accepted messages still to be received
    Private EM As EMessage                      'Message being received
    Private intReported As Integer              'Bytes of EM already reported to the display
    Private sbdLine As New StringBuilder

    ''' <summary>
    ''' The calling side (Inbound False) proposes first; the answering side waits for proposals.
    ''' PendingCollection is copied and left as it is.
    ''' </summary>
    Public Sub Initialize(ByVal Channel As IChannel, ByVal ConnectedCallsign As String, _
            ByRef PendingCollection As Collection, ByVal Inbound As Boolean) Implements IProtocol.Initialize
        chnl = Channel
        colOutbound = New Collection
        ' InitialProtocol leaves the collection Nothing when the callsigns did not match.
        If Not IsNothing(PendingCollection) Then
            For Each EMOut As EMessage In PendingCollection
                colOutbound.Add(EMOut)
            Next
        End If
        State = States.WaitingProposals
        If Not Inbound Then SendProposals(False)
    End Sub

    ''' <summary>
    ''' InitialProtocol passes one line at a time, without its CR and already shown. Text holding a
    ''' CR is raw link data.
    ''' </summary>
    Public Sub ChannelInput(ByVal sData As String) Implements IProtocol.ChannelInput
        If sData.IndexOf(Chr(13)) = -1 Then
            If State <> States.Disconnected Then ProtocolCommands(sData)
        Else
            ChannelInput(GetBytes(sData))
        End If
    End Sub

    ''' <summary>
    ''' Raw link bytes, split anywhere: command lines are gathered up to their CR, message bytes go
    ''' to the EMessage being received.
    ''' </summary>
    Public Sub ChannelInput(ByVal binBytes() As Byte) Implements IProtocol.ChannelInput
        For Each bt As Byte In binBytes
            Select Case State
                Case States.Disconnected
                    Exit For
                Case States.ReceivingMessage
                    ReceiveByte(bt)
                Case Else
                    If bt = 13 Then
                        Dim sLine As String = sbdLine.ToString     'Parse the line without the <CR>
                        sbdLine.Length = 0
                        chnl.Display.DataToDisplay(sLine, "", False, "BLACK")
                        ProtocolCommands(sLine)
                    ElseIf bt <> 10 And bt <> 0 Then
                        sbdLine.Append(Chr(bt))
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Messages sent but not yet confirmed by the other side's next turn stay in Pending.
    ''' </summary>
    Public Sub CloseProtocol() Implements IProtocol.CloseProtocol
        State = States.Disconnected
    End Sub

    Private Sub ProtocolCommands(ByVal sText As String)
        Dim sUpText As String = sText.ToUpper
        If sUpText.StartsWith(";") Then
            'Comment
        ElseIf sUpText.StartsWith("***") Then
            Disconnect()                                'The other side reports an error
        ElseIf sUpText.StartsWith("FC") Then
            If State = States.WaitingProposals Then
                DeleteSent()
                colProposals.Add(sText)
            End If
        ElseIf sUpText.StartsWith("F>") Then
            If State = States.WaitingProposals Then AnswerProposals(sText)
        ElseIf sUpText.StartsWith("FS") Then
            If State = States.WaitingAnswer Then SendMessages(sText)
        ElseIf sUpText.StartsWith("FF") Then
            If State = States.WaitingProposals Then
                DeleteSent()
                SendProposals(True)
            End If
        ElseIf sUpText.StartsWith("FQ") Then
            DeleteSent()
            Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' Proposes the next block. With nothing left: FQ after the other side's FF, else FF.
    ''' </summary>
    Private Sub SendProposals(ByVal bAfterFF As Boolean)
        Dim colLines As New Collection
        colProposed = New Collection
        While colOutbound.Count > 0 And colProposed.Count < 5
            Dim EMOut As EMessage = colOutbound(1)
            colOutbound.Remove(1)
            Dim sProposal As String = EMOut.B2Proposal
            If sProposal <> "" Then
                colProposed.Add(EMOut)
                Send(sProposal)
                colLines.Add(sProposal)
            Else
                ' The message stays in Pending for a later session.
                chnl.Display.DataToDisplay("Unable to compress message " & EMOut.Mid, "*** ", False, "RED")
            End If
        End While
        If colProposed.Count > 0 Then
            Send("F> " & BlockChecksum(colLines))
            State = States.WaitingAnswer
        ElseIf bAfterFF Then
            Send("FQ")
            State = States.WaitingProposals
        Else
            Send("FF")
            State = States.WaitingProposals
        End If
    End Sub

    ''' <summary>
    ''' Takes the FS answers in order: accepted messages are sent (from an offset for ! or A),
    ''' refused ones go back to their sender and are deleted, deferred ones stay in Pending.
    ''' </summary>
    Private Sub SendMessages(ByVal sText As String)
        Dim sAnswers As String = sText.Substring(2).Trim
        Dim intPosition As Integer
        Dim colImages As New Collection
        Dim intTotal As Integer
        For Each EMOut As EMessage In colProposed
            If intPosition >= sAnswers.Length Then
                ProtocolError("Invalid FS answer")
                Return
            End If
            Dim sAnswer As String = sAnswers.Substring(intPosition, 1)
            intPosition += 1
            Select Case sAnswer
                Case "+", "Y", "!", "A"
                    Dim intOffset As Integer = 0
                    If sAnswer = "!" Or sAnswer = "A" Then
                        Dim intStart As Integer = intPosition
                        While intPosition < sAnswers.Length AndAlso Char.IsDigit(sAnswers.Chars(intPosition))
                            intPosition += 1
                        End While
                        If intPosition = intStart Then
                            ProtocolError("Invalid FS answer")
                            Return
                        End If
                        intOffset = CInt(sAnswers.Substring(intStart, intPosition - intStart))
                    End If
                    Dim binImage() As Byte = EMOut.B2Output(intOffset)
                    If binImage.Length < 2 Then
                        ProtocolError("Unable to send message " & EMOut.Mid)
                        Return
                    End If
                    colImages.Add(binImage)
                    intTotal += binImage.Length
                    colSent.Add(EMOut)
                Case "-", "N", "R"
                    EMOut.ReturnToSender(chnl.Directory & "In Process\")
                    EMOut.Delete()
                Case "=", "L", "H"
                    'Deferred: stays in Pending
                Case Else
                    ProtocolError("Invalid FS answer")
                    Return
            End Select
        Next
        colProposed = New Collection
        If intTotal > 0 Then chnl.Display.BytesToSend(intTotal)
        For Each binImage As Byte() In colImages
            chnl.DataToSend(binImage)
        Next
        State = States.WaitingProposals
    End Sub

    ''' <summary>
    ''' Checks the F> checksum of the other side's block and answers each proposal: "-" for a MID
    ''' already seen, "+" otherwise.
    ''' </summary>
    Private Sub AnswerProposals(ByVal sText As String)
        If BlockChecksum(colProposals) <> sText.Substring(2).Trim Then
            ProtocolError("Proposal checksum error")
            Return
        End If

        Dim sbdAnswer As New StringBuilder("FS ")
        Dim intTotal As Integer
        colAccepted = New Collection
        For Each sProposal As String In colProposals
            Dim sFields() As String = sProposal.Split(" "c)       'FC EM <MID> <size> <compressed size> 0
            If sFields.Length < 5 OrElse Not IsNumeric(sFields(4)) Then
                ProtocolError("Invalid proposal")
                Return
            End If
            If MidsSeen.IsExistingMid(sFields(2)) Then
                sbdAnswer.Append("-")
            Else
                sbdAnswer.Append("+")
                colAccepted.Add(sFields(2))
                intTotal += CInt(sFields(4))
            End If
        Next
        colProposals = New Collection
        Send(sbdAnswer.ToString)

        If colAccepted.Count > 0 Then
            chnl.Display.BytesToReceive(intTotal)
            NewInboundMessage()
            State = States.ReceivingMessage
        Else
            SendProposals(False)                'Our turn
        End If
    End Sub

    ''' <summary>
    ''' The F> checksum of a block: two's complement of the low byte of the sum of its FC lines,
    ''' each with its CR.
    ''' </summary>
    Private Shared Function BlockChecksum(ByVal colLines As Collection) As String
        Dim intCheckSum As Integer
        For Each sLine As String In colLines
            For Each c As Char In sLine & Chr(13)
                intCheckSum += Asc(c)
            Next
        Next
        Return ((-intCheckSum) And &HFF).ToString("X2")
    End Function

    Private Sub NewInboundMessage()
        EM = New EMessage(Me, chnl.Directory)
        EM.Mid = CStr(colAccepted(1))           'Replaced by the Mid line of the message header
        intReported = 0
    End Sub

    Private Sub ReceiveByte(ByVal bt As Byte)
        Select Case EM.BinaryInput(bt)
            Case 2
                ReportProgress()
            Case 1
                ReportProgress()
                If Not EM.Decompress(True) Then
                    ProtocolError("Unable to decompress message " & CStr(colAccepted(1)))
                ElseIf Not EM.DecodeB2Message Then
                    ProtocolError("Unable to decode message " & CStr(colAccepted(1)))
                ElseIf Not EM.SaveToFile(chnl.Directory & "In Process\" & EM.Mid & ".mime") Then
                    ProtocolError("Unable to save message " & CStr(colAccepted(1)))
                Else
                    ' The router delivers the file and records its MID.
                    colAccepted.Remove(1)
                    If colAccepted.Count > 0 Then
                        NewInboundMessage()
                    Else
                        SendProposals(False)    'Our turn
                    End If
                End If
            Case -1
                ProtocolError("Message framing error")
            Case -2
                ProtocolError("Message checksum error")
        End Select
    End Sub

    Private Sub ReportProgress()
        chnl.Display.BytesReceived(EM.Progress - intReported)
        intReported = EM.Progress
    End Sub

    ''' <summary>
    ''' The other side's next turn confirms that it received the messages sent to it.
    ''' </summary>
    Private Sub DeleteSent()
        For Each EMSent As EMessage In colSent
            EMSent.Delete()
        Next
        colSent = New Collection
    End Sub

    Private Sub ProtocolError(ByVal sReason As String)
        Send("*** " & sReason)
        Disconnect()
    End Sub

    Private Sub Disconnect()
        State = States.Disconnected
        chnl.Disconnect()
    End Sub

    Private Sub Send(ByVal sText As String)
        chnl.Display.DataToDisplay(sText, "*", False, "BLUE")
        chnl.DataToSend(sText & Chr(13))
    End Sub
End Class
