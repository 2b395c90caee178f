''' <summary>
''' Expects ReadAll to return the stream's whole text even when the position starts mid-stream, and
''' to leave that position unchanged.
''' </summary>
Public Class ReadAllTests

    <Fact>
    Public Sub ReadAllReturnsWholeTextAndKeepsPosition()
        Using stream As New MemoryStream(Encoding.UTF8.GetBytes("barcode sheet"))
            stream.Position = 4

            Assert.Equal("barcode sheet", New Inventory_Report_CRPrintBarcode().ReadAll(stream))
            Assert.Equal(4L, stream.Position)
        End Using
    End Sub

End Class
