''' <summary>
''' Checks GenBarcode against fixed strings. 400638133393 has weighted sum 89, so its check digit is
''' 1, and its first digit 4 picks parity KAAAKK. Wrong lengths and non-digits give an empty string.
''' </summary>
Public Class GenBarcodeTests

    <Fact>
    Public Sub EAN13AddsCheckDigitAndEncodesByParity()
        Assert.Equal("4KAGDSL*dddjdb+", GenBarcode.EAN13("400638133393"))
    End Sub

    <Fact>
    Public Sub EAN13IsEmptyUnlessTwelveDigits()
        Assert.Equal("", GenBarcode.EAN13("40063813339"))
        Assert.Equal("", GenBarcode.EAN13("40063813339X"))
        Assert.Equal("", GenBarcode.EAN13("4006381333931"))
    End Sub

    <Fact>
    Public Sub AddOnEncodesTwoAndFiveDigitsByTheirParity()
        Assert.Equal("BN", GenBarcode.barcodeAddOn("13"))
        Assert.Equal("PCOJF", GenBarcode.barcodeAddOn("52495"))
        Assert.Equal("", GenBarcode.barcodeAddOn(""))
        Assert.Equal("", GenBarcode.barcodeAddOn("123"))
    End Sub

End Class
