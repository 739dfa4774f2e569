' Collects the result of decoding one MIME file. Decode clears the attachment list, body, header
' and count, then passes the file to a MIME object with itself and a recursion depth of 10. During
' that decode, MIME calls CreateNewAttachment for each named attachment part. Decode then stores
' the returned header and body in the public fields, and callers read attachments through the
' 1-based indexed properties.
Option Compare Text

Public Class MIMEDecode

    Public nAttachmentCount As Integer
    Private Attachments As New ArrayList
    Private sMIMEFilename As String

    Public sMsgBody As String
    Public sHeader As String

    '   This structure holds the filename and binary image of the attachments.  The filename is
    '   used with resume uploading capability to know what file should be loaded.  The image is needed
    '   to put something into the file folder.
    Private Structure Attachment
        Dim Filename As String
        Dim binImage As Byte()
    End Structure
    Private scratchAttachment As Attachment


    Default Public ReadOnly Property AttachmentFileName(ByVal nIndex As Integer) As String
        Get
            Try
                ' Indexes are 1-based, so index 1 reads element 0. An out-of-range index raises
                ' ArgumentOutOfRangeException, which is an ArgumentException, so an empty name is
                ' returned.
                scratchAttachment = Attachments.Item(nIndex - 1)
                AttachmentFileName = scratchAttachment.Filename
            Catch argex As ArgumentException
                ErrorLog.Write("Protocls [5003] " & argex.ToString)
                AttachmentFileName = ""
            End Try
        End Get
    End Property
    Public ReadOnly Property AttachmentImage(ByVal nIndex As Integer) As Byte()
        Get
            Try
                ' This uses the same 1-based lookup as the file name property. On a bad index the
                ' error is logged and Nothing is returned.
                scratchAttachment = Attachments.Item(nIndex - 1)
                AttachmentImage = scratchAttachment.binImage
            Catch argex As ArgumentException
                ErrorLog.Write("Protocls [5004] " & argex.ToString)
            End Try
        End Get
    End Property

    Dim sMIMEFilePath As String

    Dim MIMERef As MIMEDecode

    Public Function Decode(ByVal MIMEFileName As String) As Boolean
        Dim m As MIME
        Dim sScratchBody As String
        Dim sScratchHeader As String

        Try
            m = New MIME()
            Attachments = Nothing
            Attachments = New ArrayList

            sMsgBody = ""
            sHeader = ""
            nAttachmentCount = 0
            Decode = m.DecodeMIME(MIMEFileName, sScratchHeader, 10, Me, sScratchBody)
            sHeader = sScratchHeader
            sMsgBody = sMsgBody & sScratchBody
            ' Decode reports True whenever no exception is raised, whatever DecodeMIME returned.
            Decode = True

        Catch exp As Exception
            MsgBox("MIMEDecode/Decode: " & exp.ToString)
            Decode = False
        End Try

    End Function

    Public Sub CreateNewAttachment(ByVal sFilename As String, ByVal bImage As Byte())
        ' Attachment is a Structure, so Add stores a copy and the shared scratch value can be
        ' reused on the next call.
        scratchAttachment.binImage = bImage
        scratchAttachment.Filename = sFilename
        Attachments.Add(scratchAttachment)
        nAttachmentCount = nAttachmentCount + 1
    End Sub

End Class
