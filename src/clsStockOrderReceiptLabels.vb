' Builds and prints stock order receipt labels. GetReceiptLabelCountData runs a query that returns
' one row per order line and batch detail, with a computed label count for each. Print turns each
' row into a LabelDetails through GetLabelDetails, fills the HTML template once per row through
' GetLabel, and repeats that label NoLabels times before sending the set to a printer or to the
' preview. PrintLabelsForStock builds one label for a single warehouse batch bin from its most
' recent matching receipt. GetLabel also writes the product and batch barcode images into the
' print parameter hashtable that the printer and the preview read.
Imports System.Text
Imports System.Drawing.Printing
Imports ICS.Connections
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports ICS.Collections
Imports ICS.Enums
Imports Print_Preview

Public Class clsStockOrderReceiptLabels

    ''' <summary>
    ''' Runs the label count query for an order, or for one of its lines, and returns the raw rows
    ''' that Print expects as its input. An empty result is returned without any report. A database
    ''' error is passed to Err_Handler, and the DataSet that came back is still returned.
    ''' </summary>
    Public Shared Function GetReceiptLabelCountData(lStockOrderID As Long, lStockOrderLineID As Long, lReceiptedID As Long, iDefaultBatches As Integer,
                                                    lDefaultStorageUOM As Long, typConnection As clsConnectionVars) As DataSet
        Dim dtaReturnData As New DataSet
        Try

            Dim sSQL As String = ""

            'Get the SQL to return the LineDesc label data
            sSQL = GetSQL_ReceiptLabelCount(lStockOrderID, lStockOrderLineID, lReceiptedID, iDefaultBatches, lDefaultStorageUOM, typConnection)

            'Get The Data
            dtaReturnData = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtaReturnData) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            'Error Handling...
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtaReturnData

    End Function

    ''' <summary>
    ''' Builds the label count SELECT as literal SQL text, with every ID and option embedded as a
    ''' number. lReceiptedID switches each quantity column between the batch detail values, once the
    ''' order has that status, and the order line values, before it does. lStockOrderLineID of zero
    ''' or less selects every line of the order.
    ''' </summary>
    Private Shared Function GetSQL_ReceiptLabelCount(lStockOrderID As Long, lStockOrderLineID As Long, lReceiptedID As Long, iDefaultBatches As Integer,
                                                    lDefaultStorageUOM As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL &= "  SELECT " & vbNewLine
            sSQL &= "    SOL.ID AS StockOrderLineID " & vbNewLine
            sSQL &= "  , SOL.LineNumber " & vbNewLine
            sSQL &= "  , SOL.StockOrderID " & vbNewLine
            sSQL &= "  , SOL.ProductID " & vbNewLine
            sSQL &= "  , SOL.ProductDesc " & vbNewLine
            sSQL &= "  , PR.ProductGroupID" & vbNewLine
            sSQL &= "  , PR.TraceabilityID" & vbNewLine
            ' Once the order's status equals lReceiptedID, the quantities come from the per-batch
            ' detail rows. Before that, they come from the order line, so every batch row of one
            ' line carries the same figures.
            sSQL &= "  , CASE WHEN SO.StatusID = " & lReceiptedID & " THEN SOBD.SOHQtyOrdered ELSE SOL.SOHQtyOrdered END AS SOHQtyOrdered " & vbNewLine
            sSQL &= "  , CASE WHEN SO.StatusID = " & lReceiptedID & " THEN SOBD.SOHQtyReceived ELSE SOL.SOHQtyReceived END AS SOHQtyReceived " & vbNewLine
            sSQL &= "  , CASE WHEN SO.StatusID = " & lReceiptedID & " THEN SOBD.QtyReceived ELSE SOL.QtyOrdered END AS QtyOrdered " & vbNewLine
            sSQL &= "  , SO.OrderNo " & vbNewLine
            sSQL &= "  , SO.BackOrderNo " & vbNewLine
            sSQL &= "  , SO.Reference " & vbNewLine
            sSQL &= "  , SO.CustomerReference " & vbNewLine
            sSQL &= "  , SO.StatusID " & vbNewLine
            sSQL &= "  , SO.SupplierName " & vbNewLine
            ' Before receipt there is no stored date, so the query puts the server's current date
            ' in its place.
            sSQL &= "  , CASE WHEN SO.StatusID = " & lReceiptedID & " THEN SO.ReceiptDate ELSE GETDATE() END AS ReceiptDate " & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "PR", "PR_ML", "ProductCode") & vbNewLine
            sSQL &= "  , StorageUOM.UOMID AS St_UOMID " & vbNewLine
            sSQL &= "  , StorageUOM.ConversionQty AS St_ConvQty " & vbNewLine
            'No Labels
            sSQL &= "  , CASE WHEN SOL.ProductID = 0 THEN  " & vbNewLine
            ' A line with ProductID 0 has no product and so no storage UOM, so its quantity is
            ' used without being divided by a conversion.
            sSQL &= "        CASE WHEN SO.StatusID = " & lReceiptedID & " THEN  " & vbNewLine
            sSQL &= "            ROUND(SOBD.SOHQtyReceived + 0.499, 0) " & vbNewLine
            sSQL &= "        ELSE " & vbNewLine
            sSQL &= "            ROUND(SOL.SOHQtyOrdered + 0.499, 0) " & vbNewLine
            sSQL &= "        END " & vbNewLine
            sSQL &= "    ELSE " & vbNewLine
            sSQL &= "        CASE WHEN SO.StatusID = " & lReceiptedID & " THEN  " & vbNewLine
            ' If no StorageUOM row joins, ConversionQty is NULL and NoLabels becomes NULL.
            ' GetLabelDetails then reads it as 0, so the row prints no labels.
            sSQL &= "            ROUND(SOBD.SOHQtyReceived / StorageUOM.ConversionQty + 0.499, 0) " & vbNewLine
            sSQL &= "        ELSE " & vbNewLine
            sSQL &= "            ROUND(SOL.SOHQtyOrdered / StorageUOM.ConversionQty + 0.499, 0) " & vbNewLine
            sSQL &= "        END " & vbNewLine
            sSQL &= "    END AS NoLabels " & vbNewLine
            ' A receipted order reports 0 batches. An open order reports the caller's default
            ' batch count.
            sSQL &= "  , CASE WHEN SO.StatusID = " & lReceiptedID & " THEN 0 ELSE " & iDefaultBatches & " END AS NoBatches " & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_UOM", "P_UOM_ML", "UOMCode") & vbNewLine
            sSQL &= "  , [SOBD].[ID] AS [BatchDetailID] " & vbNewLine
            sSQL &= "  , [SOBD].[UseByDate] " & vbNewLine
            sSQL &= "  , [SOBD].[SerialBatch] " & vbNewLine
            sSQL &= "  , [SOBD].[MfgDate] " & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_GR", "P_GR_ML", "GradeCode") & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_GR", "P_GR_ML", "GradeDesc") & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "DR", "DR_ML", "PrincipalCode") & vbNewLine
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "DR", "DR_ML", "PrincipalName") & vbNewLine
            'Allergens
            sSQL &= "  , CASE WHEN PR.MakeItem = 1 THEN dbo.GetProductComponentAllergens(PR.ID) ELSE dbo.GetProductAllergens(PR.ID) END AS Allergens " & vbNewLine
            ' StockOrder is left-joined, but the WHERE on SO.ID keeps only lines whose order
            ' exists and matches.
            sSQL &= "  FROM" & vbTab & "StockOrderLine AS SOL " & vbNewLine
            sSQL &= "  LEFT JOIN StockOrder AS SO ON SO.ID = SOL.StockOrderID " & vbNewLine
            sSQL &= "  LEFT JOIN Product AS PR ON PR.ID = SOL.ProductID " & vbNewLine
            sSQL &= "  LEFT JOIN Product_ML AS PR_ML ON PR_ML.ProductID = PR.ID AND PR_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            'Storage UOM
            sSQL &= "  LEFT JOIN ProdAltUOM AS StorageUOM ON StorageUOM.PrincipalID = PR.PrincipalID "
            sSQL &= "           AND StorageUOM.ProductID = PR.ID "
            ' If lDefaultStorageUOM equals the ID of the YESNO parameter for 1, the product's own
            ' storage UOM is used. Any other value picks the alternate UOM with the largest
            ' ConversionQty for that product and principal, which gives the fewest labels.
            If lDefaultStorageUOM = clsParamVar.GetID(typConnection, "YESNO", 1, ReturnTypes.NumField1, False) Then
                sSQL &= "       AND StorageUOM.UOMID = PR.Storage_UOMID " & vbNewLine
            Else
                sSQL &= "       AND StorageUOM.UOMID = (SELECT TOP 1 UOMID " & vbNewLine
                sSQL &= "                               FROM  ProdAltUOM " & vbNewLine
                sSQL &= "                               WHERE ProductID = PR.ID " & vbNewLine
                sSQL &= "                               AND   PrincipalID = PR.PrincipalID " & vbNewLine
                sSQL &= "                               ORDER BY ConversionQty DESC ) " & vbNewLine
            End If
            '---------------------------------------------------------------------------------------------------------------------------
            sSQL &= "  LEFT JOIN ProdAltUOM AS ProductUOM ON ProductUOM.ID = SOL.ProductUOMID " & vbNewLine
            sSQL &= "  LEFT JOIN Param AS P_UOM ON P_UOM.ID = ProductUOM.UOMID " & vbNewLine
            sSQL &= "  LEFT JOIN Param_ML AS P_UOM_ML ON P_UOM_ML.ParamID = P_UOM.ID AND P_UOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            ' Each batch detail record of a line produces its own result row. A line with no batch
            ' details still produces one row, with NULL batch columns.
            sSQL &= "  LEFT JOIN StockOrderBatchDetail SOBD  ON SOL.ID = SOBD.StockOrderLineID " & vbNewLine
            sSQL &= "  LEFT JOIN Param P_GR ON P_GR.ID = SOBD.GradeID " & vbNewLine
            sSQL &= "  LEFT JOIN Param_ML AS P_GR_ML ON P_GR_ML.ParamID = P_GR.ID AND P_GR_ML.LanguageID =  " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQL &= "  LEFT JOIN WMS_Principal AS PL ON PL.ID = SO.PrincipalID " & vbNewLine
            sSQL &= "  LEFT JOIN Debtor DR ON DR.ID = PL.CustomerID " & vbNewLine
            sSQL &= "  LEFT JOIN Debtor_ML AS DR_ML ON DR_ML.DebtorID = DR.ID AND DR_ML.LanguageID =  " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sSQL &= "  WHERE SO.ID = " & lStockOrderID & vbNewLine

            ' Zero or a negative line ID leaves the filter off, so every line of the order is
            ' returned.
            If lStockOrderLineID > 0 Then
                sSQL &= "  AND SOL.ID = " & lStockOrderLineID & vbNewLine
            End If

        Catch ex As Exception

            ' On failure the returned text is replaced with a call that logs the error. The caller
            ' then executes that call instead of a half-built query.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Prints or previews the labels for the rows of a label count DataSet, and returns True once
    ''' output has been sent. It returns False if the template is missing or if any step throws. The
    ''' first row must exist, because its StatusID chooses the template. dteReceiptDate is stamped
    ''' on every label in place of the row's own receipt date.
    ''' </summary>
    Public Shared Function Print(dtsLabelDataSet As DataSet, iTotalLabels As Integer, dteReceiptDate As Date,
                                sPrinterName As String, typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim ptrPrintReader As New Print_Preview.PrintPreview(Nothing)
            Dim hshImages As New Hashtable
            Dim dtaPrintDataTable As New DataSet
            Dim sLabelHTML As String = ""
            Dim hshPrintParams As New Hashtable
            Dim hshImageArray As New Hashtable
            Dim sLabels() As String
            Dim sLabel As String = ""

            'get the html label for all stock on the SO
            Dim lStatusID As Long = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS",
                                                        StockOrderStatus.BatchComplete, ReturnTypes.NumField1, False)
            ' Orders whose first row has the BatchComplete status use the alternate receipt label
            ' template. All other orders use the standard one. The template is fetched once and
            ' reused for every row.
            If dtsLabelDataSet.Tables(0).Rows(0).Item("StatusID") = lStatusID Then
                clsPrinting.GetPrintingData("prod_receiptlabels_alt", dtaPrintDataTable,
                                        sLabelHTML, hshPrintParams, typConnection, hshImages, 0)
            Else
                clsPrinting.GetPrintingData("prod_receiptlabels", dtaPrintDataTable,
                                        sLabelHTML, hshPrintParams, typConnection, hshImages, 0)
            End If
            ' With no template HTML there is nothing to fill, so the method leaves with bReturn
            ' still False.
            If sLabelHTML = "" Then
                Exit Try
            End If

            'Set the Printer file
            Dim prsSettings As PrinterSettings = New PrinterSettings()
            prsSettings.PrinterName = sPrinterName

            'For each row's Label Count
            ReDim sLabels(-1)
            ' Each row is filled once and then copied NoLabels times into a flat array. For
            ' example, rows with NoLabels of 2 and 3 yield 5 array entries in row order. Rows with
            ' 0 or fewer labels add nothing.
            For iRowCounter As Integer = 0 To dtsLabelDataSet.Tables(0).Rows.Count - 1

                Dim drrSORLabelRow As DataRow = dtsLabelDataSet.Tables(0).Rows(iRowCounter)
                ' Each row is passed in by its index. GetLabelDetails also uses that index as the
                ' BatchID, which keeps each row's batch barcode image key distinct.
                Dim typLabelDetails As LabelDetails = GetLabelDetails(dtsLabelDataSet, iRowCounter, dteReceiptDate, typConnection)

                If typLabelDetails.NoLabels > 0 Then

                    'Get the Label For this row
                    sLabel = GetLabel(sLabelHTML, typLabelDetails, hshPrintParams, typConnection)

                    'For each drrSORLabelRow's Label Count
                    For iCounter As Integer = 1 To typLabelDetails.NoLabels
                        ' The array grows by one slot for each copy, so the new last slot takes
                        ' the label.
                        ReDim Preserve sLabels(sLabels.Length)
                        'Print the bin Labels
                        sLabels(sLabels.Length - 1) = sLabel
                    Next iCounter

                End If

            Next iRowCounter
            '-----------------------------------------------------------------------------------------------------------------------

            'Send to the printer or preview
            ptrPrintReader = New Print_Preview.PrintPreview(Nothing)
            ' Super users get the preview in editing mode.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                ptrPrintReader.EditingMode = True
            End If

            ' SuppressErrors is a shared flag on PrintPreview. When messages are suppressed, print
            ' errors are kept in the shared ErrorException rather than shown, and are checked
            ' after printing.
            If typConnection.chlHandler.SuppressMessages Then
                PrintPreview.SuppressErrors = True
            End If


            ' A named printer sends the labels straight to that printer. An empty name opens the
            ' preview instead. In both cases hshPrintParams also carries the barcode images that
            ' GetLabel stored.
            If Not (prsSettings Is Nothing) AndAlso Not (prsSettings.PrinterName = "") Then
                ptrPrintReader.PrintToPrinter(sLabels, typConnection.chlHandler.ApplicationObject, prsSettings, hshPrintParams)
            Else
                ptrPrintReader.PrintPreview(sLabels, typConnection.chlHandler.ApplicationObject, hshPrintParams, Nothing)
            End If

            ' Any error captured while output was suppressed is reported once and then cleared, so
            ' a later print does not report it again.
            If PrintPreview.SuppressErrors AndAlso PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
            End If

            ' This is reached even when a suppressed print error was reported above.
            bReturn = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Copies one label count row into a LabelDetails. A row whose StockOrderLineID is not positive
    ''' is left at its default values, so its NoLabels of 0 makes Print skip it. Text columns that
    ''' are NULL become empty strings through ToString.
    ''' </summary>
    Friend Shared Function GetLabelDetails(dtsLabelDataset As DataSet,
                                                iCounter As Integer, dteReceiptDate As Date, typConnection As clsConnectionVars) As LabelDetails

        Dim typLabelDetails As New LabelDetails
        Try
            With dtsLabelDataset.Tables(0).Rows(iCounter)

                ' Val returns 0 for an empty or NULL-derived string, so rows without an order line
                ' fall through.
                If Val(.Item("StockOrderLineID").ToString) > 0 Then

                    typLabelDetails.LineNo = Val(.Item("LineNumber").ToString)
                    ' The label shows the order number joined to the back order number with a
                    ' hyphen.
                    typLabelDetails.OrderNo = .Item("OrderNo") + "-" + .Item("BackOrderNo")
                    typLabelDetails.SupplierName = .Item("SupplierName").ToString
                    typLabelDetails.Reference = .Item("Reference").ToString
                    typLabelDetails.CustomerReference = .Item("CustomerReference").ToString
                    ' The caller's receipt date is used rather than the ReceiptDate column of the
                    ' query.
                    typLabelDetails.ReceiptDate = dteReceiptDate
                    typLabelDetails.ProductCode = .Item("ProductCode").ToString
                    typLabelDetails.ProductDesc = .Item("ProductDesc").ToString
                    typLabelDetails.NoLabels = Val(.Item("NoLabels").ToString)
                    typLabelDetails.PrincipalCode = .Item("PrincipalCode").ToString
                    typLabelDetails.PrincipalName = .Item("PrincipalName").ToString
                    typLabelDetails.Allergens = .Item("Allergens").ToString
                    typLabelDetails.TraceabilityID = Val(.Item("TraceabilityID").ToString)

                    ' A NULL or blank batch prints a dotted line to be written in by hand.
                    ' BatchDataExists set to False then stops GetBatchBarcode from encoding those
                    ' dots.
                    If Not (IsDBNull(.Item("SerialBatch"))) Then
                        If Not (.Item("SerialBatch").ToString.Trim = String.Empty) Then
                            typLabelDetails.Batch = .Item("SerialBatch").ToString
                            typLabelDetails.BatchDataExists = True
                        Else
                            typLabelDetails.Batch = ".............................................."
                            typLabelDetails.BatchDataExists = False
                        End If
                    Else
                        typLabelDetails.Batch = ".............................................."
                        typLabelDetails.BatchDataExists = False
                    End If
                    ' A NULL date leaves the field at the Date default of year 1, which GetLabel
                    ' and GetBatchBarcode treat as "no date".
                    If Not (IsDBNull(.Item("UseByDate"))) Then
                        typLabelDetails.UseByDate = CDate(.Item("UseByDate"))
                    End If
                    If Not (IsDBNull(.Item("MfgDate"))) Then
                        typLabelDetails.MfgDate = CDate(.Item("MfgDate"))
                    End If
                    typLabelDetails.GradeCode = .Item("GradeCode").ToString
                    typLabelDetails.GradeDesc = .Item("GradeDesc").ToString

                    ' The row index becomes the suffix of the BATCH_BARCODE_ image key, so
                    ' different rows never overwrite each other's batch barcode.
                    typLabelDetails.BatchID = iCounter

                End If

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typLabelDetails

    End Function

    ''' <summary>
    ''' Returns a copy of the template with every %Name% placeholder replaced by an HTML-encoded
    ''' label value. It also stores two barcode images in hstImages, under keys built from the line,
    ''' the product and BatchID. On an exception it returns an empty string.
    ''' </summary>
    Friend Shared Function GetLabel(sReportXML As String, typLabelDetails As LabelDetails,
                                    ByRef hstImages As Hashtable, typConnection As clsConnectionVars) As String

        Dim sLabelHTML As String = ""

        Try

            'Declare objects
            Dim sbrReportToFill As New StringBuilder
            Dim sBatchBarcode As String = ""

            ' The template is copied into a StringBuilder so the shared template string stays
            ' untouched for the next row.
            sbrReportToFill.Append(sReportXML)

            'Get Barcodes
            sBatchBarcode = GetBatchBarcode(typLabelDetails, typConnection)

            'Replace Details
            sbrReportToFill.Replace("P/Ord:", System.Web.HttpUtility.HtmlEncode("Order:"))

            'The P Order
            sbrReportToFill.Replace("%PurchaseOrderNo%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.OrderNo))
            ' Both order placeholders receive the same order number, so either template wording
            ' works.
            sbrReportToFill.Replace("%StockOrderNo%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.OrderNo))
            sbrReportToFill.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.Reference))
            sbrReportToFill.Replace("%CustomerReference%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.CustomerReference))
            sbrReportToFill.Replace("%PrincipalCode%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.PrincipalCode))
            sbrReportToFill.Replace("%PrincipalName%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.PrincipalName))
            sbrReportToFill.Replace("%SupplierName%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.SupplierName))
            ' Dates are formatted through the short-date format of the language processor before
            ' being encoded.
            sbrReportToFill.Replace("%ReceiptDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(typLabelDetails.ReceiptDate, "DATE_Short")))
            'Product Profile Labels
            sbrReportToFill.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.ProductCode))
            sbrReportToFill.Replace("%ProductDesc%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.ProductDesc))

            sbrReportToFill.Replace("%Allergens%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.Allergens))

            sbrReportToFill.Replace("%LineNo%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.LineNo.ToString))
            ' Batch is either the real batch or the dotted placeholder set by the details methods.
            sbrReportToFill.Replace("%Batch%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.Batch.ToString))
            ' A year of 1 means the date was never set, so a dotted line is printed in its place.
            If typLabelDetails.UseByDate.Year > 1 Then
                sbrReportToFill.Replace("%UseByDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(typLabelDetails.UseByDate, "DATE_Short")))
            Else
                sbrReportToFill.Replace("%UseByDate%", System.Web.HttpUtility.HtmlEncode(".............................................."))
            End If
            If typLabelDetails.MfgDate.Year > 1 Then
                sbrReportToFill.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(typLabelDetails.MfgDate, "DATE_Short")))
            Else
                sbrReportToFill.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(".............................................."))
            End If
            sbrReportToFill.Replace("%GradeCode%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.GradeCode))
            sbrReportToFill.Replace("%GradeDesc%", System.Web.HttpUtility.HtmlEncode(typLabelDetails.GradeDesc))
            ' BatchID is an integer and is inserted without HTML encoding.
            sbrReportToFill.Replace("%BatchID%", typLabelDetails.BatchID)

            'return the label
            sLabelHTML = sbrReportToFill.ToString

            'Add Barcode Image (Product Code)
            hstImages("BARCODE" & typLabelDetails.LineNo.ToString & "_" & typLabelDetails.ProductCode) = clsBarCodeInfo.GetBarCodeImage("PO_RECEIPT", typLabelDetails.ProductCode, typConnection, False)
            ' An empty batch barcode stores Nothing under its key, which replaces any image left
            ' there from an earlier call with the same BatchID.
            If sBatchBarcode = "" Then
                hstImages("BATCH_BARCODE_" & typLabelDetails.BatchID) = Nothing
            Else
                hstImages("BATCH_BARCODE_" & typLabelDetails.BatchID) = clsBarCodeInfo.GetBarCodeImage("PO_RECEIPT_BATCH", sBatchBarcode, typConnection, True)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sLabelHTML

    End Function

    ''' <summary>
    ''' Builds the batch barcode text by joining up to three prefixed parts in fixed order: use-by
    ''' date, manufacture date, then batch. A part is added only when the product's traceability
    ''' rule makes that field enterable, the value is present, and a GS1_PREFIX code is set for the
    ''' field. It returns an empty string when no part qualifies.
    ''' </summary>
    Private Shared Function GetBatchBarcode(typLabelDetails As LabelDetails, typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try
            Dim lFieldParamID As Long, sGS1Prefix As String = ""
            Dim typTraceability As cls_ProductTraceability = clsProductTraceability.GetProductTraceabilityRule(typLabelDetails.TraceabilityID, typConnection)

            'UseByDate
            If typTraceability.UseByDateEnterable AndAlso typLabelDetails.UseByDate.Year > 1 Then
                ' The field's ICS_FIELD parameter ID is looked up first, and then the GS1_PREFIX
                ' code linked to that ID.
                lFieldParamID = clsParamVar.GetID(typConnection, "ICS_FIELD", clsProductTraceability.BatchFieldFixed.UseByDate, ReturnTypes.NumField1, False)
                sGS1Prefix = CType(clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField1, lFieldParamID, ReturnTypes.Code, False, False), String)
                If Not (sGS1Prefix = "") Then
                    ' Dates are written as six digits in yyMMdd form, directly after their prefix.
                    sReturn &= sGS1Prefix & typLabelDetails.UseByDate.ToString("yyMMdd")
                End If
            End If

            'ManufactureDate
            If typTraceability.ManufactureDateEnterable AndAlso typLabelDetails.MfgDate.Year > 1 Then
                lFieldParamID = clsParamVar.GetID(typConnection, "ICS_FIELD", clsProductTraceability.BatchFieldFixed.ManufactureDate, ReturnTypes.NumField1, False)
                sGS1Prefix = CType(clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField1, lFieldParamID, ReturnTypes.Code, False, False), String)
                If Not (sGS1Prefix = "") Then
                    sReturn &= sGS1Prefix & typLabelDetails.MfgDate.ToString("yyMMdd")
                End If
            End If

            'BatchSerial
            If typTraceability.BatchSerialEnterable AndAlso Not (typLabelDetails.Batch = "") AndAlso typLabelDetails.BatchDataExists Then
                lFieldParamID = clsParamVar.GetID(typConnection, "ICS_FIELD", clsProductTraceability.BatchFieldFixed.BatchSerial, ReturnTypes.NumField1, False)
                sGS1Prefix = CType(clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField1, lFieldParamID, ReturnTypes.Code, False, False), String)
                If Not (sGS1Prefix = "") Then
                    ' At most the first 30 characters of the batch are encoded.
                    sReturn &= sGS1Prefix & Left(typLabelDetails.Batch, 30)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Previews one receipt label for a single warehouse batch bin, always with the alternate
    ''' template and never sent straight to a printer. Errors are passed to Err_Handler.
    ''' </summary>
    Public Shared Sub PrintLabelsForStock(lProdWHBatchBinID As Long, typConnection As clsConnectionVars)


        Try

            Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin
            Dim typLabelDetails As New LabelDetails
            Dim sLabel As String = ""
            Dim sLabels() As String
            Dim sLabelHTML As String = ""
            Dim dtaPrintDataTable As New DataSet
            Dim hshPrintParams As New Hashtable
            Dim hshImages As New Hashtable
            Dim ptrPrintReader As New Print_Preview.PrintPreview(Nothing)

            'Get the Printing Data
            typProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(lProdWHBatchBinID, typConnection)
            ' An empty template leaves the method before any label is built.
            clsPrinting.GetPrintingData("prod_receiptlabels_alt", dtaPrintDataTable, sLabelHTML, hshPrintParams, typConnection, hshImages, 0)
            If sLabelHTML = "" Then
                Exit Try
            End If

            'ReDim the label array
            ReDim sLabels(-1)

            ' Builds the details from the bin and from its most recent matching receipt. The label
            ' count and BatchID are fixed at one.
            typLabelDetails = GetLabelDetailsForStock(typProdWHBatchBin, typConnection)

            'Get the Label For this row
            sLabel = GetLabel(sLabelHTML, typLabelDetails, hshPrintParams, typConnection)

            ' Growing the empty array by one gives a single slot at index 0.
            ReDim Preserve sLabels(sLabels.Length)

            'Print the bin Labels
            sLabels(0) = sLabel

            'Preview Output
            ptrPrintReader = New Print_Preview.PrintPreview(Nothing)
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                ptrPrintReader.EditingMode = True
            End If

            If typConnection.chlHandler.SuppressMessages Then
                ' Only the shared suppression flag is set here. A captured ErrorException is not
                ' read back in this method.
                PrintPreview.SuppressErrors = True
            End If
            ptrPrintReader.PrintPreview(sLabels, typConnection.chlHandler.ApplicationObject, hshPrintParams, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Fills a LabelDetails for one warehouse batch bin. Order details come from the most recent
    ''' BatchComplete receipt of the same product, warehouse, batch and dates. The batch and the
    ''' dates themselves are taken from the bin record. If no product row comes back, the details
    ''' keep their default values.
    ''' </summary>
    Private Shared Function GetLabelDetailsForStock(typProdWHBatchBin As cls_WMS_ProdWHBatchBin, typConnection As clsConnectionVars) As LabelDetails

        Dim typLabelDetails As New LabelDetails
        Try

            Dim sSQL As String = ""
            Dim dteReceiptDate As Date

            'Get Defaults
            Dim mdvVariables As New clsDefaultValueVar(typConnection, "STOCK_ORDER")
            Dim lStatusID As Long = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.BatchComplete, ReturnTypes.NumField1, False)
            ' The default value is read here, but its result is not used in this method.
            mdvVariables.GetValue_DefaultValue("LABEL_STORAGE_UOM") '1=Default, 0=Highest

            'Get the most recent stock
            sSQL = "SELECT TOP 1 StockOrderLine.ID AS LineID, StockOrder.ID AS StockOrderID, ReceiptDate "

            sSQL &= " , StockOrderLine.LineNumber "
            sSQL &= " , StockOrder.OrderNo  + '-' + StockOrder.BackOrderNo AS OrderNo "
            sSQL &= " , CASE WHEN Product.MakeItem = 1 THEN "
            sSQL &= "      dbo.GetProductComponentAllergens(Product.ID) "
            sSQL &= " ELSE "
            sSQL &= "       dbo.GetProductAllergens(Product.ID) "
            sSQL &= " END AS Allergens " & vbNewLine
            sSQL &= " , ISNULL(Product_ML.Code, Product.Code) AS ProductCode "
            sSQL &= " , ISNULL(Product_ML.LongDescription, Product.LongDescription) AS ProductDesc "
            sSQL &= " , Product.TraceabilityID "
            sSQL &= " , Creditor.Name AS SupplierName "
            ' Product is the driving table, so a product that exists always returns a row. With no
            ' matching receipt, the order columns come back NULL: LineNo becomes 0, OrderNo empty
            ' and ReceiptDate today.
            sSQL &= " FROM Product "
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            ' The parenthesised inner joins require an order, a line and a batch detail that all
            ' match together before any of them attaches to the product.
            sSQL &= " LEFT JOIN (StockOrder "
            sSQL &= " INNER JOIN StockOrderLine ON StockOrderLine.StockOrderID = StockOrder.ID "
            sSQL &= " AND StockOrderLine.ProductID = " & typProdWHBatchBin.ProductID
            sSQL &= " AND StockOrder.WarehouseID = " & typProdWHBatchBin.WarehouseID
            sSQL &= " AND StockOrder.StatusID = " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.BatchComplete, ReturnTypes.NumField1, False)
            sSQL &= " INNER JOIN StockOrderBatchDetail AS StockOrderBatch ON StockOrderBatch.StockOrderLineID = StockOrderLine.ID  "
            sSQL &= " AND StockOrderBatch.SerialBatch = " & typConnection.dbcConnector.Str2SQL(typProdWHBatchBin.Serial_Batch)
            ' NULL dates on either side are replaced with the same sentinel, so a bin without a
            ' use-by date matches batch details that also have none.
            sSQL &= " AND ISNULL(StockOrderBatch.UseByDate, '1800-01-01') = ISNULL(" & typConnection.dbcConnector.Date2SQL(typProdWHBatchBin.UseByDate) & ", '1800-01-01')"
            sSQL &= " AND ISNULL(StockOrderBatch.MfgDate, '1800-01-01') = ISNULL(" & typConnection.dbcConnector.Date2SQL(typProdWHBatchBin.MfgDate) & ", '1800-01-01')"
            sSQL &= ") ON StockOrder.WarehouseID = " & typProdWHBatchBin.WarehouseID
            sSQL &= " LEFT JOIN Creditor ON Creditor.ID = StockOrder.SupplierID "
            sSQL &= " WHERE Product.ID = " & typProdWHBatchBin.ProductID
            ' Sorting by receipt date descending with TOP 1 keeps the latest matching receipt.
            sSQL &= " ORDER BY StockOrder.ReceiptDate DESC "

            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.True
                    'Do Nothing - No Records
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' The connector's stored error is cleared after it is reported, so the next
                    ' query does not report it again.
                    typConnection.dbcConnector.ClearErrorException()
                Case TrueFalseErrorType.False

                    With dtsDataSet.Tables(0).Rows(0)
                        If Not (IsDBNull(.Item("ReceiptDate"))) Then
                            dteReceiptDate = CDate(.Item("ReceiptDate"))
                        Else
                            dteReceiptDate = Now
                        End If
                    End With

                    With dtsDataSet.Tables(0).Rows(0)
                        typLabelDetails.LineNo = Val(.Item("LineNumber").ToString)
                        typLabelDetails.OrderNo = .Item("OrderNo").ToString
                        typLabelDetails.SupplierName = .Item("SupplierName").ToString
                        ' A receipt without a date is labelled with today's date.
                        If Not (IsDBNull(.Item("ReceiptDate"))) Then
                            typLabelDetails.ReceiptDate = CDate(.Item("ReceiptDate"))
                        Else
                            typLabelDetails.ReceiptDate = Today
                        End If
                        typLabelDetails.ProductCode = .Item("ProductCode").ToString
                        typLabelDetails.ProductDesc = .Item("ProductDesc").ToString
                        typLabelDetails.NoLabels = 1
                        typLabelDetails.Batch = typProdWHBatchBin.Serial_Batch
                        typLabelDetails.BatchDataExists = True
                        typLabelDetails.UseByDate = typProdWHBatchBin.UseByDate
                        typLabelDetails.MfgDate = typProdWHBatchBin.MfgDate
                        typLabelDetails.Allergens = .Item("Allergens").ToString
                        ' TraceabilityID is assigned straight from the column, unlike the Val
                        ' conversion that GetLabelDetails uses.
                        typLabelDetails.TraceabilityID = .Item("TraceabilityID")
                        typLabelDetails.BatchID = 1
                    End With

                End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typLabelDetails

    End Function

    ''' <summary>
    ''' Holds the values for one label. It is shared by the order path and the single-bin path. Date
    ''' fields left at year 1 mean "not set". NoLabels is the number of copies Print makes. BatchID
    ''' is the suffix of the batch barcode image key.
    ''' </summary>
    Public Structure LabelDetails
        Dim LineNo As Integer
        Dim OrderNo As String
        Dim Reference As String
        Dim CustomerReference As String
        Dim PrincipalCode As String
        Dim PrincipalName As String
        Dim SupplierName As String
        Dim ReceiptDate As Date
        Dim ProductCode As String
        Dim ProductDesc As String
        Dim NoLabels As Integer
        Dim Batch As String
        Dim UseByDate As Date
        Dim MfgDate As Date
        Dim GradeCode As String
        Dim GradeDesc As String
        ''' <summary>
        ''' True only when Batch holds real batch text rather than the dotted placeholder.
        ''' GetBatchBarcode encodes the batch only when this is set.
        ''' </summary>
        Dim BatchDataExists As Boolean
        Dim TraceabilityID As Long
        Dim Allergens As String
        Dim BatchID As Integer
    End Structure

End Class
