' Stand-in for QRCodeEncoderDecoderLibrary (the QR code decoder ImageCut calls; not served), written from 011's calls:
' New QRDecoder, ImageDecoder(Bitmap) and the shared QRCodeResult(...). The decoding is done by the served ZXing.Net.
Imports System.Drawing
Imports System.Text

Namespace QRCodeEncoderDecoderLibrary

    Public Class QRDecoder

        ''' <summary>Decodes every QR code found in the image; each result is its data bytes (UTF-8).
        ''' Returns Nothing when the image holds no readable QR code.</summary>
        Public Function ImageDecoder(ByVal InputImage As Bitmap) As Byte()()
            Dim reader As New ZXing.BarcodeReader()
            reader.Options.PossibleFormats = New List(Of ZXing.BarcodeFormat) From {ZXing.BarcodeFormat.QR_CODE}
            reader.Options.TryHarder = True
            Dim results = reader.DecodeMultiple(InputImage)
            If results Is Nothing OrElse results.Length = 0 Then Return Nothing
            Return results.Select(Function(r) Encoding.UTF8.GetBytes(r.Text)).ToArray()
        End Function

        ''' <summary>The text of the first result, or "" when there is none.</summary>
        Public Shared Function QRCodeResult(ByVal DataByteArray As Byte()()) As String
            If DataByteArray Is Nothing OrElse DataByteArray.Length = 0 Then Return ""
            Return Encoding.UTF8.GetString(DataByteArray(0))
        End Function

    End Class

End Namespace
