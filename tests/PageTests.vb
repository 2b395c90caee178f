' Through the page as served by .ci/start: needs MariaDB, fastcgi-mono-server4 and nginx running.
Public Class PageTests
    Const PageUrl As String = "http://127.0.0.1:8080/Inventory/Report/CrPrintBarcode.aspx"

    ' The page's own connection string, from src/web.config.
    Private Shared Function Connect() As MySqlConnection
        ' Maps the config file beside the test assembly by its path, rather than relying on the
        ' running process's default configuration.
        Dim map As New Configuration.ExeConfigurationFileMap With {.ExeConfigFilename = GetType(PageTests).Assembly.Location & ".config"}
        Dim config = Configuration.ConfigurationManager.OpenMappedExeConfiguration(map, Configuration.ConfigurationUserLevel.None)
        Dim cnn As New MySqlConnection(config.ConnectionStrings.ConnectionStrings("POSMySQL").ConnectionString)
        cnn.Open()
        Return cnn
    End Function

    Private Shared Sub Execute(ByVal sql As String, ParamArray values() As Object)
        Using cnn = Connect(), cmd As New MySqlCommand(sql, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub AddProduct(ByVal id As Integer, ByVal code As String, ByVal name As String, ByVal barcode As String, ByVal price As Decimal)
        ' REPLACE lets reruns with the same fixed ids succeed where these tables key on them,
        ' overwriting the rows an earlier run left.
        Execute("REPLACE INTO products (ProductID, ProductCode, ProductName1, ProductBarcode, Deleted) VALUES (@p0, @p1, @p2, @p3, 0)", id, code, name, barcode)
        Execute("REPLACE INTO productprice (ProductID, SaleMode, ProductPrice) VALUES (@p0, 1, @p1)", id, price)
        ' MaterialID is set equal to ProductID, so the ids passed to CallerTable are the product
        ' ids as well.
        Execute("REPLACE INTO barcodedetail (MaterialID, ProductID) VALUES (@p0, @p0)", id)
    End Sub

    ' Makes the caller's table of (MaterialID, qty) pairs and returns its name.
    Private Shared Function CallerTable(ParamArray materialQty() As Integer) As String
        ' A GUID suffix makes each table name unique. The dummy_ prefix matters because other
        ' names are rejected, as TableNotNamedAsADummyIsNeitherReadNorDropped expects. The name is
        ' concatenated into the SQL because identifiers cannot be parameters.
        Dim table As String = "dummy_labels_" & Guid.NewGuid().ToString("N")
        Execute("CREATE TABLE " & table & " (MaterialID INT, qty INT)")
        ' Reads the arguments in pairs, so an odd count fails at materialQty(i + 1).
        For i As Integer = 0 To materialQty.Length - 1 Step 2
            Execute("INSERT INTO " & table & " VALUES (@p0, @p1)", materialQty(i), materialQty(i + 1))
        Next
        Return table
    End Function

    Private Shared Function TableExists(ByVal table As String) As Boolean
        Using cnn = Connect(),
              cmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name = @p0", cnn)
            cmd.Parameters.AddWithValue("@p0", table)
            Return CLng(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private Shared Function Fetch(ByVal table As String) As String
        ' Latin-1 maps each byte of the PDF to exactly one character, so the text inside
        ' parentheses comes back as the stub wrote it.
        Using client As New WebClient With {.Encoding = Encoding.GetEncoding(28591)}
            ' Only the table name varies between tests. The language, staff, role and inventory
            ' ids are always the same.
            Return client.DownloadString(PageUrl & "?dummyTabaleBarcodeInfo=" & table & "&LangID=1&StaffID=2&StaffRoleID=2&InvenID=1")
        End Using
    End Function

    ' The report's rows, each as its "Column: value" lines.
    Private Shared Function ReportRows(ByVal pdf As String) As List(Of Dictionary(Of String, String))
        Assert.StartsWith("%PDF-", pdf)
        Dim rows As New List(Of Dictionary(Of String, String))
        ' Matches each text line the stub writes as (text) followed by a quote. The greedy .*
        ' stays within one line because . excludes the newline.
        For Each m As RegularExpressions.Match In RegularExpressions.Regex.Matches(pdf, "\((.*)\) '")
            Dim line As String = m.Groups(1).Value
            If line.StartsWith("Row ") Then
                rows.Add(New Dictionary(Of String, String))
            Else
                Dim colon As Integer = line.IndexOf(": ")
                ' Splits on the first ": " only, so a value containing a colon stays whole. A
                ' value line before any "Row" line would throw.
                rows(rows.Count - 1)(line.Substring(0, colon)) = line.Substring(colon + 2)
            End If
        Next
        Return rows
    End Function

    <Fact>
    Public Sub PrintsLabelsOfCallerTableTwoToARowAndDropsIt()
        AddProduct(9101, "TEA-01", "Green Tea", "885000000001", 25D)
        AddProduct(9102, "COF-02", "Coffee", "885000000002", 1250.5D)
        Dim table As String = CallerTable(9101, 1, 9102, 1)

        Dim rows = ReportRows(Fetch(table))

        ' Two labels share one report row, and the second label's columns carry the _2 suffix.
        Assert.Single(rows)
        ' 8SFKKAK*aaaaba+ is EAN13 of 885000000001. The weighted sum is 40, which gives check
        ' digit 0, and the first digit 8 picks parity KAKKAK.
        Assert.Equal({"TEA-01", "Green Tea", "25.00", "8SFKKAK*aaaaba+"}, {rows(0)("ProductCode"), rows(0)("ProductName1"), rows(0)("ProductPrice"), rows(0)("ProductBarcode")})
        Assert.Equal({"COF-02", "Coffee", "1,250.50"}, {rows(0)("ProductCode_2"), rows(0)("ProductName1_2"), rows(0)("ProductPrice_2")})
        ' The stub renders byte arrays as their length, so this only checks that the barcode image
        ' is not empty.
        Assert.NotEqual("0 bytes", rows(0)("NewBarcode"))
        ' The caller table is expected to be gone once the page has read it.
        Assert.False(TableExists(table))
    End Sub

    <Fact>
    Public Sub TableNotNamedAsADummyIsNeitherReadNorDropped()
        Dim table As String = "stock_" & Guid.NewGuid().ToString("N")
        Execute("CREATE TABLE " & table & " (MaterialID INT, qty INT)")

        Dim page As String = Fetch(table)

        ' The exception text appears in the resultText div. The table is expected to survive, so
        ' the test drops it itself.
        Assert.Contains("<div id=""resultText"">System.ArgumentException: Not a dummy table.", page)
        Assert.True(TableExists(table))
        Execute("DROP TABLE " & table)
    End Sub

    <Fact>
    Public Sub LastSingleLabelGetsARowOfItsOwn()
        AddProduct(9201, "A-1", "First", "885000000011", 1D)
        AddProduct(9202, "B-2", "Second", "885000000012", 2D)
        AddProduct(9203, "C-3", "Third", "885000000013", 3D)

        Dim rows = ReportRows(Fetch(CallerTable(9201, 1, 9202, 1, 9203, 1)))

        Assert.Equal(2, rows.Count)
        Assert.Equal("C-3", rows(1)("ProductCode"))
        ' An odd label count leaves the right half of the last row showing as empty strings.
        Assert.Equal("", rows(1)("ProductCode_2"))
    End Sub

    <Fact>
    Public Sub LeftAndRightLabelsOfOneMaterialCarryTheSameBarcodeImage()
        AddProduct(9301, "D-4", "Fourth", "885000000021", 4D)

        ' A qty of 2 for one material fills both halves of a single row.
        Dim rows = ReportRows(Fetch(CallerTable(9301, 2)))

        Assert.Single(rows)
        Assert.Equal(rows(0)("NewBarcode_2"), rows(0)("NewBarcode"))
    End Sub

    <Fact>
    Public Sub MissingCallerTableShowsTheErrorInThePage()
        Dim page As String = Fetch("dummy_labels_missing")

        Assert.Contains("<div id=""resultText"">MySql.Data.MySqlClient.MySqlException", page)
        ' The MySQL message is HTML-encoded in the page, so its apostrophes appear as &#39;.
        Assert.Contains("dummy_labels_missing&#39; doesn&#39;t exist", page)
    End Sub

End Class
