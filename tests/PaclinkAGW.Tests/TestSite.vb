<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays out one data folder as the post-office program does (folders, site settings, accounts N0ABC
''' and N0DEF) and points the program's globals at it, as Main.Initialize does. The registry is the
''' private one that test.sh names in MONO_REGISTRY_PATH.
''' </summary>
Public Module TestSite

    Public Const Site As String = "N0ABC"
    Private sData As String

    Public Function DataFolder() As String
        If sData Is Nothing Then
            sData = Path.Combine(Path.GetTempPath(), "paclink-tests-" & Guid.NewGuid.ToString("N")) & "/"
            For Each sFolder As String In {"Pending", "In Process", "Logs", "Channels", _
                    "Accounts/N0ABC_Account", "Accounts/N0DEF_Account"}
                Directory.CreateDirectory(sData & sFolder)
            Next
            rg.SaveSetting("Properties Common", "Site Callsign", Site)
            rg.SaveSetting("Properties Common", "Directories", sData)
            rg.SaveSetting("Properties Common", "Account Names", "N0ABC|N0DEF|")
            SiteCallsign = Site
            PaclinkDataPath = sData
            PaclinkPendingPath = sData & "Pending\"
            PaclinkInProcessPath = sData & "In Process\"
            PaclinkLogsPath = sData & "Logs\"
            PaclinkAccountsPath = sData & "Accounts\"
            PaclinkChannelsPath = sData & "Channels\"
            MidsSeen.LogsPath = PaclinkLogsPath
        End If
        Return sData
    End Function

    ''' <summary>
    ''' The main window, created but not shown, as the channels' display.
    ''' </summary>
    Public Function Window() As Main
        DataFolder()
        If MainWindow Is Nothing Then
            MainWindow = New Main
            Dim h As IntPtr = MainWindow.Handle
        End If
        Return MainWindow
    End Function

End Module
