' Prints batch card labels or full sheets for one or several batch cards, either to an on-screen
' preview or straight to a named printer. All four public entry points funnel into PrintDocument.
' PrintDocument gets the print format markup and a dataset from GetData, turns each data row into
' one page by replacing %Column% tags in GetPageXML, and passes the pages plus a shared image
' table to PrintPreview. When the query finds no rows and a label count was given, PopulateData
' builds that many rows from the batch card and its product. Label jobs zero the shared
' PrintingMargin first and call SetPrintingMargin afterwards, while sheet jobs leave the margins
' alone.
Imports CentralHandlerLibrary
Imports Print_Preview
Imports ManageParameters
Imports DBConnector
Imports System.Text
Imports System.Web.HttpUtility

Public Class clsBatchCardLabelPrint

    ''' <summary>
    ''' Prints labels for a single card. The default iNumLabels of -1 means no rows are built when
    ''' the query finds none, so nothing is printed. lstCompletions limits the output to those
    ''' completion IDs.
    ''' </summary>
    Public Shared Sub PrintBatchCardLabels(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal iNumLabels As Integer = -1, Optional ByVal lstCompletions As List(Of Long) = Nothing, Optional bPrintToPrinter As Boolean = False, _
                                               Optional ByVal sPrinterName As String = "", Optional bSuppressErrors As Boolean = False)

        Try

            PrintDocument(lBatchCardID, iNumLabels, lstCompletions, typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Each card becomes its own print job, all sharing the same label count, completion filter and
    ''' printer. PrintDocument catches its own exceptions, so a failure on one card is reported and
    ''' the loop moves on to the next card.
    ''' </summary>
    Public Shared Sub PrintBulkBatchCardLabels(ByVal lstBatchCards As List(Of Long), ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal iNumLabels As Integer = -1, Optional ByVal lstCompletions As List(Of Long) = Nothing, Optional bPrintToPrinter As Boolean = False, _
                                               Optional ByVal sPrinterName As String = "", Optional bSuppressErrors As Boolean = False)

        Try

            For i As Integer = 0 To lstBatchCards.Count - 1
                PrintDocument(lstBatchCards(i), iNumLabels, lstCompletions, typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors)
            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Same as the label path, except bPrintSheet is True. That selects the BatchCardSheets format
    ''' and keeps the configured margins.
    ''' </summary>
    Public Shared Sub PrintBatchCardSheets(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal iNumLabels As Integer = -1, Optional ByVal lstCompletions As List(Of Long) = Nothing, Optional bPrintToPrinter As Boolean = False, _
                                               Optional ByVal sPrinterName As String = "", Optional bSuppressErrors As Boolean = False)

        Try

            PrintDocument(lBatchCardID, iNumLabels, lstCompletions, typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors, True)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Sheet version of the bulk loop. Each card is printed as a separate job.
    ''' </summary>
    Public Shared Sub PrintBulkBatchCardSheets(ByVal lstBatchCards As List(Of Long), ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal iNumLabels As Integer = -1, Optional ByVal lstCompletions As List(Of Long) = Nothing, Optional bPrintToPrinter As Boolean = False, _
                                               Optional ByVal sPrinterName As String = "", Optional bSuppressErrors As Boolean = False)

        Try

            For i As Integer = 0 To lstBatchCards.Count - 1
                PrintDocument(lstBatchCards(i), iNumLabels, lstCompletions, typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors, True)
            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Runs one complete job for a card. It fetches the data, builds every page, then prints or
    ''' previews them in one call. It returns quietly, with nothing printed, if the data is missing
    ''' or any page fails to build.
    ''' </summary>
    Private Shared Sub PrintDocument(ByVal lBatchCardID As Long, _
                                     ByVal iNumLabels As Integer, ByVal lstCompletions As List(Of Long), _
                                     ByVal typConnection As clsConnectionVars, _
                                     Optional ByVal bPrintToPrinter As Boolean = False, Optional ByVal sPrinterName As String = "", _
                                     Optional bSuppressErrors As Boolean = False, Optional ByVal bPrintSheet As Boolean = False)

        Try

            'DataSet containing the data to be printed
            Dim dtsData As DataSet
            Dim sPageXML As String = ""
            Dim hstImages As New Hashtable
            Dim arrPages() As String
            Dim i As Integer
            Dim prvPrint As PrintPreview

            ' sPageXML is filled by reference with the format markup, and hstImages collects
            ' images for the printer. A result of Nothing covers both an error and an empty result
            ' with no label count.
            dtsData = GetData(lBatchCardID, iNumLabels, lstCompletions, sPageXML, hstImages, bPrintSheet, typConnection)
            If dtsData Is Nothing Then Exit Sub

            ' One page per data row, so three rows give pages 0 to 2.
            ReDim arrPages(dtsData.Tables(0).Rows.Count - 1)

            For i = 0 To dtsData.Tables(0).Rows.Count - 1
                'Replace all the tags with real data
                arrPages(i) = GetPageXML(sPageXML, dtsData, i, hstImages, typConnection)
                ' GetPageXML returns Nothing when it catches an exception, because the function
                ' falls out of its Catch block. The whole job is then dropped rather than printing
                ' only some of the pages.
                If arrPages(i) Is Nothing Then Exit Sub
            Next

            ' SuppressErrors is a Shared setting on PrintPreview, so each job sets it before
            ' printing. Errors come back afterwards through the Shared ErrorException instead of
            ' being thrown.
            PrintPreview.SuppressErrors = bSuppressErrors

            ' Labels are printed edge to edge. Sheets keep whatever margins are currently set.
            If Not bPrintSheet Then
                PrintingMargin.Left = 0
                PrintingMargin.Bottom = 0
                PrintingMargin.Right = 0
                PrintingMargin.Top = 0
            End If

            prvPrint = New PrintPreview(False)

            If bPrintToPrinter Then
                Dim setPrinter As New System.Drawing.Printing.PrinterSettings
                setPrinter.PrinterName = sPrinterName
                prvPrint.PrintToPrinter(arrPages, typConnection.chlHandler.ApplicationObject, setPrinter, hstImages)
            Else
                ' Only superusers get editing mode in the preview. Direct printing never enables
                ' it.
                If typConnection.chlHandler.SecurityObject.IsSuperUser Then prvPrint.EditingMode = True
                prvPrint.PrintPreview(arrPages, typConnection.chlHandler.ApplicationObject, hstImages, Nothing)
            End If

            ' Errors raised inside PrintPreview are reported here, using the same handler as
            ' exceptions.
            If PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
            End If

            ' Only label jobs zeroed the margins, so only they call SetPrintingMargin.
            If Not bPrintSheet Then SetPrintingMargin(typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Builds an extra WHERE fragment and asks clsPrinting.GetPrintingData for the dataset and the
    ''' format markup. For completions {12, 15} the fragment becomes " AND
    ''' FML_BatchCardCompletion.ID IN( 12, 15 )  AND FML_BatchCardCompletion.ActualQty &gt; 0 ".
    ''' Without completions only the ActualQty clause remains, so rows with no quantity are never
    ''' printed.
    ''' </summary>
    Private Shared Function GetData(ByVal lBatchCardID As Long, _
                                     ByVal iNumLabels As Integer, ByVal lstCompletions As List(Of Long), _
                                     ByRef sPrintingFormatXML As String, ByVal hstImages As Hashtable, _
                                     ByVal bPrintSheet As Boolean, ByVal typConnection As clsConnectionVars) As DataSet

        Try

            Dim dtsData As New DataSet
            Dim hstKeyList As New Hashtable
            Dim sWhereCondition As String = ""
            Dim sDataType As String = "BatchCardLabels"
            Dim iCount As Integer

            If lstCompletions IsNot Nothing AndAlso lstCompletions.Count > 0 Then
                sWhereCondition = " AND FML_BatchCardCompletion.ID IN( "
                For iCount = 0 To lstCompletions.Count - 1
                    If iCount > 0 Then sWhereCondition &= ", "
                    sWhereCondition &= lstCompletions(iCount)
                Next
                sWhereCondition &= " ) "
            End If

            ' ReSharper disable once StringLiteralTypo
            sWhereCondition &= " AND FML_BatchCardCompletion.ActualQty > 0 "
            ' The tag-shaped keys pair each placeholder name with its value for GetPrintingData.
            hstKeyList("%BatchCardID%") = lBatchCardID
            hstKeyList("%WhereCondition%") = sWhereCondition
            ' ReSharper disable once StringLiteralTypo
            If bPrintSheet Then sDataType = "BatchCardSheets"
            If Not clsPrinting.GetPrintingData(sDataType, dtsData, sPrintingFormatXML, hstImages, typConnection,
                                                hstKeyList, 0) Then Return Nothing

            ' There are three outcomes. On an error it reports and returns Nothing. If rows were
            ' found it returns them unchanged. If the result is empty it builds rows only when a
            ' positive label count was given. After PopulateData the row count must equal
            ' iNumLabels exactly. PopulateData catches its own exceptions, so with iNumLabels 3 a
            ' failure after two rows leaves 2 <> 3 and the job is abandoned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case TrueFalseErrorType.False
                    Return dtsData
                Case TrueFalseErrorType.True
                    If iNumLabels > 0 Then
                        'populate product information
                        PopulateData(lBatchCardID, dtsData, iNumLabels, typConnection)
                        If dtsData.Tables(0).Rows.Count <> iNumLabels Then Return Nothing
                    Else
                        Return Nothing
                    End If

            End Select

            Return dtsData
        Catch ex As Exception

            ' After a caught exception the function ends without a Return, so the caller receives
            ' Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Adds iNumLabels rows to the empty first table. The values come from the batch card, its
    ''' product, the product's alternate unit of measure and the product's traceability rule. These
    ''' objects are loaded once, before the loop.
    ''' </summary>
    Private Shared Sub PopulateData(ByVal lBatchCardID As Long, ByVal dtsData As DataSet, ByVal iNumLabels As Integer, ByVal typConnection As clsConnectionVars)

        Try

            Dim i As Integer
            Dim drNewRow As DataRow
            Dim objProduct As cls_Product
            Dim objBatchCard As cls_FML_BatchCard
            Dim objProdAltUOM As cls_ProdAltUOM
            Dim lProdAltUOMID As Long = -1
            Dim sUOMCode As String = ""
            Dim objProdTraceRule As cls_ProductTraceability
            Dim dtUseByDate As DateTime
            Dim objDefaultValue As clsDefaultValueVar = Nothing
            Dim sSerialBatch As String = ""
            Dim sAllergens As String = ""

            objBatchCard = clsBatchCard.GetFML_BatchCard(lBatchCardID, typConnection, False, True)
            objProduct = clsProduct.GetProduct(typConnection, objBatchCard.ProductID, False, True)
            ' lProdAltUOMID is still -1 here, so the lookup relies on the product and the batch
            ' card's UOM.
            objProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lProdAltUOMID, objBatchCard.ProductID, objBatchCard.UOMID)
            ' Turns the UOM ID into its code for the UOMCode column.
            sUOMCode = clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, objProdAltUOM.UOMID, ReturnTypes.Code, False, False)
            objProdTraceRule = clsProductTraceability.GetProductTraceabilityRule(objProduct.TraceabilityID, typConnection)

            ' The allergen text is fetched once for all rows, and only when the chosen format's
            ' dataset has an Allergens column. Otherwise sAllergens stays empty and is never
            ' written.
            If dtsData.Tables(0).Columns.Contains("Allergens") = True Then

                Dim strSQL As String = ""
                strSQL = "SELECT dbo.GetProductComponentAllergens(" & objProduct.ID & ") AS Allergens"
                Dim dtsAllergens As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsAllergens)

                    Case TrueFalseErrorType.Error

                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    Case TrueFalseErrorType.True
                        'dataset does not exist so do not add allergens.

                    Case TrueFalseErrorType.False
                        'assign allergens string to data
                        sAllergens = dtsAllergens.Tables(0).Rows(0).Item("Allergens").ToString

                End Select

            End If

            ' Every column assigned below must exist in the table. If one is missing an exception
            ' stops the loop, and GetData's row-count check then rejects the partial result.
            For i = 0 To iNumLabels - 1

                drNewRow = dtsData.Tables(0).NewRow()

                drNewRow("ProductCode") = objProduct.Code

                drNewRow("ProductDesc") = objProduct.LongDescription

                ' The GTIN barcode takes priority. If it is blank after trimming, the product code
                ' is used instead.
                If objProdAltUOM.GTINBarcode.Trim <> String.Empty Then
                    drNewRow("Barcode") = objProdAltUOM.GTINBarcode
                Else
                    drNewRow("Barcode") = objProduct.Code
                End If

                drNewRow("BatchNumber") = objBatchCard.BatchNumber

                drNewRow("UOMCode") = sUOMCode

                ' UseByDate is only filled when the traceability rule allows it. Otherwise it
                ' stays DBNull, which GetBatchBarcode checks before adding a use-by segment.
                If objProdTraceRule.UseByDateEnterable Then
                    dtUseByDate = clsProduct.GetUseByDate(objBatchCard.ProductID, objBatchCard.ScheduledEndDate, typConnection, objProduct)
                    drNewRow("UseByDate") = dtUseByDate
                End If

                If objProdTraceRule.BatchSerialEnterable Then
                    ' The default-value object is created on the first row that needs it and
                    ' reused for the rest. CreateSerialBatch is still called for every row.
                    If objDefaultValue Is Nothing Then
                        objDefaultValue = New clsDefaultValueVar(typConnection, "BATCH_CARD")
                    End If
                    sSerialBatch = clsBatchCard.CreateSerialBatch(objBatchCard, objBatchCard.ScheduledEndDate, typConnection, objDefaultValue, True)
                    drNewRow("SerialBatch") = sSerialBatch
                End If

                ' The manufacture date is the card's scheduled end date, and the quantity is the
                ' card's planned quantity, because there are no completion rows to read.
                drNewRow("MfgDate") = objBatchCard.ScheduledEndDate

                drNewRow("ActualQty") = objBatchCard.Quantity

                drNewRow("TraceabilityID") = objProduct.TraceabilityID

                If dtsData.Tables(0).Columns.Contains("Allergens") = True Then

                    drNewRow("Allergens") = sAllergens

                End If

                dtsData.Tables(0).Rows.Add(drNewRow)

            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Fills one page by replacing each %ColumnName% tag with that column's value from row iRow.
    ''' For example, a BatchNumber value of B12 replaces every %BatchNumber%. It also adds the
    ''' page-number tags and this row's two barcode images.
    ''' </summary>
    Private Shared Function GetPageXML(ByVal sPage As String, ByVal dtsPrintData As DataSet, ByVal iRow As Integer, ByVal hstImages As Hashtable, ByVal typConnection As clsConnectionVars) As String

        Try

            Dim strbPage As New StringBuilder(sPage)
            Dim iColCount As Integer

            Dim iItemValue As Integer
            Dim dclItemValue As Decimal
            Dim sDefault As String = ""
            Dim dtDefault As DateTime
            Dim sBatchBarCode As String = ""


            For iColCount = 0 To dtsPrintData.Tables(0).Columns.Count - 1
                ' The format is chosen from the column's .NET type name. Null numbers become 0. A
                ' null date becomes Nothing, which is DateTime.MinValue, and is formatted like any
                ' other date.
                Select Case dtsPrintData.Tables(0).Columns(iColCount).DataType.Name
                    Case "Double", "Single", "Decimal"
                        dclItemValue = 0
                        If Not IsDBNull(dtsPrintData.Tables(0).Rows(iRow).Item(iColCount)) Then
                            dclItemValue = dtsPrintData.Tables(0).Rows(iRow).Item(iColCount)
                        End If
                        sDefault = typConnection.mlpProcessor.FormatNumber(dclItemValue, "Decimal")
                    Case "Int16", "Int32", "Int64"
                        iItemValue = 0
                        If Not IsDBNull(dtsPrintData.Tables(0).Rows(iRow).Item(iColCount)) Then
                            iItemValue = dtsPrintData.Tables(0).Rows(iRow).Item(iColCount)
                        End If
                        sDefault = iItemValue.ToString
                    Case "DateTime"
                        If IsDBNull(dtsPrintData.Tables(0).Rows(iRow).Item(iColCount)) Then
                            dtDefault = Nothing
                        Else
                            dtDefault = dtsPrintData.Tables(0).Rows(iRow).Item(iColCount)
                        End If
                        sDefault = typConnection.mlpProcessor.FormatDate(dtDefault, "DATE_Short")
                    Case Else
                        sDefault = dtsPrintData.Tables(0).Rows(iRow).Item(iColCount).ToString
                End Select
                ' The value is HTML-encoded, so characters such as & or < in the data cannot break
                ' the page markup.
                strbPage.Replace("%" & dtsPrintData.Tables(0).Columns(iColCount).ColumnName & "%", HtmlEncode(sDefault))
            Next

            sBatchBarCode = GetBatchBarcode(dtsPrintData, iRow, typConnection)
            ' Page numbers start at 1: row 0 becomes page 1 of Rows.Count.
            strbPage.Replace("%PageNum%", iRow + 1)
            strbPage.Replace("%NumPages%", dtsPrintData.Tables(0).Rows.Count)
            ' DataRow lookup by column name ignores case when the name is unambiguous. That lets
            ' "BarCode" find the "Barcode" column written by PopulateData.
            hstImages("BARCODE") = clsBarCodeInfo.GetBarCodeImage("BATCH_CARD_LABEL", dtsPrintData.Tables(0).Rows(iRow).Item("BarCode"), typConnection, False)
            ' Each page gets its own key, so row 0 is stored as BATCH_BARCODE_1, matching its
            ' %PageNum%.
            hstImages("BATCH_BARCODE_" & iRow + 1) = clsBarCodeInfo.GetBarCodeImage("BATCH_CARD_LABEL_BATCH", sBatchBarCode, typConnection, True)

            'Return page
            Return strbPage.ToString

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds the batch barcode text from up to three segments, always in this order: use-by date,
    ''' manufacture date, serial batch. Each segment is a GS1_PREFIX value followed by the data. A
    ''' segment is skipped when the rule doesn't allow it, the value is empty, or no prefix is
    ''' configured. Dates are written as yyMMdd, so a row with only a use-by date gives the prefix
    ''' plus six digits. On an exception, whatever segments were already built are returned.
    ''' </summary>
    Private Shared Function GetBatchBarcode(ByVal dtsData As DataSet, ByVal iRow As Integer, ByVal typConnection As clsConnectionVars) As String

        Dim sBatchBarCode As String = ""

        Try

            Dim objRow As DataRow
            Dim lGS1_ICSField_ParamID As Long
            Dim strGS1_Field_Prefix As String = ""
            Dim objProdTraceRule As cls_ProductTraceability

            objRow = dtsData.Tables(0).Rows(iRow)

            ' The rule is looked up again from the row's TraceabilityID. This works both for rows
            ' returned by the query and for rows built by PopulateData.
            objProdTraceRule = clsProductTraceability.GetProductTraceabilityRule(objRow.Item("TraceabilityID"), typConnection)

            If objProdTraceRule.UseByDateEnterable Then
                If Not IsDBNull(objRow.Item("UseByDate")) Then
                    'use-by date field
                    lGS1_ICSField_ParamID = clsParamVar.GetID(typConnection, "ICS_FIELD", 3, ReturnTypes.NumField1, False)
                    strGS1_Field_Prefix = clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.Value, lGS1_ICSField_ParamID, ReturnTypes.Code, False, False)
                    If strGS1_Field_Prefix <> "" Then
                        sBatchBarCode &= strGS1_Field_Prefix & CType(objRow.Item("UseByDate"), Date).ToString("yyMMdd")
                    End If
                End If
            End If

            If objProdTraceRule.ManufactureDateEnterable Then
                If Not IsDBNull(objRow.Item("MfgDate")) Then
                    'manufacture date field
                    lGS1_ICSField_ParamID = clsParamVar.GetID(typConnection, "ICS_FIELD", 7, ReturnTypes.NumField1, False)
                    strGS1_Field_Prefix = clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.Value, lGS1_ICSField_ParamID, ReturnTypes.Code, False, False)
                    If strGS1_Field_Prefix <> "" Then
                        sBatchBarCode &= strGS1_Field_Prefix & CType(objRow.Item("MfgDate"), Date).ToString("yyMMdd")
                    End If
                End If
            End If

            If objProdTraceRule.BatchSerialEnterable Then
                If objRow.Item("SerialBatch").ToString <> "" Then
                    'serial number field
                    lGS1_ICSField_ParamID = clsParamVar.GetID(typConnection, "ICS_FIELD", 2, ReturnTypes.NumField1, False)
                    strGS1_Field_Prefix = clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.Value, lGS1_ICSField_ParamID, ReturnTypes.Code, False, False)
                    If strGS1_Field_Prefix <> "" Then
                        ' The serial batch is cut to its first 30 characters before it is
                        ' appended.
                        sBatchBarCode &= strGS1_Field_Prefix & Left(objRow.Item("SerialBatch").ToString, 30)
                    End If
                End If
            End If

            objRow = Nothing

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sBatchBarCode

    End Function

End Class
