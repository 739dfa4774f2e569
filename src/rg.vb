Option Compare Text
Option Strict On
Option Explicit On

Imports Microsoft.Win32
Imports System.IO
Imports System.Text

''' <summary>
''' Shared helpers that keep settings as string values under subkeys of the local machine Paclink
''' registry key.
''' </summary>
Public Class rg
    Const Paclink As String = "SOFTWARE\Paclink\"


    'Retreive fields from local machine Paclink registry.

    Public Shared Function GetSetting(ByVal sFunction As String, ByVal sParameter As String, ByVal sDefault As String) As String
        Dim pkey As RegistryKey
        Dim returnValue As String

        ' A missing key leaves pkey as Nothing, so GetValue throws and the catch returns the
        ' default.
        pkey = Registry.LocalMachine.OpenSubKey(Paclink & sFunction, False)

        Try
            'Try retrieving a string value.
            returnValue = CType(pkey.GetValue(sParameter), String)
            pkey.Close()

            'If we get here, and the value is an empty string, use the default.
            If returnValue = "" Then returnValue = sDefault

            Return returnValue
        Catch
            Return sDefault
        End Try
    End Function

    Public Shared Sub SaveSetting(ByVal sFunction As String, ByVal sParameter As String, ByVal sValue As String, Optional ByVal bDBWrite As Boolean = True)
        Dim pkey As RegistryKey

        ' CreateSubKey creates the subkey when absent, so saving never needs the key to exist
        ' first.
        pkey = Registry.LocalMachine.CreateSubKey(Paclink & sFunction)
        pkey.SetValue(sParameter, sValue)
        pkey.Close()
    End Sub

    Public Shared Sub DeleteParameter(ByVal sFunction As String, ByVal sParameter As String)
        Dim pkey As RegistryKey

        pkey = Registry.LocalMachine.CreateSubKey(Paclink & sFunction)
        Try
            ' DeleteValue throws when the value does not exist; that case is ignored.
            pkey.DeleteValue(sParameter)
        Catch
        End Try
        pkey.Close()
    End Sub

    Public Shared Sub RemoveAccount(ByVal sAccountName As String)
        Try
            ' A missing key, or one that still has subkeys, makes DeleteSubKey throw, and the
            ' account is then silently left alone.
            Registry.LocalMachine.DeleteSubKey(Paclink & sAccountName)
        Catch
        End Try
    End Sub

    Public Shared Sub RemoveChannel(ByVal sChannelName As String)
        Dim Names As String

        'This should remove a radio channel from the registry and from the channel and port lists.
        Try
            ' The channel's key goes with any subkeys; a missing key is no error, so the name lists
            ' below are updated either way.
            Registry.LocalMachine.DeleteSubKeyTree(Paclink & sChannelName & "_Channel", False)
            ' Each list entry ends with "|", so the leading "|" lets the first name match too.
            ' Removing B from "A|B|C|" gives "|A|C|", then "A|C|".
            Names = "|" & GetSetting("Properties", "Channel Names", "")
            If InStr(Names, "|" & sChannelName & "|") <> 0 Then
                Names = Replace(Names, "|" & sChannelName & "|", "|")
                If Names.StartsWith("|") Then
                    Names = Names.Substring(1)
                End If
                SaveSetting("Properties", "Channel Names", Names)
            End If

            Names = "|" & GetSetting("Properties", "Port Names", "")
            If InStr(Names, "|" & sChannelName & "|") <> 0 Then
                Names = Replace(Names, "|" & sChannelName & "|", "|")
                If Names.StartsWith("|") Then
                    Names = Names.Substring(1)
                End If
                SaveSetting("Properties", "Port Names", Names)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only direct subkeys of the Paclink key are written, each name followed by its values. Values
    ''' on the Paclink key itself and deeper subkeys are not exported.
    ''' </summary>
    Public Shared Sub ExportRegistry2INI(ByVal sINIFilename As String)
        'This procedure exports registry values in the Paclink key to an ASCII
        'file sINIFilename. The file is written as key header strings and
        'key values followed by semicolons with tab characters at the begining
        'of each line for the key value lines.
        Dim i As Integer
        Dim V As String
        Dim H As String
        Dim KeyValue As String
        Dim pkey As RegistryKey
        Dim sINIPath As String
        Dim INIWriter As StreamWriter
        Dim SubKeys() As String

        'First, make sure the INI file can be written.
        pkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Paclink")
        ' The directory part keeps its trailing backslash: "C:\x\a.ini" gives i = 5 and "C:\x\".
        i = InStrRev(sINIFilename, "\")
        If i <> 0 Then
            sINIPath = sINIFilename.Substring(0, i)
        Else
            sINIPath = "C:\Paclink\"
        End If

        'Make sure the path exists
        If Not System.IO.Directory.Exists(sINIPath) Then
            System.IO.Directory.CreateDirectory(sINIPath)
        End If
        Try

            If File.Exists(sINIFilename) Then Kill(sINIFilename)
            INIWriter = File.CreateText(sINIFilename)
        Catch e As IOException
            ErrorLog.Write("File Creation Error in ExportRegistry2INI: " & e.ToString)
            Exit Sub
        End Try

        'Get a list of subkey names under the Paclink key. Without the key the file stays empty.
        If pkey Is Nothing Then
            INIWriter.Close()
            Exit Sub
        End If
        SubKeys = pkey.GetSubKeyNames

        'Loop through subkeys. Get subkey names with GetValueNames, subkey values with
        'GetValue(SubKeyname,DefaultValue).
        For Each H In SubKeys
            INIWriter.WriteLine(H)
            'Open subkey by name.
            Dim skey As RegistryKey = pkey.OpenSubKey(H)
            'SKey is now a subkey of Paclink or one of its offspring.
            'Use GetValueNames to get the names of all values in SKey
            For Each V In skey.GetValueNames
                ' Numeric values are written as text, and import stores them back as strings, so
                ' the value type does not round-trip.
                KeyValue = CType(skey.GetValue(V), String)
                ' Import splits at the first ";", so a value may contain ";" but a value name may
                ' not.
                INIWriter.WriteLine(vbTab & V & ";" & KeyValue)
            Next
            skey.Close()
        Next
        pkey.Close()
        'Shut the file.
        Try
            INIWriter.Flush()
            INIWriter.Close()
        Catch e As IOException
            ErrorLog.Write("ExportRegistry2INI: " & e.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Values in the file are added or overwritten. Registry values absent from the file are kept.
    ''' </summary>
    Public Shared Sub ImportRegistryFromINI(ByVal sINIFilename As String)
        Dim i As Integer
        Dim sValue As String
        Dim sKey As String
        Dim sRegPath As String
        Dim sINIPath As String
        Dim INIReader As StreamReader
        Dim Line As String
        
        i = InStrRev(sINIFilename, "\")
        If i <> 0 Then
            sINIPath = sINIFilename.Substring(0, i)
        Else
            sINIPath = "C:\Paclink\"
        End If
        If MsgBox(("This will replace your Paclink registry settings with the new settings" & ControlChars.CrLf & " contained in file: " & sINIFilename & ". Your existing settings will" & ControlChars.CrLf & _
              "be saved to backup file: " & sINIPath & "PaclinkINI.bak" & "   Do you wish to continue?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ExportRegistry2INI(sINIPath & "PaclinkINI.bak")

            Try
                INIReader = New StreamReader(sINIFilename)
            Catch ex As Exception
                ErrorLog.Write("Exception in ImportRegistryFromINI: " & ex.ToString)
                Exit Sub
            End Try
            ' ReadLine returns Nothing at end of file, which ends the loop. A malformed line or a
            ' failed write ends the import there, with a message; lines before it stay applied.
            Do
                Try
                    Line = INIReader.ReadLine
                    If Line Is Nothing Then Exit Do
                    If Line.StartsWith(ControlChars.Tab) Then
                        Line = Line.Substring(1)
                        i = InStr(Line, ";")
                        ' "Port Names;A|C|" gives i = 11, key "Port Names", value "A|C|".
                        sKey = Line.Substring(0, i - 1)
                        sValue = Line.Substring(i)
                        SaveSetting(sRegPath, sKey, sValue, True)
                    Else
                        ' Any line without a leading tab, blank lines included, becomes the subkey
                        ' for the value lines that follow.
                        sRegPath = Line
                    End If
                Catch ex As Exception
                    INIReader.Close()
                    MsgBox("File " & sINIFilename & " was not fully imported to Paclink Registry: " & ex.Message, vbOKOnly)
                    Exit Sub
                End Try
            Loop
            Try
                INIReader.Close()
                MsgBox("File " & sINIFilename & " successfully imported to Paclink Registry. Quit Paclink and restart to use new settings.", vbOKOnly)
            Catch E As IOException
                ErrorLog.Write("Exception in ImportRegistryFromINI: " & E.ToString)
                Exit Sub
            End Try
        End If
    End Sub

End Class
