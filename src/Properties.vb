' Dialog for viewing and editing the packet engine connection, polling and auto start settings. On
' load it copies the shared setting values and the stored "Auto Start" choice into the controls.
' The update button checks the input, writes it back into those shared values, saves each one
' under "Paclink AGW" through rg.SaveSetting, and closes with OK. Cancel closes without saving
' anything.
Option Compare Text
Option Explicit On 
Public Class Properties
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub Properties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        chkAutoPoll.Checked = AutoPoll
        txtInterval.Text = AutoPollInterval.ToString
        chkAutoSend.Checked = PollOnReceivedMessage
        ' Setting Checked to the value it already holds raises no change event, so the disabling
        ' done by chkAutoPoll_CheckedChanged is repeated here.
        If Not AutoPoll Then
            chkAutoSend.Enabled = False
            txtInterval.Enabled = False
        End If
        optLocal.Checked = AGWLocal
        optRemote.Checked = Not AGWLocal
        txtAGWPath.Text = AGWPath
        txtAGWHost.Text = AGWHost
        txtAGWTCPPort.Text = AGWTCPPort.ToString
        txtUserId.Text = AGWUserId
        txtPassword.Text = AGWPassword
        'Show the current state of the auto update configuration
        Dim AutoStart As String = rg.GetSetting("Paclink AGW", "Auto Start", "Prompt")
        optNever.Checked = (AutoStart = "Never")
        optUserPrompt.Checked = (AutoStart = "Prompt")
        optAuto.Checked = (AutoStart = "Auto")
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        AutoPoll = chkAutoPoll.Checked
        Try
            ' CInt rounds numeric text, so "7.6" becomes 8. Empty or non-numeric text throws, and
            ' the Catch reports it.
            AutoPollInterval = CInt(txtInterval.Text)
        Catch
            MsgBox("Polling interval must be an integer between 5 and 120 minutes!")
            Return
        End Try
        ' Both limits are inclusive: 5 and 120 pass, while 4 and 121 are rejected.
        If AutoPollInterval < 5 Or AutoPollInterval > 120 Then
            MsgBox("Polling interval must be an integer between 5 and 120 minutes!")
            Return
        End If
        ' Intervals from 5 through 14 are kept only if the user answers Yes.
        If AutoPollInterval < 15 Then
            If MsgBox("To reduce QRM and channel loading polling intervals less than 15" & Chr(13) & _
            "minutes should be used only during emergencies!   Continue?", MsgBoxStyle.YesNo, "Short Polling Interval!") = MsgBoxResult.No Then _
            Return
        End If
        AGWLocal = optLocal.Checked
        ' Ensures exactly one trailing backslash, so "C:\AGW" becomes "C:\AGW\" and the check
        ' below looks for "C:\AGW\port0.INI".
        If Trim(txtAGWPath.Text).EndsWith("\") Then
            AGWPath = Trim(txtAGWPath.Text)
        Else
            AGWPath = Trim(txtAGWPath.Text) & "\"
        End If
        If Not IO.File.Exists(AGWPath & "port0.INI") Then
            ' OK goes on saving with the path as typed. Cancel returns and leaves the dialog open.
            If MsgBox("The Packet Engine path is incorrect or the Engine does not yet have any ports installed!", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Return
        End If
        PollOnReceivedMessage = chkAutoSend.Checked
        AGWHost = txtAGWHost.Text
        Try
            AGWTCPPort = CInt(txtAGWTCPPort.Text)
        Catch
            MsgBox("AGW TCP Port must be an integer!")
            Return
        End Try
        ' Nothing is persisted until every check above has passed, so a rejected port number saves
        ' none of the settings.
        rg.SaveSetting("Paclink AGW", "Auto Poll", AutoPoll.ToString, True)
        rg.SaveSetting("Paclink AGW", "Poll on Received Message", PollOnReceivedMessage.ToString, True)
        rg.SaveSetting("Paclink AGW", "Auto Poll Interval", AutoPollInterval.ToString, True)
        AGWUserId = txtUserId.Text
        AGWPassword = txtPassword.Text
        rg.SaveSetting("Paclink AGW", "AGW Path", AGWPath, True)
        rg.SaveSetting("Paclink AGW", "AGW Host", AGWHost, True)
        rg.SaveSetting("Paclink AGW", "AGW Local", AGWLocal.ToString, True)
        rg.SaveSetting("Paclink AGW", "AGW Password", AGWPassword, True)
        rg.SaveSetting("Paclink AGW", "AGW TCP Port", AGWTCPPort.ToString, True)
        rg.SaveSetting("Paclink AGW", "AGW User Id", AGWUserId, True)

        rg.SaveSetting("Paclink AGW", "Initialized", "True", True)
        If optNever.Checked = True Then
            rg.SaveSetting("Paclink AGW", "Auto Start", "Never", True)
        ElseIf optUserPrompt.Checked = True Then
            rg.SaveSetting("Paclink AGW", "Auto Start", "Prompt", True)
        Else
            rg.SaveSetting("Paclink AGW", "Auto Start", "Auto", True)
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' Keeps the interval box and the auto-send option usable only while auto polling is checked.
    ''' </summary>
    Private Sub chkAutoPoll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoPoll.CheckedChanged
        If chkAutoPoll.Checked Then
            chkAutoSend.Enabled = True
            txtInterval.Enabled = True
        Else
            txtInterval.Enabled = False
            chkAutoSend.Enabled = False
        End If
    End Sub


End Class
