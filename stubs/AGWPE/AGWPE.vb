' A stand-in for the AGW Packet Engine, written for this project; it is not the real engine and drives
' no radio. It serves the engine's TCP/IP interface on 127.0.0.1 and answers the frames Paclink AGW sends
' (version 'R', ports 'G', login 'P', register 'X', connect 'C', connect via 'v', data 'D', disconnect
' 'd', frames outstanding 'Y') as the engine answers them.
' Usage: AGWPE [<port, 8000>] [<folder, the exe's folder>]. The folder holds:
'   AGWPE.INI, PORTn.INI  the ports ([MAIN] PORTS=n; TYPE=, FREQUENCY=, PORT= lines), as the program reads them
'   stations.txt          the stations it reaches, one a line:
'                           CALL host:port  a station at a TCP port (the message-server stand-in's packet
'                                           port): it gets the caller's callsign as its first line, then
'                                           bytes are relayed both ways as 'D' frames
'                           CALL NODE       a node played here: a line "C <call>" gets "*** CONNECTED to
'                                           <call>" and then relays to that station; an unknown call gets
'                                           "*** Failure with <call>"
' Connecting to a call not in the list fails with the engine's retry-out report. Nothing is held here, so
' the count of frames outstanding is always 0.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module AGWPE

    Private sFolder As String
    Private ReadOnly Stations As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Sub Main(ByVal args() As String)
        Dim nPort As Integer = If(args.Length > 0, CInt(args(0)), 8000)
        sFolder = Path.GetFullPath(If(args.Length > 1, args(1), AppDomain.CurrentDomain.BaseDirectory))
        For Each sLine As String In File.ReadAllLines(Path.Combine(sFolder, "stations.txt"))
            Dim sWords() As String = sLine.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
            If sWords.Length >= 2 AndAlso Not sWords(0).StartsWith("#") Then Stations(sWords(0)) = sWords(1)
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, nPort)
        listener.Start()
        Console.WriteLine("AGW Packet Engine stand-in on 127.0.0.1:" & nPort & ", folder " & sFolder & ", " & Stations.Count & " stations")
        Do
            Dim client As New EngineClient(listener.AcceptTcpClient())
            Dim th As New Thread(AddressOf client.Run)
            th.IsBackground = True
            th.Start()
        Loop
    End Sub

    ''' <summary>The station entry for a call ("host:port" or "NODE"), or Nothing.</summary>
    Public Function Station(ByVal sCall As String) As String
        Dim sEntry As String = Nothing
        Stations.TryGetValue(sCall, sEntry)
        Return sEntry
    End Function

    ''' <summary>"count;Port1 type frequency;..." from AGWPE.INI and PORTn.INI.</summary>
    Public Function PortInfo() As String
        Dim nPorts As Integer = 0
        For Each sLine As String In File.ReadAllLines(Path.Combine(sFolder, "AGWPE.INI"))
            If sLine.Trim.StartsWith("PORTS=", StringComparison.OrdinalIgnoreCase) Then nPorts = CInt(sLine.Split("="c)(1))
        Next
        Dim sInfo As String = nPorts & ";"
        For i As Integer = 0 To nPorts - 1
            Dim sType As String = "", sFreq As String = ""
            For Each sLine As String In File.ReadAllLines(Path.Combine(sFolder, "PORT" & i & ".INI"))
                If sLine.StartsWith("TYPE=", StringComparison.OrdinalIgnoreCase) Then sType = sLine.Substring(5)
                If sLine.StartsWith("FREQUENCY=", StringComparison.OrdinalIgnoreCase) Then sFreq = sLine.Substring(10)
            Next
            sInfo &= "Port" & (i + 1) & " " & sType & " " & sFreq & ";"
        Next
        Return sInfo
    End Function

    Public Function Text(ByVal binData() As Byte) As String
        Return Latin1.GetString(binData)
    End Function

    Public Function Bytes(ByVal sText As String) As Byte()
        Return Latin1.GetBytes(sText)
    End Function

End Module

