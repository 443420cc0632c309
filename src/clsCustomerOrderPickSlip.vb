' Builds customer-order picking slips and despatch dockets as page-markup strings, using layout
' templates held in a parameter library, then previews them, prints them or saves them as PDF.
' Each public shared entry point loads the order and creates an instance, and the private
' constructor loads the layouts, order lines, bin rows and dangerous-goods (DG) data. The entry
' point then calls PrintDocument, which fills pages with header, lines and footer until no lines
' remain, then appends landscape DG pages. Pagination state lives in instance fields (line and
' batch counters, more-to-come and continued flags, current page height), which the line renderers
' read and advance so that each new page resumes where the previous one stopped. Layout hashtables
' and the alternate-layout lookup chain are Shared, so they are cached across instances and
' reloaded when the language changes or their parameters were updated. The batch methods join the
' pages of several orders into one print job.
Imports DBConnector

Public Class clsCustomerOrderPickSlip

#Region "Attributes"

    ''' <summary>
    ''' Page Height for printing
    ''' </summary>
    ''' <remarks></remarks>
    Private Const dPageHeight As Double = 297

    ''' <summary>
    ''' DG Page Height for printing
    ''' </summary>
    ''' <remarks></remarks>
    Private Const dLandscapePageHeight As Double = 210

    ''' <summary>
    ''' The hashtable of formats printed on the customer order
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _hstCustOrderFormats As Hashtable

    ''' <summary>
    ''' The hashstable of formats used for the entire document
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _hstStandardFormats As Hashtable

    ''' <summary>
    ''' The date and time the document formats were last updated 
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _dteLastUpdated As Date

    ''' <summary>
    ''' The language ID of the standard formats
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _lLastLanguageID As Long

    ''' <summary>
    ''' The hashtables for various layouts
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _hstAlternativeFormats As Hashtable

    ''' <summary>
    ''' The date and time the alternate document formats were last updated 
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _dteAltLastUpdated As Date

    ''' <summary>
    ''' The language ID of the alternate layouts
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _lAltLastLanguageID As Long

    ''' <summary>
    ''' The print field used to choose an alternate layout
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _typPrintField As ManageParameters.cls_Param

    ''' <summary>
    ''' The variable is used to store the link between "ALT_CUSTOMERORDER_FORMAT_LINK" and the print field
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _typAltFormatLink As ManageParameters.cls_Param

    ''' <summary>
    ''' The alternate customer order format
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _typAltFormat As ManageParameters.cls_Param

    ''' <summary>
    ''' The Alternate Print Field ID
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _lAltFieldID As Long

    ''' <summary>
    ''' The Alternate Format ID
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _lAltFormatID As Long

    ''' <summary>
    ''' The Format Parameter
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _sFormatName As String

    ''' <summary>
    ''' The page being assembled. PrintDocument replaces it with a new builder each time a page is
    ''' moved into _sPages. After the pages are built, it is reused as a scratch builder for
    ''' placeholder substitution on finished pages.
    ''' </summary>
    Private _stbCurrentPage As New System.Text.StringBuilder

    ''' <summary>
    ''' Finished page markup, one string per page. It grows one slot at a time with ReDim Preserve,
    ''' receives DG pages and despatch copies after the main pages, and is what PrintDocument
    ''' returns.
    ''' </summary>
    Private _sPages() As String

    ''' <summary>
    ''' Pages started in the current build loop. Zero means the loop is on its first pass, so there
    ''' is no earlier page to flush. It is reset to zero before the DG pages are built.
    ''' </summary>
    Private _iPageNumber As Integer

    Private _lCurrentID As Long

    ''' <summary>
    ''' Index of the next order line, bin row or DG row to render. The line renderers use this field
    ''' as their For loop variable, so its value survives between page passes and the next page
    ''' resumes at the row that did not fit. After a loop completes it equals the row count, so a
    ''' later call renders no rows.
    ''' </summary>
    Private _iLineCounter As Integer

    ''' <summary>
    ''' Index of the next bin/batch row within the current order line. It keeps its value when a
    ''' page breaks mid-line and is reset to zero only after every row of that line has fitted.
    ''' </summary>
    Private _iBatchLineCounter As Integer

    ''' <summary>
    ''' Set when a page breaks part-way through an order line. On the next page the repeated product
    ''' line shows the translated continued text instead of quantities, and the flag is cleared
    ''' there. While it is set, the line's quantities are not added to the running totals, so each
    ''' line is counted once.
    ''' </summary>
    Private _bLineContinued As Boolean

    ''' <summary>
    ''' Set by a line renderer when the remaining space ran out. PrintDocument keeps building pages
    ''' while it is true.
    ''' </summary>
    Private _bMoreToCome As Boolean

    ''' <summary>
    ''' Shared across instances. Entry points set it, but GetCustOrderHeader recomputes it from the
    ''' order's print counts before the %Reprint% text is chosen. The DG header then reads the value
    ''' left by that recomputation.
    ''' </summary>
    Private Shared _bReprinted As Boolean

    ''' <summary>
    ''' Vertical space already used on the current page. Line renderers use it as the starting Y
    ''' position, and it is zeroed whenever a new page starts.
    ''' </summary>
    Private _iCurrPageHeight As Integer

    Private _typCustomerOrder As cls_CustomerOrder

    Private _decCurTotal As Decimal

    Private _decGSTTotal As Decimal

    ''' <summary>
    ''' Running product totals built up line by line across pages. A footer built before the last
    ''' line shows only the lines rendered so far, while the line summary shows the complete totals.
    ''' </summary>
    Private _decProductVolumeTotal As Decimal

    Private _decProductWeightTotal As Decimal

    Private _decProductMinFillWeightTotal As Decimal = 0

    Private _decQtyTotal As Decimal

    Private _lLastLineID As Long

    ''' <summary>
    ''' Image name to image map. GetPrintingImages fills it from references in page markup, and
    ''' PrintDocument adds the logo and barcodes. It goes to the preview, printer or PDF output
    ''' together with the pages.
    ''' </summary>
    Private _hstImages As New Hashtable()

    ''' <summary>
    ''' Acccess the images built in this performance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Images() As Hashtable
        Get
            ' The batch methods read this after PrintDocument so the images can travel with the
            ' combined page list.
            Return _hstImages
        End Get
    End Property

    ''' <summary>
    ''' The company info
    ''' </summary>
    ''' <remarks></remarks>
    Private _typCompanyInfo As cls_CompanyInfo

    ''' <summary>
    ''' The order lines
    ''' </summary>
    ''' <remarks></remarks>
    Private _dtsOrderLines As DataSet

    ''' <summary>
    ''' The order bin details
    ''' </summary>
    ''' <remarks></remarks>
    Private _dtvBinDetails As DataView

    ''' <summary>
    ''' The order DG details (by product)
    ''' </summary>
    ''' <remarks></remarks>
    Private _dtvDGData As DataView

    ''' <summary>
    ''' The order DG details (grouped by 'printout')
    ''' </summary>
    ''' <remarks></remarks>
    Private _dtvDGDataGroupByPrintOut As DataView

    ''' <summary>
    ''' Indicates whether the document is a pick slip or despatch docket
    ''' </summary>
    ''' <remarks></remarks>
    Private _bDespatchDocket As Boolean

    ''' <summary>
    ''' Customer order default values
    ''' </summary>
    ''' <remarks></remarks>
    Private _typCustOrderDefaultValueVar As clsDefaultValueVar

    ''' <summary>
    ''' Product batches
    ''' </summary>
    ''' <remarks></remarks>
    Private _dtvProductBatches As DataView

    ''' <summary>
    ''' Image bytes from the first order line that carries ImageContent. Every later line with an
    ''' image must carry identical bytes, or the line renderer returns an error. For despatch
    ''' dockets these bytes replace the debtor logo.
    ''' </summary>
    Private _bytProductImage() As Byte = Nothing

    ''' <summary>
    ''' The text to put on the document indicating whether the lines are continued
    ''' </summary>
    ''' <remarks></remarks>
    Private _sContinued As String

    ''' <summary>
    ''' Indicates whether this is a despatch
    ''' </summary>
    ''' <remarks></remarks>
    Private _sDespatchCopy As String

#End Region

#Region "Properties"

    ''' <summary>
    ''' Indicates whether the document is a pick slip or despatch docket
    ''' </summary>
    ''' <remarks></remarks>
    Public WriteOnly Property IsDespatch() As Boolean
        Set(ByVal bValue As Boolean)
            ' Must be set before PrintDocument, because the header, column, footer and line
            ' renderers all branch on it.
            _bDespatchDocket = bValue
        End Set
    End Property

    ''' <summary>
    ''' Indicates whether this is a despatch copy
    ''' </summary>
    ''' <remarks></remarks>
    Public WriteOnly Property DespatchCopy() As String
        Set(ByVal value As String)
            ' ProcessDespatchDuplicates overwrites this with each translated copy name while it
            ' labels the despatch copies.
            _sDespatchCopy = value
        End Set
    End Property

#End Region

#Region "Events"

    ''' <summary>
    ''' occurs when an order is processed
    ''' </summary>
    ''' <remarks></remarks>
    Public Event OrderProcessed(ByVal sender As Object, ByVal e As System.EventArgs)

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Pick and print pick slips for 1 or more orders
    ''' </summary>
    ''' <param name="lstCustomerOrderIDs">List of customer orders to pick and print</param>
    ''' <param name="typConnection">connection</param>
    ''' <remarks></remarks>
    Public Sub PickAndPrintCustOrders(ByVal lstCustomerOrderIDs As List(Of Long), ByVal typConnection As clsConnectionVars, ByVal sPickingSlipPrinterName As String)

        ' Sorts the orders by physical status. Entered or part-picked orders first try automatic
        ' bin allocation and need a slip only if that does not complete. Picked orders always get
        ' a slip. Any other status gets no slip, but the event is still raised for it.
        Try
            Dim lStatusID As Long
            Dim lstPrintPickingSlip As New List(Of Long)

            For Each lCustomerOrderID As Long In lstCustomerOrderIDs

                lStatusID = clsCustomerOrder.GetCustomerOrderStatus(lCustomerOrderID, typConnection)
                ' GetEnum maps the stored status ID to the enumeration through the parameter's
                ' NumField1, so the Select compares enumeration members rather than raw IDs.
                Select Case clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", lStatusID, ManageParameters.ReturnTypes.NumField1, False)

                    Case eCustOrdPhysicalStatus.Entered, eCustOrdPhysicalStatus.PartPicked
                        ' AutoDespatch returns True only when every line was allocated and the
                        ' order update reported success. In every other case the order falls
                        ' through to the slip list.
                        If Not AutoDespatch(lCustomerOrderID, typConnection) Then
                            lstPrintPickingSlip.Add(lCustomerOrderID)
                        End If

                    Case eCustOrdPhysicalStatus.Picked
                        lstPrintPickingSlip.Add(lCustomerOrderID)
                End Select

                ' Raised once per order, whatever the outcome, so a listener can count progress
                ' against the input list.
                RaiseEvent OrderProcessed(Me, New System.EventArgs)
            Next

            ' The form settings decide the output route: either an external report is given the
            ' list of order IDs, or the slips are built here from the layout templates.
            Dim icsFormPickingSlip As New clsICSForms(typConnection, enumICSFormsReportItem.WMS_PickingSlip, enumICSFormsOutputDestination.DirectToPrinter)
            If icsFormPickingSlip.ReportFormat = enumICSFormsReportFormat.DataWizard Then

                ' The whole list is passed as one criterion, so the report prints every queued
                ' order in one run.
                icsFormPickingSlip.Criteria("CustomerOrderID") = lstPrintPickingSlip
                icsFormPickingSlip.Print()

            Else

                'call processing routine with chosen values and get screen-formatted result
                PrintBatchCustomerOrders(lstPrintPickingSlip, typConnection, sPickingSlipPrinterName)

            End If

        Catch ex As Exception
            ' The loop sits inside the Try, so an exception on one order stops processing of the
            ' orders after it.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Tries to allocate bins for every line of an entered order and saves the order only when
    ''' nothing is left to process. If any line reports a non-zero result, or an exception is
    ''' handled, the function ends without Return and so yields False.
    ''' </summary>
    Private Function AutoDespatch(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try

            ' The order, its lines and its batch details are read fresh here, not taken from any
            ' caller state.
            Dim typCustomerOrder As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(lCustomerOrderID, typConnection, False)
            Dim dtsLines As DataSet = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection, False)
            Dim dtsBatchDetails As DataSet = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOrder, typConnection)

            ' Loads the order's extra charges onto the order object so they are present when the
            ' order is saved below.
            clsCustomerOrderExtraCharges.PopulateCustomerExtraCharges(clsCustomerOrderExtraCharges.GetCustomerExtraChargesDataset(typCustomerOrder, typConnection), typCustomerOrder, typConnection)

            ' A view over the batch detail table, filtered per line below to pick out that line's
            ' batch rows.
            Dim dtvLocateBatchDetails As New DataView(dtsBatchDetails.Tables(0))

            Dim iCounter As Integer
            Dim decResult As Decimal
            Dim decTotalCoQtyToProcess As Decimal
            For iCounter = 0 To dtsLines.Tables(0).Rows.Count - 1
                ' Lines are added in dataset row order, so CustomerOrderLines(iCounter) always
                ' corresponds to row iCounter of dtsLines.
                typCustomerOrder.CustomerOrderLines.Add(clsCustomerOrderLine.Populate_CustomerOrderLine(dtsLines, typConnection, iCounter))
                ' Allocates bins for this line's QtyShipped in the order's warehouse, principal
                ' and grade, limited to graded stock when the order asks for it. The result is the
                ' line's outstanding figure, where zero means nothing is left to process for this
                ' line.
                decResult = clsProductWarehouseBatchBin.AutoPopulateBins(dtsLines, dtsBatchDetails, iCounter, dtsLines.Tables(0).Rows(iCounter)("QtyShipped"), typCustomerOrder.WarehouseID, Today, "CustomerOrderLineID", "QtyShipped", typCustomerOrder.PrincipalID, typConnection, False, False, typCustomerOrder.GradeID, (typCustomerOrder.GradedStockOnly = YesNoType.Yes))
                If decResult = 0 Then
                    ' Commits pending changes on the batch detail table before it is filtered and
                    ' read back into the order's batch lines.
                    dtvLocateBatchDetails.Table.AcceptChanges()
                    dtvLocateBatchDetails.RowFilter = "CustomerOrderLineID = " & typCustomerOrder.CustomerOrderLines(iCounter).ID
                    Dim iBatchCounter As Integer
                    For iBatchCounter = 0 To dtvLocateBatchDetails.Count - 1

                        With typCustomerOrder.CustomerOrderLines(iCounter)

                            ' Each batch detail row of the line is copied into the order line's
                            ' BatchDetailLines, in view order.
                            .BatchDetailLines.Add(clsCustomerOrderBatchDetail.Populate_CustomerOrderBatchDetail(dtvLocateBatchDetails, typConnection, iBatchCounter))

                            ' Package IDs above zero are collected once each. For example, batch
                            ' rows with package IDs 5, 5 and 0 produce a single package line for
                            ' package 5.
                            If .BatchDetailLines(.BatchDetailLines.Count - 1).PackageID > 0 Then
                                If Not typCustomerOrder.PackageLines.Exists(Function(typPackLine) typPackLine.PackageID = .BatchDetailLines(.BatchDetailLines.Count - 1).PackageID) Then
                                    typCustomerOrder.PackageLines.Add(New cls_CustomerOrderPackage)
                                    typCustomerOrder.PackageLines(typCustomerOrder.PackageLines.Count - 1).PackageID = .BatchDetailLines(.BatchDetailLines.Count - 1).PackageID
                                End If
                            End If

                        End With
                    Next
                End If
                ' Sums every line's result. For example, line results 0, 2.5 and 0 give 2.5, so
                ' the order is not saved and is later queued for a picking slip.
                decTotalCoQtyToProcess += decResult
            Next

            If decTotalCoQtyToProcess = 0 Then
                ' The function's result is whatever the order update returns.
                Return clsCustomerOrder.UpdateCustomerOrder(typCustomerOrder, False, False, typConnection, False, False)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Prints or previews a customer order pick slip
    ''' </summary>
    ''' <param name="lCustomerOrderID">The customer order id</param>
    ''' <param name="typConnection">connection vars</param>
    ''' <param name="bReprint">Whether the document is being reprinted or not</param>
    ''' <param name="typCustomerOrder">The customer order to be despatched - if this is populated we are coming from the hold queue receive documents screen and it is more efficient to pass the customer order.</param>
    ''' <param name="sPrinterName">The name of the printer to which the despatch docket is being sent. It overrides the default printer in this computer.</param>
    ''' <remarks></remarks>
    Public Shared Sub PrintCustomerOrderPickSlip(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bReprint As Boolean = False, Optional ByVal typCustomerOrder As cls_CustomerOrder = Nothing, Optional ByVal sPrinterName As String = "")

        ' Previews the slip when no printer name is given, otherwise prints it directly to the
        ' named printer.
        Try
            ' GetCustOrderHeader recomputes the shared reprint flag from the print counts, so this
            ' value is replaced when the header is built.
            _bReprinted = bReprint
            If typCustomerOrder Is Nothing Then
                typCustomerOrder = clsCustomerOrder.GetCustomerOrder(lCustomerOrderID, typConnection, False)
            End If

            ' The private constructor loads layouts, lines, bin rows and DG data, so the instance
            ' is ready for PrintDocument.
            Dim clsPickSlip As New clsCustomerOrderPickSlip(typCustomerOrder, typConnection)
            If sPrinterName = "" Then
                clsPickSlip.PrintDocument(True, typConnection)
            Else
                clsPickSlip.PrintDocument(False, typConnection, sPrinterName)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Prints or previews a customer order despatch docket
    ''' </summary>
    ''' <param name="lCustomerOrderID">The customer order id</param>
    ''' <param name="typConnection">connection vars</param>
    ''' <param name="bReprint">Whether the document is being reprinted or not</param>
    ''' <param name="typCustomerOrder">The customer order to be despatched - if this is populated we are coming from the hold queue receive documents screen and it is more efficient to pass the customer order.</param>
    ''' <param name="sPrinterName">The name of the printer to which the despatch docket is being sent. It overrides the default printer in this computer.</param>
    ''' <param name="sPDFOutputPath">The despatch docket will be sent to the nominated printer only if this parameter is an empty string, otherwise it will be saved in the path specified.</param>
    ''' <remarks></remarks>
    Public Shared Sub PrintDespatchDocket(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bReprint As Boolean = False, Optional ByVal typCustomerOrder As cls_CustomerOrder = Nothing, Optional ByVal sPrinterName As String = "", Optional ByVal sPDFOutputPath As String = "")

        ' Output priority is a PDF path first, then a named printer, then an on-screen preview.
        Try
            _bReprinted = bReprint
            If typCustomerOrder Is Nothing Then
                typCustomerOrder = clsCustomerOrder.GetCustomerOrder(lCustomerOrderID, typConnection, False)
            Else
                ' A caller-supplied order object may hold a stale print count, so
                ' DespatchPrintCount is read again from the database. That keeps the reprint
                ' marking in step with earlier prints.
                Dim sSQL As String = ""
                ' The ID is a Long, so the concatenated SQL contains only digits.
                sSQL = "SELECT DespatchPrintCount FROM CustomerOrder WHERE ID = " & lCustomerOrderID
                Dim dtsCustomerOrder As DataSet
                dtsCustomerOrder = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsCustomerOrder) = TrueFalseErrorType.False Then
                    typCustomerOrder.DespatchPrintCount = dtsCustomerOrder.Tables(0).Rows(0)("DespatchPrintCount")
                End If
            End If

            ' Any earlier despatch print marks this output as a reprint.
            If typCustomerOrder.DespatchPrintCount > 0 Then
                _bReprinted = True
            End If

            Dim clsPickSlip As New clsCustomerOrderPickSlip(typCustomerOrder, typConnection)
            ' Set before PrintDocument so the docket layouts, the product-batch lines and the copy
            ' duplication are used.
            clsPickSlip.IsDespatch = True
            If sPDFOutputPath <> "" Then
                ' Preview is off and no printer is named, so PrintDocument only writes the PDF.
                clsPickSlip.PrintDocument(False, typConnection, , sPDFOutputPath)
            Else
                If sPrinterName = "" Then
                    clsPickSlip.PrintDocument(True, typConnection)
                Else
                    clsPickSlip.PrintDocument(False, typConnection, sPrinterName)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds each order's pages without preview and joins them into one array, so many slips go
    ''' out as a single print job when no printer name is given.
    ''' </summary>
    Public Shared Sub PrintBatchCustomerOrders(ByVal lstCustomerOrderIDs As List(Of Long), ByVal typConnection As clsConnectionVars, Optional ByVal sPrinterName As String = "")

        Try

            Dim sPages() As String
            Dim sNewPages() As String
            Dim hstImages As New Hashtable()

            Dim iFromPageNo As Integer
            ' A zero-length array, so the Length-based appends below work from the first order.
            ReDim sPages(-1)
            Dim iNewPageCount As Integer

            Dim lCurrentCustomerOrderID As Long
            Dim typCustomerOrder As cls_CustomerOrder
            Dim iPageCount As Integer

            For iPageCount = 0 To lstCustomerOrderIDs.Count - 1

                lCurrentCustomerOrderID = lstCustomerOrderIDs(iPageCount)
                typCustomerOrder = clsCustomerOrder.GetCustomerOrder(lCurrentCustomerOrderID, typConnection, False)

                Dim ClsPickSlip As New clsCustomerOrderPickSlip(typCustomerOrder, typConnection)

                ' The reprint flag is set for each order from its own pick-slip count before that
                ' order's pages are built.
                If typCustomerOrder.PickSlipPrintCount > 0 Then
                    _bReprinted = True
                Else
                    _bReprinted = False
                End If

                ' When sPrinterName is not empty, this call already prints the order itself, and
                ' the combined print below is skipped.
                sNewPages = ClsPickSlip.PrintDocument(False, typConnection, sPrinterName)
                ' PrintDocument yields Nothing when it stops on the product-image check, because
                ' its Exit Function leaves the return value unset. Such an order contributes no
                ' pages.
                If sNewPages Is Nothing Then Continue For
                ' The variable is replaced on each order, so the table passed to the printer is
                ' the one from the last order that produced pages.
                hstImages = ClsPickSlip.Images

                ' Appends the new pages after the existing ones. For example, with 3 pages held
                ' and 2 new, UBound becomes 2 + 2 = 4, giving 5 slots, and the new pages go into
                ' indices 3 and 4.
                iFromPageNo = sPages.Length
                iNewPageCount = sNewPages.Length
                ReDim Preserve sPages(UBound(sPages) + iNewPageCount)

                Dim i As Integer

                For i = 0 To iNewPageCount - 1
                    sPages(iFromPageNo + i) = sNewPages(i)
                Next
            Next iPageCount

            ' The combined print happens only when pages exist and no printer name was given.
            If sPages.Length > 0 And sPrinterName = "" Then
                Dim clsReport As New Print_Preview.PrintPreview(False)
                clsReport.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, hstImages, True)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Prints a batch of customer order despatch dockets.
    ''' </summary>
    ''' <param name="lstCustomerOrderIDs">A list of customer orders to be printed</param>
    ''' <param name="typConnection">The connection variables</param>
    ''' <remarks></remarks>
    Public Shared Sub PrintBatchDespatchDocket(ByVal lstCustomerOrderIDs As List(Of Long), ByVal typConnection As clsConnectionVars, Optional ByVal pstPrinter As System.Drawing.Printing.PrinterSettings = Nothing)

        ' Builds every order's despatch docket without preview or printer, so PrintDocument only
        ' produces pages, and then prints them all in one job.
        Try

            Dim sPages() As String
            Dim sNewPages() As String
            Dim hstImages As New Hashtable()

            Dim iFromPageNo As Integer
            ReDim sPages(-1)
            Dim iNewPageCount As Integer

            Dim lCurrentCustomerOrderID As Long
            Dim typCustomerOrder As cls_CustomerOrder
            Dim iPageCount As Integer

            For iPageCount = 0 To lstCustomerOrderIDs.Count - 1

                lCurrentCustomerOrderID = lstCustomerOrderIDs(iPageCount)
                typCustomerOrder = clsCustomerOrder.GetCustomerOrder(lCurrentCustomerOrderID, typConnection, False)

                Dim ClsPickSlip As New clsCustomerOrderPickSlip(typCustomerOrder, typConnection)
                ClsPickSlip.IsDespatch = True
                ' No printer name and no preview, so nothing is printed per order here, but
                ' PrintDocument still updates the order's print flags.
                sNewPages = ClsPickSlip.PrintDocument(False, typConnection)
                hstImages = ClsPickSlip.Images

                ' Uses the same append arithmetic as the pick-slip batch: the new pages are copied
                ' into slots starting at the old length.
                iFromPageNo = sPages.Length
                iNewPageCount = sNewPages.Length
                ReDim Preserve sPages(UBound(sPages) + iNewPageCount)

                Dim i As Integer

                For i = 0 To iNewPageCount - 1
                    sPages(iFromPageNo + i) = sNewPages(i)
                Next
            Next iPageCount

            If sPages.Length > 0 Then
                Dim clsReport As New Print_Preview.PrintPreview(False)
                ' Explicit printer settings take precedence. Without them the printer overload
                ' with the trailing flag is used.
                If pstPrinter IsNot Nothing Then
                    clsReport.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, pstPrinter, hstImages)
                Else

                    clsReport.PrintToPrinter(sPages, typConnection.chlHandler.ApplicationObject, hstImages, True)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub


#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Get the print layout from the parameter library
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LoadFormats(ByVal sParamName As String, ByRef dteLastUpdated As Date, ByRef lCurrentLanguageID As Long, ByVal typConnection As clsConnectionVars) As Hashtable

        ' Starts with an empty table, so callers receive an empty table rather than Nothing when
        ' the dataset is empty or an error is handled.
        LoadFormats = New Hashtable()

        Try
            Dim dtsParams As DataSet
            Dim iCount As Integer
            Dim typParam As ManageParameters.cls_Param
            Dim dtvParams As DataView

            ' Reads every parameter row stored under the layout name. Each row is one report
            ' section.
            dtsParams = typConnection.prmParameters.GetParamDataset(sParamName, True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsParams)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' The ByRef language and last-updated values change only when rows were found, so
                ' an empty result leaves the cached values untouched.
                Case TrueFalseErrorType.False
                    lCurrentLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                    'add parameters to hashtable for faster access
                    For iCount = 0 To dtsParams.Tables(0).Rows.Count - 1
                        typParam = typConnection.prmParameters.PopulateParam(dtsParams, iCount)
                        ' Keys are the section codes, for example "Document Header". A repeated
                        ' code overwrites the earlier entry, so the later row wins.
                        LoadFormats.Item(dtsParams.Tables(0).Rows(iCount)("Code")) = typParam
                    Next

                    ' Sorting by LastUpdated descending puts the newest row first. Its timestamp
                    ' is stored for the later IsUpdatedSince checks.
                    dtvParams = New DataView(dtsParams.Tables(0))
                    dtvParams.Sort = "LastUpdated DESC"
                    dteLastUpdated = dtvParams(0)("LastUpdated")
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Get the Alernate print formats
    ''' </summary>
    ''' <param name="lAltPrintFieldID">the alternate print field id</param>
    ''' <param name="typConnection">Connection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetAlternatePrintFormat(ByVal lAltPrintFieldID As Long, ByVal typConnection As clsConnectionVars) As Hashtable

        ' Resolves a customer-specific layout through a chain: print-field parameter, then the
        ' debtor's value, then a link parameter, then a format parameter, then a layout name, then
        ' the loaded layout table. A missing step anywhere returns the standard layouts. Each step
        ' is cached in Shared fields so repeated orders skip lookups. When an exception is
        ' handled, the function yields Nothing.
        Try
            If lAltPrintFieldID = 0 Then
                Return _hstStandardFormats
            Else
                Dim lAltFieldID As Long
                Dim bNoFormatChange As Boolean = False

                'get the field value from the customer order

                'get the print fieldname
                If _typPrintField Is Nothing Then
                    ' The field parameter is fetched only the first time and then reused for later
                    ' orders.
                    _typPrintField = typConnection.prmParameters.GetParamClass("FIELD_NAMES", lAltPrintFieldID)
                End If

                'using the fieldname, switch and get the value from the customer order.
                Select Case _typPrintField.Code
                    ' Only the debtor's custom group can select an alternate layout. Any other
                    ' field code falls back to the standard layouts.
                    Case "CUSTGROUP"

                        lAltFieldID = clsDebtor.GetDebtor(_typCustomerOrder.CustomerID, typConnection, True, False).CustomGroupID

                    Case Else
                        Return _hstStandardFormats
                End Select

                ' A debtor without a custom group uses the standard layouts.
                If lAltFieldID = 0 Then
                    Return _hstStandardFormats
                End If

                'Link said value to the alt format table
                If lAltFieldID = _lAltFieldID Then
                    bNoFormatChange = True
                Else
                    _lAltFieldID = lAltFieldID
                    ' The link parameter is found by NumField1 equal to the debtor's group ID, and
                    ' is looked up again only when the group differs from the cached one.
                    _typAltFormatLink = typConnection.prmParameters.GetParamClass("ALT_CUSTOMERORDER_FORMAT_LINK", ManageParameters.SearchParam_SortByTypes.NumField1, lAltFieldID)
                End If

                ' ID 0 means no link parameter exists for this group.
                If _typAltFormatLink.ID = 0 Then
                    Return _hstStandardFormats
                End If

                'Link the format ID from the alt format link to the format
                If _typAltFormatLink.NumField2 = _lAltFormatID Then
                    bNoFormatChange = True
                Else
                    _lAltFormatID = _typAltFormatLink.NumField2
                    _typAltFormat = typConnection.prmParameters.GetParamClass("ALT_CUSTOMERORDER_FORMATS", _lAltFormatID)
                End If

                ' The format parameter's TextField1 names the parameter group that holds the
                ' alternate layout sections. A missing record or a blank name falls back.
                If _typAltFormat.ID = 0 Or _typAltFormat.TextField1 = "" Then
                    Return _hstStandardFormats
                End If

                'Link the format name from the alternate formats table to the parameter table.
                If _sFormatName = _typAltFormat.TextField1 Then
                    bNoFormatChange = True
                Else
                    _sFormatName = _typAltFormat.TextField1
                End If

                ' The table is reloaded when the flag is still False, when it has never been
                ' loaded, or when the UI language has changed. Otherwise it is reloaded only if
                ' its parameters changed after the last load.
                If bNoFormatChange = False Or _hstAlternativeFormats Is Nothing Or _lAltLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                    _hstAlternativeFormats = LoadFormats(_sFormatName, _dteAltLastUpdated, _lAltLastLanguageID, typConnection)
                Else

                    If clsCommonFunctions.IsUpdatedSince(_dteAltLastUpdated, _sFormatName, typConnection) Then
                        _hstAlternativeFormats = LoadFormats(_sFormatName, _dteAltLastUpdated, _lAltLastLanguageID, typConnection)
                    End If

                End If
                'use the link to find the LM format name
                'If the LM Format name is blank, use standard formats from above.
                If _hstAlternativeFormats.Count = 0 Then
                    Return _hstStandardFormats
                End If

                Return _hstAlternativeFormats

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Private, so instances exist only through the shared print methods. It prepares everything
    ''' the renderers read: defaults, company info, the chosen layout table, order lines, bin rows
    ''' and DG views.
    ''' </summary>
    Private Sub New(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars)
        Try
            If _typCustOrderDefaultValueVar Is Nothing Then
                _typCustOrderDefaultValueVar = New clsDefaultValueVar(typConnection, "CUSTOMER_ORDER")
            End If

            _typCustomerOrder = typCustomerOrder
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            ' Both conditions are evaluated. The standard layouts load on first use or after a
            ' language change. Otherwise they are reloaded only when the parameter group has been
            ' updated since the cached timestamp.
            If _hstStandardFormats Is Nothing Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                _hstStandardFormats = LoadFormats("CUSTOMER_PICK_SLIP", _dteLastUpdated, _lLastLanguageID, typConnection)
            Else

                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "CUSTOMER_PICK_SLIP", typConnection) Then
                    _hstStandardFormats = LoadFormats("CUSTOMER_PICK_SLIP", _dteLastUpdated, _lLastLanguageID, typConnection)
                End If

            End If
            Dim lAltPrintFieldID As Long
            ' Val turns a blank or non-numeric default into 0, which selects the standard layouts.
            lAltPrintFieldID = Val(_typCustOrderDefaultValueVar.GetValue("ALT_CO_PRINT_FIELD", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If lAltPrintFieldID > 0 Then
                ' The result is stored in a Shared field, so the layout chosen for this order is
                ' used by every instance until the next constructor runs.
                _hstCustOrderFormats = GetAlternatePrintFormat(lAltPrintFieldID, typConnection)
            Else
                _hstCustOrderFormats = _hstStandardFormats
            End If

            ' Must run before rendering. It fills _dtsOrderLines and the bin and product-batch
            ' views that the header, lines and DG detail read.
            GetBinDetails(typConnection)
            ' The grouped DG view is built only when this setting is Yes. GetDGLines checks the
            ' same setting before reading it, so both checks must stay in step.
            If Val(_typCustOrderDefaultValueVar.GetValue("PRINT_GROUPED_DG_INFO_LINES", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                GetDGDetailsGroupBy(typConnection)
            End If

            GetDGDetails(typConnection)

            ' The translated continued text is looked up once here and shown on the first line of
            ' a page that carries on a broken line.
            _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField1, "(Cont.)", ManageParameters.SearchParam_SortByTypes.SortOrder)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal sPrinterName As String = "", Optional ByVal sPDFOutputPath As String = "") As String()


        ' Builds the main pages, stamps page numbers and images, adds the logo and barcodes,
        ' duplicates despatch copies, appends DG pages with their own numbering, then outputs and
        ' updates the order flags.
        Try
            Dim iHeight As Integer
            Dim sHeader As String = ""

            Dim iFooterHeight As Integer
            Dim ldefaultValues As clsDefaultValueVar
            Dim bTrackPackages As Boolean

            'INITIALIZE THE PAGES
            ReDim _sPages(-1)

            'check default values to find out whether we should add barcodes at pallet level
            ldefaultValues = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            ' When packages are tracked, bin-order pick slips use the pallet versions of the line
            ' layouts.
            bTrackPackages = (Val(ldefaultValues.GetValue("TRACK_PACKAGES", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)))

            'GET DOCUMENT HEADER
            sHeader = GetCustOrderHeader(iHeight, typConnection)

            'GET COLUMN HEADERS
            sHeader += GetCustOrderColumns(iHeight, typConnection)

            'GET DOCUMENT FOOTER
            GetCustOrderFooter(iFooterHeight, typConnection)

            '-------------------------------------------------
            '-- CONTINUED GROUP LOOPS - USED FOR PAGES THAT HAVE GRANDTOTALS
            '-- IN THE DOCUMENT FOOTER - THE PROCEDURE UP TO THE GENERATE FOOTER
            '-- STEP WILL ONLY BE CALLED UNTIL IT RETURNS FALSE - BECAUSE ALL THE
            '-- LINES FOR THE CUSTOMER ORDER HAVE BEEN PROCESSED.
            '-------------------------------------------------

            'loop until false is returned.
            _bMoreToCome = True

            'if we are printing the full document Empty these fields before calling the funcitions below
            _bytProductImage = Nothing

            Dim i As Integer

            ' Each pass builds one page. A renderer sets _bMoreToCome again when rows remain, and
            ' the loop continues from the saved counters.
            While _bMoreToCome

                _bMoreToCome = False

                'Dont add page 2 onwards unless bMoreToCome = True
                If (_iPageNumber > 0) Then

                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _iCurrPageHeight = 0

                End If

                'Set page number
                _iPageNumber += 1

                ' The header keeps its %PageNo% placeholder until every page exists and the total
                ' page count is known.
                _stbCurrentPage.Append(sHeader)


                _iCurrPageHeight += iHeight


                'GET THE DOCUMENT LINES
                Dim iLineHeight As Integer
                Dim strProductOrParticulars As String
                iLineHeight = 0

                Dim strBinLocations As String
                If _bDespatchDocket Then
                    ' Space for lines is the page height less the space used and the footer. For
                    ' example, 297 − 80 − 30 leaves 187 for lines.
                    strBinLocations = GetLinesInProductOrder(dPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, typConnection)
                    ' A result starting with "Error:" carries a message key after the prefix. The
                    ' message is shown, and the function exits with no pages.
                    If Left(strBinLocations, 6) = "Error:" Then
                        typConnection.chlHandler.MLMsg_Handler(Mid(strBinLocations, 7, Len(strBinLocations)), MsgBoxStyle.Exclamation)
                        Exit Function
                    End If
                    _stbCurrentPage.Append(strBinLocations)
                Else
                    ' The same default chose the column-header layout in GetCustOrderColumns, so
                    ' headers and lines match.
                    If Val(_typCustOrderDefaultValueVar.GetValue("PRINT_PICKING_SLIP_BIN_LOCATION_ORDER", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then

                        strProductOrParticulars = GetLinesInBinOrder(dPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, bTrackPackages, typConnection)

                        _stbCurrentPage.Append(strProductOrParticulars)


                    Else

                        Dim strProductOrder As String
                        'GET LINES WITHOUT PARTICULARS
                        strProductOrder = GetLinesInProductOrder(dPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, typConnection)
                        If Left(strProductOrder, 6) = "Error:" Then
                            typConnection.chlHandler.MLMsg_Handler(Mid(strProductOrder, 7, Len(strProductOrder)), MsgBoxStyle.Exclamation)
                            Exit Function
                        End If
                        _stbCurrentPage.Append(strProductOrder)
                    End If
                End If
                ' Bin-order and product-order rendering may already have moved their height into
                ' _iCurrPageHeight and returned zero here, so nothing is counted twice.
                _iCurrPageHeight += iLineHeight
                iLineHeight = 0

                'GENERATE DOCUMENT FOOTER
                _stbCurrentPage.Append(GetCustOrderFooter(iFooterHeight, typConnection))
            End While

            'Add a page if we have anything in the current page.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            For i = 0 To _sPages.Length - 1

                _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                ' Numbers each page against the final count. For example, three pages read "1 /
                ' 3", "2 / 3" and "3 / 3".
                _stbCurrentPage.Replace("%PageNo%", i + 1 & " / " & _sPages.Length)

                ' Picking slips blank the copy label. Despatch dockets keep it for
                ' ProcessDespatchDuplicates to fill per copy.
                If Not _bDespatchDocket Then
                    _stbCurrentPage.Replace("%CopyType%", "")
                End If

                _stbCurrentPage.Replace("%DebtorID%", _typCustomerOrder.CustomerID)

                _sPages(i) = _stbCurrentPage.ToString

                'get the hashtable of images contained on the page
                clsPrinting.GetPrintingImages(_sPages(i), _hstImages, typConnection)

            Next i

            With _typCustomerOrder

                ' A despatch docket with product image bytes prints them as the debtor logo.
                ' Otherwise the debtor's stored logo is used.
                If _bDespatchDocket And _bytProductImage IsNot Nothing Then
                    _hstImages("DEBTORLOGO_" & .CustomerID) = clsImages.BytesToImage(_bytProductImage, typConnection)
                Else
                    _hstImages("DEBTORLOGO_" & .CustomerID) = clsDebtor.GetDebtorLogo(CInt(.CustomerID), typConnection)
                End If
            End With

            ' The order barcode encodes the order number and back-order number joined by a hyphen.
            ' For example, order 1234 with back order 2 gives "1234-2".
            _hstImages("BARCODE_NUMBER") = clsBarCodeInfo.GetBarCodeImage("CUSTOMERORDER_ORDERNO", _typCustomerOrder.OrderNo & "-" & _typCustomerOrder.BackOrderNo, typConnection, False)
            _hstImages("BARCODE_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("CUSTOMERORDER_REFERENCE", _typCustomerOrder.Reference, typConnection, False)

            If _bDespatchDocket Then
                ' Runs before the DG pages are appended, so only the main pages are copied per
                ' copy name.
                ProcessDespatchDuplicates(typConnection)
            End If

            '==================================================================================
            '==================================================================================
            Dim lPageCount As Integer
            ' Marks where DG pages will start, so they can be numbered on their own.
            lPageCount = _sPages.Length

            ' Earlier rendering left a per-product filter on this view. Clearing it makes Count
            ' cover every DG product on the order.
            _dtvDGData.RowFilter = ""
            If _dtvDGData.Count > 0 Then
                _bMoreToCome = True

                'GET DG HEADER
                sHeader = GetDGHeader(iHeight, typConnection)

                'GET DG FOOTER
                GetDGFooter(iFooterHeight, typConnection)

                ' The shared line counter is restarted so the DG rows start from the first row.
                _iLineCounter = 0

                _stbCurrentPage = New System.Text.StringBuilder
            Else
                ' Nothing marks that no DG pages exist, which skips the final flush below.
                _stbCurrentPage = Nothing
            End If

            _iPageNumber = 0
            _iCurrPageHeight = 0

            While _bMoreToCome

                _bMoreToCome = False

                'Dont add page 2 onwards unless bMoreToCome = True
                If (_iPageNumber > 0) Then

                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _iCurrPageHeight = 0

                End If

                'Set page number
                _iPageNumber += 1

                _stbCurrentPage.Append(sHeader)

                _iCurrPageHeight += iHeight
                Dim iLineHeight As Integer
                iLineHeight = 0

                ' DG pages use the landscape height for their available space.
                _stbCurrentPage.Append(GetDGLines(dLandscapePageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, typConnection))
                _iCurrPageHeight += iLineHeight
                iLineHeight = 0

                'GENERATE DOCUMENT FOOTER
                _stbCurrentPage.Append(GetDGFooter(iFooterHeight, typConnection))
            End While

            'Add a page if we have anything in the current page.
            If Not _stbCurrentPage Is Nothing Then
                ReDim Preserve _sPages(_sPages.Length)
                _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            End If

            'get the Next page number...
            Dim intNewPageNo As Integer
            ' DG pages are numbered apart from the main pages. For example, 2 main pages followed
            ' by 2 DG pages give DG labels "1 / 2" and "2 / 2".
            For i = lPageCount To _sPages.Length - 1

                _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                intNewPageNo = i - lPageCount + 1
                _stbCurrentPage.Replace("%PageNo%", intNewPageNo & " / " & (_sPages.Length - lPageCount))

                _sPages(i) = _stbCurrentPage.ToString

                'get the hashtable of images contained on the page
                clsPrinting.GetPrintingImages(_sPages(i), _hstImages, typConnection)


            Next i

            '==================================================================================
            '==================================================================================
            Dim objPrintPreview As Print_Preview.PrintPreview
            objPrintPreview = New Print_Preview.PrintPreview(False)

            ' Preview is shown only when requested and no printer is named. Superusers get the
            ' preview's editing mode.
            If bPreview And sPrinterName = "" Then
                If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    objPrintPreview.EditingMode = True
                End If

                objPrintPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            End If

            If sPrinterName <> "" Then

                If typConnection.chlHandler.SuppressMessages Then
                    Print_Preview.PrintPreview.SuppressErrors = True
                End If

                Dim objPrinter As New System.Drawing.Printing.PrinterSettings

                objPrinter.PrinterName = sPrinterName

                ' This static Windows Forms property applies to every control in the process, not
                ' just this print.
                System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False

                objPrintPreview.PrintToPrinter(_sPages.ToArray, typConnection.chlHandler.ApplicationObject, objPrinter, _hstImages)
                ' Printing errors come back through a static property, which is cleared after
                ' reporting so a later print does not report them again.
                If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                    Print_Preview.PrintPreview.ErrorException = Nothing
                End If
            End If

            If sPDFOutputPath <> "" Then
                objPrintPreview.PrintToPDF(sPDFOutputPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            End If

            ' Updates the order's flags for the kind of document just produced: the third argument
            ' is True for dockets and the second for picking slips.
            If _bDespatchDocket Then
                clsCustomerOrder.UpdateFlags(_typCustomerOrder.ID, False, True, typConnection)
            Else
                clsCustomerOrder.UpdateFlags(_typCustomerOrder.ID, True, False, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' Returns the main pages, despatch copies and DG pages. If an exception was handled, it
        ' returns whatever pages were built before it.
        Return _sPages

    End Function

    ''' <summary>
    ''' Handles all the processing needed when dealing with despatch copynames and/or printing multiple copies of despatch dockets
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Sub ProcessDespatchDuplicates(ByVal typConnection As clsConnectionVars)

        ' Labels despatch copies. Copies 1 to n−1 are cloned into sPagesCopy before any
        ' replacement, and the last copy is written into _sPages itself. Then _sPages is extended
        ' and the clones are appended. For example, names Driver, Customer, Office with 2 pages
        ' give the order Office p1–p2, Driver p1–p2, Customer p1–p2.
        Try

            Dim clsDefaultValues As New clsDefaultValueVar(typConnection, "CUSTOMER_ORDER")
            Dim bPrintDriverCopy As Boolean
            Dim bPrintCustomerCopy As Boolean
            Dim bPrintOfficeCopy As Boolean
            Dim iCurrentCopyNo As Integer
            Dim iTotalCopies As Integer
            Dim iOriginalPageCount As Integer
            Dim iExtendedPageCount As Integer
            Dim sPagesCopy(-1)() As String
            Dim i As Integer
            Dim j As Integer

            'check the CopyNames on the debtor (the default values work but this setting overrides them)
            If _typCustomerOrder.Customer.OverrideDefaultDespatchCopyNames <> YesNoType.No Then
                'find out how many coppies of pages need to be produced **********
                iTotalCopies = _typCustomerOrder.Customer.DespatchCopyNames.Split(Environment.NewLine).Length
                If iTotalCopies = 0 Then
                    For i = 0 To _sPages.Length - 1
                        _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                        _stbCurrentPage.Replace("%CopyType%", "")
                        _sPages(i) = _stbCurrentPage.ToString
                    Next i
                End If
                If iTotalCopies > 0 Then

                    ' Makes n−1 clones of the unlabelled pages, for example two clones for three
                    ' names. A single name gives an empty outer array, and only _sPages is
                    ' labelled.
                    ReDim sPagesCopy(iTotalCopies - 2)
                    'redimension  array
                    For i = 0 To iTotalCopies - 2
                        ReDim sPagesCopy(i)(_sPages.Length - 1)
                        Array.Copy(_sPages, 0, sPagesCopy(i), 0, _sPages.Length)
                    Next i

                End If

                For Each sCopyName As String In _typCustomerOrder.Customer.DespatchCopyNames.Split(Environment.NewLine)

                    ' Trim strips surrounding whitespace left from the split before the name is
                    ' placed on the page.
                    sCopyName = sCopyName.Trim
                    iCurrentCopyNo += 1

                    For i = 0 To _sPages.Length - 1
                        ' The last copy is labelled in _sPages, so the original array becomes the
                        ' first block of the output.
                        If iCurrentCopyNo = iTotalCopies Then
                            _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                            _stbCurrentPage.Replace("%CopyType%", sCopyName)
                            _sPages(i) = _stbCurrentPage.ToString
                        Else
                            _stbCurrentPage = New System.Text.StringBuilder(sPagesCopy(iCurrentCopyNo - 1)(i))
                            _stbCurrentPage.Replace("%CopyType%", sCopyName)
                            sPagesCopy(iCurrentCopyNo - 1)(i) = _stbCurrentPage.ToString
                        End If
                    Next i

                Next
            Else
                'find out how many coppies of pages need to be produced
                bPrintDriverCopy = (Val(clsDefaultValues.GetValue("DESP_PRINT_DRIVERS_COPY", clsDefaultValueVar.EnumReturnValue.Mandatory)) = YesNoType.Yes)
                If bPrintDriverCopy Then iTotalCopies += 1
                bPrintCustomerCopy = (Val(clsDefaultValues.GetValue("DESP_PRINT_CUST_COPY", clsDefaultValueVar.EnumReturnValue.Mandatory)) = YesNoType.Yes)
                If bPrintCustomerCopy Then iTotalCopies += 1
                bPrintOfficeCopy = (Val(clsDefaultValues.GetValue("DESP_PRINT_OFFICE_COPY", clsDefaultValueVar.EnumReturnValue.Mandatory)) = YesNoType.Yes)
                If bPrintOfficeCopy Then iTotalCopies += 1

                If iTotalCopies = 0 Then
                    For i = 0 To _sPages.Length - 1
                        _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                        _stbCurrentPage.Replace("%CopyType%", "")
                        _sPages(i) = _stbCurrentPage.ToString
                    Next i
                End If

                ' One copy needs no clones. Its label goes straight into _sPages.
                If iTotalCopies > 1 Then
                    ReDim sPagesCopy(iTotalCopies - 2)
                    'redimension  array
                    For i = 0 To iTotalCopies - 2
                        ReDim sPagesCopy(i)(_sPages.Length - 1)
                        Array.Copy(_sPages, 0, sPagesCopy(i), 0, _sPages.Length)
                    Next i
                End If

                'process duplicate copies (only if there are duplicate copies to prcess)
                If bPrintDriverCopy Then
                    iCurrentCopyNo += 1
                    _sDespatchCopy = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField1, "Drivers Copy", ManageParameters.SearchParam_SortByTypes.SortOrder)
                    For i = 0 To _sPages.Length - 1
                        If iCurrentCopyNo = iTotalCopies Then
                            _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            _sPages(i) = _stbCurrentPage.ToString
                        Else
                            _stbCurrentPage = New System.Text.StringBuilder(sPagesCopy(iCurrentCopyNo - 1)(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            sPagesCopy(iCurrentCopyNo - 1)(i) = _stbCurrentPage.ToString
                        End If
                    Next i
                End If

                If bPrintCustomerCopy Then
                    iCurrentCopyNo += 1
                    _sDespatchCopy = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField1, "Customer Copy", ManageParameters.SearchParam_SortByTypes.SortOrder)
                    For i = 0 To _sPages.Length - 1
                        If iCurrentCopyNo = iTotalCopies Then
                            _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            _sPages(i) = _stbCurrentPage.ToString
                        Else
                            _stbCurrentPage = New System.Text.StringBuilder(sPagesCopy(iCurrentCopyNo - 1)(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            sPagesCopy(iCurrentCopyNo - 1)(i) = _stbCurrentPage.ToString
                        End If
                    Next i
                End If
                If bPrintOfficeCopy Then
                    iCurrentCopyNo += 1
                    _sDespatchCopy = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField1, "Office Copy", ManageParameters.SearchParam_SortByTypes.SortOrder)
                    For i = 0 To _sPages.Length - 1
                        If iCurrentCopyNo = iTotalCopies Then
                            _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            _sPages(i) = _stbCurrentPage.ToString
                        Else
                            _stbCurrentPage = New System.Text.StringBuilder(sPagesCopy(iCurrentCopyNo - 1)(i))
                            _stbCurrentPage.Replace("%CopyType%", _sDespatchCopy)
                            sPagesCopy(iCurrentCopyNo - 1)(i) = _stbCurrentPage.ToString
                        End If
                    Next i
                End If

            End If

            'reconstruct the pages 
            iOriginalPageCount = _sPages.Length
            ' Total pages are the original pages times the copies labelled. For example, 2 pages ×
            ' 3 copies = 6.
            iExtendedPageCount = iOriginalPageCount * iCurrentCopyNo

            ' Skipped when no copy was labelled, so the page array keeps its original size.
            If iCurrentCopyNo > 0 Then
                ReDim Preserve _sPages(iExtendedPageCount - 1)
                For i = 0 To sPagesCopy.Length - 1
                    For j = 0 To iOriginalPageCount - 1
                        ' Clone block i lands after the original block. With 2 pages per copy,
                        ' clone 0 fills indices 2–3 and clone 1 fills 4–5.
                        _sPages((i + 1) * iOriginalPageCount + j) = sPagesCopy(i)(j)
                    Next
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the header template with company, customer, delivery, order, carrier, warehouse and
    ''' depot details. Values are HTML-encoded because they go into markup. The header height is
    ''' assigned to iSectionHeight.
    ''' </summary>
    Private Function GetCustOrderHeader(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        GetCustOrderHeader = ""

        Try
            Dim stbHeader As New System.Text.StringBuilder
            Dim sDebtorAddress As String = ""
            Dim sCompanyAddress As String = ""
            Dim sDelAddress As String = ""
            Dim sDispatchPoint As String = ""
            Dim clsDispatchPoint As New clsBinLocation
            Dim clsDeliveryRun As New clsDeliveryRun
            Dim sDeliveryRunDescription As String = ""
            Dim clsDeliveryArea As New clsPickupDeliveryArea
            Dim sDeliveryArea As String = ""
            Dim toDepot As cls_TMS_Depot
            Dim toWarehouse As cls_WMS_Warehouse

            'Doc Header
            If _typCustomerOrder.Customer.UseLogoOnDespatchDoc = YesNoType.Yes Then
                ' Debtors flagged to show their logo get the customer header layout.
                stbHeader.Append(GetReportXML("Document Header Customer", iSectionHeight, typConnection))
            Else
                stbHeader.Append(GetReportXML("Document Header", iSectionHeight, typConnection))
            End If

            If _bDespatchDocket Then
                ' Titles come from the TRANSLATIONS parameters, using the English text as the
                ' search key.
                stbHeader.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField1, "Delivery Docket", ManageParameters.SearchParam_SortByTypes.SortOrder))
                stbHeader.Replace("%DateTimeEntered%", "")
            Else
                stbHeader.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField1, "Picking Slip", ManageParameters.SearchParam_SortByTypes.SortOrder))
                stbHeader.Replace("%DateTimeEntered%", System.Web.HttpUtility.HtmlEncode("Order created: " & _typCustomerOrder.DateEntered))
            End If

            ' Recomputes the shared reprint flag from the count for the document kind being
            ' printed. This overrides whatever the entry point set.
            If (Not _bDespatchDocket And _typCustomerOrder.PickSlipPrintCount > 0) Or (_bDespatchDocket And _typCustomerOrder.DespatchPrintCount > 0) Then
                _bReprinted = True
            Else
                _bReprinted = False
            End If

            If _bReprinted Then
                stbHeader.Replace("%Reprint%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField1, "Reprint", ManageParameters.SearchParam_SortByTypes.SortOrder))
            Else
                stbHeader.Replace("%Reprint%", "")
            End If

            If _bDespatchDocket Then
                stbHeader.Replace("%PrintCount%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.DespatchPrintCount))
            Else
                stbHeader.Replace("%PrintCount%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.PickSlipPrintCount))
            End If

            With _typCompanyInfo.PostalAddress
                ' Addresses are two lines: street, then suburb, state and postcode.
                sCompanyAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With
            With _typCustomerOrder.Customer.PostalAddress
                sDebtorAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            With _typCustomerOrder.DestinationAddress
                sDelAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            'fetch delivery details
            clsDeliveryArea.GetDetails(_typCustomerOrder.DestinationAreaID, "", sDeliveryArea, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            clsDeliveryRun.GetDetails(_typCustomerOrder.DeliveryRunID, sDeliveryRunDescription, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

            toWarehouse = clsWarehouse.GetWarehouse(typConnection, _typCustomerOrder.WarehouseID, True, False)
            ' A warehouse with no depot gets a new, unloaded depot object, so the depot
            ' placeholders take that object's Code and Name.
            If toWarehouse.DepotID > 0 Then
                toDepot = clsTMS_Depot.GetTMS_Depot(toWarehouse.DepotID, typConnection, True)
            Else
                toDepot = New cls_TMS_Depot
            End If

            'Fill the Header Besides The Table
            stbHeader.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            stbHeader.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbHeader.Replace("%CompanyDetails%", System.Web.HttpUtility.HtmlEncode(sCompanyAddress))
            stbHeader.Replace("%CompanyPhone%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbHeader.Replace("%CompanyFax%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))

            ' Loads the debtor's phone records onto the customer object before the default phone
            ' and fax are chosen from them.
            _typCustomerOrder.Customer.TelephoneNumbers = clsTelephone.Populate_Telephone(typConnection, ReferenceType.DEBTOR, _typCustomerOrder.CustomerID)

            stbHeader.Replace("%CustPhone%", System.Web.HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Telephone, typConnection)))
            stbHeader.Replace("%CustFax%", System.Web.HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Fax, typConnection)))

            stbHeader.Replace("%CustNo%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.Customer.DebtorNo))
            stbHeader.Replace("%CustName%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.Customer.DebtorName))
            stbHeader.Replace("%CustABN%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.Customer.ABN))
            stbHeader.Replace("%CustDetails%", System.Web.HttpUtility.HtmlEncode(sDebtorAddress))
            stbHeader.Replace("%CustPostContact%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.Customer.PostalContactPerson))
            stbHeader.Replace("%CustOperContact%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.Customer.OperationalContactPerson))
            stbHeader.Replace("%DelName%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.DestinationName))
            stbHeader.Replace("%DelDetails%", System.Web.HttpUtility.HtmlEncode(sDelAddress))
            stbHeader.Replace("%DelAddress%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.DestinationAddress.Address))
            stbHeader.Replace("%DestContact%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.DestinationContactName))
            stbHeader.Replace("%OrderNo%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.OrderNo))
            stbHeader.Replace("%BackOrderNo%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.BackOrderNo))
            ' The print date uses the VB short-date format, while the delivery date below uses the
            ' multilingual processor's "DATE_Short" format.
            stbHeader.Replace("%PrintDate%", System.Web.HttpUtility.HtmlEncode(FormatDateTime(Now, DateFormat.ShortDate)))
            stbHeader.Replace("%OrderDate%", System.Web.HttpUtility.HtmlEncode(FormatDateTime(_typCustomerOrder.OrderDate, DateFormat.ShortDate)))
            stbHeader.Replace("%Instructions%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.Instructions))
            stbHeader.Replace("%SendRef%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.Reference))
            stbHeader.Replace("%CustRef%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.CustomerReference))
            stbHeader.Replace("%ConsignmentNo%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.ConsignmentReference))
            stbHeader.Replace("%ReceiverCode%", System.Web.HttpUtility.HtmlEncode(clsSenderReceiver.GetSenderReceiver(_typCustomerOrder.DestinationID, typConnection).Code))
            stbHeader.Replace("%DelArea%", System.Web.HttpUtility.HtmlEncode(sDeliveryArea))
            stbHeader.Replace("%DelRun%", System.Web.HttpUtility.HtmlEncode(sDeliveryRunDescription))
            stbHeader.Replace("%DelDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typCustomerOrder.DeliveryDate, "DATE_Short")))

            'get the dispatch point (Only for pick slips)
            clsDispatchPoint.GetDetails(_typCustomerOrder.DispatchBinID, sDispatchPoint, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

            stbHeader.Replace("%PickTo%", System.Web.HttpUtility.HtmlEncode(sDispatchPoint))


            'Fill the Header Carrier Details 

            Dim toCarrier As ManageParameters.cls_Param = typConnection.prmParameters.GetParamClass("THIRD_PARTY_CARRIER", ManageParameters.SearchParam_SortByTypes.ID, _typCustomerOrder.CarrierID)
            stbHeader.Replace("%CarrierCode%", System.Web.HttpUtility.HtmlEncode(toCarrier.Code))
            stbHeader.Replace("%CarrierName%", System.Web.HttpUtility.HtmlEncode(toCarrier.Description))

            Dim toSubcontractor As cls_TMS_Subcontractor = clsSubcontractor.GetSubcontractor(_typCustomerOrder.SubcontractorID, typConnection)
            stbHeader.Replace("%SubcontractorCode%", System.Web.HttpUtility.HtmlEncode(toSubcontractor.Creditor.Code))
            stbHeader.Replace("%SubcontractorName%", System.Web.HttpUtility.HtmlEncode(toSubcontractor.Creditor.Name))

            stbHeader.Replace("%WarehouseCode%", System.Web.HttpUtility.HtmlEncode(toWarehouse.Code))
            stbHeader.Replace("%WarehouseDesc%", System.Web.HttpUtility.HtmlEncode(toWarehouse.Description))

            stbHeader.Replace("%DepotCode%", System.Web.HttpUtility.HtmlEncode(toDepot.Code))
            stbHeader.Replace("%DepotDesc%", System.Web.HttpUtility.HtmlEncode(toDepot.Name))

            ' The PO number is taken from the first order line. With no lines the placeholder is
            ' left in the markup.
            If _dtsOrderLines.Tables(0).Rows.Count > 0 Then
                stbHeader.Replace("%CustomerPONumber%", System.Web.HttpUtility.HtmlEncode(_dtsOrderLines.Tables(0).Rows(0)("CustomerPONumber")))
            End If

            Return stbHeader.ToString


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Adds the column-header height to the header height. The bin-order variant follows the same
    ''' default that chooses the bin-order line rendering in PrintDocument.
    ''' </summary>
    Private Function GetCustOrderColumns(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

        GetCustOrderColumns = ""

        Try
            Dim stbColumns As New System.Text.StringBuilder
            Dim clsDefaultValues As New clsDefaultValueVar(typConnection, "CUSTOMER_ORDER")
            Dim iHeight As Integer

            'Add the column headers to the page
            If _bDespatchDocket Then
                stbColumns.Append(GetReportXML("Column Headers", iHeight, typConnection))
            Else
                If Val(clsDefaultValues.GetValue("PRINT_PICKING_SLIP_BIN_LOCATION_ORDER", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                    stbColumns.Append(GetReportXML("Column Headers Bin Order", iHeight, typConnection))
                Else
                    stbColumns.Append(GetReportXML("Column Headers", iHeight, typConnection))
                End If
            End If
            iSectionHeight += iHeight

            Return stbColumns.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the footer for the document kind. Shipment totals come from the recorded shipment
    ''' details, while weight and volume totals are the running product totals. The footer height is
    ''' assigned to iSectionHeight.
    ''' </summary>
    Private Function GetCustOrderFooter(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

        GetCustOrderFooter = ""

        Try
            Dim stbFooter As New System.Text.StringBuilder

            'Add the footer complete with totals to the page
            If _bDespatchDocket Then
                stbFooter.Append(GetReportXML("DD_Document Footer", iSectionHeight, typConnection))
            Else
                stbFooter.Append(GetReportXML("Document Footer", iSectionHeight, typConnection))
            End If

            'add the totals to the footer

            'get total weight and volume from the newshipment details
            Dim typShipmentTotals As cls_CustomerOrderShipmentTotals = clsCustomerOrderShipmentDetail.GetShipmentTotals(ReferenceType.CUSTOMERORDER, _typCustomerOrder.ID, typConnection)

            stbFooter.Replace("%ActualWeightTotal%", typConnection.mlpProcessor.FormatNumber(typShipmentTotals.TotalWeight, "Round_1"))
            stbFooter.Replace("%ShipmentPackageTotal%", typConnection.mlpProcessor.FormatNumber(typShipmentTotals.PackageWeight, "Round_1"))
            stbFooter.Replace("%ShipmentVolumeTotal%", typConnection.mlpProcessor.FormatNumber(typShipmentTotals.TotalVolume, "Round_3"))
            typShipmentTotals = Nothing

            stbFooter.Replace("%WeightTotal%", typConnection.mlpProcessor.FormatNumber(_decProductWeightTotal, "Round_1"))
            stbFooter.Replace("%MinFillWeightTotal%", typConnection.mlpProcessor.FormatNumber(_decProductMinFillWeightTotal, "Round_1"))
            stbFooter.Replace("%VolumeTotal%", typConnection.mlpProcessor.FormatNumber(_decProductVolumeTotal, "Round_3"))
            stbFooter.Replace("%TotalAmount%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_typCustomerOrder.TotalAmount, "Currency")))
            If _bDespatchDocket Then
                stbFooter.Replace("%PrintCount%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.DespatchPrintCount))
            Else
                stbFooter.Replace("%PrintCount%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.PickSlipPrintCount))
            End If
            ' Grows by the order total every time a footer is built, including the height-only
            ' call in PrintDocument.
            _decCurTotal += _typCustomerOrder.TotalAmount

            Return stbFooter.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the DG page header from the customer-logo or standard DG layout. It uses the reprint
    ''' flag left by GetCustOrderHeader.
    ''' </summary>
    Private Function GetDGHeader(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

        GetDGHeader = ""

        Try
            Dim stbHeader As New System.Text.StringBuilder
            Dim sCompanyAddress As String = ""
            Dim sDebtorAddress As String = ""
            Dim iCurrentcopyno As Integer = 1

            'Add the header for the DG page
            If _typCustomerOrder.Customer.UseLogoDangerousGoodsDoc = YesNoType.Yes Then
                stbHeader.Append(GetReportXML("DG Document Header Customer", iSectionHeight, typConnection))
                ' Only the customer-logo DG layout has its debtor ID replaced here.
                stbHeader.Replace("%DebtorID%", _typCustomerOrder.CustomerID)
            Else
                stbHeader.Append(GetReportXML("DG Document Header", iSectionHeight, typConnection))
            End If

            If _bReprinted Then
                stbHeader.Replace("%Reprint%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField1, "Reprint", ManageParameters.SearchParam_SortByTypes.SortOrder))
            Else
                stbHeader.Replace("%Reprint%", "")
            End If

            With _typCompanyInfo.PostalAddress
                sCompanyAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            Select Case iCurrentcopyno
                Case 1
                Case 2
                    stbHeader.Replace("%CopyType%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField1, "Delivery Docket", ManageParameters.SearchParam_SortByTypes.SortOrder))
                Case Else
                    stbHeader.Replace("%CopyType%", typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.TextField1, "Office Copy", ManageParameters.SearchParam_SortByTypes.SortOrder))
            End Select

            With _typCustomerOrder.Customer.PostalAddress
                sDebtorAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
            End With

            'Fill the Header Besides The Table

            stbHeader.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbHeader.Replace("%CompanyDetails%", System.Web.HttpUtility.HtmlEncode(sCompanyAddress))
            stbHeader.Replace("%CompanyPhone%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            stbHeader.Replace("%CompanyFax%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))


            _typCustomerOrder.Customer.TelephoneNumbers = clsTelephone.Populate_Telephone(typConnection, ReferenceType.DEBTOR, _typCustomerOrder.CustomerID)

            stbHeader.Replace("%CustPhone%", System.Web.HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Telephone, typConnection)))
            stbHeader.Replace("%CustFax%", System.Web.HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Fax, typConnection)))
            stbHeader.Replace("%OrderNo%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.OrderNo))
            stbHeader.Replace("%PrintDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_Short")))
            stbHeader.Replace("%DelDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(_typCustomerOrder.DeliveryDate, "DATE_Short")))
            stbHeader.Replace("%CustName%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.Customer.DebtorName))
            stbHeader.Replace("%CustDetails%", System.Web.HttpUtility.HtmlEncode(sDebtorAddress))


            stbHeader.Replace("%CustPhone%", System.Web.HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Telephone, typConnection)))
            stbHeader.Replace("%CustFax%", System.Web.HttpUtility.HtmlEncode(clsTelephone.GetDefaultPhoneFax(_typCustomerOrder.Customer.TelephoneNumbers, TelephoneType.Fax, typConnection)))

            ' The custom DG message prints only when the debtor enables it and supplies text.
            ' Otherwise the placeholder is blanked.
            If _typCustomerOrder.Customer.UseCustomMessageDG = YesNoType.Yes And _typCustomerOrder.Customer.CustomMessageDG <> "" Then
                stbHeader.Replace("%CustomMessageDG%", System.Web.HttpUtility.HtmlEncode(_typCustomerOrder.Customer.CustomMessageDG).ToString)
            Else
                stbHeader.Replace("%CustomMessageDG%", "")
            End If

            Return stbHeader.ToString


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the DG footer and assigns its height.
    ''' </summary>
    Private Function GetDGFooter(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        GetDGFooter = ""

        Try
            Dim stbFooter As New System.Text.StringBuilder

            'Add the footer complete with totals to the page
            stbFooter.Append(GetReportXML("DG Document Footer", iSectionHeight, typConnection))

            Return stbFooter.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' The function uses the _Dataset.tables(0) and processing the line summary and line detail sections and does not
    ''' display the bin locations.
    ''' </summary>
    ''' <param name="iAvailable">the number of vertics available on the page to display data</param>
    ''' <param name="iSectionHeight">a byref variable to manage the height of the available page. 
    ''' Return the height of the data displayed on the page.</param>
    ''' <param name="typConnection">pass connection variables throughout the manager.</param>
    ''' <returns>Returns the line details in XML format, or a message starting with "Error:" when it has a problem executing.</returns>
    ''' <remarks></remarks>
    Private Function GetLinesInProductOrder(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String


        ' Renders order lines from _iLineCounter until space runs out. Each line shows the product
        ' line, its DG line, then its product batches (dockets that have them) or its bin/batch
        ' rows. If everything fits, the line summary is added. When the summary does not fit, the
        ' next call loops over no lines and adds only the summary. For example, after all 5 lines
        ' the counter is 5, and the next page gets just the summary.
        Dim iLineHeight As Integer
        Dim iSummHeight As Integer
        Dim iProcessSpace As Integer

        GetLinesInProductOrder = ""

        Try
            Dim stbLineDetail As New System.Text.StringBuilder
            Dim sLineDetail As String = ""
            Dim sGroupDetail As String = ""

            iProcessSpace = _iCurrPageHeight
            sLineDetail = GetReportXML("Line Detail", iLineHeight, typConnection)
            sGroupDetail = GetReportXML("Line Summary", iSummHeight, typConnection)

            'Process The ID's For The Print Out
            For _iLineCounter = _iLineCounter To _dtsOrderLines.Tables(0).Rows.Count - 1

                'Check if there is any image content on that row/product.
                'Check if the image that is set is the same as the built DB structure.
                'Set the image if it is different.
                If Not IsDBNull(_dtsOrderLines.Tables(0).Rows(_iLineCounter)("ImageContent")) Then
                    ' The first image seen is kept. Any later line with different bytes stops
                    ' rendering with the "Error:" message key.
                    If _bytProductImage Is Nothing Then
                        _bytProductImage = _dtsOrderLines.Tables(0).Rows(_iLineCounter)("ImageContent")
                    Else
                        If Not System.Collections.StructuralComparisons.StructuralEqualityComparer.Equals(_bytProductImage, CType(_dtsOrderLines.Tables(0).Rows(_iLineCounter)("ImageContent"), Byte())) Then
                            Return "Error:clsCustomerOrderPickSlip_1"
                        End If
                    End If

                End If


                'Look at the next page.
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                'Process the Product (Product Information Only)
                stbLineDetail.Append(sLineDetail)
                ' The Y position is set before the placeholders are filled, so the new segment
                ' lands at iProcessSpace.
                clsCommonFunctions.SetXMLPosition(stbLineDetail, "LineYPlus", iProcessSpace, typConnection)
                Dim decQtyShipped As Decimal = _dtsOrderLines.Tables(0).Rows(_iLineCounter)("QtyShipped")
                ReplaceProductLineVariables(stbLineDetail, _dtsOrderLines.Tables(0).Rows(_iLineCounter), iProcessSpace, typConnection, decQtyShipped)
                iSectionHeight += iLineHeight
                iProcessSpace += iLineHeight
                iAvailable -= iLineHeight

                'check space for the DG lines
                Dim iLineDGHeight As Integer = 0
                ' DG detail goes directly under the product line. Its height comes back through
                ' iLineDGHeight.
                stbLineDetail.Append(GetLineDGDetail(iAvailable, iProcessSpace, iLineDGHeight, typConnection))
                iSectionHeight += iLineDGHeight
                iProcessSpace += iLineDGHeight
                iAvailable -= iLineDGHeight


                Dim iBatchBinHeight As Integer = 0
                ' Narrows the product batches to this line. The view stays filtered to the last
                ' line rendered.
                If Not _dtvProductBatches Is Nothing Then
                    _dtvProductBatches.RowFilter = "DocumentLineID = " & _dtsOrderLines.Tables(0).Rows(_iLineCounter)("ID")
                End If

                ' Dockets with stock batches recorded against the line list those batches. All
                ' other cases list the bin and batch rows.
                If _bDespatchDocket AndAlso _dtvProductBatches.Count > 0 Then

                    stbLineDetail.Append(GetProductBatches(iAvailable, iProcessSpace, iBatchBinHeight, typConnection))
                Else
                    'Process the Batch and Bin (If Needed)

                    stbLineDetail.Append(GetBatchBinLines(iAvailable, iProcessSpace, iBatchBinHeight, typConnection))

                End If


                iSectionHeight += iBatchBinHeight
                iProcessSpace += iBatchBinHeight
                iAvailable -= iBatchBinHeight

                'clear the batches if we are no longer continuing to the next page
                If Not _bLineContinued Then

                    Dim iQtyShip As Integer
                    iQtyShip = _dtsOrderLines.Tables(0).Rows(_iLineCounter)("QtyShipped")
                    _decProductVolumeTotal += (_dtsOrderLines.Tables(0).Rows(_iLineCounter)("ProductVolume") * iQtyShip)
                    _decProductWeightTotal += (_dtsOrderLines.Tables(0).Rows(_iLineCounter)("ProductWeight") * iQtyShip)
                    _decProductMinFillWeightTotal += (_dtsOrderLines.Tables(0).Rows(_iLineCounter)("ProductMinFillWeight") * iQtyShip)
                    _decQtyTotal += iQtyShip

                End If

                'Let us exit if we need to print (Stock Items and Particulars)

                If _bMoreToCome Then
                    Exit For
                End If

            Next _iLineCounter


            If Not _bMoreToCome Then

                'Check if we have enough space for line summary/totals (BOL Summaries)
                If iAvailable >= iSummHeight Then

                    ' The height is moved into the page height here and zeroed, so PrintDocument's
                    ' later addition does not count it twice.
                    _iCurrPageHeight += iSectionHeight
                    iSectionHeight = 0


                    stbLineDetail.Append(sGroupDetail)

                    ReplaceLineSummaryVariables(stbLineDetail, iProcessSpace, typConnection)
                Else

                    _bMoreToCome = True

                End If

            End If

            'Copy the information into the String.
            GetLinesInProductOrder = stbLineDetail.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Renders bin rows in pick-sequence order. A new bin or product starts a product line whose
    ''' quantity is the sum of that bin's rows for the product. Following rows for the same bin and
    ''' product become batch lines. DG products use DG layouts with their class, UN and weight, and
    ''' tracked packages use the pallet layouts.
    ''' </summary>
    Private Function GetLinesInBinOrder(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal bIncludePallets As Boolean, ByVal typConnection As clsConnectionVars) As String

        Try
            Dim stbLineDetail As New System.Text.StringBuilder
            Dim sLineDetail As String = ""
            Dim iLineHeight As Integer
            Dim iProcessSpace As Integer
            Dim sRowFilter As String
            Dim sBinDetail As String = ""
            Dim sLastBinCode As String = ""
            Dim sLastProductCode As String = ""
            Dim stbGroupDetail As New System.Text.StringBuilder()
            Dim iSumHeight As Integer
            Dim iQtyTotal As Decimal
            Dim bShowOnlyGradedBatches As Boolean

            GetLinesInBinOrder = ""

            iProcessSpace = _iCurrPageHeight

            ' When set, batch lines appear only where graded stock exists for the line and bin.
            If _typCustOrderDefaultValueVar.GetValue_DefaultValue("SHOW_ONLY_GRADED_BATCHES") = clsYesNoVar.Yes(typConnection) Then
                bShowOnlyGradedBatches = True
            End If

            stbGroupDetail.Append(GetReportXML("Line Summary", iSumHeight, typConnection))

            ' The sort sets the row order that _iLineCounter indexes.
            _dtvBinDetails.Sort = "PickSequenceNo, BinCode, ProductID"

            ' A separate view over the same table is used for the graded checks, so the main
            ' view's sort and filter stay as they are.
            Dim dtvNewDataView As New DataView(_dtvBinDetails.Table)
            dtvNewDataView.RowFilter = _dtvBinDetails.RowFilter

            For _iLineCounter = _iLineCounter To _dtvBinDetails.Table.Rows.Count - 1

                Dim blnBatches As Boolean = False

                With _dtvBinDetails(_iLineCounter)
                    sBinDetail = ""

                    Dim iBatchHeight As Integer = 0

                    ' Finds the order line for this bin row by its ID.
                    Dim drSelectedLines As DataRow() = _dtsOrderLines.Tables(0).Select("ID=" & .Item("CustomerOrderLineID"))
                    For Each drProductDetail As DataRow In drSelectedLines
                        ' Same bin and product as the previous row: this row becomes a batch line
                        ' under the product line already printed.
                        If .Item("BinCode").ToString.Trim = sLastBinCode And drProductDetail.Item("ProductCode").ToString.Trim = sLastProductCode Then
                            ' add batch details once per bin
                            If bShowOnlyGradedBatches Then
                                ' No graded rows means nothing is drawn for this row: the detail
                                ' is emptied and its height zeroed.
                                dtvNewDataView.RowFilter = "GradeID > 0 AND CustomerOrderLineID = " & .Item("CustomerOrderLineID") & " AND BinCode = " & typConnection.dbcConnector.Str2RowFilter(sLastBinCode)
                                If dtvNewDataView.Count > 0 Then
                                    blnBatches = True
                                Else
                                    blnBatches = False
                                    sLineDetail = ""
                                    iLineHeight = 0
                                End If
                            Else
                                blnBatches = True
                            End If

                            If blnBatches Then
                                If bIncludePallets Then
                                    sLineDetail = GetReportXML("Batch Pallet Detail Bin Order", iLineHeight, typConnection)
                                Else
                                    sLineDetail = GetReportXML("Batch Detail Bin Order", iLineHeight, typConnection)
                                End If
                            End If
                        Else

                            'have the customer order breaks per product (3 - 2017.02.01)
                            sLastProductCode = drProductDetail.Item("ProductCode").ToString.Trim
                            'have the customer order breaks per Bin (3 - 2017.02.01)
                            sLastBinCode = .Item("BinCode").ToString.Trim
                            ' This filter decides both the DG layout choice here and the
                            ' ReplaceDGInfo call further down.
                            _dtvDGData.RowFilter = "ProductID=" & drProductDetail.Item("ProductID")
                            If _dtvDGData.Count = 0 Then
                                If bIncludePallets Then
                                    sLineDetail = GetReportXML("Line Pallet Detail Bin Order", iLineHeight, typConnection)
                                Else
                                    sLineDetail = GetReportXML("Line Detail Bin Order", iLineHeight, typConnection)
                                End If
                                If bShowOnlyGradedBatches Then
                                    dtvNewDataView.RowFilter = "GradeID > 0 AND CustomerOrderLineID = " & .Item("CustomerOrderLineID") & " AND BinCode = " & typConnection.dbcConnector.Str2RowFilter(sLastBinCode)

                                    If dtvNewDataView.Count > 0 Then
                                        ' A graded batch line may print directly under a new
                                        ' product line. Its height is held in iBatchHeight.
                                        sBinDetail = GetReportXML("Batch Detail Bin Order", iBatchHeight, typConnection)
                                    End If
                                End If
                            Else

                                If bIncludePallets Then
                                    sLineDetail = GetReportXML("Line Pallet Detail DG Bin Order", iLineHeight, typConnection)
                                Else
                                    sLineDetail = GetReportXML("Line Detail DG Bin Order", iLineHeight, typConnection)
                                End If
                            End If

                            ' The quantity is totalled across every row with the same bin and
                            ' product. For example, bin rows of 3 and 2 for one product print 5 on
                            ' the product line. A row without a bin uses only its own quantity.
                            If Not IsDBNull(_dtvBinDetails(_iLineCounter)("BinCode")) Then
                                sRowFilter = "BinCode= " & typConnection.dbcConnector.Str2RowFilter(_dtvBinDetails(_iLineCounter)("BinCode"))
                                sRowFilter = sRowFilter & " and ProductID =" & _dtvBinDetails(_iLineCounter)("ProductID")
                                iQtyTotal = 0
                                For Each drProduct As DataRow In _dtvBinDetails.Table.Select(sRowFilter)
                                    iQtyTotal += drProduct("QtyShipped")
                                Next

                            Else
                                iQtyTotal = Val(_dtvBinDetails(_iLineCounter)("QtyShipped").ToString)
                            End If

                            ' Continue For moves the inner loop on, and the outer Exit For below
                            ' then stops. This row is redrawn on the next page before its totals
                            ' are added.
                            If iAvailable < iLineHeight + iBatchHeight Then
                                _bMoreToCome = True
                                Continue For
                            End If

                            _decProductVolumeTotal += (drProductDetail.Item("ProductVolume") * iQtyTotal)
                            _decProductWeightTotal += (drProductDetail.Item("ProductWeight") * iQtyTotal)
                            _decProductMinFillWeightTotal += (drProductDetail.Item("ProductMinFillWeight") * iQtyTotal)
                            _decQtyTotal += iQtyTotal
                        End If

                        If iAvailable < iLineHeight + iBatchHeight Then
                            _bMoreToCome = True
                        Else
                            stbLineDetail.Append(sLineDetail)

                            ReplaceProductLineVariables(stbLineDetail, drProductDetail, iProcessSpace, typConnection, iQtyTotal)

                            ' The product line is filled at the current Y, then Y moves down by
                            ' the line height so the batch segment gets the next position. The
                            ' line height is zeroed so the total advance below is counted once.
                            If iBatchHeight > 0 Then
                                stbLineDetail.Append(sBinDetail)
                                iProcessSpace += iLineHeight
                                iAvailable -= iLineHeight
                                iLineHeight = 0
                            End If

                            ' Fills bin, batch, pallet and date placeholders wherever they remain
                            ' in the builder, including an appended batch segment.
                            ReplaceBatchBinVariables(stbLineDetail, _dtvBinDetails(_iLineCounter), drProductDetail("ProductUOMID"), iProcessSpace, typConnection)
                            If _dtvDGData.Count <> 0 Then
                                ReplaceDGInfo(stbLineDetail, _dtvDGData(0), iProcessSpace, iQtyTotal, typConnection)
                            End If

                            'add minimum distance moving down the page
                            clsCommonFunctions.SetXMLPosition(stbLineDetail, "LineYPlus", iProcessSpace, typConnection)

                            iSectionHeight += iLineHeight + iBatchHeight
                            iProcessSpace += iLineHeight + iBatchHeight
                            iAvailable -= iLineHeight + iBatchHeight

                            If _bMoreToCome Then
                                Exit For
                            End If
                        End If

                    Next drProductDetail
                End With

                If _bMoreToCome Then
                    Exit For
                End If

            Next _iLineCounter


            If Not _bMoreToCome Then

                'Check if we have enough space for line summary/totals (BOL Summaries)
                If iAvailable >= iSumHeight Then

                    _iCurrPageHeight += iSectionHeight
                    iSectionHeight = 0

                    stbLineDetail.Append(stbGroupDetail)
                    ReplaceLineSummaryVariables(stbLineDetail, iProcessSpace, typConnection)

                Else

                    ' The summary did not fit. The next page starts with the repeated line marked
                    ' as continued.
                    _bMoreToCome = True
                    _bLineContinued = True  'we are breaking in the middle of a line, so we will continue printing the line on the next page

                End If

            End If

            'Copy the information into the String.
            GetLinesInBinOrder = stbLineDetail.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Replaces variable out of the line details.
    ''' </summary>
    ''' <param name="stbBuilder">a stringbuilder that contains the line details in XML format.</param>
    ''' <remarks>Populates %LineY1%, %Line No.%, %Product%, %Description%, %QtyOrd%, %SOHUnits%</remarks>
    Private Sub ReplaceProductLineVariables(ByRef stbBuilder As System.Text.StringBuilder, ByVal rowProduct As DataRow, ByVal iHeight As Integer, ByVal typConnection As clsConnectionVars, ByVal decQtyShipped As Decimal)

        ' Replace works on the whole builder, so every earlier segment must already be filled.
        ' Only the newest segment may still contain placeholders.
        Try
            stbBuilder.Replace("%LineY1%", iHeight)
            stbBuilder.Replace("%LineNo%", System.Web.HttpUtility.HtmlEncode(rowProduct("LineNumber").ToString))
            stbBuilder.Replace("%Product%", System.Web.HttpUtility.HtmlEncode(rowProduct("ProductCode").ToString))
            stbBuilder.Replace("%Description%", System.Web.HttpUtility.HtmlEncode(rowProduct("ProductDesc").ToString))
            stbBuilder.Replace("%ShortDescription%", System.Web.HttpUtility.HtmlEncode(rowProduct("ShortDesc").ToString))
            stbBuilder.Replace("%UOM%", System.Web.HttpUtility.HtmlEncode(rowProduct("ProductUOMCode").ToString))
            stbBuilder.Replace("%CustPONumber%", System.Web.HttpUtility.HtmlEncode(rowProduct("CustomerPONumber").ToString))
            stbBuilder.Replace("%CustProduct%", System.Web.HttpUtility.HtmlEncode(rowProduct("CustomerProductNumber").ToString))
            stbBuilder.Replace("%CustQtyOrd%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(rowProduct("CustomerOrderedQty")), "Currency")))
            ' A continued line shows the continued text in place of quantities. The flag is
            ' cleared here, so only the first line on the page shows it.
            If _bLineContinued Then
                stbBuilder.Replace("%QtyOrd%", System.Web.HttpUtility.HtmlEncode(_sContinued))
                stbBuilder.Replace("%Continued%", System.Web.HttpUtility.HtmlEncode(_sContinued))
                stbBuilder.Replace("%QtyShipped%", System.Web.HttpUtility.HtmlEncode(_sContinued))

                stbBuilder.Replace("%SOHUnits%", System.Web.HttpUtility.HtmlEncode(_sContinued))
                _bLineContinued = False
            Else
                ' %QtyOrd% is filled from QtyShipped, not from an ordered quantity column.
                stbBuilder.Replace("%QtyOrd%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(rowProduct("QtyShipped")), "Currency")))
                stbBuilder.Replace("%Continued%", "")
                stbBuilder.Replace("%QtyShipped%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decQtyShipped, "Decimal")))

                ' Converts the shipped quantity from the line's unit to stock-on-hand units.
                Dim decSOHUnit As Decimal = clsUnitOfMeasure.GetStockOnHandUOMQty(rowProduct("ProductUOMID"), rowProduct("QtyShipped"), typConnection)
                stbBuilder.Replace("%SOHUnits%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decSOHUnit, "Currency")))
            End If

            ' Line volume and weights are the per-unit value times the quantity passed in. For
            ' example, volume 0.02 × 5 gives 0.1 before formatting.
            stbBuilder.Replace("%cubic%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(rowProduct("ProductVolume") * decQtyShipped, "Round_3")))
            stbBuilder.Replace("%weight%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(rowProduct("ProductWeight") * decQtyShipped, "Round_1")))
            stbBuilder.Replace("%MinFillWeight%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(rowProduct("ProductMinFillWeight") * decQtyShipped, "Round_1")))
            clsCommonFunctions.SetXMLPosition(stbBuilder, "LineYPlus", iHeight, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces variable out of the batches.
    ''' </summary>
    ''' <param name="stbBuilder">a stringbuilder that contains the batch details in XML format.</param>
    ''' <remarks>Populates %LineY1%, %Batch%, %MFD%, %Grade%, %BatchQty%</remarks>
    Private Sub ReplaceBatchBinVariables(ByRef stbBuilder As System.Text.StringBuilder, ByVal drvBatchBin As DataRowView, ByVal lProductUOMID As Long, ByVal iHeight As Integer, ByVal typConnection As clsConnectionVars)

        ' Fills bin, batch, pallet, package, receipt and grade placeholders for one bin row. Null
        ' dates become blanks, and the quantity is also shown in stock-on-hand units.
        Try
            Dim sSerialBatch As String = String.Empty
            Dim sPallet As String = String.Empty
            sSerialBatch = drvBatchBin("SerialBatch").ToString
            sPallet = drvBatchBin("PalletNo").ToString
            stbBuilder.Replace("%LineY1%", iHeight)
            clsCommonFunctions.SetXMLPosition(stbBuilder, "LineYPlus", iHeight, typConnection)

            stbBuilder.Replace("%Bin%", System.Web.HttpUtility.HtmlEncode(drvBatchBin("BinCode").ToString))
            stbBuilder.Replace("%Batch%", System.Web.HttpUtility.HtmlEncode(sSerialBatch))
            stbBuilder.Replace("%Pallet%", System.Web.HttpUtility.HtmlEncode(sPallet))
            stbBuilder.Replace("%PackTypeCode%", System.Web.HttpUtility.HtmlEncode(drvBatchBin("PackageTypeCode").ToString))
            stbBuilder.Replace("%PackTypeDesc%", System.Web.HttpUtility.HtmlEncode(drvBatchBin("PackageTypeDesc").ToString))
            stbBuilder.Replace("%ReceiptReference%", System.Web.HttpUtility.HtmlEncode(drvBatchBin("ReceiptReference").ToString))

            If IsDBNull(drvBatchBin("UseByDate")) Then
                stbBuilder.Replace("%UseBy%", "")
            Else
                stbBuilder.Replace("%UseBy%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(drvBatchBin("UseByDate")), "DATE_Short")))
            End If

            If IsDBNull(drvBatchBin("MfgDate")) Then
                stbBuilder.Replace("%MfgDate%", "")
            Else
                stbBuilder.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(drvBatchBin("MfgDate")), "DATE_Short")))
            End If

            stbBuilder.Replace("%Grade%", System.Web.HttpUtility.HtmlEncode(drvBatchBin("GradeCode").ToString))
            ' PackageLineSOHQty comes from the bin query: the package's matching quantity divided
            ' by the line unit's conversion quantity.
            stbBuilder.Replace("%BatchQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(drvBatchBin("QtyShipped")), "Currency")))
            stbBuilder.Replace("%PalletLineQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(drvBatchBin("PackageLineSOHQty")), "Currency")))
            Dim decSOHUnit As Decimal = clsUnitOfMeasure.GetStockOnHandUOMQty(lProductUOMID, drvBatchBin("QtyShipped"), typConnection)
            stbBuilder.Replace("%BatchSOHUnits%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decSOHUnit, "Currency")))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces DG variables
    ''' </summary>
    ''' <param name="stbBuilder">The report XML</param>
    ''' <param name="drvDGInfo">The dataview containing the DG info</param>
    ''' <param name="iHeight">The height to be printed at</param>
    ''' <param name="typConnection">Connection vars</param>
    ''' <remarks></remarks>
    Private Sub ReplaceDGInfo(ByRef stbBuilder As System.Text.StringBuilder, ByVal drvDGInfo As DataRowView, ByVal iHeight As Integer, ByVal decQtyShipped As Decimal, ByVal typConnection As clsConnectionVars)

        ' Fills DG class, UN number, packing group and total weight on a bin-order DG line.
        Try
            With drvDGInfo

                clsCommonFunctions.SetXMLPosition(stbBuilder, "LineYPlus", iHeight, typConnection)
                stbBuilder.Replace("%Class%", System.Web.HttpUtility.HtmlEncode(.Item("DGClassCode").ToString))
                stbBuilder.Replace("%UNNum%", System.Web.HttpUtility.HtmlEncode(.Item("DGUNIDNumber").ToString))
                stbBuilder.Replace("%PckGrp%", System.Web.HttpUtility.HtmlEncode(.Item("DGPackGroupCode").ToString))
                ' Total weight is net weight times quantity. For example, 1.5 × 4 = 6.
                stbBuilder.Replace("%TotWeight%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(Double.Parse(.Item("NetWeight") * decQtyShipped), "Round_1")))

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces variables in the line summary code and returns back the completed section
    ''' </summary>
    ''' <param name="stbBuilder"></param>
    ''' <remarks></remarks>
    Private Sub ReplaceLineSummaryVariables(ByRef stbBuilder As System.Text.StringBuilder, ByVal iHeight As Integer, ByVal typConnection As clsConnectionVars)

        ' Called only after every line is rendered, so it shows the complete totals.
        Try

            stbBuilder.Replace("%QtyTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decQtyTotal), "Decimal"))
            stbBuilder.Replace("%VolumeTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decProductVolumeTotal), "Round_3"))
            stbBuilder.Replace("%WeightTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decProductWeightTotal), "Round_1"))
            stbBuilder.Replace("%MinFillWeightTotal%", typConnection.mlpProcessor.FormatNumber(CDbl(_decProductMinFillWeightTotal), "Round_1"))
            stbBuilder.Replace("%LineY1%", iHeight)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Renders DG rows from _iLineCounter until space runs out. The grouped view is used when the
    ''' grouping default is Yes, the per-product view otherwise. The default check must match the
    ''' constructor's decision to load the grouped view.
    ''' </summary>
    Private Function GetDGLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

        Try
            Dim stbLineDetail As New System.Text.StringBuilder
            Dim sLineDetail As String = ""
            Dim iLineHeight As Integer
            Dim iProcessSpace As Integer

            GetDGLines = ""

            iProcessSpace = _iCurrPageHeight

            sLineDetail = GetReportXML("DG Line Detail", iLineHeight, typConnection)

            If Val(_typCustOrderDefaultValueVar.GetValue("PRINT_GROUPED_DG_INFO_LINES", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then

                'Process The ID's For The Print Out
                For _iLineCounter = _iLineCounter To _dtvDGDataGroupByPrintOut.Count - 1

                    'Look at the next page.
                    If iAvailable < iLineHeight Then
                        _bMoreToCome = True
                        Exit For
                    End If

                    'Process the Product
                    stbLineDetail.Append(sLineDetail)

                    With _dtvDGDataGroupByPrintOut(_iLineCounter)

                        Dim decQtyShipped As Decimal
                        Dim decQtySOH As Decimal

                        stbLineDetail.Replace("%LineY1%", iProcessSpace)
                        clsCommonFunctions.SetXMLPosition(stbLineDetail, "LineYPlus", iProcessSpace, typConnection)
                        stbLineDetail.Replace("%ProdShipName%", System.Web.HttpUtility.HtmlEncode(.Item("DGShippingDesc").ToString))
                        stbLineDetail.Replace("%Class%", System.Web.HttpUtility.HtmlEncode(.Item("DGClassCode").ToString))
                        stbLineDetail.Replace("%SubRisk%", System.Web.HttpUtility.HtmlEncode(.Item("DGSubClassCode").ToString))
                        stbLineDetail.Replace("%UNNum%", System.Web.HttpUtility.HtmlEncode(.Item("DGUNIDNumber").ToString))
                        stbLineDetail.Replace("%PckGrp%", System.Web.HttpUtility.HtmlEncode(.Item("DGPackGroupCode").ToString))
                        stbLineDetail.Replace("%PckType%", System.Web.HttpUtility.HtmlEncode(.Item("DGPackTypeUOMDesc").ToString))

                        ' Values pass through the helper with 6 as a parameter. In grouped mode
                        ' the package count is the summed stock-on-hand quantity, with no unit
                        ' conversion.
                        decQtyShipped = gcmlFunction.GetValue(.Item("QTYShipped").ToString, 6)
                        decQtySOH = gcmlFunction.GetValue(.Item("SOHQuantity").ToString, 6)
                        stbLineDetail.Replace("%NumPkg%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decQtySOH, "Currency")))
                        stbLineDetail.Replace("%QtyOrd%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decQtyShipped, "Currency")))

                        ' In grouped mode NetWeight is the SQL sum of the grouped products' net
                        ' weights.
                        stbLineDetail.Replace("%NetWeight%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Item("NetWeight"), "Decimal")))
                        Dim decTotalWeight As Decimal = gcmlFunction.GetValue(.Item("TotalWeight").ToString, 6)
                        stbLineDetail.Replace("%TotWeight%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decTotalWeight, "Decimal")))
                        stbLineDetail.Replace("%EPGNo%", System.Web.HttpUtility.HtmlEncode(.Item("DGEPGNumber").ToString))

                    End With

                    iSectionHeight += iLineHeight
                    iProcessSpace += iLineHeight
                    iAvailable -= iLineHeight

                    If _bMoreToCome Then
                        Exit For
                    End If
                Next _iLineCounter

            Else

                'Process The ID's For The Print Out
                For _iLineCounter = _iLineCounter To _dtvDGData.Count - 1

                    'Look at the next page.
                    If iAvailable < iLineHeight Then
                        _bMoreToCome = True
                        Exit For
                    End If

                    'Process the Product
                    stbLineDetail.Append(sLineDetail)

                    With _dtvDGData(_iLineCounter)
                        Dim decQtyShipped As Decimal
                        Dim decNetWeight As Decimal
                        Dim decQtySOH As Decimal

                        stbLineDetail.Replace("%LineY1%", iProcessSpace)
                        clsCommonFunctions.SetXMLPosition(stbLineDetail, "LineYPlus", iProcessSpace, typConnection)
                        stbLineDetail.Replace("%ProdShipName%", System.Web.HttpUtility.HtmlEncode(.Item("DGShippingDesc").ToString))
                        stbLineDetail.Replace("%Class%", System.Web.HttpUtility.HtmlEncode(.Item("DGClassCode").ToString))
                        stbLineDetail.Replace("%SubRisk%", System.Web.HttpUtility.HtmlEncode(.Item("DGSubClassCode").ToString))
                        stbLineDetail.Replace("%UNNum%", System.Web.HttpUtility.HtmlEncode(.Item("DGUNIDNumber").ToString))
                        stbLineDetail.Replace("%PckGrp%", System.Web.HttpUtility.HtmlEncode(.Item("DGPackGroupCode").ToString))
                        stbLineDetail.Replace("%PckType%", System.Web.HttpUtility.HtmlEncode(.Item("DGPackTypeUOMDesc").ToString))

                        decQtyShipped = gcmlFunction.GetValue(.Item("QTYShipped").ToString, 6)
                        decQtySOH = gcmlFunction.GetValue(.Item("SOHQuantity").ToString, 6)
                        ' Per product, the stock-on-hand quantity is converted into the DG
                        ' pack-type unit to give the package count.
                        decQtySOH = clsUnitOfMeasure.GetFromStockOnHandUOMQty(Val(.Item("DGPackTypeUOMID").ToString), decQtySOH, typConnection)
                        stbLineDetail.Replace("%NumPkg%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decQtySOH, "Currency")))
                        stbLineDetail.Replace("%QtyOrd%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decQtyShipped, "Currency")))

                        ' Net weight is the product's stock-on-hand unit weight.
                        decNetWeight = clsUnitOfMeasure.GetStockOnHandWeight(.Item("ProductID"), typConnection)
                        stbLineDetail.Replace("%NetWeight%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decNetWeight, "Decimal")))
                        Dim decTotalWeight As Decimal = gcmlFunction.GetValue(.Item("TotalWeight").ToString, 6)
                        stbLineDetail.Replace("%TotWeight%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decTotalWeight, "Decimal")))
                        stbLineDetail.Replace("%EPGNo%", System.Web.HttpUtility.HtmlEncode(.Item("DGEPGNumber").ToString))


                    End With

                    iSectionHeight += iLineHeight
                    iProcessSpace += iLineHeight
                    iAvailable -= iLineHeight

                    If _bMoreToCome Then
                        Exit For
                    End If
                Next _iLineCounter

            End If

            'Copy the information into the String.
            GetDGLines = stbLineDetail.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Return the details needed by the DG product (brought back to the calling function to add it to the calling function)
    ''' </summary>
    ''' <param name="iAvailable"></param>
    ''' <param name="iHeight"></param>
    ''' <param name="iSectionHeight"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLineDGDetail(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

        ' Builds the DG line for the current order line. It returns an empty string when the
        ' product has no DG data. If the segment would not fit, it marks the page break and the
        ' continued line and returns empty.
        Dim iLineHeight As Integer

        GetLineDGDetail = ""

        Try
            Dim stbParticularsDetail As New System.Text.StringBuilder()
            Dim sParticularsDetail As String = ""

            sParticularsDetail = GetReportXML("Line DG Detail", iLineHeight, typConnection)

            ' This filter leaves the shared DG view narrowed to this product, which PrintDocument
            ' clears before the DG pages.
            _dtvDGData.RowFilter = "ProductID=" & _dtsOrderLines.Tables(0).Rows(_iLineCounter)("ProductID")

            If iAvailable < iLineHeight Then

                _bMoreToCome = True
                _bLineContinued = True
                Exit Function

            End If

            If _dtvDGData.Count = 0 Then
                Return ""
            End If

            With _dtvDGData(0)

                stbParticularsDetail.Append(sParticularsDetail)

                stbParticularsDetail.Replace("%LineY1%", iHeight)
                clsCommonFunctions.SetXMLPosition(stbParticularsDetail, "LineYPlus", iHeight, typConnection)
                stbParticularsDetail.Replace("%Class%", System.Web.HttpUtility.HtmlEncode(.Item("DGClassCode").ToString))
                stbParticularsDetail.Replace("%UNNum%", System.Web.HttpUtility.HtmlEncode(.Item("DGUNIDNumber").ToString))
                stbParticularsDetail.Replace("%PckGrp%", System.Web.HttpUtility.HtmlEncode(.Item("DGPackGroupCode").ToString))
                Dim decWeightShipped As Decimal
                ' Weight is the shipped quantity converted to stock-on-hand units, times the
                ' stock-on-hand weight. For example, 2 cartons of 12 give 24, and 24 × 0.5 = 12.
                decWeightShipped = _dtsOrderLines.Tables(0).Rows(_iLineCounter)("QtyShipped")
                decWeightShipped = clsUnitOfMeasure.GetStockOnHandUOMQty(.Item("ProductUOMID"), decWeightShipped, typConnection)
                decWeightShipped = decWeightShipped * clsUnitOfMeasure.GetStockOnHandWeight(.Item("ProductID"), typConnection)
                stbParticularsDetail.Replace("%TotWeight%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decWeightShipped, "Decimal")))

                ' iHeight and iAvailable are ByVal, so only iSectionHeight carries the height back
                ' to the caller.
                iSectionHeight += iLineHeight
                iHeight += iLineHeight
                iAvailable -= iLineHeight

            End With

            Return stbParticularsDetail.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the batchbin details
    ''' </summary>
    ''' <param name="iAvailable">The number of vertics available on the page to display data</param>
    ''' <param name="iHeight">The current height of the page.</param>
    ''' <param name="iSectionHeight">The current height of the section. Needs to be updated.</param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Function GetBatchBinLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

        ' Lists the current line's bin and batch rows from _iBatchLineCounter. On picking slips
        ' the bin-title layout is used for the first row of each bin. For example, bins 7, 7, 9
        ' give the title, default and title layouts. Dockets use the default layout for every row.
        GetBatchBinLines = ""

        Try

            Dim stbBatchBinDetail As New System.Text.StringBuilder
            Dim sBatchBinDefaultSegment As String = ""
            Dim sBatchBinDetail As String = ""
            Dim iLineHeight As Integer
            Dim lLastBinID As Long

            sBatchBinDefaultSegment = GetReportXML("Line Batch Detail", iLineHeight, typConnection)
            ' Both calls assign iLineHeight, so the height of the second layout is used for every
            ' row.
            sBatchBinDetail = GetReportXML("Line Bin Batch Detail", iLineHeight, typConnection)

            ' Filters and sorts the shared bin view for this line. The view stays that way after
            ' the call.
            _dtvBinDetails.RowFilter = "CustomerOrderLineID=" & _dtsOrderLines.Tables(0).Rows(_iLineCounter)("ID")
            _dtvBinDetails.Sort = "PickSequenceNo, BinCode"

            For _iBatchLineCounter = _iBatchLineCounter To _dtvBinDetails.Count - 1

                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                Else

                    With _dtvBinDetails(_iBatchLineCounter)

                        If lLastBinID <> Val(.Item("BinLocationID").ToString) Then

                            If _bDespatchDocket Then
                                'despatches don't want the bin title per line
                                stbBatchBinDetail.Append(sBatchBinDefaultSegment)
                            Else
                                stbBatchBinDetail.Append(sBatchBinDetail)
                            End If

                        Else
                            stbBatchBinDetail.Append(sBatchBinDefaultSegment)

                        End If

                        ' A null bin resets the tracker, so the next row with a bin counts as a
                        ' new bin.
                        If Not IsDBNull(.Item("BinLocationID")) Then
                            lLastBinID = .Item("BinLocationID")

                        Else
                            lLastBinID = 0

                        End If

                        clsCommonFunctions.SetXMLPosition(stbBatchBinDetail, "LineYPlus", iHeight, typConnection)
                        ReplaceBatchBinVariables(stbBatchBinDetail, _dtvBinDetails(_iBatchLineCounter), _dtsOrderLines.Tables(0).Rows(_iLineCounter)("ProductUOMID"), iHeight, typConnection)

                        iSectionHeight += iLineHeight
                        iHeight += iLineHeight
                        iAvailable -= iLineHeight

                    End With

                    If _bMoreToCome Then
                        Exit For
                    End If

                End If

            Next
            ' The batch counter restarts only when every row of the line fitted. After a break it
            ' keeps its place for the next page.
            If Not _bMoreToCome Then
                _iBatchLineCounter = 0
            End If

            'Copy the information into the String.
            Return stbBatchBinDetail.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the product batches created against the customer order only batches that don't have bin locations assigned to them
    ''' </summary>
    ''' <param name="iAvailable">The number of vertics available on the page to display data</param>
    ''' <param name="iHeight">The current height of the page.</param>
    ''' <param name="iSectionHeight">The current height of the section. Needs to be updated.</param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Function GetProductBatches(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

        ' Lists stock batches from the product-batch view, which the caller has already filtered
        ' to the current line. It resumes at _iBatchLineCounter like the bin rows.
        Dim stbBatches As New System.Text.StringBuilder

        Try

            Dim sLineDefaultSegment As String = ""
            Dim iLineHeight As Integer

            sLineDefaultSegment = GetReportXML("Product Batch Line", iLineHeight, typConnection)

            For _iBatchLineCounter = _iBatchLineCounter To _dtvProductBatches.Count - 1

                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                Else

                    With _dtvProductBatches(_iBatchLineCounter)

                        stbBatches.Append(sLineDefaultSegment)

                        stbBatches.Replace("%LineY1%", iHeight)
                        clsCommonFunctions.SetXMLPosition(stbBatches, "LineYPlus", iHeight, typConnection)
                        stbBatches.Replace("%Batch%", System.Web.HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))
                        stbBatches.Replace("%BatchQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("Quantity")), "Decimal")))

                        iSectionHeight += iLineHeight
                        iHeight += iLineHeight
                        iAvailable -= iLineHeight

                    End With

                End If

            Next
            If Not _bMoreToCome Then
                _iBatchLineCounter = 0
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try


        Return stbBatches.ToString

    End Function

    ''' <summary>
    ''' Looks up a section template by name in the layout table chosen by the constructor. The
    ''' markup is in TextField4 and the height in NumField1. A missing section returns "" and leaves
    ''' the height unchanged. The height is assigned, not added.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String

        Try
            Dim typParam As ManageParameters.cls_Param
            GetReportXML = ""
            typParam = _hstCustOrderFormats(sReportName)

            If Not typParam Is Nothing Then
                GetReportXML = typParam.TextField4
                iSectionHeight = typParam.NumField1
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Loads the order lines (by line ID) and one bin/batch row per batch detail. Columns the batch
    ''' detail lacks fall back to the line's values. It also loads the stock batches recorded
    ''' against the order. It returns False when the bin query or an exception is reported.
    ''' </summary>
    Private Function GetBinDetails(ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSql As String = ""
            Dim dtsResults As DataSet

            sSql = clsCustomerOrderLine.GetSQL_CustomerOrderLine(typConnection, " WHERE CustomerOrderID = " & _typCustomerOrder.ID & " ORDER BY CustomerOrderLine.ID ", True)
            _dtsOrderLines = typConnection.dbcConnector.GetDataSet(sSql)

            sSql = "     SELECT " & vbNewLine
            sSql += "     [CustomerOrderBatchDetail].[ID] " & vbNewLine
            sSql += "     , CustomerOrderLine.[LineNumber] " & vbNewLine
            sSql += "     , CustomerOrderLine.[ProductID] " & vbNewLine
            sSql += "     , CustomerOrderBatchDetail.[SerialBatchID] " & vbNewLine
            sSql += "     , CustomerOrderBatchDetail.[SerialBatch] " & vbNewLine


            ' Each CASE falls back to the line value when the batch detail column is null.
            sSql += "     , CASE WHEN CustomerOrderBatchDetail.QtyOrdered IS NULL THEN " & vbNewLine
            sSql += "         CustomerOrderLine.QtyOrdered " & vbNewLine
            sSql += "     ELSE " & vbNewLine
            sSql += "         CustomerOrderBatchDetail.[QtyOrdered]  " & vbNewLine
            sSql += "     END AS QtyOrdered " & vbNewLine
            sSql += "     , CASE WHEN CustomerOrderBatchDetail.QtyShipped IS NULL THEN " & vbNewLine
            sSql += "         CustomerOrderLine.QtyShipped " & vbNewLine
            sSql += "     ELSE " & vbNewLine
            sSql += "         CustomerOrderBatchDetail.[QtyShipped]  " & vbNewLine
            sSql += "     END AS QtyShipped " & vbNewLine
            sSql += "     , CustomerOrderLine.BackOrderQty " & vbNewLine

            sSql += "     , CustomerOrderLine.CustomerPONumber " & vbNewLine
            sSql += "     , CustomerOrderLine.CustomerProductNumber " & vbNewLine
            sSql += "     , CustomerOrderLine.CustomerOrderedQty " & vbNewLine

            sSql += "     , CustomerOrderBatchDetail.[UseByDate] " & vbNewLine
            sSql += "     , CustomerOrderBatchDetail.[GradeID] " & vbNewLine
            sSql += "     , CustomerOrderBatchDetail.[MfgDate] " & vbNewLine
            sSql += "     ,  WMS_Package.PalletNo " & vbNewLine
            sSql += "     ,  ISNULL(PackTypeParam_ML.Code, PackTypeParam.Code) AS PackageTypeCode " & vbNewLine
            sSql += "     ,  ISNULL(PackTypeParam_ML.Description, PackTypeParam.Description) AS PackageTypeDesc " & vbNewLine

            sSql += "     , CASE WHEN CustomerOrderBatchDetail.[CustomerOrderLineID]  IS NULL THEN " & vbNewLine
            sSql += "         CustomerOrderLine.ID " & vbNewLine
            sSql += "     ELSE " & vbNewLine
            sSql += "         CustomerOrderBatchDetail.[CustomerOrderLineID]   " & vbNewLine
            sSql += "     END AS CustomerOrderLineID " & vbNewLine
            sSql += "     , CASE WHEN CustomerOrderBatchDetail.[CustomerOrderID]  IS NULL THEN " & vbNewLine
            sSql += "         CustomerOrderLine.CustomerOrderID " & vbNewLine
            sSql += "     ELSE " & vbNewLine
            sSql += "         CustomerOrderBatchDetail.[CustomerOrderID]  " & vbNewLine
            sSql += "     END AS CustomerOrderID " & vbNewLine
            sSql += "     , CASE WHEN CustomerOrderBatchDetail.[SOHQtyShipped] IS NULL THEN " & vbNewLine
            sSql += "         CustomerOrderLine.SOHQuantity " & vbNewLine
            sSql += "     ELSE " & vbNewLine
            sSql += "         CustomerOrderBatchDetail.SOHQtyShipped " & vbNewLine
            sSql += "     END AS SOHQuantity " & vbNewLine


            sSql += "     , CustomerOrderBatchDetail.[ProdWHBatchBinID] " & vbNewLine
            sSql += "     , WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            sSql += "     , CustomerOrderBatchDetail.QtyShipped " & vbNewLine
            sSql += "     , CustomerOrderBatchDetail.SOHQtyShipped " & vbNewLine
            ' The receipt reference is the first stock order with a matching product, serial batch
            ' and use-by date. Two null use-by dates count as a match.
            sSql += "     , (SELECT TOP 1 StockOrder.reference" & vbNewLine
            sSql += "         FROM StockOrder " & vbNewLine
            sSql += "         INNER JOIN StockOrderLine ON StockOrderLine.StockOrderID = StockOrder.ID AND StockOrderLine.ProductID = CustomerOrderBatchDetail.ProductID " & vbNewLine
            sSql += "         INNER JOIN StockOrderBatch ON StockOrderBatch.StockOrderLineID = StockOrderLine.ID " & vbNewLine
            sSql += "             AND StockOrderBatch.serialbatch = CustomerOrderBatchDetail.SerialBatch " & vbNewLine
            sSql += "             AND ((StockOrderBatch.usebydate IS NULL " & vbNewLine
            sSql += "             AND CustomerOrderBatchDetail.usebydate IS NULL) " & vbNewLine
            sSql += "             OR StockOrderBatch.usebydate = CustomerOrderBatchDetail.usebydate)) " & vbNewLine
            sSql += "     AS ReceiptReference " & vbNewLine


            sSql += "     ," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "GradeCode") & vbNewLine
            ' Rows whose BinLocationID is -99 get the code '?????' and a pick sequence of -1, so
            ' they sort ahead of rows with a non-negative sequence.
            sSql += "     , CASE WHEN WMS_ProdWHBatchBin.BinLocationID = -99 THEN " & vbNewLine
            sSql += "         '?????'" & vbNewLine
            sSql += "     ELSE " & vbNewLine
            sSql += "         " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "")
            sSql += "     END AS BinCode "
            sSql += "     , CASE WHEN WMS_ProdWHBatchBin.BinLocationID = -99 THEN "
            sSql += "         -1 " & vbNewLine
            sSql += "     ELSE " & vbNewLine
            sSql += "         [WMS_BinLocation].PickSequenceNo " & vbNewLine
            sSql += "     END AS PickSequenceNo " & vbNewLine
            ' Sums the matching package line quantities for the same package, product, batch,
            ' grade and dates. Null dates are swapped for a fixed value so null matches null. The
            ' sum is divided by the line unit's conversion quantity.
            sSql += "     , ISNULL((SELECT SUM(WMS_PackageLine.Quantity) FROM WMS_PackageLine WHERE PackageID = CustomerOrderBatchDetail.PackageID AND WMS_PackageLine.ProductID = CustomerOrderLine.ProductID "
            sSql += "        AND WMS_PackageLine.SerialBatch = CustomerOrderBatchDetail.SerialBatch AND ISNULL(WMS_PackageLine.UseByDate, '1900-01-01') = ISNULL(CustomerOrderBatchDetail.UseByDate, '1900-01-01') "
            sSql += "        AND ISNULL(WMS_PackageLine.MfgDate, '1900-01-01') = ISNULL(CustomerOrderBatchDetail.MfgDate, '1900-01-01') "
            sSql += "        AND WMS_PackageLine.GradeID = CustomerOrderBatchDetail.GradeID "
            sSql += "     ), 0) / ProdAltUOM.ConversionQty AS PackageLineSOHQty"


            sSql += " FROM CustomerOrderBatchDetail " & vbNewLine
            sSql += " INNER JOIN [CustomerOrderLine] ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID " & vbNewLine
            sSql += " LEFT JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID "
            sSql += " LEFT JOIN Param AS [GradeParam] ON [GradeParam].[ID] = [CustomerOrderBatchDetail].[GradeID] " & vbNewLine
            sSql += " LEFT JOIN Param_ML AS [GradeParam_ML] ON [GradeParam_ML].[ParamID] = [GradeParam].[ID]" & " AND [GradeParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & vbNewLine
            sSql += " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & vbNewLine
            sSql += " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            sSql += " LEFT JOIN WMS_BinLocation_ML ON WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID " & vbNewLine

            sSql += " LEFT JOIN WMS_Package ON WMS_Package.ID = CustomerOrderBatchDetail.PackageID " & vbNewLine
            sSql += " LEFT JOIN Param AS [PackTypeParam] ON [PackTypeParam].[ID] = WMS_Package.PackageTypeID " & vbNewLine
            sSql += " LEFT JOIN Param_ML AS [PackTypeParam_ML] ON [PackTypeParam_ML].[ParamID] = [PackTypeParam].[ID]" & " AND [PackTypeParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & vbNewLine

            ' Only batch details for this order's lines are included.
            sSql += " WHERE CustomerOrderLine.CustomerOrderID = " & _typCustomerOrder.ID
            dtsResults = typConnection.dbcConnector.GetDataSet(sSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
            End Select

            'new batch ordering process in the third party carrier job - the batches don't necessarily track the despatch quantities 
            _dtvBinDetails = New DataView(dtsResults.Tables(0))
            ' Stock batches recorded against the order feed the product-batch lines on dockets.
            Dim dtsCustomerOrderBatches As DataSet = clsProductBatch.GetDocumentBatches(ReferenceType.CUSTOMERORDER, _typCustomerOrder.ID, typConnection)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) <> TrueFalseErrorType.Error Then
                _dtvProductBatches = New DataView(dtsCustomerOrderBatches.Tables(0))
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads one row per DG product and line unit. Quantities are summed across the order's lines.
    ''' SOHQuantity is the unit's conversion quantity times the shipped quantity, and TotalWeight
    ''' multiplies that by the stock-on-hand weight. For example, 3 cartons of 12 at 0.5 give 36 and
    ''' 18. Products with DGClassID 0 or less are excluded.
    ''' </summary>
    Private Sub GetDGDetails(ByVal typConnection As clsConnectionVars)

        Try
            Dim sSql As String = ""

            sSql = " SELECT  "
            sSql += "  DGClassID "
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGClass", "P_DGClass_ML", "DGClassCode")
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGClass", "P_DGClass_ML", "DGClassDesc")

            sSql += ", DGSubClassID "
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassCode")
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassDesc")

            sSql += ", DGPackGroupID "
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupCode")
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupDesc")

            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DGShippingDesc", "Product", "Product_ML", "DGShippingDesc")
            sSql += ", DGUNIDNumber "
            sSql += ", DGEPGNumber "
            sSql += ", DGUOM.ID AS DGPackTypeUOMID "
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackTypeUOM", "P_DGPackTypeUOM_ML", "DGPackTypeUOMDesc")

            sSql += ", Product.ID as ProductID "
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ProductDesc")

            sSql += ", ProdAltUOM.Weight AS NetWeight "
            sSql += ", CustomerOrderProducts.QTYShipped "
            sSql += ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped AS SOHQuantity "
            sSql += ", CustomerOrderProducts.ProductUOMID "
            sSql += ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * "
            sSql += "  ProdAltUOM.Weight as TotalWeight "
            sSql += ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * "
            sSql += "  ProdAltUOM.MinFillWeight as ProductMinFillWeight "

            sSql += "  FROM  "
            ' Lines for the same product and unit are merged before the joins.
            sSql += "  ( SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID "
            sSql += "  , SUM(QTYShipped) AS QTYShipped , CustomerOrderLine.ProductUOMID"
            sSql += "  FROM CustomerOrderLine WHERE CustomerOrderID = " & _typCustomerOrder.ID
            sSql += "    GROUP BY ProductID, CustomerOrderLine.ProductUOMID) AS CustomerOrderProducts "

            sSql += "  INNER JOIN Product ON Product.ID = CustomerOrderProducts.ProductID "
            sSql += "  LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSql += "  LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            sSql += "  LEFT JOIN Param_ML AS P_DGClass_ML ON P_DGClass_ML.ParamID = "
            sSql += "  P_DGClass.ID AND P_DGClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSql += "  LEFT JOIN Param AS P_DGSubClass ON P_DGSubClass.ID = Product.DGSubClassID "
            sSql += "  LEFT JOIN Param_ML AS P_DGSubClass_ML ON P_DGSubClass_ML.ParamID = "
            sSql += "  P_DGSubClass.ID AND P_DGSubClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSql += "  LEFT JOIN Param AS P_DGPackGroup ON P_DGPackGroup.ID = Product.DGPackGroupID "
            sSql += "  LEFT JOIN Param_ML AS P_DGPackGroup_ML ON P_DGPackGroup_ML.ParamID = "
            sSql += "  P_DGPackGroup.ID AND P_DGPackGroup_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSql += "  LEFT JOIN Param AS P_DGPackTypeUOM ON P_DGPackTypeUOM.ID = Product.DGPackTypeUOMID "
            sSql += "  LEFT JOIN Param_ML AS P_DGPackTypeUOM_ML ON P_DGPackTypeUOM_ML.ParamID = "
            sSql += "  P_DGPackTypeUOM.ID AND P_DGPackTypeUOM_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSql += "  LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
            sSql += "  AND ProdAltUOM.UOMID = Product.SOH_UOMID "
            sSql += "  LEFT JOIN ProdAltUOM AS DGUOM ON DGUOM.ProductID = Product.ID "
            sSql += "  AND DGUOM.UOMID = Product.DGPackTypeUOMID "

            sSql += "  LEFT JOIN ProdAltUOM AS LineUOM ON LineUOM.ID = CustomerOrderProducts.ProductUOMID "

            sSql += "  WHERE Product.DGClassID > 0 "

            _dtvDGData = typConnection.dbcConnector.GetDataView(sSql)

            ' A failed query returns a view with no table. The error is reported, and the view is
            ' kept as it is.
            If _dtvDGData.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Group all products with the same printout together and total the volumes in the dg list. Otherwise multiple lines print for each UOM used on the customer order.
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Sub GetDGDetailsGroupBy(ByVal typConnection As clsConnectionVars)

        ' Wraps the per-product DG query and groups it by the printed DG fields, summing
        ' quantities and weights. A product ordered in two units, or several products sharing the
        ' same DG details, then print as one line.
        Try
            Dim sSql As String = ""

            sSql = " SELECT  "
            sSql += " DGShippingDesc "
            sSql += ", DGClassDesc "
            sSql += ", DGClassCode "
            sSql += ", DGSubClassDesc "
            sSql += ", DGSubClassCode "
            sSql += ", DGUNIDNUmber "
            sSql += ", DGPackTYpeUOMDesc "
            sSql += ", DGPackGroupCode "
            sSql += ", sum(QTYShipped) as QTYShipped "
            sSql += ", sum(SOHQuantity) as SOHQuantity "
            sSql += ", sum(NetWeight) as NetWeight "
            sSql += ", sum(TotalWeight) as TotalWeight "
            sSql += ", DGEPGNumber "

            sSql += " FROM ( "
            sSql += "  SELECT "
            sSql += "  DGClassID "
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGClass", "P_DGClass_ML", "DGClassCode")
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGClass", "P_DGClass_ML", "DGClassDesc")

            sSql += ", DGSubClassID "
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassCode")
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassDesc")

            sSql += ", DGPackGroupID "
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupCode")
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupDesc")

            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DGShippingDesc", "Product", "Product_ML", "DGShippingDesc")
            sSql += ", DGUNIDNumber "
            sSql += ", DGEPGNumber "
            sSql += ", DGUOM.ID AS DGPackTypeUOMID "
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackTypeUOM", "P_DGPackTypeUOM_ML", "DGPackTypeUOMDesc")

            sSql += ", Product.ID as ProductID "
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ProductDesc")

            sSql += ", ProdAltUOM.Weight AS NetWeight "
            sSql += ", CustomerOrderProducts.QTYShipped "
            sSql += ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped AS SOHQuantity "
            sSql += ", CustomerOrderProducts.ProductUOMID "
            sSql += ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * "
            sSql += "  ProdAltUOM.Weight as TotalWeight "

            sSql += "  FROM  "
            sSql += "  ( SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID "
            sSql += "  , SUM(QTYShipped) AS QTYShipped , CustomerOrderLine.ProductUOMID"
            sSql += "  FROM CustomerOrderLine WHERE CustomerOrderID = " & _typCustomerOrder.ID
            sSql += "    GROUP BY ProductID, CustomerOrderLine.ProductUOMID) AS CustomerOrderProducts "

            sSql += "  INNER JOIN Product ON Product.ID = CustomerOrderProducts.ProductID "
            sSql += "  LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSql += "  LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            sSql += "  LEFT JOIN Param_ML AS P_DGClass_ML ON P_DGClass_ML.ParamID = "
            sSql += "  P_DGClass.ID AND P_DGClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSql += "  LEFT JOIN Param AS P_DGSubClass ON P_DGSubClass.ID = Product.DGSubClassID "
            sSql += "  LEFT JOIN Param_ML AS P_DGSubClass_ML ON P_DGSubClass_ML.ParamID = "
            sSql += "  P_DGSubClass.ID AND P_DGSubClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSql += "  LEFT JOIN Param AS P_DGPackGroup ON P_DGPackGroup.ID = Product.DGPackGroupID "
            sSql += "  LEFT JOIN Param_ML AS P_DGPackGroup_ML ON P_DGPackGroup_ML.ParamID = "
            sSql += "  P_DGPackGroup.ID AND P_DGPackGroup_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSql += "  LEFT JOIN Param AS P_DGPackTypeUOM ON P_DGPackTypeUOM.ID = Product.DGPackTypeUOMID "
            sSql += "  LEFT JOIN Param_ML AS P_DGPackTypeUOM_ML ON P_DGPackTypeUOM_ML.ParamID = "
            sSql += "  P_DGPackTypeUOM.ID AND P_DGPackTypeUOM_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSql += "  LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
            sSql += "  AND ProdAltUOM.UOMID = Product.SOH_UOMID "
            sSql += "  LEFT JOIN ProdAltUOM AS DGUOM ON DGUOM.ProductID = Product.ID "
            sSql += "  AND DGUOM.UOMID = Product.DGPackTypeUOMID "

            sSql += "  LEFT JOIN ProdAltUOM AS LineUOM ON LineUOM.ID = CustomerOrderProducts.ProductUOMID "

            sSql += "  WHERE Product.DGClassID > 0 "
            sSql += "  ) AS GroupByTable "
            ' Rows are merged only when every printed DG field matches, including the EPG number.
            sSql += " Group By "
            sSql += " DGShippingDesc "
            sSql += "  ,DGClassDesc "
            sSql += "  ,DGClassCode "
            sSql += "  ,DGSubClassCode "
            sSql += "  ,DGSubClassDesc "
            sSql += "  ,DGUNIDNUmber "
            sSql += "  ,DGPackGroupCode "
            sSql += "  ,DGPackTYpeUOMDesc "
            sSql += "  ,DGEPGNumber "




            _dtvDGDataGroupByPrintOut = typConnection.dbcConnector.GetDataView(sSql)

            If _dtvDGDataGroupByPrintOut.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

#End Region

End Class
