''' <summary>
''' Stand-in for the compression inside the B2Compress program (not the real thing): LZHUF, the 1988
''' public-domain LZSS coder with adaptive Huffman coding (Yoshizaki/Okumura), in the flavour the B1/B2
''' forwarding protocols carry: ring buffer N = 2048, look-ahead F = 60, THRESHOLD = 2, the ring
''' buffer starting filled with spaces.
''' Image layout: [CRC-16, low byte first, only when bCrc] + uncompressed length (4 bytes, little-endian)
''' + the LZHUF bit stream (most significant bit first, last byte padded with zero bits).
''' CRC choice: B2F uses CRC-CCITT in its XMODEM form: polynomial 0x1021, not reflected, starting at 0,
''' no final XOR, over every byte after the CRC (length and stream). Implementations written in the
''' augmented form (crc = table[crc >> 8] Xor (crc &lt;&lt; 8) Xor byte, then two zero bytes fed at the
''' end) give the same value as the table-driven update used here:
''' crc = (crc &lt;&lt; 8) Xor table[(crc >> 8) Xor byte], starting at 0 (check value of "123456789": &amp;H31C3).
''' </summary>
Public Module Lzhuf

    ''' <summary>
    ''' Compresses data into an image; with bCrc the image starts with the CRC of the rest.
    ''' </summary>
    Public Function Encode(ByVal data() As Byte, ByVal bCrc As Boolean) As Byte()
        Dim coder As New Coder
        Dim body() As Byte = coder.Compress(data)
        If Not bCrc Then Return body
        Dim crc As Integer = Crc16(body, 0)
        Dim image(body.Length + 1) As Byte
        image(0) = CByte(crc And &HFF)
        image(1) = CByte(crc >> 8)
        Array.Copy(body, 0, image, 2, body.Length)
        Return image
    End Function

    ''' <summary>
    ''' Expands an image made by Encode. Nothing when the CRC does not match or the image is malformed.
    ''' </summary>
    Public Function Decode(ByVal image() As Byte, ByVal bCrc As Boolean) As Byte()
        If image Is Nothing Then Return Nothing
        Dim start As Integer = 0
        If bCrc Then
            If image.Length < 2 Then Return Nothing
            If Crc16(image, 2) <> (image(0) Or (CInt(image(1)) << 8)) Then Return Nothing
            start = 2
        End If
        Dim coder As New Coder
        Return coder.Expand(image, start)
    End Function

    Private CrcTable() As Integer = MakeCrcTable()

    Private Function MakeCrcTable() As Integer()
        Dim table(255) As Integer
        For i As Integer = 0 To 255
            Dim crc As Integer = i << 8
            For bit As Integer = 1 To 8
                If (crc And &H8000) <> 0 Then
                    crc = ((crc << 1) Xor &H1021) And &HFFFF
                Else
                    crc = (crc << 1) And &HFFFF
                End If
            Next
            table(i) = crc
        Next
        Return table
    End Function

    ''' <summary>
    ''' CRC-16 CCITT (XMODEM form, starting at 0) of bytes(offset...).
    ''' </summary>
    Private Function Crc16(ByVal bytes() As Byte, ByVal offset As Integer) As Integer
        Dim crc As Integer = 0
        For i As Integer = offset To bytes.Length - 1
            crc = ((crc << 8) And &HFFFF) Xor CrcTable((crc >> 8) Xor bytes(i))
        Next
        Return crc
    End Function

    ''' <summary>
    ''' One compression or expansion: the LZSS trees, the adaptive Huffman tree and the bit stream.
    ''' </summary>
    Private Class Coder
        Const N As Integer = 2048              ' ring buffer size
        Const F As Integer = 60                ' look-ahead size, the longest match
        Const THRESHOLD As Integer = 2         ' matches this long or shorter go as literals
        Const NIL As Integer = N               ' no node in the match trees
        Const N_CHAR As Integer = 256 - THRESHOLD + F   ' symbols: 256 literals and the match lengths
        Const T As Integer = N_CHAR * 2 - 1    ' nodes of the Huffman tree
        Const R As Integer = T - 1             ' its root
        Const MAX_FREQ As Integer = &H8000     ' the tree is rebuilt when the root reaches this

        ' Fixed prefix code of the upper 6 bits of a match position: how many codes of 3..8 bits.
        Private Shared ReadOnly PositionCodeCounts() As Integer = {1, 3, 8, 12, 24, 16}
        Private Shared PLen(63), PCode(63), DLen(255), DCode(255) As Integer

        Shared Sub New()
            ' The codes are handed out in order, left-aligned in a byte; the decoding tables map every
            ' byte starting with a code to that code's value and length.
            Dim code As Integer = 0, index As Integer = 0
            For lengthIndex As Integer = 0 To PositionCodeCounts.Length - 1
                Dim length As Integer = lengthIndex + 3
                For count As Integer = 1 To PositionCodeCounts(lengthIndex)
                    PLen(index) = length
                    PCode(index) = code
                    For b As Integer = code To code + (1 << (8 - length)) - 1
                        DLen(b) = length
                        DCode(b) = index
                    Next
                    code += 1 << (8 - length)
                    index += 1
                Next
            Next
        End Sub

        Private textBuf(N + F - 2) As Byte
        Private lson(N), rson(N + 256), dad(N) As Integer
        Private matchPosition, matchLength As Integer
        Private freq(T), prnt(T + N_CHAR - 1), son(T - 1) As Integer

        Private output As IO.MemoryStream
        Private putBuffer, putCount As Integer
        Private input() As Byte
        Private inputBit, inputBitEnd As Long

#Region "LZSS match trees"
        Private Sub InitTree()
            For i As Integer = N + 1 To N + 256
                rson(i) = NIL
            Next
            For i As Integer = 0 To N - 1
                dad(i) = NIL
            Next
        End Sub

        ' Inserts the string at node into the trees and finds the longest earlier match of it.
        Private Sub InsertNode(ByVal node As Integer)
            Dim cmp As Integer = 1
            Dim p As Integer = N + 1 + textBuf(node)
            Dim i As Integer
            rson(node) = NIL
            lson(node) = NIL
            matchLength = 0
            Do
                If cmp >= 0 Then
                    If rson(p) <> NIL Then
                        p = rson(p)
                    Else
                        rson(p) = node
                        dad(node) = p
                        Return
                    End If
                Else
                    If lson(p) <> NIL Then
                        p = lson(p)
                    Else
                        lson(p) = node
                        dad(node) = p
                        Return
                    End If
                End If
                cmp = 0
                For i = 1 To F - 1
                    cmp = CInt(textBuf(node + i)) - textBuf(p + i)
                    If cmp <> 0 Then Exit For
                Next
                If i > THRESHOLD Then
                    Dim distance As Integer = ((node - p) And (N - 1)) - 1
                    If i > matchLength Then
                        matchPosition = distance
                        matchLength = i
                        If matchLength >= F Then Exit Do
                    ElseIf i = matchLength AndAlso distance < matchPosition Then
                        matchPosition = distance
                    End If
                End If
            Loop
            ' A full-length match: node takes p's place in the tree.
            dad(node) = dad(p)
            lson(node) = lson(p)
            rson(node) = rson(p)
            dad(lson(p)) = node
            dad(rson(p)) = node
            If rson(dad(p)) = p Then
                rson(dad(p)) = node
            Else
                lson(dad(p)) = node
            End If
            dad(p) = NIL
        End Sub

        Private Sub DeleteNode(ByVal p As Integer)
            Dim q As Integer
            If dad(p) = NIL Then Return
            If rson(p) = NIL Then
                q = lson(p)
            ElseIf lson(p) = NIL Then
                q = rson(p)
            Else
                q = lson(p)
                If rson(q) <> NIL Then
                    Do
                        q = rson(q)
                    Loop While rson(q) <> NIL
                    rson(dad(q)) = lson(q)
                    dad(lson(q)) = dad(q)
                    lson(q) = lson(p)
                    dad(lson(p)) = q
                End If
                rson(q) = rson(p)
                dad(rson(p)) = q
            End If
            dad(q) = dad(p)
            If rson(dad(p)) = p Then
                rson(dad(p)) = q
            Else
                lson(dad(p)) = q
            End If
            dad(p) = NIL
        End Sub
#End Region

#Region "Adaptive Huffman tree"
        Private Sub StartHuff()
            For i As Integer = 0 To N_CHAR - 1
                freq(i) = 1
                son(i) = i + T
                prnt(i + T) = i
            Next
            Dim k As Integer = 0
            For j As Integer = N_CHAR To R
                freq(j) = freq(k) + freq(k + 1)
                son(j) = k
                prnt(k) = j
                prnt(k + 1) = j
                k += 2
            Next
            freq(T) = &HFFFF
            prnt(R) = 0
        End Sub

        ' Halves the frequencies and rebuilds the tree.
        Private Sub Reconstruct()
            Dim j As Integer = 0
            For i As Integer = 0 To T - 1
                If son(i) >= T Then
                    freq(j) = (freq(i) + 1) \ 2
                    son(j) = son(i)
                    j += 1
                End If
            Next
            Dim first As Integer = 0
            For j = N_CHAR To T - 1
                Dim sum As Integer = freq(first) + freq(first + 1)
                freq(j) = sum
                Dim k As Integer = j - 1
                Do While sum < freq(k)
                    k -= 1
                Loop
                k += 1
                Array.Copy(freq, k, freq, k + 1, j - k)
                freq(k) = sum
                Array.Copy(son, k, son, k + 1, j - k)
                son(k) = first
                first += 2
            Next
            For i As Integer = 0 To T - 1
                Dim k As Integer = son(i)
                prnt(k) = i
                If k < T Then prnt(k + 1) = i
            Next
        End Sub

        ' Counts one more use of symbol c and keeps the nodes ordered by frequency.
        Private Sub Update(ByVal c As Integer)
            If freq(R) = MAX_FREQ Then Reconstruct()
            c = prnt(c + T)
            Do
                freq(c) += 1
                Dim k As Integer = freq(c)
                Dim l As Integer = c + 1
                If k > freq(l) Then
                    Do While k > freq(l + 1)
                        l += 1
                    Loop
                    freq(c) = freq(l)
                    freq(l) = k
                    Dim i As Integer = son(c)
                    prnt(i) = l
                    If i < T Then prnt(i + 1) = l
                    Dim j As Integer = son(l)
                    son(l) = i
                    prnt(j) = c
                    If j < T Then prnt(j + 1) = c
                    son(c) = j
                    c = l
                End If
                c = prnt(c)
            Loop While c <> 0
        End Sub
#End Region

#Region "Bits"
        Private Sub PutBit(ByVal bit As Integer)
            putBuffer = (putBuffer << 1) Or bit
            putCount += 1
            If putCount = 8 Then
                output.WriteByte(CByte(putBuffer))
                putBuffer = 0
                putCount = 0
            End If
        End Sub

        Private Sub PutBits(ByVal count As Integer, ByVal value As Integer)
            For i As Integer = count - 1 To 0 Step -1
                PutBit((value >> i) And 1)
            Next
        End Sub

        ' Bits past the end of the stream read as 0, as in the original; Expand then calls it malformed.
        Private Function GetBit() As Integer
            Dim bit As Integer = 0
            If inputBit < inputBitEnd Then
                bit = (input(CInt(inputBit >> 3)) >> (7 - CInt(inputBit And 7))) And 1
            End If
            inputBit += 1
            Return bit
        End Function

        Private Function GetBits(ByVal count As Integer) As Integer
            Dim value As Integer = 0
            For i As Integer = 1 To count
                value = (value << 1) Or GetBit()
            Next
            Return value
        End Function
#End Region

#Region "Symbols"
        Private Sub EncodeChar(ByVal c As Integer)
            ' Walk from the leaf up to the root, then send the path from the root down.
            Dim path As New Stack(Of Integer)
            Dim k As Integer = prnt(c + T)
            Do
                path.Push(k And 1)
                k = prnt(k)
            Loop While k <> R
            For Each bit As Integer In path
                PutBit(bit)
            Next
            Update(c)
        End Sub

        Private Sub EncodePosition(ByVal c As Integer)
            Dim upper As Integer = c >> 6
            PutBits(PLen(upper), PCode(upper) >> (8 - PLen(upper)))
            PutBits(6, c And &H3F)
        End Sub

        Private Function DecodeChar() As Integer
            Dim c As Integer = son(R)
            Do While c < T
                c = son(c + GetBit())
            Loop
            c -= T
            Update(c)
            Return c
        End Function

        Private Function DecodePosition() As Integer
            Dim b As Integer = GetBits(8)
            Dim rest As Integer = GetBits(DLen(b) - 2)
            Return (DCode(b) << 6) Or (((b << (DLen(b) - 2)) Or rest) And &H3F)
        End Function
#End Region

        Public Function Compress(ByVal data() As Byte) As Byte()
            output = New IO.MemoryStream
            output.Write(BitConverter.GetBytes(data.Length), 0, 4)
            StartHuff()
            InitTree()
            Dim sPos As Integer = 0
            Dim rPos As Integer = N - F
            For i As Integer = 0 To rPos - 1
                textBuf(i) = 32
            Next
            Dim pos As Integer = 0
            Dim len As Integer = 0
            Do While len < F AndAlso pos < data.Length
                textBuf(rPos + len) = data(pos)
                pos += 1
                len += 1
            Loop
            For i As Integer = 1 To F
                InsertNode(rPos - i)
            Next
            InsertNode(rPos)
            Do While len > 0
                If matchLength > len Then matchLength = len
                If matchLength <= THRESHOLD Then
                    matchLength = 1
                    EncodeChar(textBuf(rPos))
                Else
                    EncodeChar(255 - THRESHOLD + matchLength)
                    EncodePosition(matchPosition)
                End If
                Dim lastMatchLength As Integer = matchLength
                Dim i As Integer = 0
                Do While i < lastMatchLength AndAlso pos < data.Length
                    DeleteNode(sPos)
                    textBuf(sPos) = data(pos)
                    If sPos < F - 1 Then textBuf(sPos + N) = data(pos)
                    pos += 1
                    sPos = (sPos + 1) And (N - 1)
                    rPos = (rPos + 1) And (N - 1)
                    InsertNode(rPos)
                    i += 1
                Loop
                Do While i < lastMatchLength
                    i += 1
                    DeleteNode(sPos)
                    sPos = (sPos + 1) And (N - 1)
                    rPos = (rPos + 1) And (N - 1)
                    len -= 1
                    If len > 0 Then InsertNode(rPos)
                Loop
            Loop
            If putCount > 0 Then PutBits(8 - putCount, 0)
            Return output.ToArray()
        End Function

        Public Function Expand(ByVal image() As Byte, ByVal start As Integer) As Byte()
            If image.Length - start < 4 Then Return Nothing
            Dim size As Integer = BitConverter.ToInt32(image, start)
            If size < 0 Then Return Nothing
            input = image
            inputBit = CLng(start + 4) * 8
            inputBitEnd = CLng(image.Length) * 8
            output = New IO.MemoryStream
            StartHuff()
            For i As Integer = 0 To N - F - 1
                textBuf(i) = 32
            Next
            Dim rPos As Integer = N - F
            Do While output.Length < size
                Dim c As Integer = DecodeChar()
                If c < 256 Then
                    output.WriteByte(CByte(c))
                    textBuf(rPos) = CByte(c)
                    rPos = (rPos + 1) And (N - 1)
                Else
                    Dim i As Integer = (rPos - DecodePosition() - 1) And (N - 1)
                    For k As Integer = 0 To c - 255 + THRESHOLD - 1
                        Dim b As Byte = textBuf((i + k) And (N - 1))
                        output.WriteByte(b)
                        textBuf(rPos) = b
                        rPos = (rPos + 1) And (N - 1)
                    Next
                End If
                ' Running out of stream or past the stated length: not an image of this coder.
                If inputBit > inputBitEnd OrElse output.Length > size Then Return Nothing
            Loop
            Return output.ToArray()
        End Function
    End Class

End Module
