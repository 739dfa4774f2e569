' A stand-in for the Winlink message server (CMS), written for this project; it is not the real server.
' Usage: CMS <telnet port> <packet port> <data folder>   (both ports bound to 127.0.0.1 only)
' Telnet port: "Callsign :" and "Password :" sign-in against <data folder>/accounts.txt, then B2F.
' Packet port (for the AGW Packet Engine stand-in): the first line is the calling station's callsign,
' then B2F without sign-in. Both sides then play the answering side of B2F (Session.vb).
' Data folder:
'   accounts.txt        one account a line: "CALLSIGN password" (lines starting with "#" are comments)
'   mids.txt            the MIDs received so far, one a line (proposals of these are refused)
'   mail/<CALL>/<MID>.b2  messages waiting for CALL: the uncompressed B2 message as EMessage writes and
'                       reads it (header lines ending CR LF, a blank line, the body, then for each
'                       "File:" line CR LF and the file's bytes)
' Callsigns are kept in upper case without their SSID ("N0CALL-7" uses the mailbox of N0CALL).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module CMS

    Public DataFolder As String
    ''' <summary>Taken around every read or change of the mail folders and mids.txt.</summary>
    Public ReadOnly FileLock As New Object
    ''' <summary>One character per byte, both ways.</summary>
    Public ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: CMS <telnet port> <packet port> <data folder>")
            Return 2
        End If
        DataFolder = Path.GetFullPath(args(2))
        Directory.CreateDirectory(Path.Combine(DataFolder, "mail"))
        Dim telnet As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Dim packet As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        telnet.Start()
        packet.Start()
        Console.WriteLine("CMS stand-in: telnet port " & args(0) & ", packet port " & args(1) & ", data " & DataFolder)
        Dim th As New Thread(Sub() Accept(packet, True))
        th.IsBackground = True
        th.Start()
        Accept(telnet, False)
        Return 0
    End Function

    ''' <summary>Runs each connection on its own thread.</summary>
    Private Sub Accept(ByVal listener As TcpListener, ByVal bPacket As Boolean)
        Do
            Dim s As New Session(listener.AcceptTcpClient(), bPacket)
            Dim th As New Thread(AddressOf s.Run)
            th.IsBackground = True
            th.Start()
        Loop
    End Sub

    ''' <summary>"n0call-7@winlink.org" and ".N0CALL" give "N0CALL".</summary>
    Public Function Mailbox(ByVal sAddress As String) As String
        Dim s As String = sAddress.Trim.TrimStart("."c).ToUpperInvariant
        If s.IndexOf("@") >= 0 Then s = s.Substring(0, s.IndexOf("@"))
        If s.IndexOf("-") >= 0 Then s = s.Substring(0, s.IndexOf("-"))
        Return s
    End Function

    ''' <summary>True when accounts.txt has the callsign with this password (compared exactly).</summary>
    Public Function CheckAccount(ByVal sCall As String, ByVal sPassword As String) As Boolean
        Dim sFile As String = Path.Combine(DataFolder, "accounts.txt")
        If sCall = "" OrElse Not File.Exists(sFile) Then Return False
        For Each sLine As String In File.ReadAllLines(sFile)
            If sLine.StartsWith("#") Then Continue For
            Dim parts() As String = sLine.Trim.Split(New Char() {" "c, ControlChars.Tab}, 2)
            If parts.Length = 2 AndAlso Mailbox(parts(0)) = sCall AndAlso parts(1).Trim = sPassword Then Return True
        Next
        Return False
    End Function

    Private Function MailFolder(ByVal sCall As String) As String
        Return Path.Combine(DataFolder, "mail", sCall)
    End Function

    ''' <summary>A MID received before (mids.txt) or waiting in any mail folder.</summary>
    Public Function IsHeld(ByVal sMid As String) As Boolean
        SyncLock FileLock
            Dim sFile As String = Path.Combine(DataFolder, "mids.txt")
            If File.Exists(sFile) Then
                For Each s As String In File.ReadAllLines(sFile)
                    If String.Equals(s.Trim, sMid, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            End If
            Return Directory.GetFiles(Path.Combine(DataFolder, "mail"), sMid & ".b2", SearchOption.AllDirectories).Length > 0
        End SyncLock
    End Function

    ''' <summary>The header's values for a name ("To", "Subject"...), in order.</summary>
    Public Function HeaderValues(ByVal message() As Byte, ByVal sName As String) As List(Of String)
        Dim values As New List(Of String)
        Dim sText As String = Latin1.GetString(message).Replace(vbLf, "")
        For Each sLine As String In sText.Split(CChar(vbCr))
            If sLine = "" Then Exit For
            If sLine.StartsWith(sName & ":", StringComparison.OrdinalIgnoreCase) Then
                values.Add(sLine.Substring(sName.Length + 1).Trim)
            End If
        Next
        Return values
    End Function

    ''' <summary>
    ''' Keeps a received message as mail/&lt;CALL&gt;/&lt;MID&gt;.b2 for each To and Cc address that has a
    ''' callsign part (internet addresses, "SMTP:...", are not served), and records its MID.
    ''' </summary>
    Public Function Store(ByVal sMid As String, ByVal message() As Byte) As String
        Dim sKeptFor As String = ""
        SyncLock FileLock
            Dim addresses As List(Of String) = HeaderValues(message, "To")
            addresses.AddRange(HeaderValues(message, "Cc"))
            For Each sAddress As String In addresses
                Dim sCall As String = Mailbox(sAddress)
                If sAddress.StartsWith("SMTP:", StringComparison.OrdinalIgnoreCase) OrElse sCall = "" Then Continue For
                Directory.CreateDirectory(MailFolder(sCall))
                File.WriteAllBytes(Path.Combine(MailFolder(sCall), sMid & ".b2"), message)
                sKeptFor &= " " & sCall
            Next
            File.AppendAllText(Path.Combine(DataFolder, "mids.txt"), sMid & Environment.NewLine)
        End SyncLock
        Return sKeptFor
    End Function

    ''' <summary>The files waiting for a callsign, in name order.</summary>
    Public Function Waiting(ByVal sCall As String) As List(Of String)
        SyncLock FileLock
            If sCall = "" OrElse Not Directory.Exists(MailFolder(sCall)) Then Return New List(Of String)
            Dim files As New List(Of String)(Directory.GetFiles(MailFolder(sCall), "*.b2"))
            files.Sort(StringComparer.Ordinal)
            Return files
        End SyncLock
    End Function

    Public Sub Remove(ByVal sFile As String)
        SyncLock FileLock
            File.Delete(sFile)
        End SyncLock
    End Sub

End Module
