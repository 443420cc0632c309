' Builds consignment labels and sends them to print preview or straight to a printer. Print and
' PrintToPrinter both go through PrintLabel, which picks one of two paths from a shared setting
' read once. The report path fills one report through GetPrintingInfo. The item path builds one
' label string per item through GetItemLabels or GetSplitItemLabels, and those call GetLabel to
' fill placeholders and add a barcode image under a matching name. The merge-format functions turn
' a parameter template into barcode text that the item path and outside callers use.
Imports System.Web
Imports System.Text
Imports System.Drawing.Printing
Imports Print_Preview.cls_PrintingInfo_Multiple.cls_ReportInfo

''' <summary>
''' Every member is Shared, so the two cached fields below are shared by all callers for the life of
''' the application.
''' </summary>
Public Class clsConsignmentLabel
    ''' <summary>
    ''' Created on the first PrintLabel call and never replaced, so the barcode-items setting is
    ''' read from the database only once.
    ''' </summary>
    Private Shared _typConsignmentDefaultVar As clsDefaultValueVar
    ''' <summary>
    ''' Set only while the cached default is first created. After that it stays as first read and
    ''' decides which path PrintLabel takes on every later call.
    ''' </summary>
    Private Shared _bPrintItemBarcodes As Boolean


    ' *********************************************************************************
    ' Description - This function reads the data and returns the printing information.
    ' *********************************************************************************
    Private Shared Function GetPrintingInfo(ByVal lConsignmentID As Long, _
                                            ByVal typConnection As clsConnectionVars, _
                                            ByVal lNumberOfLabels As Long) As Print_Preview.cls_PrintingInfo_Multiple

        ' Returned when anything fails or no report has layout XML, so callers get an object
        ' rather than Nothing and can test ReportInfo.Count.
        Dim typNewPrintingInfo As New Print_Preview.cls_PrintingInfo_Multiple

        Try
            Dim typPrintingInfo As New Print_Preview.cls_PrintingInfo_Multiple
            Dim typNewReportInfo As New Print_Preview.cls_PrintingInfo_Multiple.cls_ReportInfo
            With typNewReportInfo
                .Condition("%CONNOTEID%") = lConsignmentID
                .Condition("%NUMBER_OF_LABELS%") = lNumberOfLabels
                .ReportName = "Consignment_Label"
            End With
            typPrintingInfo.ReportInfo.Add(typNewReportInfo)
            ' Loops over a ToArray copy so that removing an entry inside the loop does not break
            ' the enumeration of the live collection.
            For Each typReportInfo As Print_Preview.cls_PrintingInfo_Multiple.cls_ReportInfo In typPrintingInfo.ReportInfo.ToArray()
                With typReportInfo
                    clsPrinting.GetPrintingData(.ReportName, .ReportDataset, ._ReportXML, .ReportImages, typConnection, .Condition, 0)
                    ' An empty layout means the report could not be loaded, so the entry is
                    ' dropped rather than printed blank.
                    If ._ReportXML = "" Then
                        ' remove from collection
                        typPrintingInfo.ReportInfo.Remove(typReportInfo)
                    Else
                        ' CompareMethod.Text makes the placeholder match case-insensitive, so
                        ' "%username%" in the layout is also replaced.
                        ._ReportXML = Replace(._ReportXML, "%UserName%", typConnection.chlHandler.UserName, , , CompareMethod.Text)
                        ._ReportXML = Replace(._ReportXML, "%PrintedOn%", typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime"), , , CompareMethod.Text)
                    End If
                End With
            Next
            ' Returns the blank object from the start, not the pruned one, so PrintLabel sees a
            ' count below one and stops.
            If typPrintingInfo.ReportInfo.Count < 1 Then Return typNewPrintingInfo

            typPrintingInfo.ParentObject_Optional = typConnection.chlHandler.ApplicationObject

            For Each typReportInfo As Print_Preview.cls_PrintingInfo_Multiple.cls_ReportInfo In typPrintingInfo.ReportInfo

                ' The three header barcodes come from the first row of the first table. If that
                ' table is empty, Rows(0) throws, the error is reported and the blank object is
                ' returned.
                With typReportInfo
                    ' connote, reference and customer reference
                    .ReportImages("BARCODE_CONNOTE_NO") = _
                    clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", .ReportDataset.Tables(0).Rows(0).Item("Consignment_Number"), typConnection, False)

                    .ReportImages("BARCODE_CONNOTE_REFERENCE") = _
                    clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", .ReportDataset.Tables(0).Rows(0).Item("Consignment_Reference"), typConnection, False)

                    .ReportImages("BARCODE_CUSTOMER_REFERENCE") = _
                    clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", .ReportDataset.Tables(0).Rows(0).Item("CustomerReference"), typConnection, False)
                End With
            Next

            ' The filled object replaces the blank one only after every step has succeeded.
            typNewPrintingInfo = typPrintingInfo
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typNewPrintingInfo
    End Function

    ' *********************************************************************************
    ' Description - This function prints the consignment label info.
    ' *********************************************************************************
    Public Shared Function Print(ByVal lConsignmentID As Long, _
                                 ByVal typConnection As clsConnectionVars, _
                                 ByVal lNumberOfLabels As Long) As Boolean

        Try
            ' Passing Nothing for the printer settings makes PrintLabel show a preview instead of
            ' printing.
            Return PrintLabel(lConsignmentID, typConnection, Nothing, lNumberOfLabels)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function

    Public Shared Function PrintToPrinter(ByVal lConsignmentID As Long, _
                                          ByVal pstSettings As PrinterSettings, _
                                          ByVal typConnection As clsConnectionVars, _
                                          ByVal lNumberOfLabels As Long) As Boolean

        Try
            ' Supplying settings makes PrintLabel print straight to the chosen printer.
            Return PrintLabel(lConsignmentID, typConnection, pstSettings, lNumberOfLabels)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function

    Private Shared Function PrintLabel(ByVal lConsignmentID As Long, _
                                    ByVal typConnection As clsConnectionVars, _
                                    ByVal pstSettings As System.Drawing.Printing.PrinterSettings, _
                                    ByVal lNumberOfLabels As Long) As Boolean


        Try
            Dim sSQL As String = ""
            Dim dtsTemp As DataSet
            Dim typPrintingInfo As New Print_Preview.cls_PrintingInfo_Multiple
            Dim ptrNew As New Print_Preview.PrintPreview(False)
            Dim hstPrintImages As New Hashtable
            Dim sPrintURLs() As String = Nothing

            ' The default object is created only on the first call, so the item-barcode setting is
            ' checked just once per application run.
            If _typConsignmentDefaultVar Is Nothing Then
                _typConsignmentDefaultVar = New clsDefaultValueVar(typConnection, "CONSIGNMENT")

                ' Val turns both sides into numbers, so a missing or non-numeric default becomes 0
                ' and turns the item path on only if it equals the numeric ID of "Yes".
                If Val(_typConsignmentDefaultVar.GetValue("CN_LABEL_BARCODE_ITEMS", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                    _bPrintItemBarcodes = True
                End If
            End If
            ' Item path: one label per item with its own barcode image, built here and sent to the
            ' preview as separate label strings.
            If _bPrintItemBarcodes Then
                ' Only checks whether any item line exists for the consignment. The barcode
                ' column's value is never read.
                sSQL = "SELECT top 1 Barcode FROM TMS_CNItemLine "
                sSQL += " LEFT JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID "
                sSQL += " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID
                dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

                ' DatasetIsEmpty returns one of three states. When there are no item lines, or an
                ' error occurs, barcodes are generated from the merge format. When item lines
                ' exist, their stored barcodes are used.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                    Case DBConnector.TrueFalseErrorType.Error, DBConnector.TrueFalseErrorType.True
                        GetItemLabels(lConsignmentID, sPrintURLs, hstPrintImages, typConnection, lNumberOfLabels)

                    Case DBConnector.TrueFalseErrorType.False
                        GetSplitItemLabels(lConsignmentID, sPrintURLs, hstPrintImages, typConnection, lNumberOfLabels)
                End Select

                ' Exit Function in a Boolean function returns False, so the caller learns that
                ' nothing was printed when no label strings were made.
                If sPrintURLs Is Nothing OrElse sPrintURLs.Length < 1 Then Exit Function
            Else
                ' Create printing info
                typPrintingInfo = GetPrintingInfo(lConsignmentID, typConnection, lNumberOfLabels)
                ' Returns False when GetPrintingInfo found no printable report, including after
                ' any error inside it.
                If typPrintingInfo.ReportInfo.Count < 1 Then Exit Function
            End If

            ' Generate the reports
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                ' Super users get editing mode in the preview. Other users get the default.
                ptrNew.EditingMode = True
            End If
            If typConnection.chlHandler.SuppressMessages Then
                ' SuppressErrors is shared and is only ever set to True here, so once set it stays
                ' on for later calls as well.
                Print_Preview.PrintPreview.SuppressErrors = True
            End If


            ' Branches on the same flag that chose how the data was built above, so the URL list
            ' is sent only when it was filled.
            If _bPrintItemBarcodes Then
                If pstSettings IsNot Nothing Then
                    ptrNew.PrintToPrinter(sPrintURLs, typConnection.chlHandler.ApplicationObject, pstSettings, hstPrintImages)
                Else
                    ptrNew.PrintPreview(sPrintURLs, typConnection.chlHandler.ApplicationObject, hstPrintImages, Nothing)
                End If
            Else
                If pstSettings IsNot Nothing Then
                    ptrNew.PrintToPrinter(typPrintingInfo, pstSettings)
                Else
                    ptrNew.PrintPreview(typPrintingInfo)
                End If
            End If

            ' When errors are suppressed, the preview stores its failure in the shared
            ' ErrorException instead of throwing. It is reported here and cleared so the next
            ' print does not report it again.
            If Print_Preview.PrintPreview.SuppressErrors AndAlso Not Print_Preview.PrintPreview.ErrorException Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, vbCritical)
                Print_Preview.PrintPreview.ErrorException = Nothing
            End If
            ' True means the print or preview was started. Errors held by the preview are reported
            ' above but do not change the result.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds one label per row of the split-items report and uses each row's stored Barcode value
    ''' for its image. Results come back through the ByRef array and hashtable.
    ''' </summary>
    Private Shared Sub GetSplitItemLabels(ByVal lConsignmentID As Long, _
                            ByRef sLabels() As String, _
                            ByRef hstImages As Hashtable, _
                            ByVal typConnection As clsConnectionVars, _
                            ByVal lNumberOfLabels As Long)

        Try
            Dim sLabel As String = ""
            Dim sItemBarcode As String = ""
            Dim sBarcodeName As String = ""
            Dim typReportInfo As New Print_Preview.cls_PrintingInfo_Multiple.cls_ReportInfo

            With typReportInfo
                .Condition("%CONNOTEID%") = lConsignmentID
                .ReportName = "Consignment_Label_Split_Items"
                ' Unlike the other two callers, this passes the requested label count to the data
                ' loader rather than 0.
                clsPrinting.GetPrintingData(.ReportName, .ReportDataset, ._ReportXML, .ReportImages, typConnection, .Condition, lNumberOfLabels)

                ' On an empty layout the Sub leaves both ByRef arguments untouched, so PrintLabel
                ' finds no labels and returns False.
                If ._ReportXML = "" Then
                    Exit Sub
                End If
                '   Consignment Barcode
                .ReportImages("BARCODE_CONNOTE_NO") = _
                clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", .ReportDataset.Tables(0).Rows(0).Item("Consignment_Number"), typConnection, False)

                .ReportImages("BARCODE_CONNOTE_REFERENCE") = _
                clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", .ReportDataset.Tables(0).Rows(0).Item("Consignment_Reference"), typConnection, False)

                .ReportImages("BARCODE_CUSTOMER_REFERENCE") = _
                clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", .ReportDataset.Tables(0).Rows(0).Item("CustomerReference"), typConnection, False)

                GetBarcodeUsingMergeFormat(lConsignmentID, typConnection)

                ' ReDim to -1 makes an empty array, so the first ReDim Preserve below grows it to
                ' exactly one element.
                ReDim sLabels(-1)
                For i As Integer = 0 To .ReportDataset.Tables(0).Rows.Count - 1

                    ' Image names here start at zero (BARCODE_ITEM_0), whereas GetItemLabels
                    ' starts at one. Each label refers to its own image through this name.
                    sBarcodeName = "BARCODE_ITEM_" & i.ToString
                    ' Writes the sequence into the dataset, so with 3 rows the labels read "1 of
                    ' 3", "2 of 3", "3 of 3". GetLabel uses it only when the label count is 0 and
                    ' otherwise writes its own "n of count".
                    .ReportDataset.Tables(0).Rows(i).Item("ItemNo") = i + 1 & " of " & .ReportDataset.Tables(0).Rows.Count


                    ' Grows the array by one element per row while keeping earlier labels, so
                    ' index Length - 1 is always the new slot.
                    ReDim Preserve sLabels(sLabels.Length)
                    sLabel = GetLabel(._ReportXML, .ReportDataset, i, sBarcodeName, typConnection, lNumberOfLabels)
                    sLabels(sLabels.Length - 1) = sLabel

                    ' Assigning the row value to a String throws on a DBNull barcode. The error is
                    ' caught below, and hstImages is then never set.
                    sItemBarcode = .ReportDataset.Tables(0).Rows(i).Item("Barcode")
                    .ReportImages(sBarcodeName) = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", sItemBarcode, typConnection, False)

                Next

                ' The images are handed back only after every row has its barcode, so a failure
                ' part-way returns labels with no images.
                hstImages = .ReportImages

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds labels whose item barcodes are made from the merge format, with the item number
    ''' written into the &lt;ITEMNO&gt; slot.
    ''' </summary>
    Private Shared Sub GetItemLabels(ByVal lConsignmentID As Long, _
                                    ByRef sLabels() As String, _
                                    ByRef hstImages As Hashtable, _
                                    ByVal typConnection As clsConnectionVars, _
                                    ByVal lNumberOfLabels As Long)

        Try
            Dim sLabel As String = ""
            Dim sRawConBarcode As String = ""
            Dim sConBarcode As String = ""
            Dim sItemBarcodeName As String = ""


            Dim typReportInfo As New Print_Preview.cls_PrintingInfo_Multiple.cls_ReportInfo

            With typReportInfo
                .Condition("%CONNOTEID%") = lConsignmentID
                .ReportName = "Consignment_Label_Items"
                clsPrinting.GetPrintingData(.ReportName, .ReportDataset, ._ReportXML, .ReportImages, typConnection, .Condition, 0)

                If ._ReportXML = "" Then
                    Exit Sub
                End If

                '   Consignment Barcode
                .ReportImages("BARCODE_CONNOTE_NO") = _
                clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", .ReportDataset.Tables(0).Rows(0).Item("Consignment_Number"), typConnection, False)

                .ReportImages("BARCODE_CONNOTE_REFERENCE") = _
                clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", .ReportDataset.Tables(0).Rows(0).Item("Consignment_Reference"), typConnection, False)

                .ReportImages("BARCODE_CUSTOMER_REFERENCE") = _
                clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", .ReportDataset.Tables(0).Rows(0).Item("CustomerReference"), typConnection, False)

                ' Still holds <ITEMNO> and <LINE_REFERENCE>. Only <ITEMNO> is filled in per label
                ' below.
                sRawConBarcode = GetBarcodeUsingMergeFormat(lConsignmentID, typConnection)

                ReDim sLabels(-1)
                ' A count of 0 means one label per dataset row. lNumberOfLabels is ByVal, so the
                ' change stays local, and GetLabel then receives a non-zero count and writes "n of
                ' count".
                If lNumberOfLabels = 0 Then
                    lNumberOfLabels = .ReportDataset.Tables(0).Rows.Count
                End If
                ' If more labels are asked for than there are rows, GetLabel fails on the missing
                ' row, reports it and returns an empty string for those labels. Their barcode
                ' images are still made.
                For iLblLoopCtr As Integer = 1 To lNumberOfLabels

                    ' Names start at BARCODE_ITEM_1 and match the %Item_Barcode_Name% written into
                    ' the label for the same counter.
                    sItemBarcodeName = "BARCODE_ITEM_" & iLblLoopCtr.ToString
                    ReDim Preserve sLabels(sLabels.Length)
                    sLabel = GetLabel(._ReportXML, .ReportDataset, iLblLoopCtr - 1, sItemBarcodeName, typConnection, lNumberOfLabels)
                    sLabels(sLabels.Length - 1) = sLabel

                    ' Pads the item number to three digits: label 7 becomes "007" and label 12
                    ' becomes "012". Numbers above 999 keep all their digits, such as "1000".
                    sConBarcode = sRawConBarcode.Replace("<ITEMNO>", iLblLoopCtr.ToString("000"))
                    .ReportImages(sItemBarcodeName) = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT_LABEL", sConBarcode, typConnection, False)

                Next

                ' Assigning the ByRef hashtable hands PrintLabel every image key the labels refer
                ' to.
                hstImages = .ReportImages

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a copy of the layout XML with this row's values put in place of the %...%
    ''' placeholders. Returns an empty string on any error.
    ''' </summary>
    Private Shared Function GetLabel(ByVal sReportXML As String, _
                                     ByVal dtsLabelDataset As DataSet, _
                                     ByVal iRow As Integer, _
                                     ByVal sItemBarcodeName As String, _
                                     ByVal typConnection As clsConnectionVars, _
                                     ByVal lNumberOfLabels As Long) As String

        Dim sLabel As String = ""

        Try
            Dim sbLabelXML As New System.Text.StringBuilder
            Dim drRow As DataRow

            ' Works on a StringBuilder so the many Replace calls change one buffer instead of
            ' creating a new string each time.
            sbLabelXML.Append(sReportXML)
            drRow = dtsLabelDataset.Tables(0).Rows(iRow)

            ' Values are HTML-encoded so characters such as < and & in the data cannot break the
            ' XML layout.
            sbLabelXML.Replace("%ConsignmentNo%", HttpUtility.HtmlEncode(drRow("Consignment_Number")))
            sbLabelXML.Replace("%Consignment_Reference%", HttpUtility.HtmlEncode(drRow("Consignment_Reference")))
            ' Consignment_Date is read directly and so must exist. DeliveryDate goes through
            ' GetFieldValue, which gives an empty string when the column is missing.
            sbLabelXML.Replace("%ConsignmentDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(drRow("Consignment_Date").ToString, "DATE_Short")))
            sbLabelXML.Replace("%DeliveryDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(GetFieldValue(dtsLabelDataset, iRow, "DeliveryDate", typConnection), "DATE_Short")))

            ' Columns read through drRow must exist in the dataset. A missing one throws and the
            ' whole label comes back empty.
            sbLabelXML.Replace("%Instructions%", HttpUtility.HtmlEncode(drRow("Instructions")))
            sbLabelXML.Replace("%Cust_Reference%", HttpUtility.HtmlEncode(drRow("CustomerReference")))
            sbLabelXML.Replace("%LineReference%", HttpUtility.HtmlEncode(drRow("LineReference")))

            ' With a count of 0 the row's own ItemNo is used, as set by GetSplitItemLabels.
            ' Otherwise row 2 of 5 reads "3 of 5".
            If lNumberOfLabels = 0 Then
                sbLabelXML.Replace("%ItemNo%", HttpUtility.HtmlEncode(drRow("ItemNo")))
            Else
                sbLabelXML.Replace("%ItemNo%", iRow + 1 & " of " & lNumberOfLabels)
            End If

            ' Receiving info
            sbLabelXML.Replace("%Recv_Name_Address%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Recv_Name_Address", typConnection)))
            sbLabelXML.Replace("%Recv_Name%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Recv_Name", typConnection)))
            sbLabelXML.Replace("%Recv_Address%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Recv_Address", typConnection)))
            sbLabelXML.Replace("%Recv_Suburb%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Recv_Suburb", typConnection)))
            sbLabelXML.Replace("%Recv_Postcode%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Recv_Postcode", typConnection)))
            sbLabelXML.Replace("%Recv_State%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Recv_State", typConnection)))
            sbLabelXML.Replace("%Recv_AreaCode%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Recv_AreaCode", typConnection)))
            sbLabelXML.Replace("%Recv_ContactName%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Recv_ContactName", typConnection)))
            sbLabelXML.Replace("%Recv_TelephoneNo%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Recv_TelephoneNo", typConnection)))

            ' Sender info
            sbLabelXML.Replace("%Send_Name_Address%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Send_Name_Address", typConnection)))
            sbLabelXML.Replace("%Send_Suburb%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Send_Suburb", typConnection)))
            sbLabelXML.Replace("%Send_Postcode%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Send_Postcode", typConnection)))
            sbLabelXML.Replace("%Send_AreaCode%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Send_AreaCode", typConnection)))
            sbLabelXML.Replace("%Send_ContactName%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Send_ContactName", typConnection)))
            sbLabelXML.Replace("%Send_TelephoneNo%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Send_TelephoneNo", typConnection)))
            sbLabelXML.Replace("%Carrier_Code%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "Carrier_Code", typConnection)))
            sbLabelXML.Replace("%FreightType%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "FreightType", typConnection)))
            sbLabelXML.Replace("%LabelType%", HttpUtility.HtmlEncode(GetFieldValue(dtsLabelDataset, iRow, "LabelType", typConnection)))
            ' Val makes an empty or non-numeric weight print as 0, and "12.5kg" prints as 12.5.
            sbLabelXML.Replace("%Line_Weight%", HttpUtility.HtmlEncode(Val(GetFieldValue(dtsLabelDataset, iRow, "Line_Weight", typConnection))))
            ' Not encoded because it is an image key made here, and it must match the key in the
            ' report images exactly.
            sbLabelXML.Replace("%Item_Barcode_Name%", sItemBarcodeName)
            sLabel = sbLabelXML.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sLabel
    End Function

    ''' <summary>
    ''' Returns "" when the column is absent. A DBNull value also becomes "" through ToString, and a
    ''' bad row index is reported and gives "".
    ''' </summary>
    Private Shared Function GetFieldValue(ByVal dtsLabelDataset As DataSet, _
                                          ByVal iRow As Integer, _
                                          ByVal sFieldName As String, _
                                          ByVal typConnection As clsConnectionVars) As String

        Dim sFieldValue As String = ""

        Try
            If dtsLabelDataset.Tables(0).Columns.Contains(sFieldName) Then
                sFieldValue = dtsLabelDataset.Tables(0).Rows(iRow).Item(sFieldName).ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sFieldValue
    End Function

    ''' <summary>
    ''' Loads the consignment by ID and hands it to the overload below. Any failure, including in
    ''' the loading, gives an empty string.
    ''' </summary>
    Public Shared Function GetBarcodeUsingMergeFormat(ByVal lConsignmentID As Long, _
                                                   ByVal typConnection As clsConnectionVars) As String

        Dim sBarcodeString As String = ""
        Try
            sBarcodeString = GetBarcodeUsingMergeFormat(clsConsignment.GetConsignment(lConsignmentID, typConnection, False), _
                                                       typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sBarcodeString
    End Function

    ''' <summary>
    ''' Chooses the barcode template code, reads its text from the LABEL_BARCODE_FORMAT parameter
    ''' and fills in the consignment-level tokens. Item tokens are left for callers.
    ''' </summary>
    Public Shared Function GetBarcodeUsingMergeFormat(ByVal typConsignment As cls_TMS_Consignment, _
                                                   ByVal typConnection As clsConnectionVars) As String

        Dim sBarcodeString As String = ""
        ' Used when there is no debtor, or the debtor's format lookup gives a blank code.
        Dim sLabelCode As String = "CONSIGNMENT"

        Try
            ' A DebtorID of 0 or less skips the debtor lookup, so the default code is used.
            If typConsignment.DebtorID > 0 Then
                Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection, True, False)
                Dim sPrintedLabelCode As String
                ' Converts the debtor's format ID into a parameter code. That code then selects
                ' which template value is read below.
                sPrintedLabelCode = clsParamVar.GetValue(typConnection, "LABEL_BARCODE_FORMAT", ManageParameters.ReturnTypes.ID, typDebtor.ConsignBarcodeFmtID, _
                                                         ManageParameters.ReturnTypes.Code, False, False)

                If sPrintedLabelCode.Trim <> "" Then
                    sLabelCode = sPrintedLabelCode
                End If
            End If
            ' get the general replacement info
            sBarcodeString = clsParamVar.GetValue(typConnection, "LABEL_BARCODE_FORMAT", ManageParameters.ReturnTypes.Code, _
                                                       sLabelCode, ManageParameters.ReturnTypes.Value, False, False)

            ' With a template "<CONSIGNMENTNO>-<ITEMNO>" and consignment "A1", the result is
            ' "A1-<ITEMNO>", ready for the item number.
            sBarcodeString = sBarcodeString.Replace("<CONSIGNMENTNO>", typConsignment.Consignment_Number)
            sBarcodeString = sBarcodeString.Replace("<REFERENCE>", typConsignment.Consignment_Reference)
            sBarcodeString = sBarcodeString.Replace("<RECV_POSTCODE>", typConsignment.ReceiverAddress.Postcode)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sBarcodeString
    End Function

    ''' <summary>
    ''' Adds item-level tokens to the consignment barcode: the padded item number and the reference
    ''' of the matching consignment line.
    ''' </summary>
    Public Shared Function GetItemBarcodeUsingMergeFormat(ByVal typConsignment As cls_TMS_Consignment, _
                                                          ByVal iItemNumber As Integer, _
                                                          ByVal lConsignmentLineID As Long, _
                                                          ByVal typConnection As clsConnectionVars) As String
        Dim sBarcodeString As String = ""
        Try
            sBarcodeString = GetBarcodeUsingMergeFormat(typConsignment, typConnection)
            ' Three-digit padding as in GetItemLabels, so item 4 becomes "004".
            sBarcodeString = sBarcodeString.Replace("<ITEMNO>", iItemNumber.ToString("000"))
            ' DefaultIfEmpty("") gives an empty reference when no line has this ID. If several
            ' match, First takes the first one.
            Dim sLineRef As String = (From x In typConsignment.ConsignmentLines
            Where x.ID = lConsignmentLineID
            Select x.Reference).DefaultIfEmpty("").First
            sBarcodeString = sBarcodeString.Replace("<LINE_REFERENCE>", sLineRef)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sBarcodeString
    End Function

    ''' <summary>
    ''' Loads the consignment by ID and delegates to the overload above. Any error is reported and
    ''' an empty string is returned.
    ''' </summary>
    Public Shared Function GetItemBarcodeUsingMergeFormat(ByVal lConsignmentID As Long, _
                                                          ByVal iItemNumber As Integer, _
                                                          ByVal lConsignmentLineID As Long, _
                                                          ByVal typConnection As clsConnectionVars) As String

        Dim sBarcodeString As String = ""
        Try
            sBarcodeString = GetItemBarcodeUsingMergeFormat(clsConsignment.GetConsignment(lConsignmentID, typConnection, False), iItemNumber, _
                                                            lConsignmentLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sBarcodeString
    End Function

End Class
