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
            AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf WaitForRegistryWrites
        End If
        Return sData
    End Function

    ''' <summary>
    ''' Mono writes a changed registry key to disk 3 s later, on a timer. When the runner unloads the
    ''' tests' domain while those timers fire, the aborted timer thread ends with an unhandled
    ''' exception and the runner hangs; so the unload first waits for them.
    ''' </summary>
    Private Sub WaitForRegistryWrites(ByVal sender As Object, ByVal e As EventArgs)
        Threading.Thread.Sleep(3500)
    End Sub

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

''' <summary>
''' Answers each message box that the code under test shows with the named button ("Yes", "No",
''' "OK", "Cancel") and keeps the texts it showed. A timer on the test's thread runs inside the box's
''' modal loop.
''' </summary>
Public Class MessageBoxAnswerer
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Public Answer As String
    Private WithEvents tmr As New System.Windows.Forms.Timer

    Public Sub New(ByVal sAnswer As String)
        Answer = sAnswer
        tmr.Interval = 50
        tmr.Start()
    End Sub

    Private Sub tmr_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmr.Tick
        For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
            If f.GetType.Name.Contains("MessageBox") Then
                Dim sText As String = ""
                For Each fi As Reflection.FieldInfo In f.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    If fi.FieldType Is GetType(String) Then sText &= CStr(fi.GetValue(f)) & "|"
                Next
                Texts.Add(sText)
                ' A box without the named button (an OK-only notice) is answered OK.
                For Each sButton As String In {Answer, "OK"}
                    For Each c As System.Windows.Forms.Control In f.Controls
                        If TypeOf c Is System.Windows.Forms.Button AndAlso c.Text.Replace("&", "") = sButton Then
                            CType(c, System.Windows.Forms.Button).PerformClick()
                            Exit Sub
                        End If
                    Next
                Next
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmr.Dispose()
    End Sub

End Class
