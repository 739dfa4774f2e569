<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Channels
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Channels))
        Me.btnAdd = New System.Windows.Forms.Button
        Me.btnRemove = New System.Windows.Forms.Button
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.grpPacket = New System.Windows.Forms.GroupBox
        Me.chkListen = New System.Windows.Forms.CheckBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.txtInactivityTimeout = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtScriptTimeout = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.txtMaxFrames = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.txtPacketLength = New System.Windows.Forms.TextBox
        Me.cmbAGWPort = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.lblConnectScript = New System.Windows.Forms.Label
        Me.btnEdit = New System.Windows.Forms.Button
        Me.Label6 = New System.Windows.Forms.Label
        Me.txtRemotePacketCallsign = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.grpTelnet = New System.Windows.Forms.GroupBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.cboIPConnection = New System.Windows.Forms.ComboBox
        Me.txtTelnetPassword = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.txtTelnetPort = New System.Windows.Forms.TextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.txtTelnetHost = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.txtRemoteTelnetCallsign = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.chkKeyboard = New System.Windows.Forms.CheckBox
        Me.rdoTelnet = New System.Windows.Forms.RadioButton
        Me.rdoPacket = New System.Windows.Forms.RadioButton
        Me.chkEnabled = New System.Windows.Forms.CheckBox
        Me.cmbPriority = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmbChannelName = New System.Windows.Forms.ComboBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Ipinfo = New nsoftware.IPWorks.Ipinfo()
        Me.grpPacket.SuspendLayout()
        Me.grpTelnet.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(472, 12)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(168, 28)
        Me.btnAdd.TabIndex = 4
        Me.btnAdd.Text = "Add New Channel"
        Me.ToolTip1.SetToolTip(Me.btnAdd, "Add a new channel")
        '
        'btnRemove
        '
        Me.btnRemove.Enabled = False
        Me.btnRemove.Location = New System.Drawing.Point(472, 52)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(168, 28)
        Me.btnRemove.TabIndex = 5
        Me.btnRemove.Text = "Remove This Channel"
        Me.ToolTip1.SetToolTip(Me.btnRemove, "Delete this channel")
        '
        'btnUpdate
        '
        Me.btnUpdate.Enabled = False
        Me.btnUpdate.Location = New System.Drawing.Point(472, 92)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(168, 28)
        Me.btnUpdate.TabIndex = 6
        Me.btnUpdate.Text = "Update This Channel"
        Me.ToolTip1.SetToolTip(Me.btnUpdate, "Update the selected channel")
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(472, 132)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(168, 28)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Close"
        Me.ToolTip1.SetToolTip(Me.btnClose, "Close this window and abort edits.")
        '
        'grpPacket
        '
        Me.grpPacket.Controls.Add(Me.chkListen)
        Me.grpPacket.Controls.Add(Me.Label13)
        Me.grpPacket.Controls.Add(Me.txtInactivityTimeout)
        Me.grpPacket.Controls.Add(Me.Label4)
        Me.grpPacket.Controls.Add(Me.txtScriptTimeout)
        Me.grpPacket.Controls.Add(Me.Label8)
        Me.grpPacket.Controls.Add(Me.txtMaxFrames)
        Me.grpPacket.Controls.Add(Me.Label7)
        Me.grpPacket.Controls.Add(Me.txtPacketLength)
        Me.grpPacket.Controls.Add(Me.cmbAGWPort)
        Me.grpPacket.Controls.Add(Me.Label5)
        Me.grpPacket.Controls.Add(Me.lblConnectScript)
        Me.grpPacket.Controls.Add(Me.btnEdit)
        Me.grpPacket.Controls.Add(Me.Label6)
        Me.grpPacket.Controls.Add(Me.txtRemotePacketCallsign)
        Me.grpPacket.Controls.Add(Me.Label3)
        Me.grpPacket.Location = New System.Drawing.Point(24, 188)
        Me.grpPacket.Name = "grpPacket"
        Me.grpPacket.Size = New System.Drawing.Size(352, 216)
        Me.grpPacket.TabIndex = 1
        Me.grpPacket.TabStop = False
        Me.grpPacket.Text = "Packet Properties"
        '
        'chkListen
        '
        Me.chkListen.Enabled = False
        Me.chkListen.Location = New System.Drawing.Point(32, 192)
        Me.chkListen.Name = "chkListen"
        Me.chkListen.Size = New System.Drawing.Size(232, 16)
        Me.chkListen.TabIndex = 70
        Me.chkListen.Text = "Accept Inbound (testing only)"
        Me.ToolTip1.SetToolTip(Me.chkListen, "Accept Inbound connections from Remote call sign on this packet channel")
        Me.chkListen.Visible = False
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(216, 24)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(80, 24)
        Me.Label13.TabIndex = 69
        Me.Label13.Text = "Inactivity Timeout (min):"
        '
        'txtInactivityTimeout
        '
        Me.txtInactivityTimeout.Location = New System.Drawing.Point(304, 28)
        Me.txtInactivityTimeout.Name = "txtInactivityTimeout"
        Me.txtInactivityTimeout.Size = New System.Drawing.Size(32, 20)
        Me.txtInactivityTimeout.TabIndex = 68
        Me.txtInactivityTimeout.Text = ""
        Me.ToolTip1.SetToolTip(Me.txtInactivityTimeout, "Select Inactivity timeout 1-10 minutes. Default 2")
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 100)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(160, 12)
        Me.Label4.TabIndex = 67
        Me.Label4.Text = "Connect Script Timeout (sec):"
        '
        'txtScriptTimeout
        '
        Me.txtScriptTimeout.Location = New System.Drawing.Point(176, 96)
        Me.txtScriptTimeout.Name = "txtScriptTimeout"
        Me.txtScriptTimeout.Size = New System.Drawing.Size(32, 20)
        Me.txtScriptTimeout.TabIndex = 66
        Me.txtScriptTimeout.Text = ""
        Me.ToolTip1.SetToolTip(Me.txtScriptTimeout, "Select timeout for each connect script entry 10-180 seconds .  Default 60")
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(160, 168)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(134, 16)
        Me.Label8.TabIndex = 65
        Me.Label8.Text = "Max Frames Outstanding:"
        '
        'txtMaxFrames
        '
        Me.txtMaxFrames.Location = New System.Drawing.Point(296, 164)
        Me.txtMaxFrames.Name = "txtMaxFrames"
        Me.txtMaxFrames.Size = New System.Drawing.Size(32, 20)
        Me.txtMaxFrames.TabIndex = 7
        Me.txtMaxFrames.Text = ""
        Me.ToolTip1.SetToolTip(Me.txtMaxFrames, "Select Max frames outstanding 1-7, default 2")
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(8, 168)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(80, 16)
        Me.Label7.TabIndex = 63
        Me.Label7.Text = "Packet Length:"
        '
        'txtPacketLength
        '
        Me.txtPacketLength.Location = New System.Drawing.Point(88, 164)
        Me.txtPacketLength.Name = "txtPacketLength"
        Me.txtPacketLength.Size = New System.Drawing.Size(32, 20)
        Me.txtPacketLength.TabIndex = 6
        Me.txtPacketLength.Text = ""
        Me.ToolTip1.SetToolTip(Me.txtPacketLength, "Select Packet length 63 -256 bytes,. Default 128")
        '
        'cmbAGWPort
        '
        Me.cmbAGWPort.Location = New System.Drawing.Point(8, 136)
        Me.cmbAGWPort.Name = "cmbAGWPort"
        Me.cmbAGWPort.Size = New System.Drawing.Size(336, 21)
        Me.cmbAGWPort.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.cmbAGWPort, "Select AGW PE port. If no ports available check Path in Properties or AGW Packet " & _
                "Engine installation.")
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(8, 120)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(73, 16)
        Me.Label5.TabIndex = 60
        Me.Label5.Text = "AGWPE Port:"
        '
        'lblConnectScript
        '
        Me.lblConnectScript.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblConnectScript.Location = New System.Drawing.Point(12, 68)
        Me.lblConnectScript.Name = "lblConnectScript"
        Me.lblConnectScript.Size = New System.Drawing.Size(284, 20)
        Me.lblConnectScript.TabIndex = 59
        Me.lblConnectScript.Text = "(none)"
        '
        'btnEdit
        '
        Me.btnEdit.Location = New System.Drawing.Point(304, 68)
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.Size = New System.Drawing.Size(40, 20)
        Me.btnEdit.TabIndex = 4
        Me.btnEdit.Text = "Edit"
        Me.ToolTip1.SetToolTip(Me.btnEdit, "View/Edit the connect script.")
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(85, 16)
        Me.Label6.TabIndex = 57
        Me.Label6.Text = " Connect Script:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.BottomRight
        '
        'txtRemotePacketCallsign
        '
        Me.txtRemotePacketCallsign.Location = New System.Drawing.Point(96, 24)
        Me.txtRemotePacketCallsign.Name = "txtRemotePacketCallsign"
        Me.txtRemotePacketCallsign.TabIndex = 2
        Me.txtRemotePacketCallsign.Text = ""
        Me.txtRemotePacketCallsign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtRemotePacketCallsign, "Remote call sign to connect. (End target if connect script used)")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 28)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(90, 16)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Remote Callsign:"
        '
        'grpTelnet
        '
        Me.grpTelnet.Controls.Add(Me.Label14)
        Me.grpTelnet.Controls.Add(Me.cboIPConnection)
        Me.grpTelnet.Controls.Add(Me.txtTelnetPassword)
        Me.grpTelnet.Controls.Add(Me.Label12)
        Me.grpTelnet.Controls.Add(Me.txtTelnetPort)
        Me.grpTelnet.Controls.Add(Me.Label11)
        Me.grpTelnet.Controls.Add(Me.txtTelnetHost)
        Me.grpTelnet.Controls.Add(Me.Label10)
        Me.grpTelnet.Controls.Add(Me.txtRemoteTelnetCallsign)
        Me.grpTelnet.Controls.Add(Me.Label9)
        Me.grpTelnet.Location = New System.Drawing.Point(384, 188)
        Me.grpTelnet.Name = "grpTelnet"
        Me.grpTelnet.Size = New System.Drawing.Size(280, 216)
        Me.grpTelnet.TabIndex = 2
        Me.grpTelnet.TabStop = False
        Me.grpTelnet.Text = "Telnet Properties"
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(8, 148)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(96, 16)
        Me.Label14.TabIndex = 12
        Me.Label14.Text = "IP Connection"
        '
        'cboIPConnection
        '
        Me.cboIPConnection.Location = New System.Drawing.Point(112, 140)
        Me.cboIPConnection.Name = "cboIPConnection"
        Me.cboIPConnection.Size = New System.Drawing.Size(136, 21)
        Me.cboIPConnection.TabIndex = 11
        Me.ToolTip1.SetToolTip(Me.cboIPConnection, "If Multi homed select IPaddress to make Telnet connection from (default is Local" & _
                "host)")
        '
        'txtTelnetPassword
        '
        Me.txtTelnetPassword.Location = New System.Drawing.Point(112, 112)
        Me.txtTelnetPassword.Name = "txtTelnetPassword"
        Me.txtTelnetPassword.Size = New System.Drawing.Size(160, 20)
        Me.txtTelnetPassword.TabIndex = 4
        Me.txtTelnetPassword.Text = ""
        Me.txtTelnetPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtTelnetPassword, "Password for remote Telnet server (WL2KTELNETCLIENT for WL2K)")
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(8, 120)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(92, 16)
        Me.Label12.TabIndex = 8
        Me.Label12.Text = "Telnet Password:"
        '
        'txtTelnetPort
        '
        Me.txtTelnetPort.Location = New System.Drawing.Point(112, 84)
        Me.txtTelnetPort.Name = "txtTelnetPort"
        Me.txtTelnetPort.TabIndex = 3
        Me.txtTelnetPort.Text = ""
        Me.txtTelnetPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtTelnetPort, "Remote Telnet server port (12001 default for WL2K) ")
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(8, 88)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(105, 16)
        Me.Label11.TabIndex = 6
        Me.Label11.Text = "Remote Telnet Port:"
        '
        'txtTelnetHost
        '
        Me.txtTelnetHost.Location = New System.Drawing.Point(112, 52)
        Me.txtTelnetHost.Name = "txtTelnetHost"
        Me.txtTelnetHost.Size = New System.Drawing.Size(160, 20)
        Me.txtTelnetHost.TabIndex = 2
        Me.txtTelnetHost.Text = ""
        Me.txtTelnetHost.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtTelnetHost, "Friendly or dotted IP address of the remote Telnet server.")
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(8, 56)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(105, 16)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "Remote Tenet Host:"
        '
        'txtRemoteTelnetCallsign
        '
        Me.txtRemoteTelnetCallsign.Location = New System.Drawing.Point(112, 24)
        Me.txtRemoteTelnetCallsign.Name = "txtRemoteTelnetCallsign"
        Me.txtRemoteTelnetCallsign.TabIndex = 1
        Me.txtRemoteTelnetCallsign.Text = ""
        Me.txtRemoteTelnetCallsign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtRemoteTelnetCallsign, "Call sign of the remote Telnet Server")
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(8, 28)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(90, 16)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "Remote Callsign:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkKeyboard)
        Me.GroupBox1.Controls.Add(Me.rdoTelnet)
        Me.GroupBox1.Controls.Add(Me.rdoPacket)
        Me.GroupBox1.Controls.Add(Me.chkEnabled)
        Me.GroupBox1.Controls.Add(Me.cmbPriority)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.cmbChannelName)
        Me.GroupBox1.Location = New System.Drawing.Point(24, 20)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(352, 152)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Channel"
        '
        'chkKeyboard
        '
        Me.chkKeyboard.Location = New System.Drawing.Point(48, 108)
        Me.chkKeyboard.Name = "chkKeyboard"
        Me.chkKeyboard.Size = New System.Drawing.Size(240, 24)
        Me.chkKeyboard.TabIndex = 10
        Me.chkKeyboard.Text = "Keyboard Mode (For channel  testing only)"
        Me.ToolTip1.SetToolTip(Me.chkKeyboard, "Check for Keyboard  mode. (normally used for testing only).")
        '
        'rdoTelnet
        '
        Me.rdoTelnet.Location = New System.Drawing.Point(176, 24)
        Me.rdoTelnet.Name = "rdoTelnet"
        Me.rdoTelnet.Size = New System.Drawing.Size(56, 16)
        Me.rdoTelnet.TabIndex = 1
        Me.rdoTelnet.Text = "Telnet"
        Me.ToolTip1.SetToolTip(Me.rdoTelnet, "Click for Telnet channel")
        '
        'rdoPacket
        '
        Me.rdoPacket.Location = New System.Drawing.Point(80, 24)
        Me.rdoPacket.Name = "rdoPacket"
        Me.rdoPacket.Size = New System.Drawing.Size(64, 16)
        Me.rdoPacket.TabIndex = 0
        Me.rdoPacket.Text = "Packet"
        Me.ToolTip1.SetToolTip(Me.rdoPacket, "Click for Packet Channel using AGW Packet Engine")
        '
        'chkEnabled
        '
        Me.chkEnabled.Location = New System.Drawing.Point(176, 84)
        Me.chkEnabled.Name = "chkEnabled"
        Me.chkEnabled.Size = New System.Drawing.Size(112, 20)
        Me.chkEnabled.TabIndex = 4
        Me.chkEnabled.Text = "Channel Enabled"
        Me.ToolTip1.SetToolTip(Me.chkEnabled, "Check to enable this channel")
        '
        'cmbPriority
        '
        Me.cmbPriority.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPriority.Items.AddRange(New Object() {"1", "2", "3", "4", "5"})
        Me.cmbPriority.Location = New System.Drawing.Point(112, 84)
        Me.cmbPriority.Name = "cmbPriority"
        Me.cmbPriority.Size = New System.Drawing.Size(40, 21)
        Me.cmbPriority.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.cmbPriority, "Select Channel Priority 1-5.   (lowest=5)")
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(24, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(88, 16)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Channel Priority:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(32, 52)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 16)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Channel Name:"
        '
        'cmbChannelName
        '
        Me.cmbChannelName.Items.AddRange(New Object() {"<Add New Channel>"})
        Me.cmbChannelName.Location = New System.Drawing.Point(120, 48)
        Me.cmbChannelName.Name = "cmbChannelName"
        Me.cmbChannelName.Size = New System.Drawing.Size(160, 21)
        Me.cmbChannelName.TabIndex = 2
        Me.cmbChannelName.Text = "<Add New Channel>"
        Me.ToolTip1.SetToolTip(Me.cmbChannelName, "Enter New channel name here.")
        '
        'Ipinfo
        '
        Me.Ipinfo.About = ""
        '
        'Channels
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(672, 421)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.grpTelnet)
        Me.Controls.Add(Me.grpPacket)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.btnAdd)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Channels"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Paclink AGW Channels"
        Me.grpPacket.ResumeLayout(False)
        Me.grpTelnet.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents grpPacket As System.Windows.Forms.GroupBox
    Friend WithEvents grpTelnet As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbChannelName As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbPriority As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents rdoTelnet As System.Windows.Forms.RadioButton
    Friend WithEvents rdoPacket As System.Windows.Forms.RadioButton
    Public WithEvents lblConnectScript As System.Windows.Forms.Label
    Public WithEvents btnEdit As System.Windows.Forms.Button
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents txtMaxFrames As System.Windows.Forms.TextBox
    Friend WithEvents txtInactivityTimeout As System.Windows.Forms.TextBox
    Public WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtRemotePacketCallsign As System.Windows.Forms.TextBox
    Public WithEvents cmbAGWPort As System.Windows.Forms.ComboBox
    Public WithEvents txtPacketLength As System.Windows.Forms.TextBox
    Friend WithEvents txtRemoteTelnetCallsign As System.Windows.Forms.TextBox
    Public WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtTelnetHost As System.Windows.Forms.TextBox
    Public WithEvents Label10 As System.Windows.Forms.Label
    Public WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtTelnetPassword As System.Windows.Forms.TextBox
    Public WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents chkEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents txtTelnetPort As System.Windows.Forms.TextBox
    Friend WithEvents chkKeyboard As System.Windows.Forms.CheckBox
    Friend WithEvents txtScriptTimeout As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents chkListen As System.Windows.Forms.CheckBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents cboIPConnection As System.Windows.Forms.ComboBox
    Friend WithEvents Ipinfo As nsoftware.IPWorks.Ipinfo
End Class
