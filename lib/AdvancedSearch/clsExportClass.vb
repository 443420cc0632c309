Imports System.IO
Imports System.Text

''' <summary>Writes the rows a grid shows to a file.</summary>
Public Class clsExportClass
    ''' <summary>
    ''' Writes the grid's rows to sFileName as comma-separated values, with a header line of the
    ''' column names when bIncludeHeader is set. Text is quoted when bQuoteText is set (and always when
    ''' it holds a comma, quote or line break); bAppend adds to an existing file.
    ''' </summary>
    Public Shared Sub ExportFileCommaDelimited(ByVal grdGrid As DataGrid, ByVal sFileName As String, ByVal bIncludeHeader As Boolean, ByVal bQuoteText As Boolean, ByVal bAppend As Boolean)
        Dim tbl As DataTable = Nothing
        Dim rows As IEnumerable = Nothing
        If TypeOf grdGrid.DataSource Is DataView Then
            tbl = CType(grdGrid.DataSource, DataView).Table
            rows = CType(grdGrid.DataSource, DataView)
        ElseIf TypeOf grdGrid.DataSource Is DataTable Then
            tbl = CType(grdGrid.DataSource, DataTable)
            rows = tbl.DefaultView
        ElseIf TypeOf grdGrid.DataSource Is DataSet Then
            tbl = CType(grdGrid.DataSource, DataSet).Tables(0)
            rows = tbl.DefaultView
        End If
        If tbl Is Nothing Then Return

        Using sw As New StreamWriter(sFileName, bAppend, Encoding.UTF8)
            If bIncludeHeader Then
                Dim names As New List(Of String)
                For Each col As DataColumn In tbl.Columns
                    names.Add(CsvField(col.ColumnName, bQuoteText))
                Next
                sw.WriteLine(String.Join(",", names))
            End If
            For Each drv As DataRowView In rows
                Dim fields As New List(Of String)
                For Each col As DataColumn In tbl.Columns
                    Dim v = drv(col.ColumnName)
                    fields.Add(If(v Is DBNull.Value, "", CsvField(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), bQuoteText AndAlso col.DataType Is GetType(String))))
                Next
                sw.WriteLine(String.Join(",", fields))
            Next
        End Using
    End Sub

    Private Shared Function CsvField(sValue As String, bQuote As Boolean) As String
        If bQuote OrElse sValue.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & sValue.Replace("""", """""") & """"
        End If
        Return sValue
    End Function
End Class
