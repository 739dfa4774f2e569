' Stand-in for the IP*Works Ftp and Ping components, written for this project; not the vendor's
' code. Only the members that CheckUpdates uses; System.Net's FtpWebRequest does the work.

Imports System.IO
Imports System.Net

Namespace nsoftware.IPWorks

    Public Enum FtpActions
        ftpIdle = 0
        ftpLogon = 2
        ftpDownload = 4
    End Enum

    Public Enum FtpFirewallTypes
        fwNone = 0
    End Enum

    Public Enum FtpTransferModes
        tmDefault = 0
        tmASCII = 1
        tmBinary = 2
    End Enum

    Public Class FtpEndTransferEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' Setting Action runs it at once: ftpLogon checks the log-on, ftpDownload fetches RemoteFile
    ''' from RemotePath into LocalFile and raises OnEndTransfer. Failures throw.
    ''' </summary>
    Public Class Ftp
        Inherits System.ComponentModel.Component

        Public Event OnEndTransfer(ByVal sender As Object, ByVal e As FtpEndTransferEventArgs)

        Public Property About As String = ""
        Public Property FirewallPort As Integer
        Public Property FirewallType As FtpFirewallTypes
        Public Property TransferMode As FtpTransferModes
        Public Property Passive As Boolean
        ''' <summary>Seconds; 0 waits without limit.</summary>
        Public Property Timeout As Integer = 60
        Public Property RemoteHost As String = ""
        Public Property RemotePort As Integer = 21
        Public Property RemotePath As String = ""
        Public Property RemoteFile As String = ""
        Public Property LocalFile As String = ""
        Public Property User As String = ""
        Public Property Password As String = ""

        Private eAction As FtpActions

        Public Property Action As FtpActions
            Get
                Return eAction
            End Get
            Set(ByVal Value As FtpActions)
                eAction = Value
                Try
                    Select Case Value
                        Case FtpActions.ftpLogon
                            Request(WebRequestMethods.Ftp.PrintWorkingDirectory, "/").Close()
                        Case FtpActions.ftpDownload
                            Using response As FtpWebResponse = Request(WebRequestMethods.Ftp.DownloadFile, _
                                    RemotePath.TrimEnd("/"c) & "/" & RemoteFile)
                                Using fs As New FileStream(LocalFile, FileMode.Create)
                                    response.GetResponseStream().CopyTo(fs)
                                End Using
                            End Using
                            RaiseEvent OnEndTransfer(Me, New FtpEndTransferEventArgs())
                    End Select
                Finally
                    eAction = FtpActions.ftpIdle
                End Try
            End Set
        End Property

        Public Sub DoEvents()
            System.Windows.Forms.Application.DoEvents()
        End Sub

        ''' <summary>Nothing stays open: each action logs on and closes its own connection.</summary>
        Public Sub Logoff()
        End Sub

        Private Function ServerUri(ByVal sPath As String) As Uri
            Return New UriBuilder("ftp", RemoteHost, RemotePort, If(sPath.StartsWith("/"), sPath, "/" & sPath)).Uri
        End Function

        Private Function Request(ByVal sMethod As String, ByVal sPath As String) As FtpWebResponse
            Dim req As FtpWebRequest = CType(WebRequest.Create(ServerUri(sPath)), FtpWebRequest)
            req.Method = sMethod
            req.Credentials = New NetworkCredential(User, Password)
            req.UsePassive = Passive
            req.KeepAlive = False
            req.UseBinary = (TransferMode <> FtpTransferModes.tmASCII)
            req.Timeout = If(Timeout > 0, Timeout * 1000, System.Threading.Timeout.Infinite)
            Return CType(req.GetResponse(), FtpWebResponse)
        End Function

    End Class

    ''' <summary>Only About, which the designer sets; nothing else of Ping is used.</summary>
    Public Class Ping
        Inherits System.ComponentModel.Component
        Public Property About As String = ""
    End Class

End Namespace
