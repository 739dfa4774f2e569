Option Compare Text
Option Explicit On

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Text.RegularExpressions

''' <summary>
''' Edits one channel at a time, either chosen from cmbChannelName or created by picking Packet or
''' Telnet. SetChannelValues checks it and writes it to disk.
''' </summary>
Public Class Channels
    Inherits System.Windows.Forms.Form

    Private ConnectScript As ConnectScript
    ''' <summary>
    ''' The channel's name as selected, empty while adding. btnUpdate_Click compares it with the
    ''' saved name.
    ''' </summary>
    Private sSelectedName As String
    ''' <summary>
    ''' The channel being edited: a new unsaved object while adding, or the one taken from
    ''' ChannelsList while updating.
    ''' </summary>
    Private chnl As IChannel
    Private sScript() As String     ' Holds the channel connect script selected or edited

    Public Property Script() As String()
        Get

        End Get
        Set(ByVal Value As String())
            sScript = Value
            If IsNothing(sScript) Then
                lblConnectScript.Text = "(none)"
            Else
                ' Shows the first script line and the line count, so a three-line script reads
                ' "<first line>  (1 of 3)". Nothing shows "(none)".
                lblConnectScript.Text = sScript(0) & "  (1 of " & sScript.Length & ")"
            End If
        End Set
    End Property

    ' Provides a collection that holds all channel references.
    Public Shared ChannelsList As New Collection

    ''' <summary>
    ''' Rebuilds ChannelsList from the files in PaclinkChannelsPath, keyed by channel name. Two
    ''' files holding the same channel name make Collection.Add throw.
    ''' </summary>
    Public Shared Sub LoadChannels()
        ' This routine deserializes all channels into the channels collection
        Dim sfsetup As New SoapFormatter()
        Dim fls As IO.FileStream
        Dim agwchan As AGWPacketChannel
        Dim tlchan As TelnetChannel
        ' Make sure the Paclink AGWPE channel directory exists
        If Not (Directory.Exists(PaclinkChannelsPath)) Then Directory.CreateDirectory(PaclinkChannelsPath)
        Dim flinf As FileInfo
        Dim laFiles As FileInfo()
        Dim dirChannels As New DirectoryInfo(PaclinkChannelsPath)
        laFiles = dirChannels.GetFiles
        ' If there are any channels already in collection, empty the collection.
        ChannelsList = Nothing
        ChannelsList = New Collection
        ' Create channel objects for channel files from disc
        For Each flinf In laFiles
            ' PaclinkChannelsPath is also joined with no separator. Every file in the directory is
            ' opened, but only .agwpe and .telnet files are read; the rest are just closed.
            fls = New FileStream(PaclinkChannelsPath & flinf.Name, FileMode.Open)
            If flinf.Name.EndsWith(".agwpe") Then
                Try
                    agwchan = CType(sfsetup.Deserialize(fls), AGWPacketChannel)
                Catch
                    MsgBox("Error in deserialization of channel: " & flinf.Name & vbCr & _
                    "likely do to version incompatibility. Try deleting all .agwpe files from the " & vbCr & _
                    "Paclink\Channels directory and set up a new channels using this version.", MsgBoxStyle.Information)
                    ' A file that fails to deserialize stops the loop. Channels later in the
                    ' directory listing are not loaded, and those before it stay in ChannelsList.
                    fls.Close()
                    Exit For
                End Try
                agwchan.Initialize("")
                ChannelsList.Add(agwchan, agwchan.ChannelName)
            ElseIf flinf.Name.EndsWith(".telnet") Then
                Try
                    tlchan = CType(sfsetup.Deserialize(fls), TelnetChannel)
                Catch
                    MsgBox("Error in deserialization of channel: " & flinf.Name & vbCr & _
                    "likely do to version incompatibility. Try deleting all .telnet files from the " & vbCr & _
                    "Paclink\Channels directory and set up a new channels using this version.", MsgBoxStyle.Information)
                    fls.Close()
                    Exit For
                End Try
                tlchan.Initialize("")
                ChannelsList.Add(tlchan, tlchan.ChannelName)
            End If
            fls.Close()
        Next
        ' 20051013 2432J
        MainWindow.UpdateChannelsList()
    End Sub

    Private Sub Channels_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Run an IPinfo request to get the IP addresses use for IP connections. A
        ' problem with multi-homed hosts was reported in Feb 2009.
        Dim ipreq As Integer
        ' The addresses reach cboIPConnection through Ipinfo_OnRequestComplete, not through this
        ' method.
        Ipinfo.HostName = Ipinfo.LocalHost
        ipreq = Ipinfo.RequestId
        SetChannelNamesDisplay()
        grpPacket.Enabled = False
        grpTelnet.Enabled = False
        chkEnabled.Checked = True
    End Sub

    Private Sub rdoPacket_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoPacket.CheckedChanged
        ' CheckedChanged also fires when the radio is unchecked, so only the checked side acts.
        ' Each check replaces chnl with a fresh channel, discarding values typed so far, and
        ' SetControlValues then shows its defaults.
        If rdoPacket.Checked Then
            ' Enable packet channel entry box group.
            grpPacket.Enabled = True
            grpTelnet.Enabled = False
            chnl = New AGWPacketChannel
            SetControlValues()
            cmbChannelName.Enabled = True
            cmbPriority.Enabled = True
            chkEnabled.Enabled = True
            chkKeyboard.Enabled = True
        End If
    End Sub

    Private Sub rdoTelnet_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoTelnet.CheckedChanged
        If rdoTelnet.Checked Then
            ' Enable telnet channel entry box group.
            grpPacket.Enabled = False
            grpTelnet.Enabled = True
            chnl = New TelnetChannel
            SetControlValues()
            cmbChannelName.Enabled = True
            cmbPriority.Enabled = True
            chkEnabled.Enabled = True
            chkKeyboard.Enabled = True
        End If
    End Sub

    Private Sub SetChannelNamesDisplay()
        Dim channel As IChannel
        ' Load the channel names collection to name combo box
        cmbChannelName.Items.Clear()
        cmbChannelName.Sorted = True
        For Each channel In ChannelsList
            cmbChannelName.Items.Add(channel.ChannelName)
        Next
        ' Sorting is turned off before the insert so "<Add New Channel>" stays at index 0, which
        ' cmbChannelName_SelectedIndexChanged treats as adding a new channel. Turning Sorted off
        ' does not reorder the names already added.
        cmbChannelName.Sorted = False
        cmbChannelName.Items.Insert(0, "<Add New Channel>")
        cmbChannelName.Text = CStr(cmbChannelName.Items(0))
        cmbPriority.Text = "5"
        ' Enable channel type options.
        rdoPacket.Enabled = True
        rdoTelnet.Enabled = True
        rdoPacket.Checked = False
        rdoTelnet.Checked = False
        chkEnabled.Checked = True
        cmbChannelName.Enabled = False
        cmbPriority.Enabled = False
        chkEnabled.Enabled = False
        chkKeyboard.Enabled = False
    End Sub

    Private Sub SetControlValues()
        ' This function is called when selecting a new channel or on initial program start
        Dim MaxFrames As Integer
        Dim PacketLength As Integer
        Dim ConTimeout As Integer
        Dim InactTimeout As Integer
        Dim RPort As Integer
        If Not IsNothing(chnl) Then
            cmbChannelName.Text = chnl.ChannelName
            chkEnabled.Checked = chnl.Enabled
            cmbPriority.Text = chnl.Priority.ToString
            If chnl.ChannelType = IChannelType.AGWPacket Then
                ' Configure to an AGW Packet Radio Channel
                grpPacket.Enabled = True
                grpTelnet.Enabled = False
                ' Set the default values for packet control box.
                txtRemotePacketCallsign.Text = chnl.RemoteCallsign
                ' Packet length text box.
                PacketLength = chnl.PacketLength
                ' Zero or less means the value was never set. The defaults used here (128 bytes, 2
                ' frames, 60 s, 2 min) lie inside the ranges SetChannelValues enforces.
                If PacketLength > 0 Then
                    txtPacketLength.Text = PacketLength.ToString
                Else
                    txtPacketLength.Text = "128"
                End If

                ' MaxFrames outstanding text box. - 20061015
                MaxFrames = chnl.MaxFrames
                If MaxFrames > 0 Then
                    txtMaxFrames.Text = MaxFrames.ToString
                Else
                    txtMaxFrames.Text = "2"
                End If
                ' Connect Script label text box.
                If IsNothing(chnl.ConnectScript) Then
                    lblConnectScript.Text = "(none)"
                    txtScriptTimeout.Text = ""
                    sScript = Nothing
                Else
                    sScript = chnl.ConnectScript
                    lblConnectScript.Text = sScript(0) & "  (1 of " & sScript.Length & ")"
                    ConTimeout = chnl.ScriptTimeout
                    If ConTimeout > 0 Then
                        txtScriptTimeout.Text = ConTimeout.ToString
                    Else
                        txtScriptTimeout.Text = "60"
                    End If
                End If
                ' Set the default Channel inactivity timeout for packet channel.
                InactTimeout = chnl.InactivityTimeout
                If InactTimeout > 0 Then
                    txtInactivityTimeout.Text = InactTimeout.ToString
                Else
                    txtInactivityTimeout.Text = "2"
                End If
                ' Script Timeout.
                ConTimeout = chnl.ScriptTimeout
                If ConTimeout > 0 Then
                    txtScriptTimeout.Text = ConTimeout.ToString
                Else
                    txtScriptTimeout.Text = "60"
                End If
                chkKeyboard.Checked = (chnl.ForwardingMode = IForwardingMode.Keyboard)
                ' Clear the telnet propertis from the display. Packet channel has no telnet proprties
                txtRemoteTelnetCallsign.Text = ""
                txtTelnetHost.Text = ""
                txtTelnetPassword.Text = ""
                txtTelnetPort.Text = ""
                ' Since the AGW Packet selection is a drop down list, need to also adjust
                ' cmbAGWPort.SelectedIndex which is -1 when no connection. A stored port beyond
                ' the ports listed now is not selected.
                ReadAGWFile()
                If chnl.AGWPEPort <= cmbAGWPort.Items.Count Then cmbAGWPort.SelectedIndex = chnl.AGWPEPort - 1

            Else ' 20060622
                ' This is a remote Telnet Channel. Set packet connections boxes to zero.
                grpPacket.Enabled = False
                grpTelnet.Enabled = True
                txtRemoteTelnetCallsign.Text = chnl.RemoteCallsign
                cboIPConnection.Text = chnl.IPConnection : cboIPConnection.Enabled = True ' 2009 Jan error
                RPort = chnl.RemotePort
                txtTelnetHost.Text = chnl.RemoteHost
                txtTelnetPassword.Text = chnl.Password
                If RPort > 0 Then
                    txtTelnetPort.Text = RPort.ToString
                Else
                    txtTelnetPort.Text = ""
                End If
                chkKeyboard.Checked = (chnl.ForwardingMode = IForwardingMode.Keyboard)
                ' Clear the AGWPE properties from display. Telnet has no AGWPE entries
                txtRemotePacketCallsign.Text = ""
                txtPacketLength.Text = ""
                txtMaxFrames.Text = ""
            End If
        End If
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        ' This function is called when adding a new channel.
        ' A name already in use is refused before the Text assignment below, which would select
        ' that channel and save it in place of the new one.
        If ChannelsList.Contains(cmbChannelName.Text.Trim()) Then
            MsgBox("Oops, sorry, a channel named " & cmbChannelName.Text.Trim() & " already exists...", MsgBoxStyle.Information)
            cmbChannelName.Focus()
            Exit Sub
        End If
        cmbChannelName.Text = cmbChannelName.Text.Trim()
        ' These characters are barred because the name becomes a file name under
        ' PaclinkChannelsPath. Barring "<" also keeps any name from matching the "<Add New
        ' Channel>" entry. The doubled quote inside the pattern is a single quote character.
        Dim nne As New Regex("[<>/\\""]")  ' "  20071215 - Unknown bug - fixed with qoute in regex
        If nne.IsMatch(cmbChannelName.Text) Then
            MsgBox("Oops, sorry, A channel name may not contain / \ "" < or > characters...", MsgBoxStyle.Information)
            cmbChannelName.Focus()
            Exit Sub
        End If
        ' SetChannelValues writes the file only when every check passes. On failure it has already
        ' shown a message, and the common fields may already be set on chnl.
        If Not SetChannelValues() Then Exit Sub
        ' Add the channel to the channels collection.
        ChannelsList.Add(chnl)
        chnl = Nothing
        ClearControlValues()
        ' Add the channel to the visible combobox
        LoadChannels()
        SetChannelNamesDisplay()
        '20051013 2432J
        MainWindow.UpdateChannelsList()
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        ' This function is called when removing a channel.
        Dim tEx As Exception
        Try
            ' File system error's will be avoided by linking buttons only after 
            ' reading the files, but there still may be possible permission errors
            ' at the OS level, so possisible exceptions are caught here.
            Kill(PaclinkChannelsPath & cmbChannelName.Text & If(chnl.ChannelType = IChannelType.Telnet, ".telnet", ".agwpe"))
            LoadChannels()
            SetChannelNamesDisplay()
            MainWindow.UpdateChannelsList()
        Catch tEx
            ErrorLog.Write("AGW" & Application.ProductVersion & " [112] " & tEx.ToString)
        End Try
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' This function is called when updating an existing channel.
        If ChannelsList.Contains(cmbChannelName.Text) AndAlso ChannelsList(cmbChannelName.Text) IsNot chnl Then
            MsgBox("Oops, sorry, a channel named " & cmbChannelName.Text & " already exists...", MsgBoxStyle.Information)
            cmbChannelName.Focus()
            Exit Sub
        End If
        If Not SetChannelValues() Then Exit Sub
        ' Option Compare Text makes this comparison ignore case, so renaming "abc" to "ABC" does
        ' not reload the list. sSelectedName is also cleared whenever chkEnabled gets checked,
        ' which forces the reload.
        If sSelectedName <> chnl.ChannelName Then
            ' Load all the channels in the channels collection.
            LoadChannels()
        End If
        SetChannelNamesDisplay()
        MainWindow.UpdateChannelsList()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' This function is called when closing the channels configuration form.
        Try
            ' ConnectScript is Nothing until Edit has been clicked. The resulting exception is
            ' swallowed so the form still closes.
            ConnectScript.Close()
            ConnectScript = Nothing
        Catch ex As Exception
            ' The ConnectScript form may not exist. Ignore the exception and close the Channel.vb form.
        End Try
        Close()
    End Sub

    Private Sub cmbChannelName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbChannelName.SelectedIndexChanged
        ' Index 0 is always the placeholder put there by SetChannelNamesDisplay. Any other index
        ' is a stored channel name.
        If cmbChannelName.SelectedIndex = 0 Then
            ' Configure for adding a new channel.
            rdoPacket.Enabled = True
            rdoTelnet.Enabled = True
            rdoPacket.Checked = False
            rdoTelnet.Checked = False
            btnAdd.Enabled = True
            btnRemove.Enabled = False
            btnUpdate.Enabled = False
            chnl = Nothing
            sSelectedName = ""
            ClearControlValues()
        Else
            ' Configure for changing a channel.
            rdoPacket.Enabled = False
            rdoTelnet.Enabled = False
            rdoPacket.Checked = False
            rdoTelnet.Checked = False
            btnAdd.Enabled = False
            btnRemove.Enabled = True
            btnUpdate.Enabled = True
            ' Get the channel object from the ChannelsList channels collection.
            chnl = CType(Channels.ChannelsList.Item(cmbChannelName.Text), IChannel)
            sSelectedName = chnl.ChannelName
        End If
        SetControlValues()
    End Sub

    Private Sub ClearControlValues()
        grpPacket.Enabled = False
        grpTelnet.Enabled = False
        ' Clear telnet entries
        txtRemoteTelnetCallsign.Text = ""
        txtTelnetHost.Text = ""
        txtTelnetPassword.Text = ""
        txtTelnetPort.Text = ""
        cboIPConnection.Enabled = False : cboIPConnection.Text = "" '2009Jan
        ' Clear packet entries
        txtRemotePacketCallsign.Text = ""
        txtPacketLength.Text = ""
        txtMaxFrames.Text = ""
        cmbChannelName.Enabled = False
        cmbPriority.Enabled = False
        chkEnabled.Enabled = False
        chkKeyboard.Enabled = False
    End Sub

    Private Sub txtRemotePacketCallsign_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRemotePacketCallsign.Leave
        ' Function to change the call letters for the Telnet Server to upper case.
        txtRemotePacketCallsign.Text = txtRemotePacketCallsign.Text.ToUpper
    End Sub

    Private Sub txtRemoteTelnetCallsign_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRemoteTelnetCallsign.Leave
        ' Function to change the call letters for the Telnet Server to upper case.
        txtRemoteTelnetCallsign.Text = txtRemoteTelnetCallsign.Text.ToUpper
    End Sub

    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        ' This function is called to edit a channel connect script.
        ConnectScript = New ConnectScript
        ConnectScript.Show()
        ConnectScript.Focus()
        ConnectScript.SetCallBackPtr = Me
        ConnectScript.InitializeScript(sScript)
    End Sub

    Private Sub ReadAGWFile()
        ' Get the port information stored in the AGWPE.INI file and AGWPE program directory
        Dim AGWPresets As String = rg.GetSetting("Paclink AGW", "AGW Path", AGWPath)
        ' AGWPresets is joined to file names with no separator, so the stored path has to end with
        ' a backslash.
        If Not IO.File.Exists(AGWPresets & "AGWPE.INI") Then
            cmbAGWPort.Items.Add("AGWPE.INI not found...check Properties")
            Exit Sub
        End If
        Dim AGWSR As StreamReader = New StreamReader(AGWPresets & "AGWPE.INI")
        Dim LineIn As String
        Dim fValue() As String
        Dim PortGroup As Integer
        Dim PortGroupString As String
        Dim sPort As String
        Dim sFreq As String
        Dim sType As String
        Dim i As Integer
        Dim FoundMain As Boolean

        FoundMain = False
        Do
            ' Read the next line.
            LineIn = AGWSR.ReadLine
            If LineIn Is Nothing Then
                AGWSR.Close()
                Exit Do
            End If
            'Confirmed this is a valid part of the file.
            If FoundMain Then
                fValue = LineIn.Split("=")
                ' IndexOf is case-sensitive and matches any key containing PORTS. A value CInt
                ' cannot read throws here.
                If fValue(0).IndexOf("PORTS") <> -1 Then
                    ' Found the number of ports.
                    PortGroupString = fValue(1)
                    PortGroup = CInt(PortGroupString)
                    AGWSR.Close()
                    AGWSR = Nothing
                    Exit Do
                End If
            End If

            If LineIn.IndexOf("[MAIN]") <> -1 Then
                FoundMain = True
            End If
        Loop

        AGWSR = Nothing
        cmbAGWPort.Items.Clear()
        ' Port files are numbered from 0 but listed from 1. PORTS=2 reads PORT0.INI and PORT1.INI
        ' and lists them as "1: ..." and "2: ...". With no PORTS line after [MAIN], PortGroup
        ' stays 0 and the list stays empty.
        For i = 0 To PortGroup - 1

            AGWSR = New StreamReader(AGWPresets & "PORT" & i & ".INI")
            Try
                Do
                    LineIn = AGWSR.ReadLine
                    fValue = LineIn.Split("=")
                    ' Option Compare Text makes these comparisons ignore case, so "type" matches
                    ' "TYPE". Spaces around "=" stop a key from matching.
                    If fValue(0) = "TYPE" Then
                        sType = fValue(1)
                    ElseIf fValue(0) = "FREQUENCY" Then
                        sFreq = fValue(1)
                    ElseIf fValue(0) = "PORT" Then
                        sPort = fValue(1)
                    End If
                Loop
            Catch
                ' The Do loop above has no exit of its own. At end of file ReadLine returns
                ' Nothing, Split throws, and this Catch is where the port's entry is added.
                cmbAGWPort.Items.Add((i + 1) & ": " & sType & " Frequency:" & sFreq & " Port:" & sPort)
                AGWSR.Close()
                AGWSR = Nothing
            End Try
        Next
    End Sub

    Private Function ChannelTypeChange() As Boolean
        ' Function called when channel type change is made from packet to telnet or telnet to packet.
        If cmbChannelName.SelectedIndex > 0 Then

            ' A channel is selected from channel list. Verify user wants to delete or create
            ' a new channel with type change.
            If (rdoPacket.Checked) Then
                'This means the user elects to convert a telnet channel into a packet channel.
                If (MsgBox("Do you want delete the '" & _
                chnl.ChannelName & "' telnet channel and create a new AGW packet channel with the same name?",
                MsgBoxStyle.OkOnly) = MsgBoxResult.Yes) Then
                    ' If answer was Y then this deletes the channel file and recreates
                    ' the collection as well as updating all names in the combobox.
                    File.Delete(PaclinkChannelsPath & cmbChannelName.Text & ".*")
                    ' Release the instance variable abstact memory.
                    chnl = Nothing
                    chnl = New AGWPacketChannel
                    SetControlValues()
                    LoadChannels()
                Else : Return False
                End If
            Else
                'This means the user elects to convert a packet channel into a telnet channel.
                If (MsgBox("Do you want delete the '" & _
                chnl.ChannelName & "' AGW packet channel and create a new telne channel with the same name?",
                MsgBoxStyle.OkOnly) = MsgBoxResult.Yes) Then
                    ' If answer was Y then this deletes the channel file and recreates
                    ' the collection as well as updating all names in the combobox.
                    File.Delete(PaclinkChannelsPath & cmbChannelName.Text & ".*")
                    ' Release the instance variable abstact memory.
                    chnl = Nothing
                    chnl = New AGWPacketChannel
                    SetControlValues()
                    LoadChannels()
                Else : Return False
                End If
            End If
        Else
            ' This means we are adding a new channel.
            chnl = Nothing
            If (rdoPacket.Checked) Then
                chnl = New AGWPacketChannel

                SetControlValues()
            Else
                chnl = New TelnetChannel
                SetControlValues()
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Both limits are inclusive. Text that is empty, not numeric or beyond Integer makes CInt
    ''' throw, and the result is False. CInt rounds, so "6.6" becomes 7 and passes the 1-7 range,
    ''' while "300" fails 63-256.
    ''' </summary>
    Private Function WithinLimits(ByVal LoLimit As Integer, ByVal HiLimit As Integer, _
    ByVal Value As String) As Boolean
        Dim int As Integer
        Try
            int = CInt(Value)
            If int < LoLimit Or int > HiLimit Then
                Return False
            Else : Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Common fields are set first, then the type-specific fields are checked in order. The first
    ''' failing check shows a message and returns False before SaveChannelToFile, so nothing is
    ''' written.
    ''' </summary>
    Private Function SetChannelValues() As Boolean
        ' Sets the channel object to reflect selected and entered values.

        ' This sets the common Channel attributes
        chnl.ChannelName = cmbChannelName.Text
        chnl.LocalCallsign = SiteCallsign
        chnl.Enabled = chkEnabled.Checked
        chnl.Listen = chkListen.Checked
        chnl.Priority = CInt(cmbPriority.Text)
        If Not chkKeyboard.Checked Then
            chnl.ForwardingMode = IForwardingMode.WL2KOnly
        Else
            chnl.ForwardingMode = IForwardingMode.Keyboard
        End If

        ' This sets the Channel attributes that are specific to the Channel Type
        If chnl.ChannelType = IChannelType.AGWPacket Then

            ' ******** Call sign limits *************************************
            If txtRemotePacketCallsign.Text = "" Then ' 200511140
                MsgBox("Set Remote Station Call sign!", MsgBoxStyle.Information, "No Remote Call sign!")
                Return False
            Else
                chnl.RemoteCallsign = txtRemotePacketCallsign.Text
            End If

            ' ******* Packet Length limits 63 - 256 *************************
            ' Packet Length determines the size of the i or u frame chunks
            If WithinLimits(63, 256, txtPacketLength.Text) Then : chnl.PacketLength = _
            CInt(txtPacketLength.Text) : Else
            MsgBox("Set Packet Length 63-256", MsgBoxStyle.Information, "Value out of range!")
            Return False
            End If

            ' ******* MaxFrames limits 1 - 7 *************************
            ' Max Frames is a connected FX.25 limit for the number of bursts in a 
            ' stream when tranmitting. Specifying 1 here allows only 1 I or U frame 
            ' burst during each transmission.
            If WithinLimits(1, 7, txtMaxFrames.Text) Then : chnl.MaxFrames = _
            CInt(txtMaxFrames.Text) : Else
            MsgBox("Set Max Frames 1-7", MsgBoxStyle.Information, "Value out of range!")
            Return False
            End If

            ' ******** AGWPort limits ****************************************
            ' The cmbAGWPort.Index is -1 when no connection.
            If cmbAGWPort.SelectedIndex = -1 Then
                MsgBox("Select Packet Engine Port!", MsgBoxStyle.Information, "No Packet Engine Port!")
                Return False
            ElseIf cmbAGWPort.Text = "AGWPE.INI not found...check Properties" Then
                MsgBox("Packet Engine INI files could not be found. Check Directories and AGW PE installation!", MsgBoxStyle.Information, "Packet Engine Not Configured!")
                Return False
            Else
                ' AGWPEPort is 1-based, the combo index plus one. SetControlValues undoes this
                ' with SelectedIndex = AGWPEPort - 1, so the combo order must stay the PORTn.INI
                ' order.
                chnl.AGWPEPort = cmbAGWPort.SelectedIndex + 1
            End If

            ' ******* Connect Script values *******************************
            chnl.ConnectScript = sScript
            ' Timeout values for getting a prompt/response from connect script  
            ' on remote BBS. This timeout is used at startup to get callsign/password routine
            ' initiated. 20050122

            ' ******* Connect Script timeout limits 10 - 180 ***************
            If WithinLimits(10, 180, txtScriptTimeout.Text) Then : chnl.ScriptTimeout = _
            CInt(txtScriptTimeout.Text) : Else
            MsgBox("Set Script Timeout 10-180 seconds", MsgBoxStyle.Information, "Value out of range!")
            Return False
            End If
            ' Inactivity timeout period specified in minutesfor packet channels - 20050122

            ' ******* Channel Inactivity limits 1 minutes - 10 minutes *******************************
            If WithinLimits(1, 10, txtInactivityTimeout.Text) Then
                chnl.InactivityTimeout = _
            CInt(txtInactivityTimeout.Text)
            Else
                MsgBox("Set Channel Inactivity Timeout 1-10 minutes", MsgBoxStyle.Information, "Value out of range!")
                Return False
            End If

        Else
            ' This is for the telnet channel. Channel attributes specific to telnet (set by default on packet channels)
            chnl.RemoteCallsign = txtRemoteTelnetCallsign.Text
            chnl.RemoteHost = txtTelnetHost.Text
            chnl.IPConnection = cboIPConnection.Text ' 2009 Jan Multi-homed
            If IsNumeric(txtTelnetPort.Text) Then : chnl.RemotePort = _
            CInt(txtTelnetPort.Text) : Else
            End If
            ' ******* Telnet port limits 0 - 65535 ***************************
            If WithinLimits(0, 65535, txtTelnetPort.Text) Then : chnl.RemotePort = _
            CInt(txtTelnetPort.Text) : Else
            MsgBox("Set Telnet Port 0-65535", MsgBoxStyle.Information, "Value out of range!")
            Return False
            End If
            chnl.Password = txtTelnetPassword.Text
        End If

        ' 20060615 - Save channel to disk
        chnl.SaveChannelToFile()
        Return True
    End Function

    Private Sub chkEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnabled.CheckedChanged
        ' Clearing sSelectedName makes btnUpdate_Click reload ChannelsList after the next update.
        If chkEnabled.Checked Then
            sSelectedName = ""
        End If
    End Sub

    Private Sub Ipinfo_OnRequestComplete(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpinfoRequestCompleteEventArgs) Handles Ipinfo.OnRequestComplete
        Dim i As Integer
        ' Only a zero status code fills the list. "localhost" is always item 0 and is selected,
        ' followed by the host address and each space-separated other address.
        If e.StatusCode = 0 Then
            cboIPConnection.Items.Clear()
            cboIPConnection.Items.Add("localhost")
            cboIPConnection.Items.Add(Ipinfo.HostAddress)
            If Ipinfo.OtherAddresses <> "" Then
                Dim arystr() As String = Split(Ipinfo.OtherAddresses, " ", , CompareMethod.Text)
                For i = 0 To UBound(arystr)
                    cboIPConnection.Items.Add(arystr(i).Trim())
                Next
            End If
            cboIPConnection.SelectedIndex = 0
        End If
    End Sub
End Class
