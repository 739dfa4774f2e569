Option Strict On

Imports System.Threading

Public Class TCPIPClient
    Public Event LinkFailed()
    Public Sub New()

    End Sub


    Public Event Connected()
    Public Event Disconnected()
    Public Event DataIn()
    Dim tcp As System.Net.Sockets.TcpClient
    Dim bConnected As Boolean = False
    Dim bLinger As Boolean = True             'Try to send anything pending after disconnect request
    Dim PendingOutbound As New Collection
    Dim PendingInbound As New Collection
    Dim ClientThread As Thread
    Dim Host As String
    Dim Port As Short

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return bConnected
        End Get
    End Property
    Public Property Linger() As Boolean
        Get
            Linger = bLinger
        End Get
        Set(ByVal Value As Boolean)
            bLinger = Value
        End Set
    End Property
    Public Sub Send(ByVal bin() As Byte)
        Dim len As Integer
        Dim offset As Integer
        Dim buffer() As Byte
        Dim cnt As Integer

        'Transmission control.  To prevent out of memory errors from extended
        'keyboard input, large packets of data will be split up into individual
        'packets not exceeding a certain size.  This will also facilitate
        'semaphores for greater RF channel control at some point.

        If bConnected Then
            len = bin.Length - 1
            If len < 2000 Then
                SyncLock PendingOutbound
                    PendingOutbound.Add(bin) 'Keep everything on the outbound to allow visibility to backlog
                End SyncLock
            Else
                ' Each full 2000-byte chunk is queued here. The loop stops at the offset whose
                ' chunk would reach the last byte, and that chunk is left to the remainder
                ' step below. For a 4500-byte array, chunks start at 0 and 2000, and the
                ' remainder starts at 4000.
                For offset = 0 To len Step 2000
                    If offset + 2000 >= len Then Exit For
                    buffer = New Byte(1999) {}
                    Array.Copy(bin, offset, buffer, 0, 2000)
                    SyncLock PendingOutbound
                        PendingOutbound.Add(buffer)
                    End SyncLock
                Next
                ' Remainder size, since len is the last index. For 4500 bytes: 4499 - 4000 + 1
                ' = 500.
                cnt = len - offset + 1
                If cnt > 0 Then
                    buffer = New Byte(cnt - 1) {}
                    Array.Copy(bin, offset, buffer, 0, cnt)
                    SyncLock PendingOutbound
                        PendingOutbound.Add(buffer)
                    End SyncLock
                End If
            End If
        End If
    End Sub

    Public Function Receive() As Byte()
        Dim bin() As Byte
        ' Items come out first-in first-out. The Collection index starts at 1. Returns Nothing
        ' when the queue is empty.
        SyncLock PendingInbound
            If PendingInbound.Count > 0 Then
                bin = CType(PendingInbound.Item(1), Byte())
                PendingInbound.Remove(1)
            Else
                Return Nothing
            End If
        End SyncLock
        Return bin
    End Function

    Public Function Connect(ByVal sHost As String, ByVal nPort As Short) As Boolean
        ' tcp stays set until the worker thread finishes its cleanup, so Connect fails while a
        ' session is still active or closing.
        If Not IsNothing(tcp) Then Return False
        tcp = New System.Net.Sockets.TcpClient
        tcp.SendTimeout = 60000
        ' A 1 ms receive timeout makes Read return quickly when no data is waiting, so the
        ' loop can keep servicing the outbound queue.
        tcp.ReceiveTimeout = 1
        Try
            tcp.Connect(sHost, nPort)
            bConnected = True
            ClientThread = New Thread(AddressOf ConnectionThread)
            ClientThread.Start()
            Return True
        Catch
            If Not IsNothing(tcp) Then
                tcp.Close()
                tcp = Nothing
            End If
            Return False
        End Try


    End Function

    Private Sub ConnectionThread()
        Dim bin() As Byte
        Dim nBytes As Integer
        Dim bFailure As Boolean = False
        ' All events are raised on the worker thread, not the UI thread, so Windows Forms
        ' handlers must marshal to the UI themselves.
        RaiseEvent Connected()

        Do
            Dim buffer() As Byte
            Try
                If PendingOutbound.Count > 0 Then
                    SyncLock PendingOutbound
                        buffer = CType(PendingOutbound.Item(1), Byte())
                        PendingOutbound.Remove(1)
                    End SyncLock
                    tcp.GetStream.Write(buffer, 0, buffer.Length)
                End If

                'Do the receive
                bin = New Byte(1000) {}
                ' If Read throws, nBytes stays -1, so the zero-byte disconnect test below does
                ' not fire.
                nBytes = -1 'Initialize this to prevent assumption of a disconnect
                Try
                    nBytes = tcp.GetStream.Read(bin, 0, bin.Length)

                Catch
                    If Err.Number = 57 Then
                        'This means the socket is probably temporarily too busy for the receive buffer entries which tend to crash with too many connections.
                        'Just wait and it should be cleared up.
                        'In this case, bConnected remains true.
                    Else
                        'We have experienced a failure to the circuit.
                        bConnected = False
                        bFailure = True
                    End If

                Finally
                    ' Trims the 1001-byte buffer to the bytes actually read, so each inbound
                    ' item has exactly the received length.
                    If nBytes > 0 Then ReDim Preserve bin(nBytes - 1)
                End Try

                ' A Read that returns 0 without an error means the remote end closed the
                ' connection.
                If Err.Number = 0 And nBytes = 0 Then
                    'This condition seems to apply to a disconnect
                    'I have some doubt that this is documented behavior.  What it means is that a closed socket has no connect error.
                    bConnected = False
                End If


                If nBytes > 0 Then
                    SyncLock PendingInbound
                        PendingInbound.Add(bin)
                    End SyncLock
                    Try
                        RaiseEvent DataIn()
                    Catch
                    End Try
                End If
                ' One outbound chunk is written per pass, so output runs at no more than about
                ' 2000 bytes per half second.
                Thread.Sleep(500)
            Catch
                bConnected = False
            End Try
            If Not bConnected Then
                ' With Linger on, the remaining queue is written once before closing, and
                ' write errors are ignored.
                If Not bLinger Then Exit Do
                Try
                    While PendingOutbound.Count > 0
                        SyncLock PendingOutbound
                            buffer = CType(PendingOutbound.Item(1), Byte())
                            PendingOutbound.Remove(1)
                        End SyncLock
                        tcp.GetStream.Write(buffer, 0, buffer.Length)
                    End While
                Catch
                End Try
                Exit Do
            End If
        Loop
        'Clean up and wrap up.  Be careful about the socket, it may have already been closed on the other end.
        Try
            tcp.GetStream.Close()
        Catch
        End Try
        tcp.Close()
        tcp = Nothing

        ' LinkFailed is raised only for a read error other than 57. Every other ending raises
        ' Disconnected.
        If bFailure Then
            RaiseEvent LinkFailed()
        Else
            RaiseEvent Disconnected()
        End If
    End Sub
    Public Sub Disconnect()
        ' This only sets the flag. The worker thread sees it on its next pass and then closes
        ' the socket.
        bConnected = False
    End Sub

End Class
