' Builds and prints goods-receipt labels for purchase order lines, and single labels for stock in
' a warehouse batch bin. For an order, GetReceiptLabelCountData runs the SQL from
' GetSQL_ReceiptLabelCount, then Print maps each row through GetLabelDetails, fills the XML
' template through GetLabel and sends the repeated labels to a printer or preview. For stock,
' PrintLabelsForStock reads the bin, takes order text from a matching receipt through
' GetLabelDetailsForStock and previews one label. GetLabel also fills the image table the printing
' call receives, so it runs for every label first. Each method catches its exceptions and passes
' them to the connection's handler.
Imports System.Text
Imports CentralHandlerLibrary.clsHandlerVariables
Imports DBConnector
Imports DBConnector.DBConnector
Imports ManageParameters
Imports Print_Preview
Imports System.Web

Public Class clsPOReceiptLabels

    ''' <summary>
    ''' Values for one label, filled either from an order query row or from a stock bin, then
    ''' substituted into the template by GetLabel. Date fields left at their default (year 1) mean
    ''' no date; GetLabel and GetBatchBarcode both test Year &gt; 1 for that.
    ''' </summary>
    Public Structure LabelDetails
        Dim LineNo As Integer
        Dim OrderNo As String
        Dim SupplierName As String
        Dim ReceiptDate As Date
        Dim ProductCode As String
        Dim ProductDesc As String
        Dim ProductShortDesc As String
        ''' <summary>
        ''' How many copies of this label Print adds; zero or less adds none.
        ''' </summary>
        Dim NoLabels As Integer
        ''' <summary>
        ''' Holds either the real serial/batch text or a dotted line; BatchDataExists tells which,
        ''' so GetBatchBarcode does not encode the dots.
        ''' </summary>
        Dim Batch As String
        Dim BatchDataExists As Boolean
        Dim UseByDate As Date
        Dim MfgDate As Date
        Dim Allergens As String
        Dim TraceabilityID As Long
        ''' <summary>
        ''' Replaces %BatchID% and forms the key suffix of the batch barcode image; Print sets it to
        ''' the row index so each row gets its own image, while stock labels always use 1.
        ''' </summary>
        Dim BatchID As Integer
        ''' <summary>
        ''' Printed through %Quantity% in the Thousand_3 number format; stays zero when no received
        ''' quantity is available.
        ''' </summary>
        Dim Quantity As Decimal
    End Structure

    ''' <summary>
    ''' Returns one row per order line, or per batch detail row of a line, holding everything Print
    ''' needs. A query with no rows is returned without a message, and an exception leaves the empty
    ''' DataSet created at the start.
    ''' </summary>
    Public Shared Function GetReceiptLabelCountData(lPurchaseOrderID As Long, ByVal lPurchaseOrderLineID As Long, ByVal lReceiptedID As Long, ByVal iDefaultBatches As Integer, ByVal lDefaultStorageUOM As Long, typConnection As clsConnectionVars) As DataSet

        GetReceiptLabelCountData = New DataSet

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_ReceiptLabelCount(lPurchaseOrderID, lPurchaseOrderLineID, lReceiptedID, iDefaultBatches, lDefaultStorageUOM, typConnection)

            GetReceiptLabelCountData = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty has three outcomes and only Error is acted on, so both True (no rows)
            ' and False (rows) fall through to the caller.
            If typConnection.dbcConnector.DatasetIsEmpty(GetReceiptLabelCountData) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Builds the label query for one order, optionally one line. Comparing the order status with
    ''' lReceiptedID switches most columns between batch detail values (receipted) and the line's
    ''' own values (not receipted), and the storage unit choice sets how quantities turn into label
    ''' counts.
    ''' </summary>
    Private Shared Function GetSQL_ReceiptLabelCount(lPurchaseOrderID As Long, ByVal lPurchaseOrderLineID As Long, ByVal lReceiptedID As Long, ByVal iDefaultBatches As Integer, ByVal lDefaultStorageUOM As Long, typConnection As clsConnectionVars) As String

        GetSQL_ReceiptLabelCount = ""

        Try
            GetSQL_ReceiptLabelCount = "  SELECT " & vbNewLine
            GetSQL_ReceiptLabelCount += "    POL.ID AS PurchaseOrderLineID " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , POL.LineNumber " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , POL.PurchaseOrderID " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , POL.ProductID " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , PR.ProductGroupID" & vbNewLine
            GetSQL_ReceiptLabelCount += "  , PR.TraceabilityID" & vbNewLine
            GetSQL_ReceiptLabelCount += "  , POL.ProductDesc " & vbNewLine
            ' For a receipted order the quantities come from PurchaseOrderBatchDetail; since that
            ' table is LEFT JOINed on order and line, a line with several batch rows returns one
            ' row per batch, each labelled with its own quantity.
            GetSQL_ReceiptLabelCount += "  , CASE WHEN PO.StatusID = " & lReceiptedID & " THEN  " & vbNewLine
            GetSQL_ReceiptLabelCount += "              POBD.SOHQtyOrdered "
            GetSQL_ReceiptLabelCount += "         ELSE POL.SOHQtyOrdered "
            GetSQL_ReceiptLabelCount += "    END AS SOHQtyOrdered "
            GetSQL_ReceiptLabelCount += "  , CASE WHEN PO.StatusID = " & lReceiptedID & " THEN  " & vbNewLine
            GetSQL_ReceiptLabelCount += "              POBD.SOHQtyReceived "
            GetSQL_ReceiptLabelCount += "         ELSE POL.SOHQtyReceived "
            GetSQL_ReceiptLabelCount += "    END AS SOHQtyReceived "
            ' Before receipt the line's ordered quantity is returned under the QtyOrdered alias;
            ' after receipt the batch's received quantity takes that alias.
            GetSQL_ReceiptLabelCount += "  , CASE WHEN PO.StatusID = " & lReceiptedID & " THEN  " & vbNewLine
            GetSQL_ReceiptLabelCount += "              POBD.QtyReceived "
            GetSQL_ReceiptLabelCount += "         ELSE POL.QtyOrdered "
            GetSQL_ReceiptLabelCount += "    END AS QtyOrdered "
            GetSQL_ReceiptLabelCount += "  , PO.OrderNo " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , PO.BackOrderNo " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , PO.StatusID " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , PO.SupplierName " & vbNewLine
            ' Receipted orders keep their stored receipt date; other orders show the current
            ' server date.
            GetSQL_ReceiptLabelCount += "  , CASE WHEN PO.StatusID = " & lReceiptedID & " THEN  " & vbNewLine
            GetSQL_ReceiptLabelCount += "        PO.ReceiptDate " & vbNewLine
            GetSQL_ReceiptLabelCount += "    ELSE " & vbNewLine
            GetSQL_ReceiptLabelCount += "        GETDATE() " & vbNewLine
            GetSQL_ReceiptLabelCount += "    END AS ReceiptDate " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "PR", "PR_ML", "ProductCode") & vbNewLine
            GetSQL_ReceiptLabelCount += "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "PR", "PR_ML", "ProductShortDesc") & vbNewLine
            GetSQL_ReceiptLabelCount += "  , StorageUOM.UOMID AS St_UOMID " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , StorageUOM.ConversionQty AS St_ConvQty " & vbNewLine
            ' Label count is the stock quantity divided by the storage unit's conversion factor,
            ' with 0.499 added before ROUND so fractions round up. Example: 25 with factor 12
            ' gives 2.083 + 0.499 = 2.582, rounded to 3 labels; 24 gives 2.499, rounded to 2.
            ' Lines with ProductID 0 skip the division and count the quantity itself.
            GetSQL_ReceiptLabelCount += "  , CASE WHEN POL.ProductID = 0 THEN  " & vbNewLine
            GetSQL_ReceiptLabelCount += "        CASE WHEN PO.StatusID = " & lReceiptedID & " THEN  " & vbNewLine
            GetSQL_ReceiptLabelCount += "            ROUND(POBD.SOHQtyReceived + 0.499, 0) " & vbNewLine
            GetSQL_ReceiptLabelCount += "        ELSE " & vbNewLine
            GetSQL_ReceiptLabelCount += "            ROUND(POL.SOHQtyOrdered + 0.499, 0) " & vbNewLine
            GetSQL_ReceiptLabelCount += "        END " & vbNewLine
            GetSQL_ReceiptLabelCount += "    ELSE " & vbNewLine
            GetSQL_ReceiptLabelCount += "        CASE WHEN PO.StatusID = " & lReceiptedID & " THEN  " & vbNewLine
            GetSQL_ReceiptLabelCount += "            ROUND(POBD.SOHQtyReceived / StorageUOM.ConversionQty + 0.499, 0) " & vbNewLine
            GetSQL_ReceiptLabelCount += "        ELSE " & vbNewLine
            GetSQL_ReceiptLabelCount += "            ROUND(POL.SOHQtyOrdered / StorageUOM.ConversionQty + 0.499, 0) " & vbNewLine
            GetSQL_ReceiptLabelCount += "        END " & vbNewLine
            GetSQL_ReceiptLabelCount += "    END AS NoLabels " & vbNewLine
            ' NoBatches is 0 for a receipted order; otherwise the caller's iDefaultBatches value
            ' is written straight into the SQL text.
            GetSQL_ReceiptLabelCount += "  , CASE WHEN PO.StatusID = " & lReceiptedID & " THEN " & vbNewLine
            GetSQL_ReceiptLabelCount += "        0 " & vbNewLine
            GetSQL_ReceiptLabelCount += "    ELSE " & vbNewLine
            GetSQL_ReceiptLabelCount += "        " & iDefaultBatches
            GetSQL_ReceiptLabelCount += "    END AS NoBatches " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_UOM", "P_UOM_ML", "UOMCode") & vbNewLine
            '------------------------------------------------------------
            GetSQL_ReceiptLabelCount += "  , [POBD].[UseByDate] " & vbNewLine
            ' These batch columns are null when no batch detail row joins; GetLabelDetails then
            ' prints dotted lines in place of batch and dates.
            GetSQL_ReceiptLabelCount += "  , [POBD].[SerialBatch] " & vbNewLine
            GetSQL_ReceiptLabelCount += "  , [POBD].[MfgDate] " & vbNewLine
            ' Allergens of made items come from their components, those of other products from the
            ' product itself, through database functions.
            GetSQL_ReceiptLabelCount += "  , CASE WHEN PR.MakeItem = 1 THEN " &
                                        "       dbo.GetProductComponentAllergens(PR.ID) " &
                                        "  ELSE " &
                                        "       dbo.GetProductAllergens(PR.ID) " &
                                        "  END AS Allergens " & vbNewLine
            '------------------------------------------------------------
            GetSQL_ReceiptLabelCount += "  FROM	PurchaseOrderLine AS POL " & vbNewLine
            GetSQL_ReceiptLabelCount += "  LEFT JOIN PurchaseOrder AS PO ON PO.ID = POL.PurchaseOrderID " & vbNewLine
            GetSQL_ReceiptLabelCount += "  LEFT JOIN Product AS PR ON PR.ID = POL.ProductID " & vbNewLine
            ' The language filter sits in the join rather than the WHERE, so a product without a
            ' translation for the current language still returns its row.
            GetSQL_ReceiptLabelCount += "  LEFT JOIN Product_ML AS PR_ML ON PR_ML.ProductID = PR.ID " &
                                                         "           AND PR_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            ' This join supplies St_ConvQty for the NoLabels division. If no alternative unit
            ' matches, the conversion columns are null, NoLabels comes back null and Val turns it
            ' into 0, so that line prints no labels.
            GetSQL_ReceiptLabelCount += "  LEFT JOIN ProdAltUOM AS StorageUOM ON StorageUOM.PrincipalID = PR.PrincipalID " &
                                                         "           AND StorageUOM.ProductID = PR.ID "
            ' lDefaultStorageUOM is compared with the parameter ID looked up here, not with the
            ' literal 1, so any other value takes the biggest-factor branch.
            If lDefaultStorageUOM = clsParamVar.GetID(typConnection, "YESNO", 1, ReturnTypes.NumField1, False) Then   '1 = YES paramid 
                GetSQL_ReceiptLabelCount += "       AND StorageUOM.UOMID = PR.Storage_UOMID " & vbNewLine                         'Default Storage UOM
            Else
                ' Picking the largest conversion factor gives the fewest labels: with factors 6
                ' and 24, 48 units give 2 labels from the 24 unit instead of 8.
                GetSQL_ReceiptLabelCount += "       AND StorageUOM.UOMID = (SELECT TOP 1 UOMID " &
                                                         "                               FROM  ProdAltUOM " &
                                                         "                               WHERE ProductID = PR.ID " &
                                                         "                               AND   PrincipalID = PR.PrincipalID " &
                                                         "                               ORDER BY ConversionQty DESC ) " & vbNewLine   'Biggest Factor
            End If
            GetSQL_ReceiptLabelCount += "  LEFT JOIN ProdAltUOM AS ProductUOM ON ProductUOM.ID = POL.ProductUOMID " & vbNewLine
            GetSQL_ReceiptLabelCount += "  LEFT JOIN Param AS P_UOM ON P_UOM.ID = ProductUOM.UOMID " & vbNewLine
            GetSQL_ReceiptLabelCount += "  LEFT JOIN Param_ML AS P_UOM_ML ON P_UOM_ML.ParamID = P_UOM.ID AND P_UOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            '---------------------------------------------------------------    
            GetSQL_ReceiptLabelCount += "  LEFT JOIN PurchaseOrderBatchDetail POBD  ON PO.ID = POBD.PurchaseOrderID  AND POL.ID = POBD.PurchaseOrderLineID " & vbNewLine
            '---------------------------------------------------------------    
            GetSQL_ReceiptLabelCount += "  WHERE PO.ID = " & lPurchaseOrderID & vbNewLine
            ' A line ID of zero or below leaves this filter off, so every line of the order is
            ' returned.
            If lPurchaseOrderLineID > 0 Then
                GetSQL_ReceiptLabelCount += "  AND POL.ID = " & lPurchaseOrderLineID & vbNewLine
            End If

        Catch excError As Exception
            ' On failure the returned text becomes a call to the LogCriticalError procedure, so
            ' the caller's GetDataSet runs that instead of a half-built SELECT.
            GetSQL_ReceiptLabelCount = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Prints every row's labels as one job and returns True once printing or preview has run;
    ''' returns False if the template is missing or an exception occurs. An empty dataset raises on
    ''' Rows(0) and ends in the Catch with False.
    ''' </summary>
    Public Shared Function Print(dtsLabelDataSet As DataSet, iTotalLabels As Integer, dteReceiptDate As Date, sPrinterName As String, ByVal typConnection As clsConnectionVars) As Boolean

        Print = False

        Try

            Dim PrinterSettings As System.Drawing.Printing.PrinterSettings
            Dim ppPrintPreview As New Print_Preview.PrintPreview(False)
            Dim hstSwapReportSectionData As New Hashtable
            Dim dtsReportDataset As New DataSet
            Dim sReportXML As String = ""
            Dim hstXMLImages As New Hashtable
            Dim hstSubReportData As New Hashtable

            Dim strPrintingLabels() As String
            Dim iCounter As Integer, iInner As Integer
            Dim strLabel As String = ""
            Dim typLabelDetails As LabelDetails
            Dim lPurchaseOrderStatusIDReceipted As Long

            ' Receipted orders use the alternative template, the same one stock labels use; any
            ' other status uses the standard receipt template.
            lPurchaseOrderStatusIDReceipted = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 2, ReturnTypes.NumField1, False)      'Receipted

            ' Only the first row's status decides, which holds for rows from
            ' GetSQL_ReceiptLabelCount because they all share one PO.ID.
            If dtsLabelDataSet.Tables(0).Rows(0).Item("StatusID") = lPurchaseOrderStatusIDReceipted Then

                'GET THE PRINTING XML
                '-------------------------------------------------------------------------------- 
                clsPrinting.GetPrintingData("prod_receiptlabels_alt", dtsReportDataset, sReportXML, hstXMLImages, typConnection, hstSwapReportSectionData, 0)
                '-------------------------------------------------------------------------------- 

            Else

                'GET THE PRINTING XML
                '-------------------------------------------------------------------------------- 
                clsPrinting.GetPrintingData("prod_receiptlabels", dtsReportDataset, sReportXML, hstXMLImages, typConnection, hstSwapReportSectionData, 0)
                '-------------------------------------------------------------------------------- 

            End If

            'check the report template XML
            If sReportXML = "" Then Exit Function

            ' >> START PRINTING

            PrinterSettings = New System.Drawing.Printing.PrinterSettings
            ' An empty printer name is checked below and sends the labels to an on-screen preview
            ' instead of a printer.
            PrinterSettings.PrinterName = sPrinterName

            ' >> BUILD THE LABEL ARRAY TO BE PRINTED
            strPrintingLabels = New String() {}                                               'Initialise an array to hold the labels to be printed
            ' Each row is mapped and rendered once, then its string is repeated NoLabels times;
            ' rows with NoLabels of zero, including rows GetLabelDetails skipped, add nothing.
            ' Example: rows with 2 and 3 labels give an array of 5 entries.
            For iCounter = 0 To dtsLabelDataSet.Tables(0).Rows.Count - 1
                Dim drXMLRow As DataRow = dtsLabelDataSet.Tables(0).Rows(iCounter)
                typLabelDetails = GetLabelDetails(dtsLabelDataSet, iCounter, dteReceiptDate, typConnection)
                If typLabelDetails.NoLabels > 0 Then
                    strLabel = GetLabel(sReportXML, typLabelDetails, hstXMLImages, typConnection)
                    'Add this label to the array as many times as necessary
                    For iInner = 1 To typLabelDetails.NoLabels
                        ' The array grows by one slot per copy and the new last index receives the
                        ' rendered label.
                        ReDim Preserve strPrintingLabels(strPrintingLabels.Length)
                        strPrintingLabels(strPrintingLabels.Length - 1) = strLabel
                    Next
                End If
            Next


            ppPrintPreview = New PrintPreview(False)

            'SET SOME PRINT PREVIEW OPTIONS
            'ALLOWS US TO EDIT THE DOCUMENT STRUCTURE
            '--------------------------------
            If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                ' Super users can edit the document structure in the preview window.
                ppPrintPreview.EditingMode = True
            End If
            '--------------------------------

            'IF ANY ERRORS OCCUR IN PRINT PREVIEW,
            'SUPPRESS THEM, LOG THEM I.E. DON'T LET
            'THEM DISPLAY OF THE SCREEN
            '--------------------------------
            If typConnection.chlHandler.SuppressMessages = True Then PrintPreview.SuppressErrors = True
            '--------------------------------

            If Not PrinterSettings Is Nothing AndAlso PrinterSettings.PrinterName <> "" Then
                ' The image table filled by GetLabel travels with the labels so the barcode images
                ' referenced from the XML can be resolved.
                ppPrintPreview.PrintToPrinter(strPrintingLabels, typConnection.chlHandler.ApplicationObject, PrinterSettings, hstXMLImages)
            Else
                ppPrintPreview.PrintPreview(strPrintingLabels, typConnection.chlHandler.ApplicationObject, hstXMLImages, Nothing)
            End If


            ' With errors suppressed, the preview keeps its exception in a shared property; it is
            ' reported once here and cleared so a later print does not report it again.
            If PrintPreview.SuppressErrors = True AndAlso PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
            End If

            ' True is returned even when a suppressed preview error was just reported.
            Print = True

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Maps row iCounter into a LabelDetails. Rows whose PurchaseOrderLineID is zero or not numeric
    ''' stay an empty structure, whose NoLabels of 0 makes Print skip them. Numbers are read with
    ''' Val over ToString, so null columns become 0 instead of raising.
    ''' </summary>
    Friend Shared Function GetLabelDetails(dtsLabelDataset As DataSet, ByVal iCounter As Integer, dteReceiptDate As Date, ByVal typConnection As clsConnectionVars) As LabelDetails

        GetLabelDetails = New LabelDetails

        Try
            ' Extract data from table
            Dim drLabelData As DataRow = dtsLabelDataset.Tables(0).Rows(iCounter)

            If Val(drLabelData("PurchaseOrderLineID").ToString) > 0 Then
                GetLabelDetails.LineNo = Val(drLabelData("LineNumber").ToString)
                ' The order number prints as OrderNo-BackOrderNo, e.g. 1001 and 2 become 1001-2.
                GetLabelDetails.OrderNo = drLabelData("OrderNo") + "-" + drLabelData("BackOrderNo")
                GetLabelDetails.SupplierName = drLabelData("SupplierName")
                ' The receipt date comes from the caller, not from the row's ReceiptDate column.
                GetLabelDetails.ReceiptDate = dteReceiptDate
                GetLabelDetails.ProductCode = drLabelData("ProductCode").ToString()
                GetLabelDetails.ProductDesc = drLabelData("ProductDesc")
                GetLabelDetails.ProductShortDesc = drLabelData("ProductShortDesc").ToString()
                GetLabelDetails.NoLabels = Val(drLabelData("NoLabels").ToString)
                GetLabelDetails.Allergens = drLabelData("Allergens").ToString()
                GetLabelDetails.TraceabilityID = Val(drLabelData("TraceabilityID").ToString)

                ' A null or blank batch prints a dotted line and sets BatchDataExists to False,
                ' which keeps GetBatchBarcode from encoding the dots.
                If Not IsDBNull(drLabelData("SerialBatch")) Then
                    If drLabelData("SerialBatch").ToString.Trim <> String.Empty Then
                        GetLabelDetails.Batch = drLabelData("SerialBatch").ToString()
                        GetLabelDetails.BatchDataExists = True
                    Else
                        GetLabelDetails.Batch = ".............................................."
                        GetLabelDetails.BatchDataExists = False
                    End If
                Else
                    GetLabelDetails.Batch = ".............................................."
                    GetLabelDetails.BatchDataExists = False
                End If

                ' Null dates stay at the Date default (year 1), which GetLabel prints as dots and
                ' GetBatchBarcode leaves out.
                If IsDBNull(drLabelData("UseByDate")) = False Then GetLabelDetails.UseByDate = drLabelData("UseByDate")
                If IsDBNull(drLabelData("MfgDate")) = False Then GetLabelDetails.MfgDate = drLabelData("MfgDate")

                ' The row index becomes BatchID so several batch rows of the same line get
                ' separate batch barcode images.
                GetLabelDetails.BatchID = iCounter

                ' The column check allows datasets without SOHQtyReceived; Quantity then stays 0.
                If dtsLabelDataset.Tables(0).Columns.Contains("SOHQtyReceived") AndAlso
                        IsDBNull(drLabelData("SOHQtyReceived")) = False Then
                    GetLabelDetails.Quantity = drLabelData("SOHQtyReceived")
                End If

            End If

            drLabelData = Nothing

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Copies the template XML and replaces each %Name% placeholder with the label's values,
    ''' HTML-encoding text so characters such as &amp; or &lt; do not break the markup. It then
    ''' stores a product barcode and a batch barcode image in hstImages and returns the filled XML,
    ''' or an empty string on error.
    ''' </summary>
    Friend Shared Function GetLabel(sReportXML As String, typLabelDetails As LabelDetails, ByRef hstImages As Hashtable, ByVal typConnection As clsConnectionVars) As String

        GetLabel = ""

        Try
            Dim XMLPrintLabel As New StringBuilder
            Dim strBatchBarcode As String = ""

            XMLPrintLabel.Append(sReportXML)

            strBatchBarcode = GetBatchBarcode(typLabelDetails, typConnection)
            ' Replace the fields in the xml with the data
            XMLPrintLabel.Replace("%PurchaseOrderNo%", HttpUtility.HtmlEncode(typLabelDetails.OrderNo))
            XMLPrintLabel.Replace("%SupplierName%", HttpUtility.HtmlEncode(typLabelDetails.SupplierName))
            XMLPrintLabel.Replace("%ReceiptDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(typLabelDetails.ReceiptDate, Date), "DATE_Short")))
            XMLPrintLabel.Replace("%ProductCode%", HttpUtility.HtmlEncode(typLabelDetails.ProductCode))
            XMLPrintLabel.Replace("%ProductDesc%", HttpUtility.HtmlEncode(typLabelDetails.ProductDesc))
            XMLPrintLabel.Replace("%ProductShortDesc%", HttpUtility.HtmlEncode(typLabelDetails.ProductShortDesc))
            XMLPrintLabel.Replace("%Allergens%", HttpUtility.HtmlEncode(typLabelDetails.Allergens))
            XMLPrintLabel.Replace("%LineNo%", HttpUtility.HtmlEncode(typLabelDetails.LineNo.ToString()))
            XMLPrintLabel.Replace("%Batch%", HttpUtility.HtmlEncode(typLabelDetails.Batch))

            ' Year 1 is the Date default, meaning no use-by date was set, so a dotted line prints
            ' in its place; the manufacture date below follows the same rule.
            If typLabelDetails.UseByDate.Year > 1 Then
                XMLPrintLabel.Replace("%UseByDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(typLabelDetails.UseByDate, Date), "DATE_Short")))
            Else
                XMLPrintLabel.Replace("%UseByDate%", HttpUtility.HtmlEncode(".............................................."))
            End If

            If typLabelDetails.MfgDate.Year > 1 Then
                XMLPrintLabel.Replace("%MfgDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(typLabelDetails.MfgDate, Date), "DATE_Short")))
            Else
                XMLPrintLabel.Replace("%MfgDate%", HttpUtility.HtmlEncode(".............................................."))
            End If

            ' An integer needs no encoding; the same index names the batch barcode image below.
            XMLPrintLabel.Replace("%BatchID%", typLabelDetails.BatchID)

            ' Quantity goes through the processor's Thousand_3 number format.
            XMLPrintLabel.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(CType(typLabelDetails.Quantity, Double), "Thousand_3"))

            GetLabel = XMLPrintLabel.ToString

            hstImages("BARCODE" & typLabelDetails.LineNo.ToString & "_" & typLabelDetails.ProductCode) = clsBarCodeInfo.GetBarCodeImage("PO_RECEIPT", typLabelDetails.ProductCode, typConnection, False)
            ' Keyed by BatchID, e.g. BATCH_BARCODE_0 for the first row; it encodes the string from
            ' GetBatchBarcode, which can be empty.
            hstImages("BATCH_BARCODE_" & typLabelDetails.BatchID) = clsBarCodeInfo.GetBarCodeImage("PO_RECEIPT_BATCH", strBatchBarcode, typConnection, True)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a GS1-style batch barcode by appending, in fixed order, use-by date, manufacture date
    ''' and batch, each preceded by the identifier stored under GS1_PREFIX. A part is added only
    ''' when the product's traceability rule allows that field, the value is set and an identifier
    ''' is found. Example: with use-by and batch enabled, the result is the use-by identifier, six
    ''' yyMMdd digits, the batch identifier and the batch text.
    ''' </summary>
    Private Shared Function GetBatchBarcode(typLabelDetails As LabelDetails, ByVal typConnection As clsConnectionVars) As String

        GetBatchBarcode = ""

        Try
            Dim lngGSCode As Long
            Dim strGSIdentifier As String = ""
            ' The product's traceability rule, looked up by TraceabilityID, decides which fields
            ' may be encoded.
            Dim typProductTraceability As cls_ProductTraceability = clsProductTraceability.GetProductTraceabilityRule(typLabelDetails.TraceabilityID, typConnection)

            If typProductTraceability.UseByDateEnterable AndAlso _
                    typLabelDetails.UseByDate.Year > 1 Then
                ' The ICS_FIELD parameter ID for the field is the lookup key for its identifier
                ' among the GS1_PREFIX parameters.
                lngGSCode = clsParamVar.GetID(typConnection, "ICS_FIELD", 3, ReturnTypes.NumField1, False)                            'This is UseByDate
                strGSIdentifier = clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField1, lngGSCode, ReturnTypes.Code, False, False)
                If strGSIdentifier <> "" Then GetBatchBarcode += strGSIdentifier & _
                typLabelDetails.UseByDate.ToString("yyMMdd")
            End If
            If typProductTraceability.ManufactureDateEnterable AndAlso _
                    typLabelDetails.MfgDate.Year > 1 Then
                lngGSCode = clsParamVar.GetID(typConnection, "ICS_FIELD", 7, ReturnTypes.NumField1, False)                            'This is MfgDate
                strGSIdentifier = clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField1, lngGSCode, ReturnTypes.Code, False, False)
                If strGSIdentifier <> "" Then GetBatchBarcode += strGSIdentifier & _
                typLabelDetails.MfgDate.ToString("yyMMdd")
            End If
            ' Dotted placeholders stay out because BatchDataExists is False for them; batches
            ' longer than 30 characters are cut to their first 30.
            If typProductTraceability.BatchSerialEnterable AndAlso _
                    typLabelDetails.Batch <> "" AndAlso _
                    typLabelDetails.BatchDataExists Then
                lngGSCode = clsParamVar.GetID(typConnection, "ICS_FIELD", 2, ReturnTypes.NumField1, False)                            'This is Batch/Serial
                strGSIdentifier = clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField1, lngGSCode, ReturnTypes.Code, False, False)
                If strGSIdentifier <> "" Then GetBatchBarcode += strGSIdentifier & _
                Left(typLabelDetails.Batch, 30)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Previews one label for the stock in a warehouse batch bin. It uses the alternative receipt
    ''' template, takes label text from GetLabelDetailsForStock and sets Quantity from the bin's
    ''' stock on hand. Unlike Print it always shows a preview, ignores NoLabels and returns nothing;
    ''' a missing template ends it without a message.
    ''' </summary>
    Public Shared Sub PrintLabelsForStock(ByVal lProdWHBatchBinID As Long, ByVal typConnection As clsConnectionVars)

        Try
            Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin
            Dim typLabelDetails As New LabelDetails
            Dim strPrintingLabels() As String
            Dim strLabel As String = ""
            Dim strReportXML As String = ""
            Dim dtsReportDataset As New DataSet
            Dim hstImages As New Hashtable
            Dim hstSwapReportSectionData As New Hashtable
            Dim ppPrintPreview As New Print_Preview.PrintPreview(False)

            typProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(lProdWHBatchBinID, typConnection)

            clsPrinting.GetPrintingData("prod_receiptlabels_alt", dtsReportDataset, strReportXML, hstImages, typConnection, hstSwapReportSectionData, 0)
            If strReportXML = "" Then Exit Sub

            strPrintingLabels = New String() {}                                 'Clear the label array 
            typLabelDetails = GetLabelDetailsForStock(typProdWHBatchBin, typConnection)
            ' Set here because GetLabelDetailsForStock leaves Quantity at zero.
            typLabelDetails.Quantity = typProdWHBatchBin.SOHQty
            strLabel = GetLabel(strReportXML, typLabelDetails, hstImages, typConnection)
            ' The array holds exactly one label.
            ReDim Preserve strPrintingLabels(0)
            strPrintingLabels(0) = strLabel

            ppPrintPreview = New PrintPreview(False)

            'SET SOME PRINT PREVIEW OPTIONS
            'ALLOWS US TO EDIT THE DOCUMENT STRUCTURE
            '--------------------------------
            If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                ppPrintPreview.EditingMode = True
            End If
            '--------------------------------

            'IF ANY ERRORS OCCUR IN PRINT PREVIEW,
            'SUPPRESS THEM, LOG THEM I.E. DON'T LET
            'THEM DISPLAY OF THE SCREEN
            '--------------------------------
            If typConnection.chlHandler.SuppressMessages = True Then PrintPreview.SuppressErrors = True
            '--------------------------------

            ppPrintPreview.PrintPreview(strPrintingLabels, typConnection.chlHandler.ApplicationObject, hstImages, Nothing)

            If PrintPreview.SuppressErrors = True AndAlso PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the latest receipted purchase order line for the bin's product and warehouse whose
    ''' batch detail matches the bin's batch and dates, and takes order, supplier and product text
    ''' from it. Batch and dates come from the bin, NoLabels and BatchID are fixed at 1. When no
    ''' rows come back or the query fails, the empty structure is returned.
    ''' </summary>
    Private Shared Function GetLabelDetailsForStock(typProdWHBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As clsConnectionVars) As LabelDetails

        GetLabelDetailsForStock = New LabelDetails

        Try
            Dim strSQL As String = ""
            Dim lngPOLineStatusReceipted As Long
            Dim dtsData As DataSet
            Dim drData As DataRow
            Dim dteReceiptDate As Date
            Dim typDefaultValues As New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            Dim lngStorageUOM As Long

            lngPOLineStatusReceipted = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 2, ReturnTypes.NumField1, False)
            lngStorageUOM = typDefaultValues.GetValue_DefaultValue("LABEL_STORAGE_UOM")

            strSQL = "SELECT TOP 1 PurchaseOrderLine.ID AS LineID, PurchaseOrder.ID AS PurchaseOrderID, ReceiptDate "
            strSQL += " , PurchaseOrderLine.LineNumber "
            strSQL += " , PurchaseOrder.OrderNo + '-' + PurchaseOrder.BackOrderNo AS OrderNo "
            strSQL += " , CASE WHEN Product.MakeItem = 1 THEN " &
                      "      dbo.GetProductComponentAllergens(Product.ID) " &
                      " ELSE " &
                      "       dbo.GetProductAllergens(Product.ID) " &
                      " END AS Allergens " & vbNewLine
            strSQL += " , ISNULL(Product_ML.Code, Product.Code) AS ProductCode "
            strSQL += " , ISNULL(Product_ML.LongDescription, Product.LongDescription) AS ProductDesc "
            strSQL += " , ISNULL(Product_ML.ShortDescription, Product.ShortDescription) AS ProductShortDesc "
            strSQL += " , Product.TraceabilityID "
            strSQL += " , Creditor.Name AS SupplierName "
            strSQL += " FROM Product "
            strSQL += " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            ' Every inner join inside the brackets must match for a purchase order to join, while
            ' the outer LEFT JOIN keeps the product row even when none does; order, line and
            ' supplier columns are then null and become empty text.
            strSQL += " LEFT JOIN (PurchaseOrder "
            strSQL += " INNER JOIN PurchaseOrderLine ON PurchaseOrderLine.PurchaseOrderID = PurchaseOrder.ID "
            strSQL += " AND PurchaseOrderLine.ProductID = " & typProdWHBatchBin.ProductID
            strSQL += " AND PurchaseOrder.WarehouseID = " & typProdWHBatchBin.WarehouseID
            strSQL += " AND PurchaseOrder.StatusID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 2, ReturnTypes.NumField1, False)
            strSQL += " INNER JOIN PurchaseOrderBatchDetail ON PurchaseOrderBatchDetail.PurchaseOrderLineID = PurchaseOrderLine.ID  "
            strSQL += " AND PurchaseOrderBatchDetail.SerialBatch = " & typConnection.dbcConnector.Str2SQL(typProdWHBatchBin.Serial_Batch)
            ' Null dates on both sides become the same fixed date so two missing dates count as a
            ' match, which a plain = on nulls would not.
            strSQL += " AND ISNULL(PurchaseOrderBatchDetail.UseByDate, '1800-01-01') = ISNULL(" & typConnection.dbcConnector.Date2SQL(typProdWHBatchBin.UseByDate) & ", '1800-01-01')"
            strSQL += " AND ISNULL(PurchaseOrderBatchDetail.MfgDate, '1800-01-01') = ISNULL(" & typConnection.dbcConnector.Date2SQL(typProdWHBatchBin.MfgDate) & ", '1800-01-01')"
            strSQL += ") ON PurchaseOrder.WarehouseID = " & typProdWHBatchBin.WarehouseID
            strSQL += " LEFT JOIN Creditor ON Creditor.ID = PurchaseOrder.SupplierID "
            strSQL += " WHERE Product.ID = " & typProdWHBatchBin.ProductID
            ' With TOP 1, descending receipt date picks the latest matching receipt.
            strSQL += " ORDER BY PurchaseOrder.ReceiptDate DESC "

            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)
            ' False means rows were found; an error is reported and cleared so it does not linger
            ' on the shared connector; True (no rows) returns the empty structure.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.[False]
                    'Data found, carry on
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                    Exit Function
                Case Else
                    Exit Function
            End Select

            drData = dtsData.Tables(0).Rows(0)
            If IsDBNull(drData.Item("ReceiptDate")) = False Then
                dteReceiptDate = drData("ReceiptDate")
            Else
                dteReceiptDate = Now
            End If

            'Get the values from the datatable
            '---------------------------------------
            With dtsData.Tables(0).Rows(0)

                GetLabelDetailsForStock.LineNo = Val(.Item("LineNumber").ToString)
                GetLabelDetailsForStock.OrderNo = .Item("OrderNo").ToString
                GetLabelDetailsForStock.SupplierName = .Item("SupplierName").ToString
                ' A product row with no matched receipt has a null ReceiptDate, so today's date is
                ' used.
                If Not IsDBNull(.Item("ReceiptDate")) Then
                    GetLabelDetailsForStock.ReceiptDate = .Item("ReceiptDate")
                Else
                    GetLabelDetailsForStock.ReceiptDate = Today
                End If

                GetLabelDetailsForStock.ProductCode = .Item("ProductCode").ToString
                GetLabelDetailsForStock.ProductDesc = .Item("ProductDesc").ToString
                GetLabelDetailsForStock.ProductShortDesc = .Item("ProductShortDesc").ToString
                GetLabelDetailsForStock.NoLabels = 1
                ' BatchDataExists is set True even for a blank bin batch, so GetBatchBarcode's
                ' test that the batch is not an empty string is what keeps an empty batch out.
                GetLabelDetailsForStock.Batch = typProdWHBatchBin.Serial_Batch
                GetLabelDetailsForStock.BatchDataExists = True
                GetLabelDetailsForStock.UseByDate = typProdWHBatchBin.UseByDate
                GetLabelDetailsForStock.MfgDate = typProdWHBatchBin.MfgDate
                GetLabelDetailsForStock.Allergens = .Item("Allergens").ToString
                GetLabelDetailsForStock.TraceabilityID = .Item("TraceabilityID")
                ' A fixed BatchID of 1 gives the image key BATCH_BARCODE_1.
                GetLabelDetailsForStock.BatchID = 1

            End With
            '---------------------------------------

            drData = Nothing


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
