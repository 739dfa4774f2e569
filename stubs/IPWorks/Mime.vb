' Stand-in for the IP*Works Mime component, written for this project; not the vendor's code.
' Only the members that MIME.DecodeMIME, MIME.GetFileName and MIMEEncode.Encode use; MimeKit reads
' and writes the MIME. Strings hold one character per byte (Latin-1).

Imports System.IO
Imports System.Linq
Imports System.Text
Imports MimeKit

Namespace nsoftware.IPWorks

    Public Class MimeProgressEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' DecodeFromFile splits the file named by Message into its top-level parts; EncodeToFile
    ''' writes the parts to that file as a multipart/mixed body, and MessageHeaders then holds the
    ''' MIME headers (with the boundary) that belong in front of it.
    ''' </summary>
    Public Class Mime
        Inherits System.ComponentModel.Component

        Private Class PartData
            Public ContentType As String = ""
            Public ContentTypeAttr As String = ""
            Public Filename As String = ""
            Public Disposition As String = ""
            Public DispositionAttr As String = ""
            Public Encoding As Integer
            Public Headers As String = ""
            ' Decoded content; for a message/rfc822 part the message, for a multipart part the
            ' part with its headers, so that either can be decoded again from PartDecodedFile.
            Public Data As Byte() = New Byte() {}
            Public DecodedFile As String
        End Class

        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
        ' Indexed by the PartEncoding codes: 0 7bit, 1 quoted-printable, 2 base64, 3 8bit,
        ' 4 binary, 5 uuencode.
        Private Shared ReadOnly PartEncodings As ContentEncoding() = {ContentEncoding.SevenBit, _
            ContentEncoding.QuotedPrintable, ContentEncoding.Base64, ContentEncoding.EightBit, _
            ContentEncoding.Binary, ContentEncoding.UUEncode}

        Private Parts As New List(Of PartData)
        Private sMessageHeaders As String = ""

        ''' <summary>The file that DecodeFromFile reads and EncodeToFile writes.</summary>
        Public Property Message As String = ""

        ''' <summary>Header lines, each ending in CRLF, without the blank line after them.</summary>
        Public ReadOnly Property MessageHeaders As String
            Get
                Return sMessageHeaders
            End Get
        End Property

        Public Property PartCount As Integer
            Get
                Return Parts.Count
            End Get
            Set(ByVal Value As Integer)
                While Parts.Count < Value
                    Parts.Add(New PartData)
                End While
                Parts.RemoveRange(Value, Parts.Count - Value)
            End Set
        End Property

        ''' <summary>Lower case, like "text/plain".</summary>
        Public Property PartContentType(ByVal i As Integer) As String
            Get
                Return Parts(i).ContentType
            End Get
            Set(ByVal Value As String)
                Parts(i).ContentType = Value
            End Set
        End Property

        ''' <summary>The Content-Type parameters, like boundary="x"; name="y".</summary>
        Public Property PartContentTypeAttr(ByVal i As Integer) As String
            Get
                Return Parts(i).ContentTypeAttr
            End Get
            Set(ByVal Value As String)
                Parts(i).ContentTypeAttr = Value
            End Set
        End Property

        Public Property PartFilename(ByVal i As Integer) As String
            Get
                Return Parts(i).Filename
            End Get
            Set(ByVal Value As String)
                Parts(i).Filename = Value
            End Set
        End Property

        Public WriteOnly Property PartContentDisposition(ByVal i As Integer) As String
            Set(ByVal Value As String)
                Parts(i).Disposition = Value
            End Set
        End Property

        Public WriteOnly Property PartContentDispositionAttr(ByVal i As Integer) As String
            Set(ByVal Value As String)
                Parts(i).DispositionAttr = Value
            End Set
        End Property

        ''' <summary>Transfer encoding used by EncodeToFile (codes as in PartEncodings).</summary>
        Public WriteOnly Property PartEncoding(ByVal i As Integer) As Integer
            Set(ByVal Value As Integer)
                Parts(i).Encoding = Value
            End Set
        End Property

        Public Property PartDecodedStringB(ByVal i As Integer) As Byte()
            Get
                Return Parts(i).Data
            End Get
            Set(ByVal Value As Byte())
                Parts(i).Data = Value
            End Set
        End Property

        Public Property PartDecodedString(ByVal i As Integer) As String
            Get
                Return Latin1.GetString(Parts(i).Data)
            End Get
            Set(ByVal Value As String)
                Parts(i).Data = Latin1.GetBytes(Value)
            End Set
        End Property

        ''' <summary>Decoded size in bytes.</summary>
        Public ReadOnly Property PartSize(ByVal i As Integer) As Integer
            Get
                Return Parts(i).Data.Length
            End Get
        End Property

        Public ReadOnly Property PartHeaders(ByVal i As Integer) As String
            Get
                Return Parts(i).Headers
            End Get
        End Property

        ''' <summary>
        ''' A temporary file holding the decoded part, for the caller to delete. Asking again for the
        ''' same part writes the same file again.
        ''' </summary>
        Public ReadOnly Property PartDecodedFile(ByVal i As Integer) As String
            Get
                Dim p As PartData = Parts(i)
                If p.DecodedFile Is Nothing Then p.DecodedFile = Path.GetTempFileName()
                File.WriteAllBytes(p.DecodedFile, p.Data)
                Return p.DecodedFile
            End Get
        End Property

        Public Sub ResetData()
            Parts.Clear()
            sMessageHeaders = ""
            Message = ""
        End Sub

        Public Sub DecodeFromFile()
            Dim msg As MimeMessage = MimeMessage.Load(Message)
            Parts.Clear()
            ' As written in the file: MimeKit keeps the Content- lines with the body, not the message.
            sMessageHeaders = String.Concat(File.ReadLines(Message, Latin1).TakeWhile( _
                Function(s) s <> "").Select(Function(s) s & vbCrLf))
            Dim entities As IEnumerable(Of MimeEntity) = TryCast(msg.Body, Multipart)
            If entities Is Nothing Then entities = {msg.Body}
            For Each entity As MimeEntity In entities
                Dim p As New PartData
                p.ContentType = entity.ContentType.MimeType.ToLowerInvariant()
                p.ContentTypeAttr = String.Join("; ", entity.ContentType.Parameters.Select( _
                    Function(x) x.Name & "=""" & x.Value & """"))
                p.Filename = If(If(entity.ContentDisposition?.FileName, entity.ContentType.Name), "")
                p.Headers = HeaderText(entity.Headers)
                Using ms As New MemoryStream
                    If TypeOf entity Is MimePart Then
                        CType(entity, MimePart).Content?.DecodeTo(ms)
                    ElseIf TypeOf entity Is MessagePart Then
                        CType(entity, MessagePart).Message.WriteTo(DosFormat(), ms)
                    Else
                        entity.WriteTo(DosFormat(), ms)
                    End If
                    p.Data = ms.ToArray()
                End Using
                Parts.Add(p)
            Next
        End Sub

        Public Sub EncodeToFile()
            Dim multi As New Multipart("mixed")
            For Each p As PartData In Parts
                ' A type without a subtype is sent as octet-stream.
                Dim sType As String = If(p.ContentType.Contains("/"), p.ContentType, "application/octet-stream")
                Dim part As New MimePart(ContentType.Parse(sType & If(p.ContentTypeAttr <> "", "; " & p.ContentTypeAttr, "")))
                If p.Disposition <> "" Then
                    part.ContentDisposition = ContentDisposition.Parse(p.Disposition _
                        & If(p.DispositionAttr <> "", "; " & p.DispositionAttr, ""))
                End If
                If p.Filename <> "" Then part.FileName = p.Filename
                If part.ContentType.IsMimeType("text", "*") AndAlso part.ContentType.Charset Is Nothing Then
                    part.ContentType.Charset = "iso-8859-1"
                End If
                part.ContentTransferEncoding = PartEncodings(p.Encoding)
                part.Content = New MimeContent(New MemoryStream(p.Data))
                multi.Add(part)
            Next
            Using fs As New FileStream(Message, FileMode.Create)
                multi.WriteTo(DosFormat(), fs, True)
            End Using
            sMessageHeaders = "MIME-Version: 1.0" & vbCrLf & HeaderText(multi.Headers)
        End Sub

        Private Shared Function DosFormat() As FormatOptions
            Dim options As FormatOptions = FormatOptions.Default.Clone()
            options.NewLineFormat = NewLineFormat.Dos
            Return options
        End Function

        Private Shared Function HeaderText(ByVal headers As HeaderList) As String
            Using ms As New MemoryStream
                headers.WriteTo(DosFormat(), ms)
                ' Without the blank line that WriteTo puts after the headers.
                Return Latin1.GetString(ms.ToArray()).Replace(vbCrLf, vbLf).TrimEnd(vbLf(0)).Replace(vbLf, vbCrLf) & vbCrLf
            End Using
        End Function

    End Class

End Namespace
