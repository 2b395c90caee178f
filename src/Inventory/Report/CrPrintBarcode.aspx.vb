Imports System
Imports System.IO
Imports System.Web
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Data
Imports System.Drawing.Printing

Imports CrystalDecisions
Imports CrystalDecisions.Web
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSInventoryPOROModule
Imports KeepDynamic.Barcode.CrystalReport
Imports System.Web.HttpApplication
Imports System.Web.SessionState




''' <summary>
''' Turns a temporary MySQL table named in the query string into a PDF of barcode labels printed two
''' per row, and streams that PDF back to the client. Page_Init resolves the report template path.
''' Page_Load opens the shared connection, reads language and staff settings, calls GenarateDataset,
''' loads and exports the report to a uniquely named file in App_Data/Temp, writes that file to the
''' response and deletes it. GenarateDataset validates the table name and joins the table to
''' product, price, supplier and company data. It expands each row into qty label slots, packs them
''' left then right into output rows, and drops the temporary table. The connection field is opened
''' in Page_Load, used by GenarateDataset and closed in Page_Unload, so GenarateDataset needs
''' Page_Load to have opened it first.
''' </summary>
Public Class Inventory_Report_CRPrintBarcode
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Database helper that supplies the connection (EstablishConnection), runs queries into a
    ''' DataTable (List), and executes the statement that drops the temporary table.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Replaced by the opened connection at the start of Page_Load. GenarateDataset queries through
    ''' it and Page_Unload closes it.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    Dim docData As POSInventoryPOROModule.Document_Data
    Dim objInv As POSInventoryPOROModule.POSInventoryPOROModule

    ''' <summary>
    ''' Invariant culture used for the timestamp in the export file name, so its digits and calendar
    ''' do not depend on the server's culture settings.
    ''' </summary>
    Dim InvC As CultureInfo = System.Globalization.CultureInfo.InvariantCulture
    Dim InvId As Integer = 1
    ''' <summary>
    ''' langID, staffID and staffRoleID keep these defaults (1, 2 and 2) unless the query string
    ''' supplies a numeric value under the matching name.
    ''' </summary>
    Dim langID As Integer = 1
    Dim staffID As Integer = 2
    Dim staffRoleID As Integer = 2
    Dim ListLangData As New List(Of pRoMiSeLanguage.Language_Data)
    Dim pms_url As String = ""
    Dim msgSave As String = "", msgApprove As String = "", msgCancel As String = "", msgDelete As String = ""
    Dim ReceiveSetting As New ClsWebInventory.PropertyValue_Data
    Dim crPath As String = ""
    ''' <summary>
    ''' One barcode renderer serves every label. GenarateDataset sets its symbology once and
    ''' overwrites CodeText before each drawing.
    ''' </summary>
    Dim barcode As New KeepDynamic.Barcode.CrystalReport.BarCode


    Protected WithEvents CrReport As CrystalDecisions.Web.CrystalReportViewer
    ''' <summary>
    ''' resultText receives the exception text when Page_Load fails.
    ''' </summary>
    Protected WithEvents resultText As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents resultHTML As Global.System.Web.UI.WebControls.Label

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' Shadows the base Profile so it is returned already cast to DefaultProfile; CType throws
    ''' InvalidCastException if the profile is of another type.
    ''' </summary>
    Protected Shadows ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base member to expose the HttpApplication of the current request context.
    ''' </summary>
    Protected Shadows ReadOnly Property ApplicationInstance() As HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property

    ''' <summary>
    ''' Init runs before Load, so crPath is set by the time Page_Load loads the report.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init

        ' Resolved relative to this page's folder: up one level, then into Report.
        crPath = Server.MapPath("..\Report\CrDRAVADORProductBarcode.rpt")

    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Try
            ' Opens the connection that GenarateDataset uses later in this method; if this throws,
            ' the Catch below reports it and no PDF is produced.
            objCnn = objDB.EstablishConnection()

            '----------------------------- Setting ------------------------------------
            If Request.QueryString("LangID") IsNot Nothing And IsNumeric(Request.QueryString("LangID")) Then
                ' A value is taken only when the parameter is present and numeric; otherwise the
                ' field default stays. Staff and role below follow the same rule.
                langID = Request.QueryString("LangID")
            End If

            If Request.QueryString("StaffID") IsNot Nothing And IsNumeric(Request.QueryString("StaffID")) Then
                staffID = Request.QueryString("StaffID")
            End If

            If Request.QueryString("StaffRoleID") IsNot Nothing And IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = Request.QueryString("StaffRoleID")
            End If

            ' Query-string fragment carrying the current language, staff and role, with InvenID
            ' copied exactly as received.
            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&InvenID=" & Request.QueryString("InvenID")


            '-------------------------------------------------------------------

            '--------------------------------------------------------------------------------
            'Generate CR
            '--------------------------------------------------------------------------------

            '//Export Data to CR
            Dim folderPath As String = Server.MapPath("~/App_Data//Temp")
            ' The export writes to disk before streaming, so the temp folder must exist;
            ' CreateDirectory also creates any missing parent folders.
            If Not Directory.Exists(folderPath) Then
                Directory.CreateDirectory(folderPath)
            End If

            '--------------Get Dataset----------------------(dummyTabaleBarcodeInfo)
            Dim dsBarcodeInfo As DataSet
            ' The query string names the temporary table. GenarateDataset throws for names not
            ' starting with "dummy", and that exception lands in the Catch below.
            dsBarcodeInfo = Me.GenarateDataset(Request.QueryString("dummyTabaleBarcodeInfo"))


            ' A timestamp to the second plus a GUID in "N" format (32 hex digits, no hyphens)
            ' keeps simultaneous requests from writing to the same file.
            Dim myFile As String = folderPath + "/PrintBarcode_" & System.DateTime.Now.ToString("yyyyMMddHHmmss", InvC) & "_" & Guid.NewGuid().ToString("N") & ".pdf"

            Dim rptDocument As ReportDocument
            rptDocument = New ReportDocument()
            ' SetDataSource must follow Load. The report receives a dataset whose single table is
            ' named dtBarcodeDetail.
            rptDocument.Load(crPath)
            rptDocument.SetDataSource(dsBarcodeInfo)

            Dim paperID As Integer = 0
            Dim strResult As String = ""

            ' A fixed integer is assigned directly as the report's paper size.
            paperID = 150
            rptDocument.PrintOptions.PaperSize = paperID
            ' With a disk destination and PDF format, the report is rendered into myFile rather
            ' than straight to the response; the PdfRtfWordFormatOptions stay at their defaults.
            Dim objDiskOpt As New DiskFileDestinationOptions()
            Dim objRtfOpt = New PdfRtfWordFormatOptions()
            objDiskOpt.DiskFileName = myFile
            Dim objExportOptions As ExportOptions
            objExportOptions = rptDocument.ExportOptions
            With objExportOptions
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = objDiskOpt
                .FormatOptions = objRtfOpt
            End With
            rptDocument.Export(objExportOptions)
            ' The report is closed and disposed before the file is read back, releasing the
            ' engine's resources for this request.
            rptDocument.Close()
            rptDocument.Dispose()

            ' The PDF is written from disk and flushed to the client, and only then deleted, so a
            ' successful request leaves no copy in the temp folder.
            Response.ContentType = "Application/pdf"
            Response.WriteFile(myFile)
            Response.Flush()
            File.Delete(myFile)
            ' Ends the request once the PDF has been sent.
            Response.End()

            resultHTML.Text = strResult


        Catch ex As Exception
            ' A failure in setup, dataset building or export is shown as full exception text in
            ' the page instead of a PDF.
            resultText.InnerText = ex.ToString
        End Try

    End Sub

    ''' <summary>
    ''' Reads the whole stream as text from position 0, then restores the caller's position so the
    ''' stream can be used from where it was. The reader is left undisposed; disposing a
    ''' StreamReader would also close memStream.
    ''' </summary>
    Public Function ReadAll(ByVal memStream As MemoryStream) As String
        Dim savePos As Long = memStream.Position
        memStream.Position = 0
        Dim reader As StreamReader = New StreamReader(memStream)
        Dim str As String = reader.ReadToEnd()
        memStream.Position = savePos
        Return str
    End Function

    ''' <summary>
    ''' Searches the paper sizes of a fixed printer name for an exact name match and returns the
    ''' first one found. If nothing matches, the unset PaperSize created on the first line is
    ''' returned.
    ''' </summary>
    Public Function getPaperSize(ByVal sizeName As String) As PaperSize
        Dim result As New PaperSize()
        Dim p As New PrintDocument()
        ' Setting PrinterName makes PaperSizes list that printer's sizes, and the loop searches
        ' only those.
        p.PrinterSettings.PrinterName = "PDF-XChange Printer 2012"
        For i As Integer = 0 To p.PrinterSettings.PaperSizes.Count - 1
            If p.PrinterSettings.PaperSizes.Item(i).PaperName = sizeName Then
                result = p.PrinterSettings.PaperSizes.Item(i)
                Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Same lookup against a different fixed printer name, but it returns a number instead of the
    ''' PaperSize; result stays 0 when nothing matches.
    ''' </summary>
    Public Function getPaperSize2(ByVal sizeName As String) As Integer
        Dim result As Integer
        Dim kind As Integer
        Dim p As New PrintDocument()
        p.PrinterSettings.PrinterName = "Microsoft XPS Document Writer"
        For i As Integer = 0 To p.PrinterSettings.PaperSizes.Count - 1
            If p.PrinterSettings.PaperSizes.Item(i).PaperName = sizeName Then
                ' Reads the non-public instance field named kind through reflection. This yields
                ' the raw integer held by that PaperSize rather than the value of the public Kind
                ' property.
                kind = p.PrinterSettings.PaperSizes.Item(i).GetType.GetField("kind", _
                System.Reflection.BindingFlags.Instance Or _
                System.Reflection.BindingFlags.NonPublic).GetValue(p.PrinterSettings.PaperSizes.Item(i))
                result = kind
                Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Builds the one-table dataset for the report. Each source row yields qty label slots, and
    ''' slots fill the left half and then the right half of output rows, so neighbouring labels
    ''' share a row even across products. Example: rows A with qty 3 and B with qty 2 give labels
    ''' A,A,A,B,B. These become output rows A|A, A|B and B with an empty right half.
    ''' </summary>
    Public Function GenarateDataset(ByVal dummyTabaleBarcodeInfo As String) As DataSet
        Dim result As New DataSet
        Dim dtResult As New DataTable
        Dim rowResult As DataRow
        '//----------------------------Barcode Detail------------------------//
        dtResult.Clear()
        ' The table holds a left-label column set and a matching set suffixed _2 for the right
        ' label, each with two image columns.
        dtResult.TableName = "dtBarcodeDetail"
        dtResult.Columns.Add("ProductID", GetType(String))
        dtResult.Columns.Add("MaterialID", GetType(String))
        dtResult.Columns.Add("ProductSupplierID", GetType(String))
        dtResult.Columns.Add("CompanyID", GetType(String))
        dtResult.Columns.Add("ProductCode", GetType(String))
        dtResult.Columns.Add("ProductName1", GetType(String))
        dtResult.Columns.Add("ProductName2", GetType(String))
        dtResult.Columns.Add("ProductBarcode", GetType(String))
        dtResult.Columns.Add("ProductPrice", GetType(String))
        dtResult.Columns.Add("BarcodeProductType", GetType(Int32))
        dtResult.Columns.Add("BarcodeProductTypeName", GetType(String))
        dtResult.Columns.Add("SupplierName", GetType(String))
        dtResult.Columns.Add("SupplierInfo", GetType(String))
        dtResult.Columns.Add("CompanyName", GetType(String))
        dtResult.Columns.Add("CompanyAddress", GetType(String))
        dtResult.Columns.Add("ProductTypeText", GetType(String))
        dtResult.Columns.Add("BarcodeAmount", GetType(String))
        dtResult.Columns.Add("BarcodeUnit", GetType(String))
        dtResult.Columns.Add("BarcodeReferenceNumber", GetType(String))
        dtResult.Columns.Add("DocumentNumber", GetType(String))
        dtResult.Columns.Add("LotNumber", GetType(String))
        ' Byte-array columns receive the rendered barcode image bytes.
        dtResult.Columns.Add("NewBarcode", GetType(Byte()))
        dtResult.Columns.Add("NewBarcode2", GetType(Byte()))

        dtResult.Columns.Add("ProductID_2", GetType(String))
        dtResult.Columns.Add("MaterialID_2", GetType(String))
        dtResult.Columns.Add("ProductSupplierID_2", GetType(String))
        dtResult.Columns.Add("CompanyID_2", GetType(String))
        dtResult.Columns.Add("ProductCode_2", GetType(String))
        dtResult.Columns.Add("ProductName1_2", GetType(String))
        dtResult.Columns.Add("ProductName2_2", GetType(String))
        dtResult.Columns.Add("ProductBarcode_2", GetType(String))
        dtResult.Columns.Add("ProductPrice_2", GetType(String))
        dtResult.Columns.Add("BarcodeProductType_2", GetType(Int32))
        dtResult.Columns.Add("BarcodeProductTypeName_2", GetType(String))
        dtResult.Columns.Add("SupplierName_2", GetType(String))
        dtResult.Columns.Add("SupplierInfo_2", GetType(String))
        dtResult.Columns.Add("CompanyName_2", GetType(String))
        dtResult.Columns.Add("CompanyAddress_2", GetType(String))
        dtResult.Columns.Add("ProductTypeText_2", GetType(String))
        dtResult.Columns.Add("BarcodeAmount_2", GetType(String))
        dtResult.Columns.Add("BarcodeUnit_2", GetType(String))
        dtResult.Columns.Add("BarcodeReferenceNumber_2", GetType(String))
        dtResult.Columns.Add("DocumentNumber_2", GetType(String))
        dtResult.Columns.Add("LotNumber_2", GetType(String))

        dtResult.Columns.Add("NewBarcode_2", GetType(Byte()))
        dtResult.Columns.Add("NewBarcode2_2", GetType(Byte()))

        Dim dtBarcodeDetail As New DataTable
        Dim strSQL As String = ""

        ' Set once here; only CodeText changes for each label below.
        barcode.SymbologyType = SymbologyType.Code39C

        ' The name is put straight into SQL, so it must begin with "dummy". Anything else throws
        ' before any query runs, and the drop at the end is never reached.
        If Not dummyTabaleBarcodeInfo Like "dummy*" Then
            Throw New ArgumentException("Not a dummy table.", "dummyTabaleBarcodeInfo")
        End If
        ' Backtick-quotes the name for MySQL and doubles any embedded backtick, so the whole name
        ' reads as one identifier; for example dummy_a`b becomes `dummy_a``b`.
        Dim safeTableName As String = "`" & Replace(dummyTabaleBarcodeInfo, "`", "``") & "`"

        ' The LEFT JOIN to barcodedetail is followed by INNER JOINs on b.ProductID. A temp row
        ' therefore survives only when it has barcode detail for a non-deleted product with a
        ' SaleMode 1 price, while supplier and company data stay optional. SELECT * returns the
        ' columns of all joined tables, and the loop reads them by name.
        strSQL = "SELECT * FROM " & safeTableName & " m LEFT JOIN barcodedetail b ON m.MaterialID=b.MaterialID INNER JOIN products p " & _
                 " ON b.ProductID=p.ProductID AND p.Deleted=0 " & _
                 " INNER JOIN productprice pr ON p.ProductID=pr.ProductID AND pr.SaleMode=1 " & _
                 " LEFT JOIN barcodesupplierinfo bs ON b.ProductSupplierID=bs.BarcodeSupplierID " & _
                 " LEFT JOIN companyprofile cp ON b.CompanyID=cp.CompanyID"

        dtBarcodeDetail = objDB.List(strSQL, objCnn)
        '--------------------------------------------------------------------------------------
        Dim columNo As Integer = 1
        Dim isdup As Boolean = False
        Dim rowNo As Integer = 0
        ' With no joined rows, the dataset still gets the empty table and the report is exported
        ' without labels.
        If dtBarcodeDetail.Rows.Count > 0 Then
            For idx As Integer = 0 To dtBarcodeDetail.Rows.Count - 1
                rowNo = idx + 1
                Dim curqty As Integer = 0

                ' qty sets the number of labels for this source row; zero or a negative value
                ' gives none. A null qty fails the conversion to Integer and ends in Page_Load's
                ' Catch.
                curqty = dtBarcodeDetail.Rows(idx).Item("qty")

                ' One iteration per printed label.
                For i As Integer = 1 To curqty

                    ' rowResult carries over between iterations, and between source rows, while a
                    ' left half waits for its right half.
                    If isdup = False Then
                        rowResult = dtResult.NewRow()
                    End If
                    If columNo = 1 Then

                        ' Each text field copies the source value, or an empty string when it is
                        ' null, so these string columns never hold DBNull.
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductID")) Then
                            rowResult.Item("ProductID") = dtBarcodeDetail.Rows(idx).Item("ProductID")
                        Else
                            rowResult.Item("ProductID") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("MaterialID")) Then
                            rowResult.Item("MaterialID") = dtBarcodeDetail.Rows(idx).Item("MaterialID")
                        Else
                            rowResult.Item("MaterialID") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductSupplierID")) Then
                            rowResult.Item("ProductSupplierID") = dtBarcodeDetail.Rows(idx).Item("ProductSupplierID")
                        Else
                            rowResult.Item("ProductSupplierID") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyID")) Then
                            rowResult.Item("CompanyID") = dtBarcodeDetail.Rows(idx).Item("CompanyID")
                        Else
                            rowResult.Item("CompanyID") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductCode")) Then
                            rowResult.Item("ProductCode") = dtBarcodeDetail.Rows(idx).Item("ProductCode")
                        Else
                            rowResult.Item("ProductCode") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductName1")) Then
                            rowResult.Item("ProductName1") = dtBarcodeDetail.Rows(idx).Item("ProductName1")
                        Else
                            rowResult.Item("ProductName1") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductName2")) Then
                            rowResult.Item("ProductName2") = dtBarcodeDetail.Rows(idx).Item("ProductName2")
                        Else
                            rowResult.Item("ProductName2") = ""
                        End If

                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductBarcode")) Then
                            Dim Barcode_str As String = ""
                            Dim Barcode_strByte As String = ""
                            Dim Barcode_strAddOn As String = ""
                            Barcode_str = dtBarcodeDetail.Rows(idx).Item("ProductBarcode")
                            ' Left keeps at most the first 12 characters and returns shorter
                            ' values whole. That prefix goes to GenBarcode.EAN13, whose result
                            ' fills ProductBarcode.
                            Barcode_str = Left(Barcode_str, 12)
                            Barcode_strByte = GenBarcode.EAN13(Barcode_str)
                            Barcode_strAddOn = GenBarcode.barcodeAddOn("")
                            rowResult.Item("ProductBarcode") = Barcode_strByte
                            ' The full stored value, not the 12-character prefix, is drawn by the
                            ' shared renderer, and the same byte array fills both image columns.
                            ' When the barcode is null, the image columns stay DBNull.
                            barcode.CodeText = dtBarcodeDetail.Rows(idx).Item("ProductBarcode")
                            Dim _barcodeAsBytes As Byte() = barcode.drawBarcodeAsBytes
                            rowResult.Item("NewBarcode") = _barcodeAsBytes
                            rowResult.Item("NewBarcode2") = _barcodeAsBytes
                        Else
                            rowResult.Item("ProductBarcode") = ""
                        End If

                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductPrice")) Then
                            ' Formats with grouping and two decimals: 1234.5 becomes "1,234.50"
                            ' under a culture with comma grouping and a period decimal, and the
                            ' separators follow the current culture.
                            rowResult.Item("ProductPrice") = Format(dtBarcodeDetail.Rows(idx).Item("ProductPrice"), "#,##0.00")
                        Else
                            rowResult.Item("ProductPrice") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("BarcodeProductType")) Then
                            rowResult.Item("BarcodeProductType") = dtBarcodeDetail.Rows(idx).Item("BarcodeProductType")
                        Else
                            ' This integer column takes DBNull rather than an empty string, since
                            ' "" cannot be stored in an Int32 column.
                            rowResult.Item("BarcodeProductType") = DBNull.Value
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("BarcodeProductTypeName")) Then
                            rowResult.Item("BarcodeProductTypeName") = dtBarcodeDetail.Rows(idx).Item("BarcodeProductTypeName")
                        Else
                            rowResult.Item("BarcodeProductTypeName") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("SupplierName")) Then
                            rowResult.Item("SupplierName") = dtBarcodeDetail.Rows(idx).Item("SupplierName")
                        Else
                            rowResult.Item("SupplierName") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("SupplierInfo")) Then
                            rowResult.Item("SupplierInfo") = dtBarcodeDetail.Rows(idx).Item("SupplierInfo")
                        Else
                            rowResult.Item("SupplierInfo") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyName")) Then
                            rowResult.Item("CompanyName") = dtBarcodeDetail.Rows(idx).Item("CompanyName")
                        Else
                            rowResult.Item("CompanyName") = ""
                        End If
                        ' Address parts are joined by single spaces: Address1 as stored, Address2
                        ' and City with every space removed, then the fixed suffix, then Zipcode.
                        ' For example "12 Main Rd", "Soi 5", a null city and 10110 give "12 Main
                        ' Rd Soi5", then the suffix, then 10110.
                        Dim address As String = ""
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyAddress1")) Then
                            address = address & dtBarcodeDetail.Rows(idx).Item("CompanyAddress1")
                        Else
                            address = address & ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyAddress2")) Then
                            address = address & " " & dtBarcodeDetail.Rows(idx).Item("CompanyAddress2").ToString.Replace(" ", "")
                        Else
                            address = address & ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyCity")) Then
                            address = address & " " & dtBarcodeDetail.Rows(idx).Item("CompanyCity").ToString.Replace(" ", "")
                        Else
                            address = address & ""
                        End If
                        ' The suffix is always appended, even when every other address part is
                        ' null, so the built address is never empty.
                        address = address & " กทม."
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyZipcode")) Then
                            address = address & " " & dtBarcodeDetail.Rows(idx).Item("CompanyZipcode")
                        Else
                            address = address & ""
                        End If

                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyAddress1")) Then
                            rowResult.Item("CompanyAddress") = address
                        Else
                            rowResult.Item("CompanyAddress") = ""
                        End If
                        ' This last assignment settles the value: CompanyAddress holds the built
                        ' string whichever branch ran above.
                        rowResult.Item("CompanyAddress") = address

                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductTypeText")) Then
                            rowResult.Item("ProductTypeText") = dtBarcodeDetail.Rows(idx).Item("ProductTypeText")
                        Else
                            rowResult.Item("ProductTypeText") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("BarcodeAmount")) Then
                            rowResult.Item("BarcodeAmount") = dtBarcodeDetail.Rows(idx).Item("BarcodeAmount")
                        Else
                            rowResult.Item("BarcodeAmount") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("BarcodeUnit")) Then
                            rowResult.Item("BarcodeUnit") = dtBarcodeDetail.Rows(idx).Item("BarcodeUnit")
                        Else
                            rowResult.Item("BarcodeUnit") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("BarcodeReferenceNumber")) Then
                            rowResult.Item("BarcodeReferenceNumber") = dtBarcodeDetail.Rows(idx).Item("BarcodeReferenceNumber")
                        Else
                            rowResult.Item("BarcodeReferenceNumber") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("DocumentNumber")) Then
                            rowResult.Item("DocumentNumber") = dtBarcodeDetail.Rows(idx).Item("DocumentNumber")
                        Else
                            rowResult.Item("DocumentNumber") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("DocumentLOT")) Then
                            ' The source column DocumentLOT feeds LotNumber.
                            rowResult.Item("LotNumber") = dtBarcodeDetail.Rows(idx).Item("DocumentLOT")
                        Else
                            rowResult.Item("LotNumber") = ""
                        End If

                        ' A left-half row is added here only when this is the final label of the
                        ' final source row, which leaves that row with an empty right half.
                        ' Otherwise the row is added later, when its right half is filled.
                        If i = 1 Then
                            If i = curqty AndAlso rowNo = dtBarcodeDetail.Rows.Count Then
                                dtResult.Rows.Add(rowResult)
                            End If
                        ElseIf i = curqty Then
                            If (rowNo = dtBarcodeDetail.Rows.Count) Then
                                dtResult.Rows.Add(rowResult)
                            End If
                        Else
                            If isdup = True Then
                                dtResult.Rows.Add(rowResult)
                            End If
                        End If

                        ' Marks the row as half-filled, so the next label, even one from the next
                        ' source row, reuses rowResult instead of starting a new row.
                        columNo = 2
                        isdup = True
                    Else
                        ' Right half: the same mapping as the left half, written into the _2
                        ' columns of the same rowResult.
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductID")) Then
                            rowResult.Item("ProductID_2") = dtBarcodeDetail.Rows(idx).Item("ProductID")
                        Else
                            rowResult.Item("ProductID_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("MaterialID")) Then
                            rowResult.Item("MaterialID_2") = dtBarcodeDetail.Rows(idx).Item("MaterialID")
                        Else
                            rowResult.Item("MaterialID_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductSupplierID")) Then
                            rowResult.Item("ProductSupplierID_2") = dtBarcodeDetail.Rows(idx).Item("ProductSupplierID")
                        Else
                            rowResult.Item("ProductSupplierID_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyID")) Then
                            rowResult.Item("CompanyID_2") = dtBarcodeDetail.Rows(idx).Item("CompanyID")
                        Else
                            rowResult.Item("CompanyID_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductCode")) Then
                            rowResult.Item("ProductCode_2") = dtBarcodeDetail.Rows(idx).Item("ProductCode")
                        Else
                            rowResult.Item("ProductCode_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductName1")) Then
                            rowResult.Item("ProductName1_2") = dtBarcodeDetail.Rows(idx).Item("ProductName1")
                        Else
                            rowResult.Item("ProductName1_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductName2")) Then
                            rowResult.Item("ProductName2_2") = dtBarcodeDetail.Rows(idx).Item("ProductName2")
                        Else
                            rowResult.Item("ProductName2_2") = ""
                        End If


                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductBarcode")) Then
                            Dim Barcode_str As String = ""
                            Dim Barcode_strByte As String = ""
                            Barcode_str = dtBarcodeDetail.Rows(idx).Item("ProductBarcode")
                            Barcode_str = Left(Barcode_str, 12)
                            Barcode_strByte = GenBarcode.EAN13(Barcode_str)
                            rowResult.Item("ProductBarcode_2") = Barcode_strByte
                            barcode.CodeText = dtBarcodeDetail.Rows(idx).Item("ProductBarcode")
                            Dim _barcodeAsBytes As Byte() = barcode.drawBarcodeAsBytes
                            rowResult.Item("NewBarcode_2") = _barcodeAsBytes
                            rowResult.Item("NewBarcode2_2") = _barcodeAsBytes
                        Else
                            rowResult.Item("ProductBarcode_2") = ""
                        End If

                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductPrice")) Then
                            rowResult.Item("ProductPrice_2") = Format(dtBarcodeDetail.Rows(idx).Item("ProductPrice"), "#,##0.00")
                        Else
                            rowResult.Item("ProductPrice_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("BarcodeProductType")) Then
                            rowResult.Item("BarcodeProductType_2") = dtBarcodeDetail.Rows(idx).Item("BarcodeProductType")
                        Else
                            rowResult.Item("BarcodeProductType_2") = DBNull.Value
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("BarcodeProductTypeName")) Then
                            rowResult.Item("BarcodeProductTypeName_2") = dtBarcodeDetail.Rows(idx).Item("BarcodeProductTypeName")
                        Else
                            rowResult.Item("BarcodeProductTypeName_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("SupplierName")) Then
                            rowResult.Item("SupplierName_2") = dtBarcodeDetail.Rows(idx).Item("SupplierName")
                        Else
                            rowResult.Item("SupplierName_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("SupplierInfo")) Then
                            rowResult.Item("SupplierInfo_2") = dtBarcodeDetail.Rows(idx).Item("SupplierInfo")
                        Else
                            rowResult.Item("SupplierInfo_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyName")) Then
                            rowResult.Item("CompanyName_2") = dtBarcodeDetail.Rows(idx).Item("CompanyName")
                        Else
                            rowResult.Item("CompanyName_2") = ""
                        End If
                        Dim address As String = ""
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyAddress1")) Then
                            ' Unlike the left half, Address1 here also has all its spaces removed,
                            ' so the two labels in a row may show it differently.
                            address = address & dtBarcodeDetail.Rows(idx).Item("CompanyAddress1").ToString.Replace(" ", "")
                        Else
                            address = address & ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyAddress2")) Then
                            address = address & " " & dtBarcodeDetail.Rows(idx).Item("CompanyAddress2").ToString.Replace(" ", "")
                        Else
                            address = address & ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyCity")) Then
                            address = address & " " & dtBarcodeDetail.Rows(idx).Item("CompanyCity").ToString.Replace(" ", "")
                        Else
                            address = address & ""
                        End If
                        address = address & " กทม."
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("CompanyZipcode")) Then
                            address = address & " " & dtBarcodeDetail.Rows(idx).Item("CompanyZipcode")
                        Else
                            address = address & ""
                        End If

                        rowResult.Item("CompanyAddress_2") = address
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("ProductTypeText")) Then
                            rowResult.Item("ProductTypeText_2") = dtBarcodeDetail.Rows(idx).Item("ProductTypeText")
                        Else
                            rowResult.Item("ProductTypeText_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("BarcodeAmount")) Then
                            rowResult.Item("BarcodeAmount_2") = dtBarcodeDetail.Rows(idx).Item("BarcodeAmount")
                        Else
                            rowResult.Item("BarcodeAmount_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("BarcodeUnit")) Then
                            rowResult.Item("BarcodeUnit_2") = dtBarcodeDetail.Rows(idx).Item("BarcodeUnit")
                        Else
                            rowResult.Item("BarcodeUnit_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("BarcodeReferenceNumber")) Then
                            rowResult.Item("BarcodeReferenceNumber_2") = dtBarcodeDetail.Rows(idx).Item("BarcodeReferenceNumber")
                        Else
                            rowResult.Item("BarcodeReferenceNumber_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("DocumentNumber")) Then
                            rowResult.Item("DocumentNumber_2") = ""
                        Else
                            rowResult.Item("DocumentNumber_2") = ""
                        End If
                        If Not IsDBNull(dtBarcodeDetail.Rows(idx).Item("DocumentLOT")) Then
                            rowResult.Item("LotNumber_2") = dtBarcodeDetail.Rows(idx).Item("DocumentLOT")
                        Else
                            rowResult.Item("LotNumber_2") = ""
                        End If

                        ' Filling the right half always adds the row, so every output row except
                        ' possibly the last carries two labels.
                        dtResult.Rows.Add(rowResult)

                        ' Reset so the next label starts a fresh row on the left.
                        columNo = 1
                        isdup = False
                    End If

                Next
            Next
        End If
        '--------------------------------------------------------------------------------------

        result.Tables.Add(dtResult)

        '--------------Delete Dummytable ---------------------
        Try
            ' Drops the temporary table after it has been read. This runs only if the query and
            ' row building succeed, and any error from the drop is swallowed so it cannot stop the
            ' export.
            objDB.sqlExecute("DROP TABLE " & safeTableName & ";", objCnn)
        Catch ex As Exception

        End Try
        '----------------------------------------------------


        '//---------------------------Data Main-------------------------------//
        GenarateDataset = result
    End Function

    ''' <summary>
    ''' Closes the connection at the end of the page life cycle, including after Page_Load's Catch
    ''' has run.
    ''' </summary>
    Protected Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub
End Class
