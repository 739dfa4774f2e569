' Wraps the IPWtcp component behind a smaller connect/send/receive interface and re-raises its
' events. The component's connect and disconnect events keep bConnected current, which IsConnected
' and Send read. Each inbound data event queues its bytes in PendingInbound, and Receive takes
' them out oldest first. Send pushes everything through one outbound buffer, retrying on error
' 25036 until the remaining bytes are accepted.
Option Compare Text
Imports System.Threading
Imports nsoftware.IPWorks

Public Class IPWorksTCPClient

#Region " Events and Variables "

    Public Event Disconnected()
    Public Event DataIn()
    Public Event Connected()
    Public Event LinkFailed()

    Private bConnected As Boolean = False
    ''' <summary>
    ''' Queue of received byte arrays. Collection indexes start at 1.
    ''' </summary>
    Private PendingInbound As New Collection
    Private Host As String
    Private Port As Short
    Private sIPConnection As String = "localhost"
    ''' <summary>
    ''' Bytes still waiting to be sent, carried between retries within one Send call.
    ''' </summary>
    Private bytOutboundBuffer() As Byte = New Byte() {}

#End Region

#Region " Public Properties "

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return bConnected
        End Get
    End Property

    Public Property Linger() As Boolean
        Get
            Return IPWtcp.Linger
        End Get
        Set(ByVal Value As Boolean)
            IPWtcp.Linger = Value
        End Set
    End Property

    Public Property IPConnection() As String
        Get
            Return sIPConnection
        End Get
        Set(ByVal Value As String)
            sIPConnection = Value
        End Set
    End Property

#End Region

#Region " Public Methods "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Sub Send(ByVal bin() As Byte)

        If bConnected Then
            AppendBuffer(bytOutboundBuffer, bin)
            On Error GoTo SendFailed
            IPWtcp.DataToSendB = bytOutboundBuffer
        End If
        ' Reached after a successful hand-off, or when not connected, leaving the buffer empty for
        ' the next call.
        bytOutboundBuffer = New Byte() {}
        Exit Sub

SendFailed:
        If Err.Number = 25036 Then
            ' Impose "blocking mode". It is assumed that the socket physically is capable of
            ' transmitting all the data.
            Dim intBytesSent As Integer = IPWtcp.BytesSent
            If intBytesSent > 0 Then
                ' Keeps only the unsent tail. With 10 bytes buffered and 4 sent, the upper bound
                ' is 10-(4+1)=5, giving 6 bytes copied from index 4.
                Dim bytTemp(bytOutboundBuffer.Length - (intBytesSent + 1)) As Byte
                Array.Copy(bytOutboundBuffer, intBytesSent, bytTemp, 0, bytTemp.Length)
                bytOutboundBuffer = bytTemp
                Erase bytTemp
            End If
            IPWtcp.DoEvents()
            ' Re-runs the DataToSendB assignment with the shortened buffer.
            Resume
        End If
        RaiseEvent LinkFailed()

    End Sub

    Public Function Receive() As Byte()

        ' Returns the oldest chunk, or Nothing when the queue is empty.
        If PendingInbound.Count > 0 Then
            Dim bytResult() As Byte = PendingInbound(1)
            PendingInbound.Remove(1)
            Return bytResult
        Else
            Return Nothing
        End If

    End Function

    Public Function Connect(ByVal sHost As String, ByVal nPort As Short) As Boolean
        ' True here only means Connect did not throw. IsConnected turns True later, in
        ' OnConnected.
        If IPWtcp.Connected Then Return False
        Dim bOK As Boolean
        IPWtcp.Timeout = 60
        IPWtcp.EOL = ""
        Try
            'If local IP address is specified, bind to that address for this connection.
            If (Not sIPConnection = "") AndAlso (Not sIPConnection.ToLower.Trim = "localhost") Then
                IPWtcp.LocalHost = sIPConnection.Trim
            End If
            IPWtcp.Connect(sHost, nPort)
            bOK = True
        Catch ex As Exception
            bOK = False
        End Try
        Return bOK
    End Function

    Public Sub Disconnect()

        IPWtcp.Disconnect()

    End Sub

    Private Sub AppendBuffer(ByRef Buffer() As Byte, ByVal Incoming() As Byte)

        Dim lBytesSoFar As Integer
        ' UBound of an empty array is -1, so appending starts at 0. With 3 bytes buffered and 2
        ' incoming, the new upper bound is 2+1+1=4, and the copy starts at index 3.
        lBytesSoFar = UBound(Buffer) + 1
        ReDim Preserve Buffer(UBound(Buffer) + UBound(Incoming) + 1)
        Array.Copy(Incoming, 0, Buffer, lBytesSoFar, UBound(Incoming) + 1)

    End Sub

#End Region

#Region " Private IPworks Events "

    Private Sub IPWtcp_OnConnected(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportConnectedEventArgs) Handles IPWtcp.OnConnected
        bConnected = True
        RaiseEvent Connected()
    End Sub

    Private Sub IPWtcp_OnError(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportErrorEventArgs) Handles IPWtcp.OnError
        RaiseEvent LinkFailed()
    End Sub

    Private Sub IPWtcp_OnDisconnected(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs) Handles IPWtcp.OnDisconnected
        bConnected = False
        RaiseEvent Disconnected()
    End Sub

    Private Sub IPWtcp_OnDataIn(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles IPWtcp.OnDataIn
        PendingInbound.Add(e.TextB)
        RaiseEvent DataIn()
    End Sub

#End Region

End Class
