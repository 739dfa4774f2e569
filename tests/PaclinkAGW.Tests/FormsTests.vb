Imports System.Threading
Imports System.Windows.Forms

''' <summary>The dialogs as a user drives them: Channels, the connect script editor, About, update check.</summary>
Public Class FormsTests

    Private Shared Function Find(ByVal f As Form, ByVal sName As String) As Control
        ' Searches nested containers too and takes the first match; a missing name throws rather
        ' than returning Nothing.
        Return f.Controls.Find(sName, True)(0)
    End Function

    Private Shared Sub Click(ByVal f As Form, ByVal sName As String)
        ' PerformClick raises Click as a user's click would, running the dialog's own handler.
        CType(Find(f, sName), Button).PerformClick()
    End Sub

    Private Shared Function ConnectMenu() As String()
        ' The tests read the texts of this submenu as the list of channels offered for connecting.
        Return Window.Menu.MenuItems(1).MenuItems(1).MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToArray
    End Function

    ''' <summary>A Channels dialog with Packet picked; the engine's files (or none) in a folder of their own.</summary>
    Private Shared Function PacketChannels(Optional ByVal bEngineFiles As Boolean = True) As Channels
        Window()
        Dim sEngine As String = Path.Combine(Path.GetTempPath(), "engine-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sEngine)
        If bEngineFiles Then
            ' One port is declared in AGWPE.INI and described in PORT0.INI; the dialog lists it as
            ' port 1, built from TYPE, FREQUENCY and PORT.
            File.WriteAllText(Path.Combine(sEngine, "AGWPE.INI"), "[MAIN]" & vbLf & "PORTS=1" & vbLf)
            File.WriteAllText(Path.Combine(sEngine, "PORT0.INI"), "TYPE=KISS" & vbLf & "FREQUENCY=145.010" & vbLf & "PORT=COM1")
        End If
        ' The dialog finds the engine folder through this setting. The trailing backslash lets
        ' later code append "AGWPE.INI" directly.
        rg.SaveSetting("Paclink AGW", "AGW Path", sEngine & "\")
        Dim c As New Channels
        c.Show()
        ' Packet is picked after Show, so the dialog's Packet fields are filled from the engine
        ' files set up above.
        CType(Find(c, "rdoPacket"), RadioButton).Checked = True
        Return c
    End Function

    <Fact>
    Public Sub ChannelsAddsUpdatesAndRemovesAPacketChannel()
        Dim c As Channels = PacketChannels()
        Dim sFile As String = PaclinkChannelsPath & "Pkt Test.agwpe"
        Try
            Dim ports As ComboBox = CType(Find(c, "cmbAGWPort"), ComboBox)
            Assert.Equal(New Object() {"1: KISS Frequency:145.010 Port:COM1"}, ports.Items.Cast(Of Object).ToArray)
            Find(c, "txtRemotePacketCallsign").Text = "N0XYZ"
            ports.SelectedIndex = 0
            ' Each box is answered OK and its text is recorded, so the dialog does not block and
            ' the test can read what it said.
            Using mb As New MessageBoxAnswerer("OK")
                ' A name containing "/" is refused, then a length of 300 (outside 63 to 256), then
                ' the third entry is accepted. The file check before each click shows that only
                ' the last attempt writes it.
                For Each sEntry As String() In {({"Pkt/Test", "200"}), ({"Pkt Test", "300"}), ({"Pkt Test", "200"})}
                    Find(c, "cmbChannelName").Text = sEntry(0)
                    Find(c, "txtPacketLength").Text = sEntry(1)
                    Assert.False(File.Exists(sFile))
                    Click(c, "btnAdd")
                Next
                ' Two boxes for three clicks: the successful add shows none.
                Assert.Equal(2, mb.Texts.Count)
                Assert.Contains("may not contain", mb.Texts(0))
                Assert.Contains("Set Packet Length 63-256", mb.Texts(1))
            End Using
            Assert.True(File.Exists(sFile))
            Assert.True(Channels.ChannelsList.Contains("Pkt Test"))
            Assert.Contains("Pkt Test", ConnectMenu())
            ' A telnet channel of that name is refused (typed: a trailing space, so setting Text does not select it).
            CType(Find(c, "rdoTelnet"), RadioButton).Checked = True
            Find(c, "cmbChannelName").Text = "Pkt Test "
            Using mb As New MessageBoxAnswerer("OK")
                Click(c, "btnAdd")
                Assert.Contains("already exists", Assert.Single(mb.Texts))
            End Using
            Assert.False(File.Exists(PaclinkChannelsPath & "Pkt Test.telnet"))
            Dim names As ComboBox = CType(Find(c, "cmbChannelName"), ComboBox)
            ' Selecting the saved channel loads it back into the form before Update.
            names.SelectedIndex = names.Items.IndexOf("Pkt Test")
            Find(c, "cmbPriority").Text = "2"
            Click(c, "btnUpdate")
            ' Reloading from the files shows that the priority was written by Update, not only
            ' changed in memory.
            Channels.LoadChannels()
            Assert.Equal(2, CType(Channels.ChannelsList("Pkt Test"), IChannel).Priority)
            ' The engine now lists no port: the stored port 1 is left unselected.
            File.WriteAllText(rg.GetSetting("Paclink AGW", "AGW Path", "") & "AGWPE.INI", "[MAIN]" & vbLf)
            names.SelectedIndex = names.Items.IndexOf("Pkt Test")
            Assert.Equal(-1, ports.SelectedIndex)
            Click(c, "btnRemove")
            ' Remove deletes the file, the list entry and the menu item together.
            Assert.False(File.Exists(sFile))
            Assert.False(Channels.ChannelsList.Contains("Pkt Test"))
            Assert.DoesNotContain("Pkt Test", ConnectMenu())
        Finally
            ' Closing and deleting in Finally means a failed assertion leaves no channel behind
            ' for other tests.
            c.Close()
            File.Delete(sFile)
        End Try
    End Sub

    <Fact>
    Public Sub ChannelsRefusesAPacketChannelWithoutTheEngineFiles()
        Dim c As Channels = PacketChannels(False)
        Try
            Find(c, "cmbChannelName").Text = "No Engine"
            Find(c, "txtRemotePacketCallsign").Text = "N0XYZ"
            Dim ports As ComboBox = CType(Find(c, "cmbAGWPort"), ComboBox)
            ' With no AGWPE.INI, the combo holds only this notice, which can still be selected.
            Assert.Equal(New Object() {"AGWPE.INI not found...check Properties"}, ports.Items.Cast(Of Object).ToArray)
            ports.SelectedIndex = 0
            ' Chosen with the mouse, then Add clicked: the edit text is no longer highlighted.
            ports.SelectionLength = 0
            Using mb As New MessageBoxAnswerer("OK")
                Click(c, "btnAdd")
                ' Add is stopped by a single box, and no channel file is written.
                Assert.Equal(1, mb.Texts.Count)
                Assert.Contains("could not be found", mb.Texts(0))
            End Using
            Assert.False(File.Exists(PaclinkChannelsPath & "No Engine.agwpe"))
        Finally
            c.Close()
            File.Delete(PaclinkChannelsPath & "No Engine.agwpe")
        End Try
    End Sub

    <Fact>
    Public Sub ChannelsAddsATelnetChannelOnALocalAddress()
        Window()
        Dim c As New Channels
        Try
            c.Show()
            CType(Find(c, "rdoTelnet"), RadioButton).Checked = True
            Dim ips As ComboBox = CType(Find(c, "cboIPConnection"), ComboBox)
            ' Pumps the message loop for up to 20 seconds until "localhost" appears among the
            ' connections; the assertion below then expects it selected.
            Dim dtEnd As Date = Now.AddSeconds(20)
            While Not ips.Items.Contains("localhost") And Now < dtEnd
                Application.DoEvents()
            End While
            Assert.Equal("localhost", ips.Text)
            Find(c, "cmbChannelName").Text = "Tel Test"
            Find(c, "txtRemoteTelnetCallsign").Text = "N0XYZ"
            Find(c, "txtTelnetHost").Text = "127.0.0.1"
            Find(c, "txtTelnetPort").Text = "8772"
            Click(c, "btnAdd")
            Dim ch As IChannel = CType(Channels.ChannelsList("Tel Test"), IChannel)
            Assert.Equal("localhost", ch.IPConnection)
            ' The port typed as text is stored as a number.
            Assert.Equal(8772, ch.RemotePort)
        Finally
            c.Close()
            File.Delete(PaclinkChannelsPath & "Tel Test.telnet")
            ' Reloading after the file is deleted keeps the channel out of the list that later
            ' tests read.
            Channels.LoadChannels()
        End Try
    End Sub

    <Fact>
    Public Sub ConnectScriptEditorWarnsAndShowsTheScript()
        Dim c As Channels = PacketChannels()
        Try
            Click(c, "btnEdit")
            Dim s As ConnectScript = Application.OpenForms.OfType(Of ConnectScript).Single
            Using mb As New MessageBoxAnswerer("No")
                ' The first script has an odd number of lines. Each of the other three has an
                ' error in its first line: CONNECT is not a connect command, VIA has no
                ' digipeater, and N0NODE is a bare callsign.
                For Each sScript As String In {"C N0NODE" & vbCrLf & "CONNECTED" & vbCrLf & "C N0XYZ", _
                        "CONNECT" & vbCrLf & "X", "C N0NODE VIA" & vbCrLf & "X", "N0NODE" & vbCrLf & "X"}
                    Find(s, "txtScript").Text = sScript
                    Click(s, "btnUpdate")
                Next
                Assert.Equal(4, mb.Texts.Count)
                Assert.Contains("odd number", mb.Texts(0))
                Assert.All(mb.Texts.Skip(1), Sub(t) Assert.Contains("Syntax error in Script Line 1", t))
                ' No failed script is stored: the label still shows none.
                Assert.Equal("(none)", Find(c, "lblConnectScript").Text)
                ' Mixed case, extra spaces, a blank line and the short "v" are all accepted. The
                ' label shows the first line in upper case with single spaces, and "(1 of 4)"
                ' counts the four lines left once the blank one is dropped.
                Find(s, "txtScript").Text = "c  n0node   v n0digi" & vbCrLf & vbCrLf & "connected" & vbCrLf & "C N0XYZ" & vbCrLf & "*** CONNECTED"
                Click(s, "btnUpdate")
                ' No new box was shown, so this script passed.
                Assert.Equal(4, mb.Texts.Count)
            End Using
            ' A successful update hides the editor; reopening it shows the stored script.
            Assert.False(s.Visible)
            Assert.Equal("C N0NODE V N0DIGI  (1 of 4)", Find(c, "lblConnectScript").Text)
            Click(c, "btnEdit")
            s = Application.OpenForms.OfType(Of ConnectScript).Single
            Assert.Equal("C N0NODE V N0DIGI", CType(Find(s, "txtScript"), TextBox).Lines(0))
        Finally
            ' Closing the Channels dialog also closes the editor, as the check below shows.
            Click(c, "btnClose")
        End Try
        Assert.Empty(Application.OpenForms.OfType(Of ConnectScript))
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersion()
        Dim sVersion As String = Nothing
        Using tmr As New Windows.Forms.Timer With {.Interval = 50}
            ' The test relies on About being shown modally inside PerformClick: ticks in its
            ' message loop read the version and press OK, letting the click return.
            AddHandler tmr.Tick, Sub()
                                     For Each a As About In Application.OpenForms.OfType(Of About).ToArray
                                         sVersion = Find(a, "lblVersion").Text
                                         Click(a, "btnOK")
                                     Next
                                 End Sub
            tmr.Start()
            Window.Menu.MenuItems(0).MenuItems(3).PerformClick()
        End Using
        Assert.Equal("Version " & GetType(About).Assembly.GetName().Version.ToString, sVersion)
        Assert.Empty(Application.OpenForms.OfType(Of About))
    End Sub

    ''' <summary>The update check's result, message boxes shown and caption (run in the domain below).</summary>
    Public Class UpdateCheck
        Inherits MarshalByRefObject
        ''' <summary>
        ''' The result, the number of boxes and the caption are joined into one string, so a single
        ''' call across the domain boundary returns them all.
        ''' </summary>
        Public Function Run() As String
            Using mb As New MessageBoxAnswerer("No"), u As New CheckUpdates
                Return u.UpdateAvailable(True) & "|" & mb.Texts.Count & "|" & u.Text
            End Using
        End Function
        ''' <summary>The running program's version, and whether the check takes sVersion for newer.</summary>
        Public ReadOnly Version As String = Application.ProductVersion
        Public Function IsNewer(ByVal sVersion As String) As Boolean
            Using u As New CheckUpdates
                ' IsNewVersion is not public, so it is called through reflection on a fresh
                ' CheckUpdates.
                Return CBool(GetType(CheckUpdates).GetMethod("IsNewVersion", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(u, {sVersion}))
            End Using
        End Function
    End Class

    <Fact>
    Public Sub UpdateCheckEndsQuietlyWithoutUpdaterOrServer()
        Dim sUpdater As String = Path.Combine(Application.StartupPath, "Paclink AutoUpdate.exe")
        Dim sArgs As String = Path.ChangeExtension(sUpdater, "args")
        ' A separate domain whose setup is copied from this one, so its entry assembly and loaded
        ' state do not touch the test domain; it is unloaded in Finally.
        Dim d As AppDomain = AppDomain.CreateDomain("update check", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' The test domain has no entry assembly; running an exe that does nothing gives it one.
            d.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Paclink Postoffice.exe"))
            Dim check As UpdateCheck = CType(d.CreateInstanceAndUnwrap(GetType(UpdateCheck).Assembly.FullName, GetType(UpdateCheck).FullName), UpdateCheck)
            Assert.False(File.Exists(sUpdater))
            ' With no updater beside the program, the check reports no update, shows no box and
            ' keeps the default caption.
            Assert.Equal("False|0|Checking for Updates", check.Run())
            ' A version with fewer parts is compared on those it has: the same major number is no update.
            Dim sMajor As String = check.Version.Split("."c)(0)
            Assert.False(check.IsNewer(sMajor))
            ' One more than the current major number counts as newer.
            Assert.True(check.IsNewer(CStr(CInt(sMajor) + 1)))
            Try
                ' With the updater in place, the check takes the other path, shown by its
                ' different caption.
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Paclink AutoUpdate.exe"), sUpdater)
            Catch ex As UnauthorizedAccessException
                Return ' the runner's folder is not writable: this half cannot run here
            End Try
            Dim dtStart As Date = Now
            Assert.Equal("False|0|Checking for Paclink Postoffice updates", check.Run())
            ' With no server to answer, the check must still return within 40 seconds.
            Assert.True(Now < dtStart.AddSeconds(40))
            ' After a second's wait, no args file has been written, so the updater was not set to
            ' run.
            Thread.Sleep(1000)
            Assert.False(File.Exists(sArgs))
        Finally
            AppDomain.Unload(d)
            ' Unloading the domain first releases it before the copied updater and any args file
            ' are deleted.
            File.Delete(sUpdater)
            File.Delete(sArgs)
        End Try
    End Sub

End Class
