Partial Class Main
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

  Friend WithEvents mnu As System.Windows.Forms.MainMenu
  Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
  Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
  Friend WithEvents tmrPoll As System.Windows.Forms.Timer
  Friend WithEvents txtKeyboard As System.Windows.Forms.TextBox
  Friend WithEvents barStatus As System.Windows.Forms.StatusBar
  Friend WithEvents mnuConnect As System.Windows.Forms.MenuItem
  Friend WithEvents mnuAutoConnect As System.Windows.Forms.MenuItem
  Friend WithEvents mnuConnectSelectedChannel As System.Windows.Forms.MenuItem
  Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
  Friend WithEvents mnuDisconnect As System.Windows.Forms.MenuItem
  Friend WithEvents mnuLog As System.Windows.Forms.MenuItem
  Friend WithEvents mnuViewLog As System.Windows.Forms.MenuItem
  Friend WithEvents mnuViewPreviousLog As System.Windows.Forms.MenuItem
  Friend WithEvents mnuSeparater2 As System.Windows.Forms.MenuItem
  Friend WithEvents mnuSeparater1 As System.Windows.Forms.MenuItem
  Friend WithEvents mnuAbount As System.Windows.Forms.MenuItem
  Friend WithEvents mnuChannels As System.Windows.Forms.MenuItem
  Friend WithEvents mnuProperties As System.Windows.Forms.MenuItem
  Friend WithEvents prgToSend As System.Windows.Forms.ProgressBar
  Friend WithEvents prgToReceive As System.Windows.Forms.ProgressBar
  Friend WithEvents lblReceive As System.Windows.Forms.Label
  Friend WithEvents lblSend As System.Windows.Forms.Label
  Friend WithEvents txtChannel As System.Windows.Forms.RichTextBox
  Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Main))
    Me.mnu = New System.Windows.Forms.MainMenu
    Me.mnuFile = New System.Windows.Forms.MenuItem
    Me.mnuProperties = New System.Windows.Forms.MenuItem
    Me.mnuChannels = New System.Windows.Forms.MenuItem
    Me.mnuSeparater1 = New System.Windows.Forms.MenuItem
    Me.mnuAbount = New System.Windows.Forms.MenuItem
    Me.mnuSeparater2 = New System.Windows.Forms.MenuItem
    Me.mnuExit = New System.Windows.Forms.MenuItem
    Me.mnuConnect = New System.Windows.Forms.MenuItem
    Me.mnuAutoConnect = New System.Windows.Forms.MenuItem
    Me.mnuConnectSelectedChannel = New System.Windows.Forms.MenuItem
    Me.MenuItem5 = New System.Windows.Forms.MenuItem
    Me.mnuDisconnect = New System.Windows.Forms.MenuItem
    Me.mnuLog = New System.Windows.Forms.MenuItem
    Me.mnuViewLog = New System.Windows.Forms.MenuItem
    Me.mnuViewPreviousLog = New System.Windows.Forms.MenuItem
    Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
    Me.txtKeyboard = New System.Windows.Forms.TextBox
    Me.barStatus = New System.Windows.Forms.StatusBar
    Me.prgToSend = New System.Windows.Forms.ProgressBar
    Me.prgToReceive = New System.Windows.Forms.ProgressBar
    Me.lblReceive = New System.Windows.Forms.Label
    Me.lblSend = New System.Windows.Forms.Label
    Me.txtChannel = New System.Windows.Forms.RichTextBox
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.SuspendLayout()
    '
    'mnu
    '
    Me.mnu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuConnect, Me.mnuDisconnect, Me.mnuLog})
    '
    'mnuFile
    '
    Me.mnuFile.Index = 0
    Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuProperties, Me.mnuChannels, Me.mnuSeparater1, Me.mnuAbount, Me.mnuSeparater2, Me.mnuExit})
    Me.mnuFile.Text = "File"
    '
    'mnuProperties
    '
    Me.mnuProperties.Index = 0
    Me.mnuProperties.Text = "Properties..."
    '
    'mnuChannels
    '
    Me.mnuChannels.Index = 1
    Me.mnuChannels.Text = "Channels..."
    '
    'mnuSeparater1
    '
    Me.mnuSeparater1.Index = 2
    Me.mnuSeparater1.Text = "-"
    '
    'mnuAbount
    '
    Me.mnuAbount.Index = 3
    Me.mnuAbount.Text = "About..."
    '
    'mnuSeparater2
    '
    Me.mnuSeparater2.Index = 4
    Me.mnuSeparater2.Text = "-"
    '
    'mnuExit
    '
    Me.mnuExit.Index = 5
    Me.mnuExit.Text = "E&xit"
    '
    'mnuConnect
    '
    Me.mnuConnect.Index = 1
    Me.mnuConnect.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAutoConnect, Me.mnuConnectSelectedChannel})
    Me.mnuConnect.Text = "Connect"
    '
    'mnuAutoConnect
    '
    Me.mnuAutoConnect.Index = 0
    Me.mnuAutoConnect.Text = "Auto Connect"
    '
    'mnuConnectSelectedChannel
    '
    Me.mnuConnectSelectedChannel.Index = 1
    Me.mnuConnectSelectedChannel.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem5})
    Me.mnuConnectSelectedChannel.Text = "Connect to..."
    '
    'MenuItem5
    '
    Me.MenuItem5.Index = 0
    Me.MenuItem5.Text = "No channel configured"
    '
    'mnuDisconnect
    '
    Me.mnuDisconnect.Index = 2
    Me.mnuDisconnect.Text = "Disconnect"
    '
    'mnuLog
    '
    Me.mnuLog.Index = 3
    Me.mnuLog.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuViewLog, Me.mnuViewPreviousLog})
    Me.mnuLog.Text = "Log"
    '
    'mnuViewLog
    '
    Me.mnuViewLog.Index = 0
    Me.mnuViewLog.Text = "View Log"
    '
    'mnuViewPreviousLog
    '
    Me.mnuViewPreviousLog.Index = 1
    Me.mnuViewPreviousLog.Text = "View Previous Log"
    '
    'tmrPoll
    '
    Me.tmrPoll.Enabled = True
    Me.tmrPoll.Interval = 1000
    '
    'txtKeyboard
    '
    Me.txtKeyboard.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtKeyboard.Location = New System.Drawing.Point(0, 136)
    Me.txtKeyboard.Name = "txtKeyboard"
    Me.txtKeyboard.Size = New System.Drawing.Size(352, 21)
    Me.txtKeyboard.TabIndex = 12
    Me.txtKeyboard.Text = ""
    Me.ToolTip1.SetToolTip(Me.txtKeyboard, "Keyboard entry text")
    '
    'barStatus
    '
    Me.barStatus.Location = New System.Drawing.Point(0, 199)
    Me.barStatus.Name = "barStatus"
    Me.barStatus.Size = New System.Drawing.Size(352, 22)
    Me.barStatus.TabIndex = 14
    '
    'prgToSend
    '
    Me.prgToSend.Location = New System.Drawing.Point(8, 180)
    Me.prgToSend.Name = "prgToSend"
    Me.prgToSend.Size = New System.Drawing.Size(160, 8)
    Me.prgToSend.Step = 1
    Me.prgToSend.TabIndex = 15
    Me.ToolTip1.SetToolTip(Me.prgToSend, "Data to Send progress")
    '
    'prgToReceive
    '
    Me.prgToReceive.Location = New System.Drawing.Point(184, 180)
    Me.prgToReceive.Name = "prgToReceive"
    Me.prgToReceive.Size = New System.Drawing.Size(160, 8)
    Me.prgToReceive.Step = 1
    Me.prgToReceive.TabIndex = 16
    Me.ToolTip1.SetToolTip(Me.prgToReceive, "Data to Receive progress")
    '
    'lblReceive
    '
    Me.lblReceive.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblReceive.ForeColor = System.Drawing.SystemColors.ControlText
    Me.lblReceive.Location = New System.Drawing.Point(200, 160)
    Me.lblReceive.Name = "lblReceive"
    Me.lblReceive.Size = New System.Drawing.Size(144, 12)
    Me.lblReceive.TabIndex = 17
    '
    'lblSend
    '
    Me.lblSend.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblSend.ForeColor = System.Drawing.SystemColors.Desktop
    Me.lblSend.Location = New System.Drawing.Point(24, 160)
    Me.lblSend.Name = "lblSend"
    Me.lblSend.Size = New System.Drawing.Size(144, 12)
    Me.lblSend.TabIndex = 18
    '
    'txtChannel
    '
    Me.txtChannel.ForeColor = System.Drawing.SystemColors.InfoText
    Me.txtChannel.Location = New System.Drawing.Point(0, 0)
    Me.txtChannel.MaxLength = 2000
    Me.txtChannel.Name = "txtChannel"
    Me.txtChannel.ReadOnly = True
    Me.txtChannel.Size = New System.Drawing.Size(352, 132)
    Me.txtChannel.TabIndex = 19
    Me.txtChannel.Text = ""
    Me.ToolTip1.SetToolTip(Me.txtChannel, "Legend:   RED: Control/Info,  BLACK: Received,  BLUE: Sent,  GREEN: Script;  Und" & _
            "erlined: Links")
    '
    'Main
    '
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.ClientSize = New System.Drawing.Size(352, 221)
    Me.Controls.Add(Me.txtChannel)
    Me.Controls.Add(Me.lblSend)
    Me.Controls.Add(Me.lblReceive)
    Me.Controls.Add(Me.prgToReceive)
    Me.Controls.Add(Me.prgToSend)
    Me.Controls.Add(Me.barStatus)
    Me.Controls.Add(Me.txtKeyboard)
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Menu = Me.mnu
    Me.Name = "Main"
    Me.Text = "Paclink AGW"
    Me.ResumeLayout(False)

  End Sub

End Class
