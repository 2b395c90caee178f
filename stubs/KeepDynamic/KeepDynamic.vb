' Stand-in for the commercial KeepDynamic barcode library: the members the page calls, drawing
' CodeText as a Code 39 barcode through ZXing.Net.
Namespace KeepDynamic.Barcode.CrystalReport
    Public Enum SymbologyType
        Code39C
    End Enum

    Public Class BarCode
        Public Property SymbologyType As SymbologyType
        Public Property CodeText As String

        ' A PNG image of CodeText as a Code 39 barcode.
        Public Function drawBarcodeAsBytes() As Byte()
            Dim writer As New ZXing.BarcodeWriter With {
                .Format = ZXing.BarcodeFormat.CODE_39,
                .Options = New ZXing.Common.EncodingOptions With {.Height = 60}
            }
            Using image = writer.Write(CodeText), stream As New MemoryStream
                image.Save(stream, ImageFormat.Png)
                Return stream.ToArray()
            End Using
        End Function
    End Class
End Namespace
