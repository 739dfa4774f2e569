' Stand-in for the companion post-office program, written for this project; it is not that program.
' With arguments "<site callsign> <data folder> [<account callsign> ...]" it writes the site settings
' that Paclink AGW reads (under SOFTWARE\Paclink\Properties Common, as rg keeps them) and makes the
' data folders. Started with no arguments, as Paclink AGW starts it, it does nothing and exits.
Imports Microsoft.Win32
Imports System.IO

Module Postoffice

    Sub Main(ByVal args() As String)
        If args.Length < 2 Then Return
        Dim sData As String = args(1)
        If Not (sData.EndsWith("/") Or sData.EndsWith("\")) Then sData &= Path.DirectorySeparatorChar
        Dim sAccounts As String = ""
        For Each sFolder As String In {"Pending", "In Process", "Logs", "Accounts", "Channels"}
            Directory.CreateDirectory(Path.Combine(sData, sFolder))
        Next
        For i As Integer = 2 To args.Length - 1
            sAccounts &= args(i).ToUpper & "|"
            Directory.CreateDirectory(Path.Combine(sData, "Accounts", args(i).ToUpper & "_Account"))
        Next
        Dim pkey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Paclink\Properties Common")
        pkey.SetValue("Site Callsign", args(0).ToUpper)
        pkey.SetValue("Directories", sData)
        pkey.SetValue("Account Names", sAccounts)
        pkey.Close()
    End Sub

End Module