''' <summary>
''' One program connected to the engine, with its AX.25 connections keyed by the remote call.
''' </summary>
Class EngineClient

    Private tcp As TcpClient
    Private stream As NetworkStream
    Private ReadOnly nRemotePort As Integer   ' kept for Log: a closed socket has no remote end
    Private ReadOnly Links As New Dictionary(Of String, Link)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>A connection: the remote station's socket (Nothing at a node not yet relaying).</summary>
    Private Class Link
        Public Port As Byte
        Public Own As String
        Public Remote As String
        Public Node As Boolean
        Public NodeLine As New StringBuilder
        Public Station As TcpClient
    End Class

    Public Sub New(ByVal client As TcpClient)
        tcp = client
        stream = client.GetStream
        nRemotePort = CType(client.Client.RemoteEndPoint, IPEndPoint).Port
    End Sub

    Public Sub Run()
        Log("program connected")
        Try
            Do
                Dim binHeader() As Byte = ReadExactly(36)
                Dim binData() As Byte = ReadExactly(BitConverter.ToInt32(binHeader, 28))
                Frame(binHeader(0), ChrW(binHeader(4)), CallAt(binHeader, 8), CallAt(binHeader, 18), binData)
            Loop
        Catch ex As Exception
            Log("program gone (" & ex.Message & ")")
        End Try
        SyncLock Links
            For Each lnk As Link In Links.Values
                If lnk.Station IsNot Nothing Then lnk.Station.Close()
            Next
            Links.Clear()
        End SyncLock
        tcp.Close()
    End Sub

    Private Sub Frame(ByVal nPort As Byte, ByVal cKind As Char, ByVal sFrom As String, ByVal sTo As String, ByVal binData() As Byte)
        Log("< '" & cKind & "' port " & nPort & " " & sFrom & ">" & sTo & " " & binData.Length & " bytes")
        Select Case cKind
            Case "R"c
                Dim binVersion(7) As Byte
                BitConverter.GetBytes(2000).CopyTo(binVersion, 0)
                BitConverter.GetBytes(78).CopyTo(binVersion, 4)
                Send(0, "R"c, "", "", binVersion)
            Case "G"c
                Send(0, "G"c, "", "", Bytes(PortInfo() & Chr(0)))
            Case "P"c
                Log("login as " & Text(binData).Substring(0, 255).TrimEnd(Chr(0)))
            Case "X"c
                Dim nPorts As Integer = CInt(PortInfo().Split(";"c)(0))
                Send(nPort, "X"c, sFrom, "", New Byte() {If(nPort < nPorts, CByte(1), CByte(0))})
            Case "C"c, "v"c
                StartLink(nPort, sFrom, sTo)
            Case "D"c
                Dim lnk As Link = Nothing
                SyncLock Links
                    Links.TryGetValue(sTo, lnk)
                End SyncLock
                If lnk Is Nothing Then Return
                If lnk.Station IsNot Nothing Then
                    Try
                        lnk.Station.GetStream.Write(binData, 0, binData.Length)
                    Catch   ' The relay reports the station gone.
                    End Try
                Else
                    NodeInput(lnk, Text(binData))
                End If
            Case "d"c
                Dim lnk As Link = Nothing
                SyncLock Links
                    If Links.TryGetValue(sTo, lnk) Then Links.Remove(sTo)
                End SyncLock
                If lnk Is Nothing Then Return
                If lnk.Station IsNot Nothing Then lnk.Station.Close()
                Send(nPort, "d"c, sTo, sFrom, Bytes("*** DISCONNECTED From Station " & sTo & vbCr & Chr(0)))
            Case "Y"c
                Send(nPort, "Y"c, sFrom, sTo, BitConverter.GetBytes(0))
        End Select
    End Sub

    ''' <summary>
    ''' A connect request: a TCP station is reached (and told the caller), a node answers at once, an
    ''' unknown call or an unreachable station fails as a retry-out.
    ''' </summary>
    Private Sub StartLink(ByVal nPort As Byte, ByVal sOwn As String, ByVal sRemote As String)
        Dim lnk As New Link With {.Port = nPort, .Own = sOwn, .Remote = sRemote}
        Dim sEntry As String = Station(sRemote)
        If sEntry Is Nothing Then
            Send(nPort, "d"c, sRemote, sOwn, Bytes("*** DISCONNECTED RETRYOUT With " & sRemote & vbCr & Chr(0)))
            Return
        End If
        If sEntry.Equals("NODE", StringComparison.OrdinalIgnoreCase) Then
            lnk.Node = True
        Else
            lnk.Station = Reach(sEntry, sOwn)
            If lnk.Station Is Nothing Then
                Send(nPort, "d"c, sRemote, sOwn, Bytes("*** DISCONNECTED RETRYOUT With " & sRemote & vbCr & Chr(0)))
                Return
            End If
        End If
        SyncLock Links
            Links(sRemote) = lnk
        End SyncLock
        Send(nPort, "C"c, sRemote, sOwn, Bytes("*** CONNECTED With Station " & sRemote & vbCr & Chr(0)))
        If lnk.Station IsNot Nothing Then StartRelay(lnk)
    End Sub

    ''' <summary>Connects to a "host:port" station and sends it the caller's callsign as a line.</summary>
    Private Function Reach(ByVal sEntry As String, ByVal sCaller As String) As TcpClient
        Try
            Dim station As New TcpClient
            Dim sParts() As String = sEntry.Split(":"c)
            station.Connect(sParts(0), CInt(sParts(1)))
            Dim binCall() As Byte = Bytes(sCaller & vbCr)
            station.GetStream.Write(binCall, 0, binCall.Length)
            Return station
        Catch ex As Exception
            Log("can't reach " & sEntry & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>Lines a node gets before it relays: "C call" connects onwards.</summary>
    Private Sub NodeInput(ByVal lnk As Link, ByVal sData As String)
        For Each c As Char In sData
            If c <> vbCr And c <> vbLf Then
                lnk.NodeLine.Append(c)
                Continue For
            End If
            Dim sWords() As String = lnk.NodeLine.ToString.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            lnk.NodeLine.Length = 0
            If sWords.Length < 2 OrElse Not (sWords(0).Equals("C", StringComparison.OrdinalIgnoreCase) Or _
                    sWords(0).Equals("CONNECT", StringComparison.OrdinalIgnoreCase)) Then Continue For
            Dim sEntry As String = Station(sWords(1))
            If sEntry IsNot Nothing AndAlso Not sEntry.Equals("NODE", StringComparison.OrdinalIgnoreCase) Then
                lnk.Station = Reach(sEntry, lnk.Own)
            End If
            If lnk.Station Is Nothing Then
                Send(lnk.Port, "D"c, lnk.Remote, lnk.Own, Bytes("*** Failure with " & sWords(1).ToUpper & vbCr))
            Else
                Send(lnk.Port, "D"c, lnk.Remote, lnk.Own, Bytes("*** CONNECTED to " & sWords(1).ToUpper & vbCr))
                StartRelay(lnk)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Relays what the station sends as 'D' frames of at most 256 bytes; when it closes, the link is
    ''' reported disconnected.
    ''' </summary>
    Private Sub StartRelay(ByVal lnk As Link)
        Dim th As New Thread(Sub()
                                 Dim buffer(255) As Byte
                                 Try
                                     Do
                                         Dim n As Integer = lnk.Station.GetStream.Read(buffer, 0, buffer.Length)
                                         If n <= 0 Then Exit Do
                                         Dim binData(n - 1) As Byte
                                         Array.Copy(buffer, binData, n)
                                         Send(lnk.Port, "D"c, lnk.Remote, lnk.Own, binData)
                                     Loop
                                 Catch
                                 End Try
                                 Dim bWasOpen As Boolean
                                 SyncLock Links
                                     bWasOpen = Links.Remove(lnk.Remote)
                                 End SyncLock
                                 If bWasOpen Then Send(lnk.Port, "d"c, lnk.Remote, lnk.Own, _
                                     Bytes("*** DISCONNECTED From Station " & lnk.Remote & vbCr & Chr(0)))
                             End Sub)
        th.IsBackground = True
        th.Start()
    End Sub

    ''' <summary>One frame: the 36-byte header (port, kind, PID, calls, data length), then the data.</summary>
    Private Sub Send(ByVal nPort As Byte, ByVal cKind As Char, ByVal sFrom As String, ByVal sTo As String, ByVal binData() As Byte)
        Dim binFrame(35 + binData.Length) As Byte
        binFrame(0) = nPort
        binFrame(4) = CByte(AscW(cKind))
        If cKind = "D"c Then binFrame(6) = &HF0
        Bytes(sFrom).CopyTo(binFrame, 8)
        Bytes(sTo).CopyTo(binFrame, 18)
        BitConverter.GetBytes(binData.Length).CopyTo(binFrame, 28)
        binData.CopyTo(binFrame, 36)
        Log("> '" & cKind & "' " & sFrom & ">" & sTo & " " & binData.Length & " bytes")
        Try
            SyncLock stream
                stream.Write(binFrame, 0, binFrame.Length)
            End SyncLock
        Catch
        End Try
    End Sub

    Private Function ReadExactly(ByVal nCount As Integer) As Byte()
        Dim binData(nCount - 1) As Byte
        Dim nRead As Integer = 0
        While nRead < nCount
            Dim n As Integer = stream.Read(binData, nRead, nCount - nRead)
            If n <= 0 Then Throw New EndOfStreamException("closed")
            nRead += n
        End While
        Return binData
    End Function

    Private Shared Function CallAt(ByVal binHeader() As Byte, ByVal nAt As Integer) As String
        Return Text(binHeader).Substring(nAt, 10).Split(Chr(0))(0).Trim.ToUpper
    End Function

    Private Sub Log(ByVal sText As String)
        Console.WriteLine(Format(Now, "HH:mm:ss") & " " & nRemotePort & " " & sText)
    End Sub

End Class
