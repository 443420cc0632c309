' Prints delivery labels for a sales order or a customer order by filling a report XML template
' with the order's data and sending one page per copy to a named printer.
' PrintSalesOrderDeliveryLabels fetches the template and data through clsPrinting.GetPrintingData.
' GetPageXML then substitutes %Column% placeholders from the first data row, and the caller fills
' the copy-count and page-number placeholders before printing. Errors are reported through
' typConnection.chlHandler rather than thrown.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Text
Imports System.Web

Public Class clsSalesOrderDelivLabelPrint
    Public Shared Sub PrintSalesOrderDeliveryLabels(ByVal lSalesOrderID As Long, ByVal iNumCopies As Integer, ByVal sPrinterName As String, ByVal bIsCustomerOrder As Boolean, ByVal typConnection As clsConnectionVars)
        Try

            Dim dtsPrintData As DataSet = Nothing
            Dim sReportXML As String = ""
            Dim ParameterFieldArray As Hashtable = New Hashtable()
            Dim DisplayFieldArray As Hashtable = New Hashtable()
            Dim PS As System.Drawing.Printing.PrinterSettings
            Dim objPrintPreview As Print_Preview.PrintPreview = New Print_Preview.PrintPreview(False)

            Dim Pages As List(Of String) = New List(Of String)
            Dim sModifiedXML As String = ""
            'retrieve printing data
            If bIsCustomerOrder Then
                ' Customer orders use the CustomerOrdDeliveryLabel report with a %CustomerOrderID%
                ' placeholder, and other orders use SalesDeliveryLabel with %SalesOrderID%.
                DisplayFieldArray("%CustomerOrderID%") = lSalesOrderID
                clsPrinting.GetPrintingData("CustomerOrdDeliveryLabel", dtsPrintData, sReportXML, ParameterFieldArray, typConnection, DisplayFieldArray, 0)
            Else
                DisplayFieldArray("%SalesOrderID%") = lSalesOrderID
                clsPrinting.GetPrintingData("SalesDeliveryLabel", dtsPrintData, sReportXML, ParameterFieldArray, typConnection, DisplayFieldArray, 0)
            End If

            ' With no template there is nothing to fill, so the method returns without printing.
            If sReportXML = "" Then Exit Sub

            PS = New System.Drawing.Printing.PrinterSettings

            'get relevant printer
            PS.PrinterName = sPrinterName

            'generate report pages
            sModifiedXML = GetPageXML(sReportXML, dtsPrintData, typConnection)
            ' GetPageXML returns an empty string after any failure, including a query with no
            ' rows, and then nothing is printed.
            If sModifiedXML = "" Then Exit Sub
            sModifiedXML = sModifiedXML.Replace("%NumLabels%", CStr(iNumCopies))
            ' For 3 copies, %NumLabels% becomes 3 on every page and %PageNo% becomes 1, 2 and 3,
            ' giving three pages. A count of 0 or less builds no pages.
            For i As Integer = 1 To iNumCopies
                Pages.Add(sModifiedXML.Replace("%PageNo%", CStr(i)))
            Next
            'print labels
            objPrintPreview.PrintToPrinter(Pages.ToArray(), typConnection.chlHandler.ApplicationObject, PS, ParameterFieldArray)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only row 0 of the first table is used. Each column's value, formatted by its type, replaces
    ''' every %ColumnName% occurrence in the template.
    ''' </summary>
    Private Shared Function GetPageXML(ByVal sReportXML As String, ByVal dtsPrintData As DataSet, ByVal typConnection As clsConnectionVars) As String
        Try

            Dim sXML As StringBuilder = New StringBuilder(sReportXML)
            Dim sFieldValue As String = ""

            With dtsPrintData
                ' Values are HTML-encoded before substitution so that characters such as & and <
                ' in the data do not break the XML.
                For i As Integer = 0 To .Tables(0).Columns.Count - 1
                    Select Case .Tables(0).Columns.Item(i).DataType.Name

                        Case "Double", "Single", "Decimal"
                            Dim dblValue As Decimal = 0
                            ' A null number prints as a formatted zero.
                            If Not IsDBNull(.Tables(0).Rows(0).Item(i)) Then dblValue = CDec(.Tables(0).Rows(0).Item(i))
                            sFieldValue = typConnection.mlpProcessor.FormatNumber(dblValue, "Decimal")

                        Case "Int16", "Int32", "Int64"
                            Dim intValue As Long = 0
                            ' CLng holds the full Int64 range, so large values do not overflow.
                            If Not IsDBNull(.Tables(0).Rows(0).Item(i)) Then intValue = CLng(.Tables(0).Rows(0).Item(i))
                            sFieldValue = intValue.ToString

                        Case "DateTime"
                            Dim dtValue As DateTime
                            ' A null date becomes the default DateTime before formatting, so it
                            ' prints as that date rather than blank.
                            If IsDBNull(.Tables(0).Rows(0).Item(i)) Then dtValue = New DateTime Else dtValue = CDate(.Tables(0).Rows(0).Item(i))
                            sFieldValue = typConnection.mlpProcessor.FormatDate(dtValue, "DATE_Short")

                        Case Else
                            ' Other types, strings included, use ToString, and a null gives an
                            ' empty string.
                            sFieldValue = .Tables(0).Rows(0).Item(i).ToString

                    End Select

                    'replace xml repository fields with actual values
                    sXML.Replace("%" & .Tables(0).Columns(i).ColumnName & "%", HttpUtility.HtmlEncode(sFieldValue))
                Next
            End With

            Return sXML.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
End Class
