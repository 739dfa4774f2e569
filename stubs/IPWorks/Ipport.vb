' Stand-in for the IP*Works Ipport component (a TCP client), written for this project; not the
' vendor's code. Only the members that IPWorksTCPClient uses. Events are raised on the thread that
' created the component, as the real one does.

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace nsoftware.IPWorks

    Public Enum IpportFirewallTypes
        fwNone = 0
    End Enum

    Public Class IpportConnectedEventArgs
        Inherits EventArgs
    End Class

    Public Class IpportDisconnectedEventArgs
        Inherits EventArgs
    End Class

    Public Class IpportErrorEventArgs
        Inherits EventArgs
    End Class

    Public Class IpportDataInEventArgs
        Inherits EventArgs
        ''' <summary>The bytes received.</summary>
        Public ReadOnly TextB As Byte()
        Public Sub New(ByVal bytData As Byte())
            TextB = bytData
        End Sub
    End Class

    ''' <summary>
    ''' TCP client. Connect blocks up to Timeout seconds and throws on failure; a reader thread
    ''' then delivers OnDataIn, and OnDisconnected when the far end closes or after Disconnect.
    ''' </summary>
    Public Class Ipport
        Inherits System.ComponentModel.Component

        Public Event OnConnected(ByVal sender As Object, ByVal e As IpportConnectedEventArgs)
        Public Event OnDataIn(ByVal sender As Object, ByVal e As IpportDataInEventArgs)
        Public Event OnDisconnected(ByVal sender As Object, ByVal e As IpportDisconnectedEventArgs)
        Public Event OnError(ByVal sender As Object, ByVal e As IpportErrorEventArgs)

        Public Property About As String = ""
        ''' <summary>Only "" (data passed on as it arrives, not split into lines) is supported.</summary>
        Public Property EOL As String = ""
        Public Property EOLB As Byte() = New Byte() {}
        Public Property FirewallPort As Integer
        Public Property FirewallType As IpportFirewallTypes
        ''' <summary>Local address to bind to; "" lets the system choose.</summary>
        Public Property LocalHost As String = ""
        ''' <summary>Seconds to wait for a connection and for Disconnect to flush unsent data.</summary>
        Public Property Timeout As Integer = 60
        Public Property Linger As Boolean = True

        Private ReadOnly ctxCreator As SynchronizationContext = SynchronizationContext.Current
        Private ReadOnly nCreatorThread As Integer = Thread.CurrentThread.ManagedThreadId
        Private objClient As TcpClient
        Private nBytesSent As Integer

        Public ReadOnly Property Connected As Boolean
            Get
                Return objClient IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property BytesSent As Integer
            Get
                Return nBytesSent
            End Get
        End Property

        ''' <summary>Assigning sends all the bytes; throws when the link is down or the send fails.</summary>
        Public WriteOnly Property DataToSendB As Byte()
            Set(ByVal Value As Byte())
                If objClient Is Nothing Then Throw New InvalidOperationException("Not connected.")
                nBytesSent = 0
                nBytesSent = objClient.Client.Send(Value)
            End Set
        End Property

        Public Sub Connect(ByVal sHost As String, ByVal nPort As Integer)
            If objClient IsNot Nothing Then Throw New InvalidOperationException("Already connected.")
            Dim client As TcpClient
            If LocalHost <> "" Then
                client = New TcpClient(New IPEndPoint(Dns.GetHostAddresses(LocalHost)(0), 0))
            Else
                client = New TcpClient()
            End If
            Try
                Dim ar As IAsyncResult = client.BeginConnect(sHost, nPort, Nothing, Nothing)
                If Timeout > 0 AndAlso Not ar.AsyncWaitHandle.WaitOne(Timeout * 1000) Then
                    Throw New TimeoutException("Timed out connecting to " & sHost & ":" & nPort)
                End If
                client.EndConnect(ar)
                If Linger Then client.LingerState = New LingerOption(True, Timeout)
            Catch
                client.Close()
                Throw
            End Try
            objClient = client
            Raise(Sub() RaiseEvent OnConnected(Me, New IpportConnectedEventArgs()))
            Dim reader As New Thread(Sub() ReadLoop(client))
            reader.IsBackground = True
            reader.Start()
        End Sub

        ''' <summary>Closes the link; OnDisconnected follows from the reader thread.</summary>
        Public Sub Disconnect()
            Dim client As TcpClient = objClient
            If client Is Nothing Then Exit Sub
            objClient = Nothing
            Try
                client.Client.Shutdown(SocketShutdown.Both)
            Catch
            End Try
            client.Close()
        End Sub

        Public Sub DoEvents()
            System.Windows.Forms.Application.DoEvents()
        End Sub

        Private Sub ReadLoop(ByVal client As TcpClient)
            Dim buffer(4095) As Byte
            Try
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                    If n <= 0 Then Exit Do
                    Dim bytData(n - 1) As Byte
                    Array.Copy(buffer, bytData, n)
                    Raise(Sub() RaiseEvent OnDataIn(Me, New IpportDataInEventArgs(bytData)))
                Loop
            Catch
                ' A read that fails while the link is still ours is an error; after Disconnect it
                ' is only the closed socket.
                If objClient Is client Then
                    Raise(Sub() RaiseEvent OnError(Me, New IpportErrorEventArgs()))
                End If
            End Try
            If objClient Is client Then objClient = Nothing
            client.Close()
            Raise(Sub() RaiseEvent OnDisconnected(Me, New IpportDisconnectedEventArgs()))
        End Sub

        ''' <summary>Runs the handler on the creating thread: at once when already there, else queued.</summary>
        Private Sub Raise(ByVal handler As Action)
            If ctxCreator Is Nothing OrElse Thread.CurrentThread.ManagedThreadId = nCreatorThread Then
                handler()
            Else
                ctxCreator.Post(Sub(state) handler(), Nothing)
            End If
        End Sub

    End Class

End Namespace
