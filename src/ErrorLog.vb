' Appends UTC-timestamped lines to a log file whose path is read once from a stored directory
' setting and cached, with writers serialized on a shared lock.
Option Compare Text
Option Explicit On

Public Class ErrorLog
    Private Shared sPath As String
    Public Shared Sub Write(ByVal sText As String)
        SyncLock strErrorLog
            ' While the setting is empty, the path stays empty, so each call looks it up again and
            ' writes nothing.
            If sPath = "" Then
                sPath = rg.GetSetting("Properties Common", "Directories", "")
                If sPath = "" Then Return   'Program is unknown at this point so just do nothing.
                sPath &= "Logs\Paclink Errors.log"
            End If
            Dim objLog As New IO.StreamWriter(sPath, True)
            objLog.WriteLine(Format(Date.UtcNow, "yyyy/MM/dd HH:mm ") & sText)
            objLog.Close()
            objLog = Nothing
        End SyncLock
    End Sub
End Class
