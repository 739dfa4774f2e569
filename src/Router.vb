Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' Polls the In Process folder and copies each message to the folders of the local accounts it
''' names.
''' </summary>
Public Class Router
    Dim Accounts As String
    ''' <summary>
    ''' The constructor starts this thread, so every new Router runs its own polling loop.
    ''' </summary>
    Public MessageProcessThread As New System.Threading.Thread(AddressOf ProcessInProcessMessages)

    Public Sub New()
        'This is the constructor procedure. It spawns a thread that runs the
        'ProcessInProcessMessages subprocedure. This processor handles messages
        'that are created locally in the Paclink In Process directory.

        MessageProcessThread.Start()
    End Sub

    Public Sub ProcessInProcessMessages()
        ' An exception from one message is logged and the next message taken; its file stays for
        ' the next pass. One from outside the message loop is logged and stops polling for good.
        Try
            Do While True
                Dim InprocessFiles() As String = Directory.GetFiles(PaclinkInProcessPath)
                If InprocessFiles.Length > 0 Then
                    ' The list is reread on each pass that finds files. The leading "|" lets the
                    ' first name match "|NAME|" in DeliverMessage.
                    Accounts = "|" & rg.GetSetting("Properties Common", "Account Names", "").ToUpper
                    Dim Handler As New MIMEDecode
                    Dim DeliveredLocally As Boolean
                    For Each MessageFile As String In InprocessFiles
                        Try
                            DeliveredLocally = False
                            'Read the message and get all addressees. The message is to the
                            'site callsign and is local unless the To: address list includes
                            'another callsign. In that case the file is written to the account
                            'directory.
                            Handler.Decode(MessageFile)
                            Dim Addresses() As String
                            Dim Address As String
                            Dim MessageText As String
                            Dim MessageLines() As String
                            Dim Line As String
                            Dim DeliveredToaccount As Boolean

                            ' Folded address lines ("," or ";" then CRLF and tab) are joined with ";" so a
                            ' long To: or Cc: list becomes one line.
                            MessageText = Handler.sHeader.Replace("," & vbCrLf & vbTab, ";").Replace(";" & vbCrLf & vbTab, ";")
                            MessageLines = System.Text.RegularExpressions.Regex.Split(MessageText, vbCrLf)
                            For Each Line In MessageLines
                                If Line.StartsWith("To:") Then
                                    Line = Line.Substring(3)
                                    Line = Trim(Line).Replace(",", ";")
                                    Addresses = Line.Split(";"c)
                                    For Each Address In Addresses
                                        If Address <> "" Then
                                            ' Each matching account gets its own copy. Repeats
                                            ' overwrite the same file.
                                            DeliveredToaccount = DeliverMessage(MakeRadioAddress(ParseAddress(Address)), MessageFile)
                                            If DeliveredToaccount Then DeliveredLocally = True
                                        End If
                                    Next
                                ElseIf Line.StartsWith("Cc:") Then
                                    Line = Line.Substring(3)
                                    Line = Trim(Line).Replace(",", ";")
                                    Addresses = Line.Split(";"c)
                                    For Each Address In Addresses
                                        If Address <> "" Then
                                            DeliveredToaccount = DeliverMessage(MakeRadioAddress(ParseAddress(Address)), MessageFile)
                                            If DeliveredToaccount Then DeliveredLocally = True
                                        End If
                                    Next
                                End If
                            Next
                            If Not DeliveredLocally Then
                                'A MIME message that was not delivered to a local account is delivered to the site callsign.
                                If MessageFile.EndsWith(".mime") Then
                                    ' DeliverMessage checks the account list, so this copy is made
                                    ' only if the site callsign is itself a listed account.
                                    DeliverMessage(SiteCallsign, MessageFile)
                                End If
                            End If
                            ' The MID is recorded and the file deleted whether or not any copy was
                            ' made; a failed copy throws, which leaves both for the next pass.
                            Dim MID As String = ExtractMid(MessageFile)
                            MidsSeen.RecordReceivedMid(MID)
                            File.Delete(MessageFile)
                        Catch ex As Exception
                            ErrorLog.Write("ProcessInProcessMessages: " & ex.ToString)
                        End Try
                    Next
                End If
                System.Threading.Thread.Sleep(10000)
            Loop
        Catch ex As Exception
            ErrorLog.Write("ProcessInProcessMessages: " & ex.ToString)
        End Try
    End Sub

    Public Shared Function MakeRadioAddress(ByVal sAddress As String) As String
        ' Converts the address to upper case and removes a @WINLINK.ORG domain.
        Try
            Dim UCaddress As String
            Dim at As Integer

            UCaddress = UCase(sAddress)
            at = UCaddress.IndexOf("@WINLINK.ORG")
            If at <> -1 Then
                UCaddress = UCaddress.Substring(0, at)
            End If
            Return UCaddress
        Catch ex As Exception
            ErrorLog.Write("AGW" & Application.ProductVersion & " [25] " & ex.ToString)
            MsgBox("[MakeRadioAddress] " & Err.Description)
        End Try
    End Function

    Private Function DeliverMessage(ByVal sAddress As String, ByVal sFile As String) As Boolean
        ' This will deliver messages with correct callsign if is an account at this site.
        ' Returns true if message is delivered successfully, false if the address is no account here;
        ' a failed copy throws.
        Dim AccountFolder As String
        Try
            If Accounts.IndexOf("|" & sAddress & "|") > -1 Then
                ' "C:\Paclink\In Process\X.mime" for N0ABC gives
                ' "C:\Paclink\Accounts\N0ABC_Account\X.mime". Replace acts on every occurrence and
                ' is case-sensitive.
                AccountFolder = sFile.Replace("In Process", "Accounts\" & sAddress & "_Account")
                System.IO.File.Copy(sFile, AccountFolder, True)
                DeliverMessage = True
                Exit Function
            End If
            DeliverMessage = False
        Catch ex As Exception
            ' After an exception the error is logged and shown, and passed on to the caller.
            ErrorLog.Write("AGW" & Application.ProductVersion & " [26] " & ex.ToString)
            MsgBox("[DeliverMessage] " & Err.Description)
            Throw
        End Try
    End Function

    Private Function ExtractMid(ByVal sFile As String) As String
        ' Extracts the MID from the File name.
        Dim sMid As String
        Dim Fields() As String

        Fields = sFile.Split("\"c, "/"c)
        ' The last path segment with ".mime" and ".local" removed, so "C:\Paclink\In
        ' Process\ABC123.mime" gives "ABC123".
        sMid = Fields(UBound(Fields)).Replace(".mime", "")
        Return sMid.Replace(".local", "")
    End Function

End Class
