Option Compare Text
Option Strict On
Option Explicit On

Imports System.Reflection
Imports nsoftware.IPWorks

Public Class CheckUpdates
    Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

    ''' <summary>
    ''' Returns True only when a newer version is found and the updater is launched. Every other
    ''' path hides the form and returns False, including any exception caught below. With
    ''' UserConfirm set, the user must also answer Yes before the updater starts.
    ''' </summary>
    Public Function UpdateAvailable(Optional ByVal UserConfirm As Boolean = False) As Boolean
        Dim strAsmName As String = [Assembly].GetEntryAssembly().GetName().Name
        Dim strRemotePath As String = "/" & strAsmName & "/"
        Dim strText As String
        Dim strMsg As String

        Try
            ' A command line that contains "#AU#" ends the check at once with False, before any
            ' file work or download.
            If Command().IndexOf("#AU#") <> -1 Then
                Return False
            End If
            ' A pending "Paclink AutoUpdate.exe.new" replaces the current updater before it can be
            ' needed. If the swap fails, the error is ignored and the check goes on with whatever
            ' updater file remains.
            If System.IO.File.Exists(Application.StartupPath & "\" & "Paclink AutoUpdate.exe.new") Then
                Try
                    If System.IO.File.Exists(Application.StartupPath & "\" & "Paclink AutoUpdate.exe") Then System.IO.File.Delete(Application.StartupPath & "\" & "Paclink AutoUpdate.exe")
                    System.IO.File.Move(Application.StartupPath & "\" & "Paclink AutoUpdate.exe.new", Application.StartupPath & "\" & "Paclink AutoUpdate.exe")
                Catch
                End Try
            End If
            ' The updater is the only thing this check can launch, so without it no download is
            ' attempted.
            If Not System.IO.File.Exists(Application.StartupPath & "\" & "Paclink AutoUpdate.exe") Then
                Return False
            End If
            Me.Text = "Checking for " & strAsmName & " updates"
            With Ftp1
                .Action = FtpActions.ftpIdle
                .Passive = True
                .Timeout = 30
                .RemotePort = 18055
                .User = "<update-user>"
                .Password = "<update-password>"
                .LocalFile = Application.ExecutablePath
                ' The version data is saved next to the executable, with ".exe" replaced by
                ' ".dat". For example, C:\App\Foo.exe becomes C:\App\Foo.dat. Replace changes
                ' every ".exe" in the path, not just the extension.
                .LocalFile = .LocalFile.Replace(".exe", ".dat")
                .RemoteFile = strAsmName & ".dat"
                .RemoteHost = "ftp.updates.example"
                lblStatus.Text = "Downloading version data from: " & vbCr & "ftp://" & .RemoteHost & strRemotePath
                ' Showing the form and pumping messages lets the status text paint before the FTP
                ' logon and download run.
                Me.Show()
                Application.DoEvents()
                .Action = FtpActions.ftpLogon
                .DoEvents()
                .RemotePath = strRemotePath
                .Action = FtpActions.ftpDownload
                ' This waits until Ftp1_OnEndTransfer sets blnDownloadComplete. The flag is never
                ' reset here, so a later call on the same form would not wait.
                While blnDownloadComplete = False
                    .DoEvents()
                End While
                .Logoff()
                Dim sr As System.IO.StreamReader = New System.IO.StreamReader(.LocalFile)
                strText = sr.ReadToEnd
                sr.Close()
                ' Line breaks are removed so the file is read as one pipe-separated record.
                strText = strText.Replace(vbCr, "")
                strText = strText.Replace(vbLf, "")
            End With
            If strText <> "" Then
                ' Fields are version|x|y. Fields 1 and 2 are read only when the version is newer,
                ' and if they are missing the index error is caught and the result is False. For
                ' example, "2.1.0|a|b" with the current version at 2.0.5 launches the updater.
                Dim strArray() As String = Split(strText, "|", , CompareMethod.Text)
                If IsNewVersion(strArray(0)) Then
                    If UserConfirm Then
                        'New update found. Inform user and ask if it should be installed or not
                        If MsgBox("New version " & strArray(0) & " available! Download and install?", MsgBoxStyle.YesNo, strAsmName) = MsgBoxResult.No Then
                            Return False
                        End If
                    End If
                    ' Launch Paclink AutoUpdate
                    strMsg = Application.ExecutablePath & "|" & strArray(1) & "|" & strArray(2) & "|" & Command()
                    System.Diagnostics.Process.Start(Application.StartupPath & "\" & "Paclink AutoUpdate.exe", strMsg)
                    Me.Hide()
                    Return True
                End If
            End If

        Catch ex As Exception
            'No proper version text file available
        End Try
        Me.Hide()
        Return False
    End Function

    ' Test is strVersion is newer than current executing assembly
    Private Function IsNewVersion(ByVal strVersion As String) As Boolean
        If strVersion = "" Then Return False
        ' Get the current application version  
        Dim strCurrentVersion As String = Application.ProductVersion
        Dim strCurrentArray() As String = strCurrentVersion.Split("."c)
        Dim strNewArray() As String = strVersion.Split("."c)
        Dim i As Integer
        Try
            ' Only the components both versions have are compared; equal ones are no update.
            For i = 0 To Math.Min(strCurrentArray.Length, strNewArray.Length) - 1
                If CInt(strNewArray(i)) > CInt(strCurrentArray(i)) Then
                    Return True
                ElseIf CInt(strNewArray(i)) < CInt(strCurrentArray(i)) Then
                    Return False
                End If
            Next
        Catch
            'Error parsing version text, assume we should continue
            Return True
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Ends the wait loop in UpdateAvailable once the FTP transfer finishes.
    ''' </summary>
    Private Sub Ftp1_OnEndTransfer(ByVal sender As Object, ByVal e As nsoftware.IPWorks.FtpEndTransferEventArgs) Handles Ftp1.OnEndTransfer
        blnDownloadComplete = True
    End Sub

    Dim blnDownloadComplete As Boolean
End Class
