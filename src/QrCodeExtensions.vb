Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Net.Codecrete.QrCodeGenerator
    ''' <summary>
    ''' Saves a QR code as a PNG file, drawn by the package's own PNG encoder.
    ''' </summary>
    Public Module QrCodeExtensions
        <Extension()>
        Public Sub SaveAsPng(qrCode As Global.Net.Codecrete.QrCodeGenerator.QrCode, fileName As String, scale As Integer, border As Integer)
            File.WriteAllBytes(fileName, qrCode.ToPngBitmap(border, scale))
        End Sub
    End Module
End Namespace
