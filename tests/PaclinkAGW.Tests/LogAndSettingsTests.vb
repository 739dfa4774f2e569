Imports System.Windows.Forms
Imports System.Reflection

''' <summary>
''' The session log and its viewer (Main.DataToDisplay, LogView) and the settings helpers (rg).
''' </summary>
Public Class LogAndSettingsTests

    <Fact>
    Public Sub ShownLinesAreLoggedViewedAndWrappedForPrinting()
        Dim sLine As String = "line " & Guid.NewGuid.ToString("N")
        CType(Window(), IDisplay).DataToDisplay(sLine, "*** ")
        Dim sLog As String = PaclinkLogsPath & "Paclink " & Format(Date.UtcNow, "yyyyMMdd") & ".log"
        Assert.Contains("*** " & sLine, File.ReadAllText(sLog))

        Dim v As New LogView
        v.Show()
        v.Initialize(sLog)
        Dim txt As TextBoxBase = CType(v.Controls.Find("txtLogView", True)(0), TextBoxBase)
        Assert.Equal("Paclink Log Viewer   (Paclink " & Format(Date.UtcNow, "yyyyMMdd") & ".log)", v.Text)
        Assert.Contains(sLine, txt.Text)
        Assert.Equal(txt.Text.Length, txt.SelectionStart)

        ' Lines end at a line break; a long one breaks at the first space from the 73rd character,
        ' one without spaces at 85 characters, on the portrait page that Page Setup starts with.
        Dim nBreak As Integer = 73
        Dim nCut As Integer = 85
        txt.Text = "short" & Environment.NewLine & StrDup(nBreak + 7, "w"c) & " " & StrDup(10, "x"c) & " tail" & Environment.NewLine & StrDup(nCut + 5, "z"c)
        Dim getText As MethodInfo = GetType(LogView).GetMethod("GetSelectedText", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.True(CBool(getText.Invoke(v, New Object() {True})))
        Dim lines() As String = CType(GetType(LogView).GetField("sPrintLines", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(v), String())
        Assert.Equal(New String() {"short", StrDup(nBreak + 7, "w"c), StrDup(10, "x"c) & " tail", StrDup(nCut, "z"c), "zzzzz"}, lines)
        txt.Select(0, 5)
        Assert.True(CBool(getText.Invoke(v, New Object() {False})))
        txt.Select(0, 0)
        Assert.False(CBool(getText.Invoke(v, New Object() {False})))
        ' Print Selection with nothing selected prints nothing; Print All prints.
        Dim nJobs As Integer
        AddHandler v.PrintDoc.BeginPrint, Sub(s, e)
                                              nJobs += 1
                                              e.Cancel = True
                                          End Sub
        v.mnuPrintSelection.PerformClick()
        Assert.Equal(0, nJobs)
        v.mnuPrintAll.PerformClick()
        Assert.Equal(1, nJobs)
        v.Close()
    End Sub

    ''' <summary>
    ''' Mono keeps settings in memory for a while; what the export reads is on disk.
    ''' </summary>
    Private Sub FlushSettings()
        For Each sKey As String In {"Properties", "Test Export"}
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Paclink\" & sKey).Flush()
        Next
    End Sub

    ''' <summary>Exports from the settings registry that MONO_REGISTRY_PATH names when made.</summary>
    Public Class RegistryExport
        Inherits MarshalByRefObject
        Public Sub Run(ByVal sFile As String)
            rg.ExportRegistry2INI(sFile)
        End Sub
    End Class

    <Fact>
    Public Sub SettingsExportImportAndChannelRemoval()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "ini-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sDir)
        rg.SaveSetting("Properties", "Channel Names", "A|B|C|")
        rg.SaveSetting("Properties", "Port Names", "B|")
        rg.SaveSetting("B_Channel", "Port", "1")
        rg.RemoveChannel("B")
        Assert.Equal("A|C|", rg.GetSetting("Properties", "Channel Names", ""))
        Assert.Equal("none", rg.GetSetting("Properties", "Port Names", "none"))
        Assert.Equal("gone", rg.GetSetting("B_Channel", "Port", "gone"))
        ' A channel without its key leaves the lists too.
        rg.RemoveChannel("A")
        Assert.Equal("C|", rg.GetSetting("Properties", "Channel Names", ""))

        rg.SaveSetting("Test Export", "Value", "kept;with semicolon")
        FlushSettings()
        rg.ExportRegistry2INI(sDir & "\paclink.ini")
        Assert.Contains(vbTab & "Value;kept;with semicolon", File.ReadAllText(Path.Combine(sDir, "paclink.ini")))
        rg.SaveSetting("Test Export", "Value", "changed")
        rg.DeleteParameter("Properties", "Channel Names")
        FlushSettings()
        Using mb As New MessageBoxAnswerer("Yes")
            rg.ImportRegistryFromINI(sDir & "\paclink.ini")
            Assert.Equal(2, mb.Texts.Count)
        End Using
        Assert.Equal("kept;with semicolon", rg.GetSetting("Test Export", "Value", ""))
        Assert.Equal("C|", rg.GetSetting("Properties", "Channel Names", ""))
        Assert.Contains(vbTab & "Value;changed", File.ReadAllText(Path.Combine(sDir, "PaclinkINI.bak")))

        ' A line without ";" stops the import, and the user is not told it succeeded.
        File.WriteAllText(Path.Combine(sDir, "bad.ini"), "Test Export" & vbLf & vbTab & "no semicolon" & vbLf)
        Using mb As New MessageBoxAnswerer("Yes")
            rg.ImportRegistryFromINI(sDir & "\bad.ini")
            Assert.Equal(2, mb.Texts.Count)
            Assert.DoesNotContain("successfully", mb.Texts(1))
        End Using

        ' Without the program key (an empty registry, in a domain of its own) the file is empty.
        Dim sStore As String = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(sDir, "registry"))
        Dim d As AppDomain = AppDomain.CreateDomain("empty registry", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            CType(d.CreateInstanceAndUnwrap(GetType(RegistryExport).Assembly.FullName, GetType(RegistryExport).FullName), RegistryExport).Run(sDir & "\empty.ini")
        Finally
            AppDomain.Unload(d)
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", sStore)
        End Try
        Assert.Equal("", File.ReadAllText(Path.Combine(sDir, "empty.ini")))
    End Sub

End Class
