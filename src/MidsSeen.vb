Option Compare Text

Imports System.IO

''' <summary>
''' All functions relating to checking for previously seen mid values
''' Use a Collection with Mids as keys, and the mid and date seen as values
''' The collection is not persistent.  It is saved at the end of a
''' session, and then loaded at the beginning of a session.  This way,
''' as long as the program is running continuously, logs don't get too long.
''' </summary>
Public Class MidsSeen

    '   The "seen" mids are stored in a collection with the mid as the key, and the date seen as the data
    Public Shared MidCollection As New Collection
    Public Shared LogsPath As String

    Public Shared Sub RecordReceivedMid(ByVal sMid As String)
        'store the mid and the date it was recorded
        Dim sMidInfo As String
        ' Each entry is the MID, a space, then the UTC date; GetMidCollection splits on that
        ' space.
        sMidInfo = sMid & " " & Format(DateTime.UtcNow, "yyyy/MM/dd")

        'if we already have it, we don't care
        Try
            'will fail if we don't have it
            MidCollection.Add(sMidInfo, sMid) 'add unique key/mid to the collection with the date as the data
        Catch
            'ignore the dups
        End Try

    End Sub

    Public Shared Function IsExistingMid(ByVal sMid As String) As Boolean
        Dim sMidInfo As String
        Try
            ' Collection keys are matched without regard to case.
            sMidInfo = MidCollection.Item(sMid)
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the collection from Mids.log; a missing or unreadable file leaves it empty.
    ''' </summary>
    Public Shared Sub GetMidCollection()
        MidCollection = Nothing
        MidCollection = New Collection
        Dim reader As StreamReader
        Try
            'open instream - reader
            reader = New StreamReader(LogsPath & "Mids.log")
        Catch
            Exit Sub
        End Try

        Dim sLine As String
        Dim sMidInfo As String() 'split in to mid and date portions
        Dim dtMidDate As DateTime
        While (True)
            Try
                ' Loading stops at end of file, at the first line that does not parse, or at a
                ' duplicate MID, since each of these throws.
                sLine = reader.ReadLine
                sMidInfo = sLine.Split(New Char() {CType(" ", Char)})
                dtMidDate = CType(sMidInfo(1), DateTime)
                ' keep 30 days of mids
                If (dtMidDate.AddDays(30) > DateTime.UtcNow) Then
                    MidCollection.Add(sLine, sMidInfo(0))
                End If
            Catch
                reader.Close()
                Exit While
            End Try
        End While


    End Sub

    Public Shared Sub SaveMidCollection()
        'create a new file starting with most recent date
        Dim sMid As String
        Dim writer As StreamWriter

        'open outstream - writer   
        Try
            ' The file is overwritten. Only entries still in the collection survive.
            writer = New StreamWriter(LogsPath & "Mids.log", False)
        Catch e As Exception
            ErrorLog.Write("[15] Unable to open or create " & LogsPath & "Mids.log")
            Exit Sub
        End Try

        ' Enumerating a Collection yields the values, so each line is written back as "MID date",
        ' the format GetMidCollection reads.
        For Each sMid In MidCollection
            writer.WriteLine(sMid)
        Next
        writer.Close()
    End Sub

End Class
