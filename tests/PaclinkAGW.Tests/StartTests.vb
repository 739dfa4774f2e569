Imports System.Windows.Forms

''' <summary>
''' Start, Properties, exit and the error log (Main, Properties, ErrorLog).
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Searches nested controls too and takes the first match, so a name that matches no control
    ''' throws on the empty array instead of returning Nothing.
    ''' </summary>
    Private Function Find(ByVal f As Form, ByVal sName As String) As Control
        Return f.Controls.Find(sName, True)(0)
    End Function

    <Fact>
    Public Sub WindowStartsWithSiteSettingsAndChannelsAndSavesOnExit()
        Dim sData As String = DataFolder()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Paclink Postoffice.exe"), sData & "Paclink Postoffice.exe", True)
        ' Left is seeded so the test can see the new window take its position from the registry
        ' and, after a move, write it back.
        rg.SaveSetting("Paclink AGW", "Auto Start", "Never")
        rg.SaveSetting("Paclink AGW", "Initialized", "True")
        rg.SaveSetting("Paclink AGW", "Left", "123")
        Dim ch As New TelnetChannel
        ch.ChannelName = "Start Test"
        ch.SaveChannelToFile()
        ' MainWindow is a shared global that other tests reuse through Window(), so it is restored
        ' in both Finally blocks.
        Dim previous As Main = MainWindow
        Dim w As New Main
        Try
            Using mb As New MessageBoxAnswerer("OK")
                w.Show()
                ' An empty list proves the start showed no message box at all.
                Assert.Empty(mb.Texts)
            End Using
            Assert.Same(w, MainWindow)
            Assert.Equal(123, w.Left)
            ' The second top menu's second item lists one entry per saved channel, so the channel
            ' file written above must appear here.
            Dim connectTo As Menu = w.Menu.MenuItems(1).MenuItems(1)
            Assert.Contains(connectTo.MenuItems.Cast(Of MenuItem), Function(m) m.Text = "Start Test")
            Assert.True(objRouter.MessageProcessThread.IsAlive)
            Assert.Matches("\*\*\* Paclink AGW Version 1\.0\.0\.0 started at .* UTC", _
                File.ReadAllText(PaclinkLogsPath & "Paclink " & Format(Date.UtcNow, "yyyyMMdd") & ".log"))
            ' Moved after the start so the close has to save 77 over the seeded 123.
            w.Left = 77
        Finally
            w.Close()
            MainWindow = previous
            ' The channel file is removed so later tests don't find the extra channel.
            File.Delete(PaclinkChannelsPath & "Start Test.telnet")
        End Try
        Assert.Equal("77", rg.GetSetting("Paclink AGW", "Left", ""))
        Assert.True(File.Exists(sData & "Logs/Mids.log"))

        ' Without a site callsign, the offer to start the post-office program (No) ends the start.
        rg.DeleteParameter("Properties Common", "Site Callsign")
        ' Kept so the test can show that the refused start built no new router.
        Dim router As Router = objRouter
        w = New Main
        Try
            Using mb As New MessageBoxAnswerer("No")
                w.Show()
                ' Lets the answerer's timer tick and the window's pending close run before the
                ' counts are checked.
                Application.DoEvents()
                Assert.Equal(1, mb.Texts.Count)
            End Using
            Assert.Same(router, objRouter)
            Assert.True(w.IsDisposed)
        Finally
            ' DataFolder sets the callsign only on its first call, so both the registry and the
            ' global must be put back here.
            rg.SaveSetting("Properties Common", "Site Callsign", Site)
            SiteCallsign = Site
            w.Dispose()
            MainWindow = previous
        End Try
    End Sub

    <Fact>
    Public Sub PropertiesRefusesBadEntriesAndSavesGoodOnes()
        DataFolder()
        Dim sEngine As String = Path.Combine(Path.GetTempPath(), "engine-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sEngine)
        File.WriteAllText(Path.Combine(sEngine, "port0.INI"), "")
        ' Removed so the test can show that refused entries leave Initialized as False.
        rg.DeleteParameter("Paclink AGW", "Initialized")
        Dim p As New Properties
        p.Show()
        Find(p, "txtAGWPath").Text = sEngine
        Using mb As New MessageBoxAnswerer("No")
            ' Interval 3 is below 5, interval 10 brings the "less than 15" question, and port
            ' "abc" is not an integer; answering No keeps the form open each time.
            For Each sEntry As String() In {({"3", "8000"}), ({"10", "8000"}), ({"30", "abc"})}
                Find(p, "txtInterval").Text = sEntry(0)
                Find(p, "txtAGWTCPPort").Text = sEntry(1)
                CType(Find(p, "btnUpdate"), Button).PerformClick()
                Assert.True(p.Visible)
            Next
            Assert.True(mb.Texts.Count = 3, String.Join(vbLf, mb.Texts.ToArray))
            Assert.Contains("between 5 and 120", mb.Texts(0))
            Assert.Contains("less than 15", mb.Texts(1))
            Assert.Contains("must be an integer", mb.Texts(2))
            Assert.Equal("False", rg.GetSetting("Paclink AGW", "Initialized", "False"))
            ' Interval 30 with port 8001 passes, and no further box appears.
            Find(p, "txtAGWTCPPort").Text = "8001"
            CType(Find(p, "btnUpdate"), Button).PerformClick()
            Assert.Equal(3, mb.Texts.Count)
        End Using
        Assert.Equal(DialogResult.OK, p.DialogResult)
        Assert.Equal("True", rg.GetSetting("Paclink AGW", "Initialized", "False"))
        Assert.Equal("8001", rg.GetSetting("Paclink AGW", "AGW TCP Port", ""))
        Assert.Equal("30", rg.GetSetting("Paclink AGW", "Auto Poll Interval", ""))
        ' The saved path gains a trailing backslash.
        Assert.Equal(sEngine & "\", rg.GetSetting("Paclink AGW", "AGW Path", ""))
    End Sub

    <Fact>
    Public Sub ErrorLogKeepsEveryEntry()
        DataFolder()
        ' Both texts must stay in the log, so the second write must not replace the first.
        ErrorLog.Write("first entry")
        ErrorLog.Write("second entry")
        Dim sLog As String = File.ReadAllText(PaclinkLogsPath & "Paclink Errors.log")
        Assert.Contains("first entry", sLog)
        Assert.Contains("second entry", sLog)
    End Sub

End Class
