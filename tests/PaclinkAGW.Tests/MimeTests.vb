Imports System.Text

''' <summary>
''' Mail in and out of the folders as MIME: pending messages read by EMessage.LoadFromFile (single
''' part plain, quoted-printable, base64 and HTML bodies; multipart with alternatives, attachments and
''' a nested message), the failure path for a file that can't be decoded, and messages written by
''' EMessage.SaveToFile read back.
''' </summary>
Public Class MimeTests

    ''' <summary>
    ''' Maps each character below 256 to the one byte of the same value, so a ChrW(233) written here
    ''' is the single byte that the iso-8859-1 parts declare, and B64 encodes those same bytes.
    ''' </summary>
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    ''' <summary>
    ''' Ends in "/" so subfolders are made by appending their names; xUnit makes a new instance for
    ''' each test, so each test gets a folder of its own.
    ''' </summary>
    Private sFolder As String

    ''' <summary>A data folder of the test's own, with its Pending folder.</summary>
    Public Sub New()
        DataFolder()
        sFolder = Path.Combine(Path.GetTempPath(), "mime-" & Guid.NewGuid.ToString("N")) & "/"
        Directory.CreateDirectory(sFolder & "Pending")
    End Sub

    ''' <summary>Header lines as the post-office program writes them, then the given lines.</summary>
    Private Shared Function Message(ByVal sSubject As String, ByVal ParamArray sLines() As String) As String
        ' Lines are joined with CRLF and one more CRLF closes the text, so an empty string among
        ' sLines gives the blank line that ends the header.
        Return String.Join(vbCrLf, {"From: N0DEF <N0DEF@winlink.org>", "To: n0abc@winlink.org; joe@example.com", _
            "Cc: N0GHI@winlink.org", "Subject: " & sSubject, "Date: Tue, 12 Mar 2024 10:00:00 +0000", _
            "Message-ID: <x@y>", "MIME-Version: 1.0"}.Concat(sLines)) & vbCrLf
    End Function

    ''' <summary>
    ''' Writes the text to Pending\MID.mime and loads it from the name Directory.GetFiles gives, as
    ''' InitialProtocol does.
    ''' </summary>
    Private Function Load(ByVal sText As String) As EMessage
        Dim sMid As String = GetNewRandomMid()
        File.WriteAllText(sFolder & "Pending/" & sMid & ".mime", sText, Latin1)
        ' The file is found by listing the folder, so LoadFromFile gets the name in the form
        ' GetFiles returns; Single fails the test unless exactly one file holds the MID.
        Dim sFile As String = Directory.GetFiles(sFolder & "Pending\").Single(Function(s) s.Contains(sMid))
        Dim EM As New EMessage(Me, sFolder)
        Assert.True(EM.LoadFromFile(sFile, "N0ABC"))
        ' The headers carry Message-ID <x@y>, so a Mid equal to sMid shows that the MID is taken
        ' from the file name.
        Assert.Equal(sMid, EM.Mid)
        Return EM
    End Function

    ''' <summary>Each attachment as name=base64 of its bytes; the size given must match.</summary>
    Private Shared Function Attached(ByVal EM As EMessage) As String()
        Dim s As New List(Of String)
        For Each a As Object In EM.Attachments
            ' The attachment's type is not public, so its fields are read late-bound; FileSize is
            ' text and must equal the byte count.
            Assert.Equal(CStr(a.FileImage.Length), a.FileSize)
            s.Add(a.FileName & "=" & Convert.ToBase64String(a.FileImage))
        Next
        Return s.ToArray
    End Function

    Private Shared Function B64(ByVal s As String) As String
        Return Convert.ToBase64String(Latin1.GetBytes(s))
    End Function

    ''' <summary>
    ''' Every byte value from 0 to 255 once, so a base64 round trip shows whether any byte is
    ''' altered.
    ''' </summary>
    Private Shared ReadOnly AllBytes() As Byte = Enumerable.Range(0, 256).Select(Function(n) CByte(n)).ToArray

    <Fact>
    Public Sub SinglePartBodiesAreDecoded()
        Dim EM As EMessage = Load(Message("Plain", "Content-Type: text/plain; charset=us-ascii", _
            "Content-Transfer-Encoding: 7bit", "", "Line one", "Line two"))
        Assert.Equal("N0DEF", EM.From)
        Assert.Equal("N0DEF", EM.SendersCallsign)
        Assert.Equal({"N0ABC", "SMTP:joe@example.com"}, EM.ToAddresses.Cast(Of String))
        Assert.Equal({"N0GHI"}, EM.CcAddresses.Cast(Of String))
        Assert.Equal("Plain", EM.Subject)
        Assert.Equal(New Date(2024, 3, 12, 10, 0, 0), EM.MessageDate)
        ' The CRLF that Message adds after the last line is not part of the body.
        Assert.Equal("Line one" & vbCrLf & "Line two", EM.Body)
        Assert.Empty(EM.Attachments)

        ' "=" at a line's end is a soft break that joins it to the next line, keeping that line's
        ' leading space; =E9 decodes to é and =3D to "=".
        EM = Load(Message("QP", "Content-Type: text/plain; charset=iso-8859-1", _
            "Content-Transfer-Encoding: quoted-printable", "", "Caf=E9 au lait, one long=", " line =3D ok", "Next"))
        Assert.Equal("Caf" & ChrW(233) & " au lait, one long line = ok" & vbCrLf & "Next", EM.Body)

        ' Insert puts a line break inside the base64 text, so the decoder must skip line breaks.
        EM = Load(Message("B64", "Content-Type: text/plain; charset=iso-8859-1", _
            "Content-Transfer-Encoding: base64", "", B64("Base64 body" & vbCrLf & "second " & ChrW(233)).Insert(12, vbCrLf)))
        Assert.Equal("Base64 body" & vbCrLf & "second " & ChrW(233), EM.Body)
    End Sub

    <Fact>
    Public Sub HtmlBodyBecomesTextWithANote()
        Dim EM As EMessage = Load(Message("HTML", "Content-Type: text/html; charset=us-ascii", "", _
            "<html><head><style>p {color:red}</style></head><body><p>Hello <b>HTML</b></p>", _
            "<script>alert(1)</script><div>Fish &amp; chips</div></body></html>"))
        ' Style and script contents are dropped, each block starts a new line, &amp; is decoded,
        ' and a note follows after one blank line.
        Assert.Equal("Hello HTML" & vbCrLf & "Fish & chips" & vbCrLf & vbCrLf _
            & "[Converted from HTML to plain text by Paclink to minimize bulk.]", EM.Body)
    End Sub

    <Fact>
    Public Sub MultipartTextWinsAndAttachmentsAreCollected()
        ' Alternatives alone: the text part is the body and the HTML is dropped.
        Dim EM As EMessage = Load(Message("Alt", "Content-Type: multipart/alternative; boundary=""alt""", "", _
            "--alt", "Content-Type: text/plain", "", "Plain wins", "--alt", "Content-Type: text/html", "", _
            "<p>HTML loses</p>", "--alt--"))
        Assert.Equal("Plain wins", EM.Body)
        Assert.Empty(EM.Attachments)

        ' Alternatives nested in a mixed message with two attachments, one of them text.
        EM = Load(Message("Mixed", "Content-Type: multipart/mixed;", " boundary = ""mix""", "", "Preamble", _
            "--mix", "Content-Type: multipart/alternative; boundary=""alt""", "", _
            "--alt", "Content-Type: text/plain; charset=iso-8859-1", "Content-Transfer-Encoding: quoted-printable", "", _
            "See attached =E9", "--alt", "Content-Type: text/html", "", "<p>See attached</p>", "--alt--", _
            "--mix", "Content-Type: text/plain; name=""notes.txt""", "Content-Disposition: attachment; filename=""notes.txt""", "", _
            "alpha", "--mix", "Content-Type: application/octet-stream", "Content-Disposition: attachment;", _
            " filename=""bytes.bin""", "Content-Transfer-Encoding: base64", "", Convert.ToBase64String(AllBytes), "--mix--"))
        ' The boundary parameter sits on a folded header line with spaces around "=", and the
        ' preamble before the first boundary is ignored.
        Assert.Equal("Mixed", EM.Subject)
        Assert.Equal({"N0ABC", "SMTP:joe@example.com"}, EM.ToAddresses.Cast(Of String))
        ' Each attachment adds a line with its name and Str of its size; Str's leading space gives
        ' "Size:  5". The text attachment is kept as a file and is not merged into the body.
        Assert.Equal("See attached " & ChrW(233) & vbCrLf & "[Attached file: notes.txt   Size:  5]" & vbCrLf _
            & "[Attached file: bytes.bin   Size:  256]", EM.Body)
        ' Attachments come back in the order their parts appear in the message.
        Assert.Equal({"notes.txt=" & B64("alpha"), "bytes.bin=" & Convert.ToBase64String(AllBytes)}, Attached(EM))
    End Sub

    <Fact>
    Public Sub NestedMessageAddsItsBodyAndAttachments()
        Dim EM As EMessage = Load(Message("Forward", "Content-Type: multipart/mixed; boundary=""out""", "", _
            "--out", "Content-Type: message/rfc822", "", _
            "From: N0XYZ@winlink.org", "Subject: Inner", "MIME-Version: 1.0", _
            "Content-Type: multipart/mixed; boundary=""in""", "", _
            "--in", "Content-Type: text/plain", "", "Inner text", _
            "--in", "Content-Type: text/plain; name=""c.txt""", "Content-Transfer-Encoding: base64", "", B64("gamma"), _
            "--in--", "--out", "Content-Type: application/octet-stream; name=""a.dat""", _
            "Content-Transfer-Encoding: base64", "", B64("outer file"), "--out--"))
        ' The outer message's headers are the ones read.
        Assert.Equal("Forward", EM.Subject)
        Assert.Equal("N0DEF", EM.From)
        ' The nested message's text becomes the body, and attachments from both levels are
        ' gathered, the inner c.txt before the outer a.dat.
        Assert.Equal("Inner text" & vbCrLf & "[Attached file: c.txt   Size:  5]" & vbCrLf _
            & "[Attached file: a.dat   Size:  10]", EM.Body)
        Assert.Equal({"c.txt=" & B64("gamma"), "a.dat=" & B64("outer file")}, Attached(EM))
    End Sub

    <Fact>
    Public Sub UndecodableMessageIsMovedToFailedMime()
        ' A good message loaded first must still be in Pending afterwards, showing that only the
        ' bad file is moved.
        Dim sGood As String = Load(Message("Good", "", "Body")).Mid
        Dim sBad As String = GetNewRandomMid()
        ' Claims to be multipart, but no part follows.
        File.WriteAllText(sFolder & "Pending/" & sBad & ".mime", Message("Bad", _
            "Content-Type: multipart/mixed; boundary=""never""", "", "Not MIME at all"))
        ' The channel supplies the folder and callsigns that InitialProtocol works from; Connect
        ' is never called, and the link state is reported directly below.
        Dim chnl As New TelnetChannel
        chnl.Initialize()
        chnl.Directory = sFolder
        chnl.LocalCallsign = "N0ABC"
        chnl.RemoteCallsign = "N0CMS"
        chnl.ForwardingMode = IForwardingMode.WL2KOnly
        Window()
        Dim ip As New InitialProtocol
        ip.Initialize(chnl)
        Using mb As New MessageBoxAnswerer("OK")
            ' Reporting an outbound link to N0CMS starts the pass over the pending messages; the
            ' decode error is shown in a message box, which the answerer closes with OK.
            ip.LinkState(IConnection.OutboundConnection, "N0CMS")
            Assert.Contains("MIMEDecode/Decode", String.Join("", mb.Texts))
        End Using
        ' The failing file is moved into a FailedMIME subfolder of Pending rather than left where
        ' it was.
        Assert.True(File.Exists(sFolder & "Pending/FailedMIME/" & sBad & ".mime"))
        Assert.False(File.Exists(sFolder & "Pending/" & sBad & ".mime"))
        Assert.True(File.Exists(sFolder & "Pending/" & sGood & ".mime"))
    End Sub

    ''' <summary>A message as the B2 decoder leaves it, addressed in radio form.</summary>
    Private Shared Function Received(ByVal ParamArray files() As Object) As EMessage
        ' No owner and no folder: this message is only saved, with its fields set directly.
        Dim EM As New EMessage(Nothing, "")
        EM.Mid = GetNewRandomMid()
        EM.MessageDate = New Date(2024, 5, 6, 7, 8, 9)
        EM.From = "N0DEF"
        EM.ToAddresses.Add("N0ABC")
        EM.ToAddresses.Add("SMTP:joe@example.com")
        EM.CcAddresses.Add("N0GHI")
        EM.Subject = "Round trip"
        EM.Body = "Body with = and " & ChrW(233) & vbCrLf & vbCrLf & "last line"
        ' The attachment type is a nested non-public structure, so it is made and filled through
        ' reflection.
        Dim t As Type = GetType(EMessage).GetNestedType("MessageAttachment", Reflection.BindingFlags.NonPublic)
        ' Arguments come in pairs, name then bytes, so i is the name and i + 1 its image;
        ' Received() with no arguments gives a message without attachments.
        For i As Integer = 0 To files.Length - 1 Step 2
            ' Typed ValueType, not Object, so that the fields are set on the one boxed copy.
            Dim a As ValueType = CType(Activator.CreateInstance(t), ValueType)
            t.GetField("FileName").SetValue(a, files(i))
            t.GetField("FileImage").SetValue(a, files(i + 1))
            t.GetField("FileSize").SetValue(a, CStr(files(i + 1).Length))
            EM.Attachments.Add(a)
        Next
        Return EM
    End Function

    <Fact>
    Public Sub SavedMessagesReadBackTheSame()
        ' Once without attachments, and once with a text file and a binary file.
        For Each EM As EMessage In {Received(), Received("report.txt", Latin1.GetBytes("text"), "data.bin", AllBytes)}
            Dim sFile As String = sFolder & "In Process\" & EM.Mid & ".mime"
            ' Made on each pass; CreateDirectory on a folder that already exists does nothing.
            Directory.CreateDirectory(sFolder & "In Process")
            Assert.True(EM.SaveToFile(sFile))
            Dim back As New EMessage(Nothing, sFolder)
            Assert.True(back.LoadFromFile(sFile))
            Assert.Equal(EM.Mid, back.Mid)
            Assert.Equal(EM.MessageDate, back.MessageDate)
            Assert.Equal(EM.From, back.From)
            Assert.Equal(EM.ToAddresses.Cast(Of String), back.ToAddresses.Cast(Of String))
            Assert.Equal(EM.CcAddresses.Cast(Of String), back.CcAddresses.Cast(Of String))
            Assert.Equal(EM.Subject, back.Subject)
            Assert.Equal(Attached(EM), Attached(back))
            ' Each attachment is named in the body read back.
            Dim sNotes As String = String.Concat(EM.Attachments.Cast(Of Object).Select(Function(a) _
                vbCrLf & "[Attached file: " & a.FileName & "   Size: " & Str(a.FileImage.Length) & "]"))
            ' The body read back is the original plus one line per attachment, so the expected
            ' notes are built here from the same names and sizes.
            Assert.Equal(EM.Body & sNotes, back.Body)
            ' Read in the charset that the file names, as a mail program reads it.
            Assert.Contains(EM.Body.Replace(vbCr, ""), MimeKit.MimeMessage.Load(sFile).TextBody.Replace(vbCr, ""))
        Next
        ' Encoding twice with the same header writes its MIME lines once.
        Dim m As New MIMEEncode With {.MIMEFileName = sFolder & "twice.mime", .HdrFrom = "<N0DEF@winlink.org>", .MsgBody = "x"}
        m.AddAttachment("a.txt", Latin1.GetBytes("a"))
        ' And, unlike AndAlso, evaluates both operands, so Encode runs twice even if the first
        ' call returns False.
        Assert.True(m.Encode And m.Encode)
        ' Split gives one more piece than there are matches, so 2 means MIME-Version appears
        ' exactly once.
        Assert.Equal(2, Split(File.ReadAllText(sFolder & "twice.mime"), "MIME-Version").Length)
    End Sub

End Class
