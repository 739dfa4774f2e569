' Stand-in for the IP*Works Netcode component, written for this project; not the vendor's code.
' Only the decoding that MIME.DecodeMIME uses, done by MimeKit's decoders. Strings hold one
' character per byte (Latin-1).

Imports System.Text
Imports MimeKit.Encodings

Namespace nsoftware.IPWorks

    Public Enum NetcodeFormats
        fmBase64 = 1
        fmQP = 2
    End Enum

    Public Enum NetcodeActions
        acIdle = 0
        acDecode = 2
    End Enum

    ''' <summary>Setting Action to acDecode decodes EncodedData in Format into DecodedData.</summary>
    Public Class Netcode
        Inherits System.ComponentModel.Component

        Public Property EncodedData As String = ""
        Public Property DecodedData As String = ""
        Public Property Format As NetcodeFormats

        Public Property Action As NetcodeActions
            Get
                Return NetcodeActions.acIdle
            End Get
            Set(ByVal Value As NetcodeActions)
                If Value <> NetcodeActions.acDecode Then Exit Property
                Dim decoder As IMimeDecoder
                If Format = NetcodeFormats.fmQP Then
                    decoder = New QuotedPrintableDecoder()
                Else
                    decoder = New Base64Decoder()
                End If
                Dim bytIn As Byte() = Encoding.GetEncoding(28591).GetBytes(EncodedData)
                Dim bytOut(decoder.EstimateOutputLength(bytIn.Length) - 1) As Byte
                Dim n As Integer = decoder.Decode(bytIn, 0, bytIn.Length, bytOut)
                DecodedData = Encoding.GetEncoding(28591).GetString(bytOut, 0, n)
            End Set
        End Property

    End Class

End Namespace
