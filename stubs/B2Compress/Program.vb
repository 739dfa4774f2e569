''' <summary>
''' Stand-in for the B2Compress program (not the real thing), run by EMessage.Compress and Decompress:
''' B2Compress e1|e|d1|d &lt;in&gt; &lt;out&gt;
''' e1 / e compress (with / without the CRC in front), d1 / d expand. d1 refuses an image whose CRC does
''' not match, and d / d1 refuse a malformed one: no output file and exit code 1. Bad arguments or an
''' unreadable input: exit code 2.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: B2Compress e1|e|d1|d <in> <out>")
            Return 2
        End If
        Dim data() As Byte
        Try
            data = IO.File.ReadAllBytes(args(1))
        Catch ex As Exception
            Console.Error.WriteLine("B2Compress: " & ex.Message)
            Return 2
        End Try
        Dim result() As Byte
        Select Case args(0).ToLowerInvariant()
            Case "e1" : result = Lzhuf.Encode(data, True)
            Case "e" : result = Lzhuf.Encode(data, False)
            Case "d1" : result = Lzhuf.Decode(data, True)
            Case "d" : result = Lzhuf.Decode(data, False)
            Case Else
                Console.Error.WriteLine("usage: B2Compress e1|e|d1|d <in> <out>")
                Return 2
        End Select
        If result Is Nothing Then
            Console.Error.WriteLine("B2Compress: " & args(1) & " is not a valid image (CRC or format)")
            Return 1
        End If
        IO.File.WriteAllBytes(args(2), result)
        Return 0
    End Function

End Module
