' Stand-in for the Crystal Reports runtime, a report renderer that can't be had here: only the members
' the page calls. Export writes a plain PDF that lists each row of the data source's table, no layout.
Namespace CrystalDecisions.Shared
    Public Enum ExportDestinationType
        DiskFile = 1
    End Enum

    Public Enum ExportFormatType
        PortableDocFormat = 5
    End Enum

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    Public Class PdfRtfWordFormatOptions
    End Class

    Public Class ExportOptions
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportFormatType As ExportFormatType
        Public Property DestinationOptions As Object
        Public Property FormatOptions As Object
    End Class
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class PrintOptions
        Public Property PaperSize As Integer
    End Class

    Public Class ReportDocument
        Inherits System.ComponentModel.Component
        Private dataSource As DataSet
        Public ReadOnly Property PrintOptions As New PrintOptions
        Public ReadOnly Property ExportOptions As New CrystalDecisions.Shared.ExportOptions

        ''' <summary>
        ''' Unlike the Crystal Reports runtime, which loads the report layout from the file, this
        ''' stub only checks that the file exists and reads nothing from it.
        ''' </summary>
        Public Sub Load(ByVal filename As String)
            If Not File.Exists(filename) Then Throw New FileNotFoundException("Load report failed.", filename)
        End Sub

        Public Sub SetDataSource(ByVal dataSet As DataSet)
            dataSource = dataSet
        End Sub

        Public Sub Close()
            dataSource = Nothing
        End Sub

        ''' <summary>
        ''' Ignores ExportFormatType and ExportDestinationType and always writes a PDF to
        ''' DiskFileName, whereas Crystal Reports honours the chosen format and destination. It
        ''' reads table 0 of the data source directly, so SetDataSource must come first.
        ''' </summary>
        Public Sub Export(ByVal options As CrystalDecisions.Shared.ExportOptions)
            Dim lines As New List(Of String)
            Dim table As DataTable = dataSource.Tables(0)
            For r As Integer = 0 To table.Rows.Count - 1
                lines.Add("Row " & r + 1)
                For Each col As DataColumn In table.Columns
                    Dim value As Object = table.Rows(r)(col)
                    lines.Add(col.ColumnName & ": " & If(TypeOf value Is Byte(), CType(value, Byte()).Length & " bytes", value.ToString()))
                Next
            Next
            WritePdf(CType(options.DestinationOptions, CrystalDecisions.Shared.DiskFileDestinationOptions).DiskFileName, lines)
        End Sub

        ' One page of Helvetica text for each 60 lines; characters outside Latin-1 become '?'.
        Private Shared Sub WritePdf(ByVal path As String, ByVal lines As List(Of String))
            Dim pages As Integer = Math.Max(1, (lines.Count + 59) \ 60)
            Dim objects As New List(Of String)
            objects.Add("<< /Type /Catalog /Pages 2 0 R >>")
            Dim kids As New StringBuilder
            For p As Integer = 0 To pages - 1
                kids.Append(4 + 2 * p & " 0 R ")
            Next
            objects.Add("<< /Type /Pages /Kids [" & kids.ToString() & "] /Count " & pages & " >>")
            objects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            For p As Integer = 0 To pages - 1
                Dim text As New StringBuilder("BT /F1 9 Tf 12 TL 40 800 Td" & vbLf)
                For i As Integer = p * 60 To Math.Min(lines.Count, (p + 1) * 60) - 1
                    Dim line As New StringBuilder
                    For Each c As Char In lines(i)
                        line.Append(If(c = "("c OrElse c = ")"c OrElse c = "\"c, "\" & c, If(AscW(c) > 255, "?", c)))
                    Next
                    text.Append("(" & line.ToString() & ") ' " & vbLf)
                Next
                text.Append("ET")
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & 5 + 2 * p & " 0 R >>")
                objects.Add("<< /Length " & text.Length & " >>" & vbLf & "stream" & vbLf & text.ToString() & vbLf & "endstream")
            Next
            Dim latin1 As Encoding = Encoding.GetEncoding(28591)
            Using pdf As New MemoryStream
                Dim offsets As New List(Of Long)
                Dim write = Sub(s As String)
                                Dim bytes As Byte() = latin1.GetBytes(s)
                                pdf.Write(bytes, 0, bytes.Length)
                            End Sub
                write("%PDF-1.4" & vbLf)
                For i As Integer = 0 To objects.Count - 1
                    offsets.Add(pdf.Position)
                    write(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
                Next
                Dim xref As Long = pdf.Position
                write("xref" & vbLf & "0 " & objects.Count + 1 & vbLf & "0000000000 65535 f " & vbLf)
                For Each offset As Long In offsets
                    write(offset.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                write("trailer" & vbLf & "<< /Size " & objects.Count + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
                File.WriteAllBytes(path, pdf.ToArray())
            End Using
        End Sub
    End Class
End Namespace

Namespace CrystalDecisions.Web
    Public Class CrystalReportViewer
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
