' Runs the main window of the AGW packet channel client and implements IDisplay, so channels write
' text, status and byte counts into it. Load refuses to start beside other Paclink programs, may
' check for updates, then Initialize copies registry settings into shared variables, starts the
' Postoffice and loads the channels. The tmrPoll tick is the heartbeat: while no channel is active
' it decides whether a pending message or the auto-poll countdown should start
' AutoConnectSequence. While a channel is active it watches for the end of the session. The chnl
' and bPolling fields are the state shared by the menus, the timer and the sequence, and Text
' comparison makes every string test here case-insensitive.
Option Compare Text

Public Class Main
  Implements IDisplay

  ''' <summary>
  ''' Time the next automatic poll is due; set one AutoPollInterval ahead after a normal session or
  ''' a Properties change, or 5 minutes ahead after a failed link.
  ''' </summary>
  Private dtNextPoll As DateTime
  ''' <summary>
  ''' Starts at DateTime's default minimum, so the first pending-message check in tmrPoll_Tick is
  ''' never held back by the 5-minute delay.
  ''' </summary>
  Private dtLastPollOnPending As DateTime
  ''' <summary>
  ''' Keys are priority, then "/", then the channel name, so the list's sorted order sets which WL2K
  ''' channel AutoConnectSequence tries first; values are channel names.
  ''' </summary>
  Private AutomaticChannels As New SortedList
  ''' <summary>
  ''' Keyed by channel name; SortedList.Add throws on a duplicate key, so two enabled channels with
  ''' the same name stop UpdateChannelsList.
  ''' </summary>
  Private AvailableChannels As New SortedList
  ''' <summary>
  ''' The single active channel; Nothing means idle, and manual connect and auto-connect both refuse
  ''' to start while it is set.
  ''' </summary>
  Private chnl As IChannel
  ''' <summary>
  ''' True while AutoConnectSequence is working through AutomaticChannels; tmrPoll_Tick uses it to
  ''' decide whether a closed link moves on to the next channel or ends the session.
  ''' </summary>
  Private bPolling As Boolean

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub

  ''' <summary>
  ''' Entry point; the form runs on a single-threaded apartment thread, as Windows Forms requires.
  ''' </summary>
  <STAThread()> Public Shared Sub Main()
    Application.Run(New Main)
  End Sub
#Region " Private Methods "

  Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    'Don't run if any other part of the Paclink System is running

    Dim myProccesses() As Process
    myProccesses = Process.GetProcessesByName("Paclink SCD")
    If myProccesses.Length > 0 Then
      End
    End If
    myProccesses = Process.GetProcessesByName("Paclink PTC")
    If myProccesses.Length > 0 Then
      End
    End If
    myProccesses = Process.GetProcessesByName("Paclink SCD")
    If myProccesses.Length > 0 Then
      End
    End If
    myProccesses = Process.GetProcessesByName("Paclink PSK")
    If myProccesses.Length > 0 Then
      End
    End If
    myProccesses = Process.GetProcessesByName("Paclink AGW")
    ' The running copy is itself listed under "Paclink AGW", so only a count above one means a
    ' second instance, and this one ends.
    If myProccesses.Length > 1 Then
      End
    End If

    'Check for program update
    Dim strAutoStart As String = rg.GetSetting("Paclink AGW", "Auto Start", "Prompt")

    ' Any setting other than "Never" checks for updates; the True/False passed says whether the
    ' setting is "Prompt", and a True result from UpdateAvailable ends the program at once.
    If strAutoStart <> "Never" Then
      Dim chckUpdates As New CheckUpdates
      If chckUpdates.UpdateAvailable(strAutoStart = "Prompt") Then End

      chckUpdates.Close()
      chckUpdates = Nothing
    End If

    ' set app. start position and size to values saved in registry
    Me.Top = CInt(rg.GetSetting("Paclink AGW", "Top", "40"))
    ' CInt throws if a saved geometry value is not numeric; the defaults apply only when the value
    ' is missing.
    Me.Left = CInt(rg.GetSetting("Paclink AGW", "Left", "40"))
    Me.Width = CInt(rg.GetSetting("Paclink AGW", "Width", "500"))
    Me.Height = CInt(rg.GetSetting("Paclink AGW", "Height", "300"))
    txtKeyboard.Enabled = False
    MainWindow = Me
    ' Initialize must run before the channels are loaded, because it sets the paths, the site
    ' callsign and the AGW settings that the rest of start-up reads.
    Initialize()
    ' Without a site callsign Initialize has asked to close, and start-up goes no further.
    If SiteCallsign = "" Then Return
    Channels.LoadChannels()
    DataToDisplay("Paclink AGW Version " & Application.ProductVersion & " started at " & _
      Format(DateTime.UtcNow, "yyyy/MM/dd/ HH:mm") & " UTC", "*** ")
  End Sub

  Private Sub mnuAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    Dim Abt As New About
    Abt.ShowDialog()

  End Sub

  ''' <summary>
  ''' Reads settings into shared variables in a fixed order: callsign first, because without it
  ''' nothing else runs, then the data paths, which the Postoffice launch and the logs depend on. A
  ''' missing Postoffice executable ends the program, while a failed launch is only logged.
  ''' </summary>
  Private Sub Initialize()

    'Ensure that the Paclink Postoffice is configured
    SiteCallsign = rg.GetSetting("Properties Common", "Site Callsign", "")
    If SiteCallsign = "" Then
      If MsgBox("The Paclink Postoffice must be configured before " & vbNewLine & "running Paclink AGW. Do you want to start the Paclink " & vbNewLine & "Postoffice now?", MsgBoxStyle.YesNo) = vbYes Then
        Try
          ' Swaps the executable's name with vbTextCompare to launch the Postoffice from the same
          ' folder, e.g. "C:\Paclink\Paclink AGW.exe" becomes "C:\Paclink\Paclink Postoffice.exe".
          Process.Start(Replace(Application.ExecutablePath, "Paclink AGW", "Paclink Postoffice", , , vbTextCompare))
        Catch
          MsgBox(" There was a problem launching Paclink Postoffice!" & vbNewLine & "The Paclink Postoffice application must be installed " & vbNewLine & " in the same directory as Paclink AGW. " & vbNewLine & "Please see the Paclink AGW Installation document for help.", MsgBoxStyle.Critical)
          End
        End Try
      End If
      ' Closed once Load has ended: under Mono a form closed inside its Load fails with an exception.
      Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
      ' SiteCallsign is still empty here, which is the signal Main_Load tests to stop start-up.
      Return
    End If
    SitePassword = rg.GetSetting("Properties Common", "Site Password", "")

    'Read Common Settings
    PollOnReceivedMessage = CBool(rg.GetSetting("Paclink AGW", "Poll on Received Message", "True"))
    AutoPoll = CBool(rg.GetSetting("Paclink AGW", "Auto Poll", "True"))
    AutoPollInterval = CInt(rg.GetSetting("Paclink AGW", "Auto Poll Interval", "60"))
    'Set Paclink Data and Log directory constants
    PaclinkDataPath = rg.GetSetting("Properties Common", "Directories", "")
    ' Subfolder names are appended directly, so the Directories setting must end in a backslash:
    ' "C:\Paclink\" gives "C:\Paclink\Pending\".
    PaclinkPendingPath = PaclinkDataPath & "Pending" & "\"
    PaclinkInProcessPath = PaclinkDataPath & "In Process" & "\"
    PaclinkLogsPath = PaclinkDataPath & "Logs" & "\"
    PaclinkAccountsPath = PaclinkDataPath & "Accounts" & "\"
    PaclinkChannelsPath = PaclinkDataPath & "Channels" & "\"
    'Start the Paclink Postoffice
    If Not System.IO.File.Exists(PaclinkDataPath & "Paclink Postoffice.exe") Then
      MsgBox(" The Packlink Postoffice application cannot be found.!" & vbNewLine & "The Paclink Postoffice application must be installed " _
      & vbNewLine & " in the same directory as Paclink AGW. " _
      & vbNewLine & "Please see the Paclink AGW Installation document for help.", MsgBoxStyle.Critical)
      End
    End If

    ' A failed launch is logged and reported, but start-up carries on without the Postoffice.
    Try
      Process.Start(PaclinkDataPath & "Paclink Postoffice.exe")
    Catch ex As Exception
      ErrorLog.Write("Initialize Error Starting PaclinkPostoffice: " & ex.ToString)
      MsgBox(" There was a problem launching Packlink Postoffice!" & vbNewLine & " Please see the error log at: " & PaclinkDataPath & "Logs\Paclink Errors.log" & vbNewLine & " or forward this Log to the Paclink Developers.", MsgBoxStyle.Information)
    End Try

    'Read AGW Settings
    AGWPath = rg.GetSetting("Paclink AGW", "AGW Path", "C:\Program Files\AGWsoft\Packet Engine Pro\")
    AGWHost = rg.GetSetting("Paclink AGW", "AGW Host", "Localhost")
    AGWLocal = CBool(rg.GetSetting("Paclink AGW", "AGW Local", "True"))
    AGWPassword = rg.GetSetting("Paclink AGW", "AGW Password", "")
    AGWTCPPort = CInt(rg.GetSetting("Paclink AGW", "AGW TCP Port", "8000"))
    AGWUserId = rg.GetSetting("Paclink AGW", "AGW User Id", "")
    'Ensure Paclink AGW Has an initial configuration
    If CBool(rg.GetSetting("Paclink AGW", "Initialized", "False")) = False Then
      mnuChannels.Enabled = False
      Dim d As New Properties
      d.ShowDialog()
      If CBool(rg.GetSetting("Paclink AGW", "Initialized", "False")) = True Then
        mnuChannels.Enabled = True

      Else
        MsgBox("Paclink AGW must have an initial configuration before it can continue...", MsgBoxStyle.Information)
        ' The close is only queued, so the rest of Initialize still runs before the form shuts.
        Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
      End If
    End If
    ' MidsSeen loads its collection from the logs folder; it is saved on close and after a failed
    ' autoforward.
    MidsSeen.LogsPath = PaclinkLogsPath
    MidsSeen.GetMidCollection()
    ' The first automatic poll is due one full interval after start-up.
    dtNextPoll = Now.AddMinutes(AutoPollInterval)
    objRouter = New Router
  End Sub

  Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
    Me.Close()
  End Sub

  Private Sub Main_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
    ' Each shutdown step still runs if an earlier one throws, such as when no channel is active or
    ' the router thread is not running.
    On Error Resume Next
    objRouter.MessageProcessThread.Abort()
    chnl.Disconnect()
    MidsSeen.SaveMidCollection()

    ' Geometry is saved only in the Normal state, so minimized or maximized bounds never replace
    ' the restored size.
    If WindowState = FormWindowState.Normal Then
      rg.SaveSetting("Paclink AGW", "Top", Me.Top.ToString, True)
      rg.SaveSetting("Paclink AGW", "Left", Me.Left.ToString, True)
      rg.SaveSetting("Paclink AGW", "Width", Me.Width.ToString, True)
      rg.SaveSetting("Paclink AGW", "Height", Me.Height.ToString, True)
    End If
  End Sub

  Private Sub txtKeyboard_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtKeyboard.KeyPress
    ' Enter echoes the typed line in blue and sends it to the channel with a carriage return;
    ' Handled stops the key reaching the box. The box is enabled only for keyboard-mode channels.
    If e.KeyChar = Chr(13) Then
      DataToDisplay(txtKeyboard.Text, "*", False, "BLUE")
      chnl.DataToSend(txtKeyboard.Text & Chr(13))
      txtKeyboard.Text = ""
      e.Handled = True
    End If
  End Sub

  Private Sub mnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProperties.Click
    Dim p As New Properties
    If p.ShowDialog() = DialogResult.OK Then
      ' On OK the countdown restarts, so a changed poll interval takes effect at once.
      dtNextPoll = Now.AddMinutes(AutoPollInterval)
    End If
  End Sub

  Private Sub mnuChannels_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChannels.Click
    Dim objChannels As New Channels
    objChannels.ShowDialog()
  End Sub

  Private Sub Main_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
    ' Stacks the controls: the channel text fills what remains above the keyboard box, then the
    ' label row, then the progress-bar row, e.g. client height 300 with heights 20, 22, 13 and 10
    ' leaves 235.
    txtChannel.Height = Me.ClientSize.Height - txtKeyboard.Height - barStatus.Height - lblSend.Height - prgToSend.Height
    txtChannel.Width = Me.ClientSize.Width
    txtKeyboard.Top = txtChannel.Height
    txtKeyboard.Left = 0
    lblSend.Top = txtKeyboard.Top + txtKeyboard.Height
    lblReceive.Top = lblSend.Top
    prgToSend.Top = lblSend.Top + lblSend.Height
    prgToReceive.Top = prgToSend.Top
    txtKeyboard.Width = Me.ClientSize.Width
  End Sub

  Private Sub ChannelClickEvent(ByVal sender As Object, ByVal e As EventArgs)
    If IsNothing(chnl) Then
      Dim mnuItem As MenuItem = CType(sender, MenuItem)
      Try 'Make connection to new channel
        ' The menu item's text is the channel name, used as the key into ChannelsList.
        chnl = CType(Channels.ChannelsList(mnuItem.Text), IChannel)
        If chnl.ForwardingMode = IForwardingMode.Keyboard Then
          txtKeyboard.Enabled = True
          txtKeyboard.Focus()
        End If
        ' Keyboard input is enabled before Connect, so the user can type as soon as the link is
        ' up.
        chnl.Connect()
      Catch ex As Exception

        ' The [23] tag marks this failure point in the error log.
        ErrorLog.Write("AGW" & Application.ProductVersion & " [23] " & ex.ToString)
        MsgBox(Err.Description)

      End Try
    Else : MsgBox("Another channel is already active...")
    End If
  End Sub

  ''' <summary>
  ''' Rebuilds both channel lists from the enabled channels, then replaces every item under the
  ''' second submenu of the second top-level menu with one item per channel, each wired to
  ''' ChannelClickEvent.
  ''' </summary>
  Public Sub UpdateChannelsList()
    AutomaticChannels.Clear()
    AvailableChannels.Clear()
    Dim chnl As IChannel
    For Each chnl In Channels.ChannelsList
      If chnl.Enabled Then
        ' Only WL2K and WL2K-only channels are candidates for autoforwarding, but every enabled
        ' channel is offered for a manual connect.
        If chnl.ForwardingMode = IForwardingMode.WL2K Or chnl.ForwardingMode = IForwardingMode.WL2KOnly Then AutomaticChannels.Add(chnl.Priority.ToString & "/" & chnl.ChannelName, chnl.ChannelName)
        AvailableChannels.Add(chnl.ChannelName, chnl.ChannelName)
      End If
    Next chnl
    CType(mnu.MenuItems(1), MenuItem).MenuItems(1).MenuItems.Clear()
    If AvailableChannels.Count = 0 Then
      Dim nochannels As New MenuItem
      nochannels.Text = "No channel configured or enabled"
      CType(mnu.MenuItems(1), MenuItem).MenuItems(1).MenuItems.Add(nochannels)
    Else : Dim strItem As DictionaryEntry
      For Each strItem In AvailableChannels
        Dim subItem As New MenuItem
        subItem.Text = CStr(strItem.Value)
        AddHandler subItem.Click, AddressOf ChannelClickEvent
        CType(mnu.MenuItems(1), MenuItem).MenuItems(1).MenuItems.Add(subItem)
      Next
    End If
  End Sub

  Private Sub mnuViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewLog.Click
    Dim LogView1 As New LogView
    LogView1.Show()
    ' Opens today's log, named by UTC date in the same pattern DataToDisplay writes to.
    Dim strFilename As String = PaclinkLogsPath & "Paclink " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log"
    LogView1.Initialize(strFilename)
  End Sub

  Private Sub mnuDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDisconnect.Click
    On Error Resume Next
    chnl.Disconnect()
  End Sub

  Private Sub mnuAutoConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAutoConnect.Click
    If Not IsNothing(chnl) Then
      MsgBox("A channel is currently active...")
      Exit Sub
    End If
    AutoConnectSequence()
  End Sub

  Private Sub tmrPoll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick
    ' The timer is stopped while the tick runs, so a dialog or connect inside it cannot let a
    ' second tick re-enter.
    tmrPoll.Enabled = False
    If IsNothing(chnl) Then
      Dim strWildCard As String = rg.GetSetting("Properties Common", "Directories", "") & "Pending\*.mime"
      ' Dir returns the first matching file name or "", so any pending .mime file triggers a poll
      ' when that option is on; this takes priority over the auto-poll countdown.
      If Dir(strWildCard) <> "" And PollOnReceivedMessage Then
        'There is a pending message
        Const maxdelay As Integer = 5
        Dim delayinverval As TimeSpan = Now.Subtract(dtLastPollOnPending)
        If delayinverval.TotalMinutes > maxdelay Then
          barStatus.Text = "Initiating poll with pending message"
          dtLastPollOnPending = Now
          AutoConnectSequence()
        Else
          ' Uses the Minutes component of the elapsed time: 3 min 20 s since the last pending poll
          ' shows "in 2 minute(s)".
          barStatus.Text = "Initiating poll with pending message in " & CStr(maxdelay - Now.Subtract(dtLastPollOnPending).Minutes) & " minute(s)."
        End If

      ElseIf AutoPoll Then
        Dim minutes As TimeSpan = dtNextPoll.Subtract(Now)
        barStatus.Text = "Next automatic polling in " & CInt(minutes.TotalMinutes).ToString & " minute(s)"
        ' CInt rounds, so a poll starts when under half a minute remains, e.g. 0.4 minutes rounds
        ' to 0.
        If CInt(minutes.TotalMinutes) <= 0 Then
          'Autopoll
          AutoConnectSequence()
        End If

      Else
        barStatus.Text = "Waiting for manual command to poll..."

      End If

    Else
      barStatus.Text = "Channel: " & chnl.ChannelName & "  Status: " & chnl.State.ToString
      If chnl.State = IStates.Disconnected Or chnl.State = IStates.LinkFailed Then
        ' During autoforwarding a closed or failed link goes back to AutoConnectSequence, which
        ' either finishes or tries the next channel.
        If bPolling Then
          AutoConnectSequence()
          DataToDisplay("", " ")
        Else
          ' A manual session that ended cleanly waits a full interval, while a failed link retries
          ' after 5 minutes; clearing chnl makes the form idle again.
          If chnl.State = IStates.Disconnected Then
            dtNextPoll = Now.AddMinutes(AutoPollInterval)
          Else
            dtNextPoll = Now.AddMinutes(5)
          End If
          chnl = Nothing
          DataToDisplay("", " ")
        End If
        txtKeyboard.Text = ""
        txtKeyboard.Enabled = False
      End If
    End If
    tmrPoll.Enabled = True
  End Sub

  ''' <summary>
  ''' Steps through AutomaticChannels by index, one link at a time, and is driven by tmrPoll_Tick
  ''' each time the current link ends. intChannel keeps its value between calls and holds the
  ''' current position.
  ''' </summary>
  Private Sub AutoConnectSequence()
    Static intChannel As Integer
    'Run the intial messages in Connection and forwarding events
    If AutomaticChannels.Count > 0 Then
      If Not bPolling Then
        ' The lists are refreshed first, so channels enabled or changed since the last run are
        ' included.
        UpdateChannelsList()
        'Initial
        DataToDisplay("Autoforwarding started at " & Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss"), "*** ")
        bPolling = True
        Dim strChannelName As String = CStr(AutomaticChannels.GetByIndex(0))
        chnl = CType(Channels.ChannelsList(strChannelName), IChannel)
        chnl.Initialize("")
        DataToDisplay("Trying forwarding on channel " & chnl.ChannelName & " at " & Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss"), "*** ")
        chnl.Connect()
        intChannel = 0

      Else
        'continuing
        If chnl.State = IStates.Disconnected Then
          chnl = Nothing
          bPolling = False
          DataToDisplay("Autoforwarding ended at " & Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss"), "*** ")
          dtNextPoll = Now.AddMinutes(AutoPollInterval)
        ElseIf chnl.State = IStates.LinkFailed Then
          intChannel += 1
          ' With 3 automatic channels, failures move the index 0→1→2; the third failure gives 3,
          ' which ends the run and schedules a retry in 5 minutes.
          If intChannel >= AutomaticChannels.Count Then
            DataToDisplay("WARNING: Autoforwarding not successful at " & Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss"), "*** ")
            DataToDisplay("Autoforwarding ended at " & Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss"), "*** ")
            chnl = Nothing
            MidsSeen.SaveMidCollection()
            bPolling = False
            dtNextPoll = Now.AddMinutes(5)
          Else
            Dim strChannelName As String = CStr(AutomaticChannels.GetByIndex(intChannel))
            chnl = CType(Channels.ChannelsList(strChannelName), IChannel)
            chnl.Initialize("")
            DataToDisplay("Trying forwarding on channel " & chnl.ChannelName & " at " & Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss"), "*** ")
            chnl.Connect()
          End If
        End If
      End If
    Else
      ' With no WL2K channel enabled, the run ends straight away and waits a full interval.
      DataToDisplay("No autoforward channels configured...", "*** ")
      DataToDisplay("Autoforwarding ended at " & Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss"), "*** ")
      dtNextPoll = Now.AddMinutes(AutoPollInterval)
    End If
  End Sub

  Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
    'DOES NOTHIMG
  End Sub

  Private Sub mnuAbount_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbount.Click
    Dim frmabout As New About
    frmabout.ShowDialog()
  End Sub

  Private Sub mnuViewPreviousLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuViewPreviousLog.Click
    Dim strPriorLog As New OpenFileDialog()
    strPriorLog.InitialDirectory = PaclinkLogsPath
    strPriorLog.Filter = "log files |*.log"
    ' RestoreDirectory puts back the process's current folder after the dialog closes.
    strPriorLog.RestoreDirectory = True
    If strPriorLog.ShowDialog() = DialogResult.OK Then

      Dim LogView1 As New LogView()
      LogView1.Show()
      LogView1.Initialize(strPriorLog.FileName)
    End If
  End Sub

#End Region

#Region " Display Connection "
  '***** Main IDisplay Interface Modules *****
  Friend Overridable Sub Initialize(ByVal Channel As IChannel) Implements IDisplay.Initialize

  End Sub
  Friend Overridable Sub KeyboardEnabled(ByVal bEnabled As Boolean) _
    Implements IDisplay.KeyboardEnabled

  End Sub
  Friend Overridable Sub Clear() Implements IDisplay.Clear
    txtChannel.Clear()
  End Sub
  ''' <summary>
  ''' Appends one tagged line to the channel window in the chosen colour and to the daily log named
  ''' by UTC date. The static flag drops repeated blank lines: after an empty (trimmed) line,
  ''' further empty calls show nothing until text arrives.
  ''' </summary>
  Friend Overridable Sub DataToDisplay(ByVal sData As String, Optional ByVal sTag As String = " ", Optional ByVal bNoNewLine As Boolean = False, Optional ByVal sColor As String = "RED") Implements IDisplay.DataToDisplay
    Static bCarrageReturn As Boolean
    ' Locks on the shared strDataToDisplay object so calls made from different threads do not
    ' interleave their text or colouring.
    SyncLock strDataToDisplay
      Dim LogFile As String = PaclinkLogsPath & "Paclink " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log"

      ' Local variable(s).
      Dim selStart As Integer      ' Starting point of text selected.
      Dim clr As System.Drawing.Color      ' Will hold the color to use for the font.

      ' Unknown colour names fall back to black, and ToUpper makes the match case-insensitive.
      Select Case (sColor.ToUpper)
        Case "RED"
          clr = Color.Red
        Case "BLUE"
          clr = Color.Blue
        Case "GREEN"
          clr = Color.Green
        Case Else
          clr = Color.Black
      End Select

      ' Store the starting point of the text to modify.
      selStart = txtChannel.Text.Length

      ' Trim the text
      sData = Trim(sData)

      If sData.Length > 0 Then
        bCarrageReturn = False
      End If

      If Not bCarrageReturn Then


        If Not bNoNewLine Then

          ' Set the selection to our new text.
          Try
            ' The new text's span runs from the old end of the text for the tag plus the data, so
            ' only this call's text is recoloured; the CRLF is left out of the selection.
            txtChannel.AppendText(sTag & sData & vbCrLf)

            ' Color the selected text.
            txtChannel.SelectionStart = selStart
            txtChannel.SelectionLength = (sTag & sData).Length
            txtChannel.Select()
            txtChannel.SelectionColor = clr
            txtChannel.SelectionLength = 0
          Catch ex As Exception
            ErrorLog.Write("DataToDisplay Error1: " & ex.ToString)
          End Try

          Try
            ' The file is opened in append mode and closed on every call, so each line is written
            ' as soon as it is shown.
            Dim objWriter As New IO.StreamWriter(LogFile, True)
            objWriter.WriteLine(sTag & sData)
            objWriter.Close()
          Catch ex As Exception
            ErrorLog.Write("[190] Data to Display Error: " & ex.ToString)
          End Try

        Else 'no new line
          sData = sData.Replace(vbLf, "")
          ' Line feeds are dropped and each carriage return becomes CRLF plus a space, indenting
          ' continuation lines: "a"&vbCr&"b" becomes "a", CRLF, " b".
          sData = sData.Replace(vbCr, vbCrLf & " ")

          Try
            txtChannel.AppendText(sTag & sData)

            ' Color the selected text.
            txtChannel.SelectionStart = selStart
            txtChannel.SelectionLength = (sTag & sData).Length
            txtChannel.Select()
            txtChannel.SelectionColor = clr
            txtChannel.SelectionLength = 0
          Catch ex As Exception
            ErrorLog.Write("DataToDisplay Error2: " & ex.ToString)
          End Try

          Try
            Dim objWriter As New IO.StreamWriter(LogFile, True)
            objWriter.WriteLine(sTag & sData)
            objWriter.Close()
          Catch ex As Exception
            ErrorLog.Write("[191] Data to Display Error: " & ex.ToString)
          End Try

          sData = sData.Replace(vbLf, "")
        End If

      End If
      If sData.Length = 0 Then bCarrageReturn = True
      'now scroll to the end
      Try
        txtChannel.ScrollToCaret()
      Catch
      End Try
    End SyncLock
  End Sub

  Private Sub txtChannel_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles txtChannel.LinkClicked
    Dim target As Uri = Nothing
    ' Only absolute http, https, ftp and mailto links are opened; any other clicked text is
    ' ignored.
    If Uri.TryCreate(e.LinkText, UriKind.Absolute, target) AndAlso _
      (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps OrElse _
       target.Scheme = Uri.UriSchemeFtp OrElse target.Scheme = Uri.UriSchemeMailto) Then
      ' Mono on Unix can't open a web address through Process.Start: hand it to xdg-open there.
      If Environment.OSVersion.Platform = PlatformID.Unix Then
        Process.Start("xdg-open", target.AbsoluteUri)
      Else
        Process.Start(target.AbsoluteUri)
      End If
    End If
  End Sub

  Friend Overridable Sub StatusToDisplay(ByVal sStatus As String) Implements IDisplay.StatusToDisplay

  End Sub

  Friend Overridable Sub View() Implements IDisplay.View

  End Sub

  Friend Overridable Sub Invisible() Implements IDisplay.Invisible

  End Sub

  Friend Overridable Sub CloseDisplay() Implements IDisplay.CloseDisplay

  End Sub

  Private intBytesSent As Integer
  Private intBytesToReceive As Integer
  Private intBytesReceived As Integer
  Private intBytesToSend As Integer

  ''' <summary>
  ''' A zero starts a session and clears the receive counters; any other value is added to the
  ''' expected total. The bar shows received*100/expected capped at 100, e.g. 1500 of 6000 gives 25.
  ''' </summary>
  Friend Overridable Sub BytesToReceive(ByVal intToReceive As Integer) _
  Implements IDisplay.BytesToReceive
    If intToReceive = 0 Then
      'start o session. Set defaults
      intBytesToReceive = 0
      intBytesReceived = 0
      prgToReceive.Value = 0
      lblReceive.Text = "To Receive:"
    Else
      'add to toal
      intBytesToReceive += intToReceive
      'update display
      lblReceive.Text = "To Receive: " & CStr(intBytesToReceive)

      'and bargraph
      Try
        ' With a zero total the division gives a non-finite value, CInt throws, and the empty
        ' Catch leaves the bar unchanged.
        prgToReceive.Value = (Math.Min(100, CInt((intBytesReceived * 100) / intBytesToReceive)))
      Catch
      End Try
    End If
  End Sub

  Friend Overridable Sub BytesReceived(ByVal intReceived As Integer) _
  Implements IDisplay.BytesReceived
    ' Progress uses the same capped percentage as BytesToReceive; before any total is set, the
    ' update is skipped the same way.
    intBytesReceived += intReceived
    'updtae bargraph
    Try
      prgToReceive.Value = (Math.Min(100, CInt((intBytesReceived * 100) / intBytesToReceive)))
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Mirrors BytesToReceive for the send side: zero resets the counters, and other values add to
  ''' the total the send percentage is measured against.
  ''' </summary>
  Friend Overridable Sub BytesToSend(ByVal intToSend As Integer) Implements IDisplay.BytesToSend
    If intToSend = 0 Then
      'start o session. Set defaults
      intBytesToSend = 0
      intBytesSent = 0
      prgToSend.Value = 0
      lblSend.Text = "To Send:"
    Else
      'add to toal
      intBytesToSend += intToSend
      'update display
      lblSend.Text = "To Send: " & CStr(intBytesToSend)
      'and bargraph
      Try
        prgToSend.Value = (Math.Min(100, CInt((intBytesSent * 100) / intBytesToSend)))
      Catch
      End Try
    End If
  End Sub

  Friend Overridable Sub BytesSent(ByVal intSent As Integer) Implements IDisplay.BytesSent
    intBytesSent += intSent
    'update bar graph
    Try
      prgToSend.Value = (Math.Min(100, CInt((intBytesSent * 100) / intBytesToSend)))
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Logs the session's sent and received totals through DataToDisplay, then clears every counter,
  ''' bar and label so the next session starts from zero.
  ''' </summary>
  Friend Overridable Sub LogStats() Implements IDisplay.LogStats
    DataToDisplay("Session Stats: " & CStr(intBytesSent) & " bytes Sent;  " & _
      CStr(intBytesReceived) & " bytes Received ----------" & vbCr, "---------- ")
    ' reset fields
    intBytesToSend = 0
    intBytesSent = 0
    prgToSend.Value = 0
    lblSend.Text = ""
    lblReceive.Text = ""
    intBytesToReceive = 0
    intBytesReceived = 0
    prgToReceive.Value = 0
  End Sub

  Private Sub txtKeyboard_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtKeyboard.TextChanged

  End Sub


#End Region

End Class
