Option Strict On
Option Explicit On 
Imports System.ComponentModel
Partial Class Properties
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public WithEvents grpAGWPE As System.Windows.Forms.GroupBox
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents optLocal As System.Windows.Forms.RadioButton
    Public WithEvents optRemote As System.Windows.Forms.RadioButton
    Public WithEvents txtPassword As System.Windows.Forms.TextBox
    Public WithEvents txtAGWTCPPort As System.Windows.Forms.TextBox
    Public WithEvents Label7 As System.Windows.Forms.Label
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents txtAGWHost As System.Windows.Forms.TextBox
    Public WithEvents Label10 As System.Windows.Forms.Label
    Public WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents grpDelivery As System.Windows.Forms.GroupBox
    Public WithEvents btnUpdate As System.Windows.Forms.Button
    Public WithEvents btnCancel As System.Windows.Forms.Button
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents txtInterval As System.Windows.Forms.TextBox
    Public WithEvents chkAutoPoll As System.Windows.Forms.CheckBox
    Public WithEvents chkAutoSend As System.Windows.Forms.CheckBox
    Public WithEvents txtAGWPath As System.Windows.Forms.TextBox
    Public WithEvents txtUserId As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents optAuto As System.Windows.Forms.RadioButton
    Friend WithEvents optUserPrompt As System.Windows.Forms.RadioButton
    Friend WithEvents optNever As System.Windows.Forms.RadioButton
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Properties))
        Me.grpAGWPE = New System.Windows.Forms.GroupBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtAGWPath = New System.Windows.Forms.TextBox
        Me.optLocal = New System.Windows.Forms.RadioButton
        Me.optRemote = New System.Windows.Forms.RadioButton
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.txtUserId = New System.Windows.Forms.TextBox
        Me.txtAGWTCPPort = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.txtAGWHost = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.grpDelivery = New System.Windows.Forms.GroupBox
        Me.chkAutoSend = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtInterval = New System.Windows.Forms.TextBox
        Me.chkAutoPoll = New System.Windows.Forms.CheckBox
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.optAuto = New System.Windows.Forms.RadioButton
        Me.optUserPrompt = New System.Windows.Forms.RadioButton
        Me.optNever = New System.Windows.Forms.RadioButton
        Me.grpAGWPE.SuspendLayout()
        Me.grpDelivery.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpAGWPE
        '
        Me.grpAGWPE.Controls.Add(Me.Label5)
        Me.grpAGWPE.Controls.Add(Me.txtAGWPath)
        Me.grpAGWPE.Controls.Add(Me.optLocal)
        Me.grpAGWPE.Controls.Add(Me.optRemote)
        Me.grpAGWPE.Controls.Add(Me.txtPassword)
        Me.grpAGWPE.Controls.Add(Me.txtUserId)
        Me.grpAGWPE.Controls.Add(Me.txtAGWTCPPort)
        Me.grpAGWPE.Controls.Add(Me.Label7)
        Me.grpAGWPE.Controls.Add(Me.Label8)
        Me.grpAGWPE.Controls.Add(Me.txtAGWHost)
        Me.grpAGWPE.Controls.Add(Me.Label10)
        Me.grpAGWPE.Controls.Add(Me.Label11)
        Me.grpAGWPE.Location = New System.Drawing.Point(328, 12)
        Me.grpAGWPE.Name = "grpAGWPE"
        Me.grpAGWPE.Size = New System.Drawing.Size(296, 216)
        Me.grpAGWPE.TabIndex = 2
        Me.grpAGWPE.TabStop = False
        Me.grpAGWPE.Text = "AGW Packet Engine"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(16, 48)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(168, 16)
        Me.Label5.TabIndex = 63
        Me.Label5.Text = "Path to the AGW Packet Engine:"
        '
        'txtAGWPath
        '
        Me.txtAGWPath.Location = New System.Drawing.Point(16, 68)
        Me.txtAGWPath.Name = "txtAGWPath"
        Me.txtAGWPath.Size = New System.Drawing.Size(264, 20)
        Me.txtAGWPath.TabIndex = 2
        Me.txtAGWPath.Text = ""
        Me.ToolTip1.SetToolTip(Me.txtAGWPath, "Full path to the AGW Packet Engine or Packet Engine Pro")
        '
        'optLocal
        '
        Me.optLocal.Checked = True
        Me.optLocal.Enabled = False
        Me.optLocal.Location = New System.Drawing.Point(40, 24)
        Me.optLocal.Name = "optLocal"
        Me.optLocal.Size = New System.Drawing.Size(112, 16)
        Me.optLocal.TabIndex = 0
        Me.optLocal.TabStop = True
        Me.optLocal.Text = "Local Machine"
        Me.ToolTip1.SetToolTip(Me.optLocal, "Select if Packet Engine running on THIS computer")
        '
        'optRemote
        '
        Me.optRemote.Enabled = False
        Me.optRemote.Location = New System.Drawing.Point(152, 24)
        Me.optRemote.Name = "optRemote"
        Me.optRemote.Size = New System.Drawing.Size(112, 16)
        Me.optRemote.TabIndex = 1
        Me.optRemote.Text = "Remote Machine"
        Me.ToolTip1.SetToolTip(Me.optRemote, "Select if Packet Engine running on a REMOTE computer")
        '
        'txtPassword
        '
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(128, 180)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(152, 20)
        Me.txtPassword.TabIndex = 6
        Me.txtPassword.Text = ""
        Me.ToolTip1.SetToolTip(Me.txtPassword, "Used for secure logon if setup in AGW PE")
        '
        'txtUserId
        '
        Me.txtUserId.Enabled = False
        Me.txtUserId.Location = New System.Drawing.Point(128, 152)
        Me.txtUserId.Name = "txtUserId"
        Me.txtUserId.Size = New System.Drawing.Size(152, 20)
        Me.txtUserId.TabIndex = 5
        Me.txtUserId.Text = ""
        Me.ToolTip1.SetToolTip(Me.txtUserId, "Used for secure logon if set up in AGW PE")
        '
        'txtAGWTCPPort
        '
        Me.txtAGWTCPPort.Location = New System.Drawing.Point(128, 96)
        Me.txtAGWTCPPort.Name = "txtAGWTCPPort"
        Me.txtAGWTCPPort.Size = New System.Drawing.Size(152, 20)
        Me.txtAGWTCPPort.TabIndex = 4
        Me.txtAGWTCPPort.Text = ""
        Me.ToolTip1.SetToolTip(Me.txtAGWTCPPort, "AGW Port (default = 8000) must match port on AGW PE setup.")
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(29, 184)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(87, 16)
        Me.Label7.TabIndex = 22
        Me.Label7.Text = "AGW Password:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(40, 156)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(76, 16)
        Me.Label8.TabIndex = 20
        Me.Label8.Text = "AGW User ID:"
        '
        'txtAGWHost
        '
        Me.txtAGWHost.Enabled = False
        Me.txtAGWHost.Location = New System.Drawing.Point(128, 124)
        Me.txtAGWHost.Name = "txtAGWHost"
        Me.txtAGWHost.Size = New System.Drawing.Size(152, 20)
        Me.txtAGWHost.TabIndex = 3
        Me.txtAGWHost.Text = ""
        Me.ToolTip1.SetToolTip(Me.txtAGWHost, "Friendly or dotted IPaddress of the machine running the Packet Engine.  ""localho" & _
        "st"" for THIS computer")
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(32, 100)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(84, 16)
        Me.Label10.TabIndex = 18
        Me.Label10.Text = "AGW TCP Port:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(48, 128)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(61, 16)
        Me.Label11.TabIndex = 16
        Me.Label11.Text = "AGW Host:"
        '
        'grpDelivery
        '
        Me.grpDelivery.Controls.Add(Me.chkAutoSend)
        Me.grpDelivery.Controls.Add(Me.Label2)
        Me.grpDelivery.Controls.Add(Me.txtInterval)
        Me.grpDelivery.Controls.Add(Me.chkAutoPoll)
        Me.grpDelivery.Location = New System.Drawing.Point(16, 12)
        Me.grpDelivery.Name = "grpDelivery"
        Me.grpDelivery.Size = New System.Drawing.Size(296, 104)
        Me.grpDelivery.TabIndex = 0
        Me.grpDelivery.TabStop = False
        Me.grpDelivery.Text = "Message Delivery"
        '
        'chkAutoSend
        '
        Me.chkAutoSend.Location = New System.Drawing.Point(32, 48)
        Me.chkAutoSend.Name = "chkAutoSend"
        Me.chkAutoSend.Size = New System.Drawing.Size(240, 40)
        Me.chkAutoSend.TabIndex = 3
        Me.chkAutoSend.Text = "Automatically send any pending messages without waiting for poll"
        Me.ToolTip1.SetToolTip(Me.chkAutoSend, "Check to automatically send any pending messages .")
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(200, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 16)
        Me.Label2.TabIndex = 51
        Me.Label2.Text = " minutes"
        '
        'txtInterval
        '
        Me.txtInterval.Location = New System.Drawing.Point(168, 24)
        Me.txtInterval.Name = "txtInterval"
        Me.txtInterval.Size = New System.Drawing.Size(32, 20)
        Me.txtInterval.TabIndex = 2
        Me.txtInterval.Text = "60"
        Me.txtInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtInterval, "Minutes to poll.")
        '
        'chkAutoPoll
        '
        Me.chkAutoPoll.Location = New System.Drawing.Point(32, 24)
        Me.chkAutoPoll.Name = "chkAutoPoll"
        Me.chkAutoPoll.Size = New System.Drawing.Size(144, 20)
        Me.chkAutoPoll.TabIndex = 1
        Me.chkAutoPoll.Text = "Automatically poll every"
        Me.ToolTip1.SetToolTip(Me.chkAutoPoll, "Check to automatically poll for inbound or outbound mail.")
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(168, 244)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(88, 28)
        Me.btnUpdate.TabIndex = 3
        Me.btnUpdate.Text = "&Update"
        Me.ToolTip1.SetToolTip(Me.btnUpdate, "Update properties and close.")
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(376, 248)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 28)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "&Cancel"
        Me.ToolTip1.SetToolTip(Me.btnCancel, "Cancel updates and close.")
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.optAuto)
        Me.GroupBox4.Controls.Add(Me.optUserPrompt)
        Me.GroupBox4.Controls.Add(Me.optNever)
        Me.GroupBox4.Location = New System.Drawing.Point(16, 128)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(296, 100)
        Me.GroupBox4.TabIndex = 16
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Auto Update Configuration"
        '
        'optAuto
        '
        Me.optAuto.Location = New System.Drawing.Point(16, 72)
        Me.optAuto.Name = "optAuto"
        Me.optAuto.Size = New System.Drawing.Size(104, 20)
        Me.optAuto.TabIndex = 2
        Me.optAuto.Text = "Auto @ Startup"
        Me.ToolTip1.SetToolTip(Me.optAuto, "Upon startup automatically update if new update is available.")
        '
        'optUserPrompt
        '
        Me.optUserPrompt.Location = New System.Drawing.Point(16, 48)
        Me.optUserPrompt.Name = "optUserPrompt"
        Me.optUserPrompt.Size = New System.Drawing.Size(152, 16)
        Me.optUserPrompt.TabIndex = 1
        Me.optUserPrompt.Text = "User Prompt @ Startup"
        Me.ToolTip1.SetToolTip(Me.optUserPrompt, "Upon startup prompt user if new update is available.")
        '
        'optNever
        '
        Me.optNever.Location = New System.Drawing.Point(16, 24)
        Me.optNever.Name = "optNever"
        Me.optNever.Size = New System.Drawing.Size(112, 16)
        Me.optNever.TabIndex = 0
        Me.optNever.Text = "Never"
        Me.ToolTip1.SetToolTip(Me.optNever, "Dsable auto update function")
        '
        'Properties
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(640, 284)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.grpDelivery)
        Me.Controls.Add(Me.grpAGWPE)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Properties"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Paclink AGW Properties"
        Me.grpAGWPE.ResumeLayout(False)
        Me.grpDelivery.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
