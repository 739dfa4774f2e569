' Stand-in for the IP*Works Ipinfo component (host name look-up), written for this project; not
' the vendor's code. Only the members that the Channels dialog uses; System.Net.Dns does the work.

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace nsoftware.IPWorks

    Public Class IpinfoRequestCompleteEventArgs
        Inherits EventArgs
        ''' <summary>0 when the look-up succeeded.</summary>
        Public ReadOnly StatusCode As Integer
        Public Sub New(ByVal nStatusCode As Integer)
            StatusCode = nStatusCode
        End Sub
    End Class

    ''' <summary>
    ''' Reading RequestId starts an asynchronous look-up of HostName; OnRequestComplete follows on
    ''' the thread that created the component, with HostAddress and OtherAddresses filled in.
    ''' </summary>
    Public Class Ipinfo
        Inherits System.ComponentModel.Component

        Public Event OnRequestComplete(ByVal sender As Object, ByVal e As IpinfoRequestCompleteEventArgs)

        Public Property About As String = ""
        Public Property HostName As String = ""

        Private ReadOnly ctxCreator As SynchronizationContext = SynchronizationContext.Current
        Private nLastRequest As Integer
        Private sHostAddress As String = ""
        Private sOtherAddresses As String = ""

        ''' <summary>This machine's host name.</summary>
        Public ReadOnly Property LocalHost As String
            Get
                Return Dns.GetHostName()
            End Get
        End Property

        ''' <summary>The first IPv4 address of the last look-up.</summary>
        Public ReadOnly Property HostAddress As String
            Get
                Return sHostAddress
            End Get
        End Property

        ''' <summary>The other IPv4 addresses of the last look-up, separated by spaces.</summary>
        Public ReadOnly Property OtherAddresses As String
            Get
                Return sOtherAddresses
            End Get
        End Property

        ''' <summary>Starts a look-up of HostName and returns its number.</summary>
        Public ReadOnly Property RequestId As Integer
            Get
                nLastRequest += 1
                Dim sHost As String = HostName
                ThreadPool.QueueUserWorkItem(Sub(state) LookUp(sHost))
                Return nLastRequest
            End Get
        End Property

        Private Sub LookUp(ByVal sHost As String)
            Dim e As IpinfoRequestCompleteEventArgs
            Try
                Dim addresses As New List(Of String)
                For Each ip As IPAddress In Dns.GetHostAddresses(sHost)
                    If ip.AddressFamily = AddressFamily.InterNetwork Then addresses.Add(ip.ToString())
                Next
                If addresses.Count = 0 Then Throw New SocketException(11004) ' no IPv4 address
                sHostAddress = addresses(0)
                sOtherAddresses = String.Join(" ", addresses.GetRange(1, addresses.Count - 1))
                e = New IpinfoRequestCompleteEventArgs(0)
            Catch ex As Exception
                e = New IpinfoRequestCompleteEventArgs(If(TypeOf ex Is SocketException, CType(ex, SocketException).ErrorCode, -1))
            End Try
            If ctxCreator Is Nothing Then
                RaiseEvent OnRequestComplete(Me, e)
            Else
                ctxCreator.Post(Sub(state) RaiseEvent OnRequestComplete(Me, e), Nothing)
            End If
        End Sub

    End Class

End Namespace
