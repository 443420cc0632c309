' Prints package labels. Package IDs are grouped by label format, and each format's page template
' is filled with one page per data row. Every page goes into one list, and the barcode images go
' into one shared hashtable. After the last format, all pages are shown in preview or sent to a
' printer in a single job, and WMS_Package.IsPrinted is set for every package. PrintPackages and
' PrintPackage both go through PrintDocument, which calls GetData once per format and GetPageXML
' once per row.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Text
Imports Print_Preview

'Class for printing packages

Public Class clsPackagePrint

#Region "Print Packages"


    ''' <summary>
    ''' Prints all the packages in the list of package ids
    ''' </summary>
    Public Shared Sub PrintPackages(ByVal lstPackages As List(Of Long), ByVal bAlreadyDespatched As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bPrintToPrinter As Boolean = False, Optional ByVal sPrinterName As String = "", Optional ByVal bSuppressErrors As Boolean = False)

        Try
            Call PrintDocument(lstPackages, bAlreadyDespatched, typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Because PrintDocument reports its own exceptions, True means only that the call returned.
    ''' </summary>
    Public Shared Function PrintPackage(ByVal lPackageID As Long, ByVal bAlreadyDespatched As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bPrintToPrinter As Boolean = False, Optional ByVal sPrinterName As String = "", Optional ByVal bSuppressErrors As Boolean = False) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim lstPackageID As New List(Of Long)
            lstPackageID.Add(lPackageID)

            Call PrintDocument(lstPackageID, bAlreadyDespatched, typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors)
            bResult = True
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function
    ''' <summary>
    ''' Generates packages and prepares it for printing
    ''' </summary>
    Private Shared Sub PrintDocument(ByVal lstPackages As List(Of Long), ByVal bAlreadyDespatched As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bPrintToPrinter As Boolean = False, Optional ByVal sPrinterName As String = "", Optional ByVal bSuppressErrors As Boolean = False)

        Try
            Dim sAlternateLabelFormat As String = ""
            Dim sPrintingFormat As String = ""
            ' Shared across every format in the job, so image keys must stay unique across
            ' formats.
            Dim htPrintingImages As New Hashtable
            ' Collects the page XML of every format, in order, for the single print or preview
            ' call.
            Dim lstFile As New List(Of String)
            Dim sChangeQuery As String = ""
            Dim iPageNo As Integer = 0
            Dim bIsEOF As Boolean = False
            ' Added to each row index when naming barcode images, so that pages from every format
            ' in one print job keep their own images.
            Dim iImageOffset As Integer = 0

            Dim iPalletIndex As Integer = 0
            ' These two lists are filled in step with lstPackages, so iPalletIndex must advance
            ' once per package.
            Dim lstPallet As New List(Of cls_WMS_Package)
            Dim lstPalletNumber As New List(Of cls_WMS_PackageNumber)
            Dim dctFormat As New Dictionary(Of String, List(Of Long))


            ' The default bucket always exists, so packages without an alternate format, or whose
            ' prefix has no format, land here.
            dctFormat.Add("PackageLabel", New List(Of Long))
            'Group the packages by their label format
            For Each iPacklabel As Long In lstPackages

                lstPallet.Add(clsPackage.GetWMS_Package(typConnection, iPacklabel, False, True))
                lstPalletNumber.Add(clsPackageNumber.GetWMS_PackageNumber(lstPallet(iPalletIndex).PackageNumberID, typConnection, False))
                If lstPalletNumber(iPalletIndex).PrefixID > 0 Then
                    ' NumField3 of the prefix row picks the ALTERNATE_PALLET_LABEL_FORMAT row, and
                    ' that row's TextField1 names the format used as the dictionary key.
                    Dim sLabelNo As Long = CLng(typConnection.prmParameters.GetParamClass("PACKAGE_NUM_PREFIX", lstPalletNumber(iPalletIndex).PrefixID).NumField3)
                    If sLabelNo > 0 Then
                        sAlternateLabelFormat = typConnection.prmParameters.GetParamClass("ALTERNATE_PALLET_LABEL_FORMAT", sLabelNo).TextField1
                        ' A format key is created the first time it is seen. For example, package
                        ' 10 with no prefix and packages 11 and 12 mapping to format X give
                        ' {PackageLabel: [10], X: [11, 12]}.
                        If dctFormat.Any(Function(pFormatName) pFormatName.Key = sAlternateLabelFormat) Then
                            dctFormat(sAlternateLabelFormat).Add(iPacklabel)
                        Else
                            dctFormat.Add(sAlternateLabelFormat, New List(Of Long))
                            dctFormat(sAlternateLabelFormat).Add(iPacklabel)
                        End If
                    Else
                        dctFormat("PackageLabel").Add(iPacklabel)
                    End If

                Else
                    dctFormat("PackageLabel").Add(iPacklabel)
                End If

                iPalletIndex += 1
            Next

            'Printing Function
            iPalletIndex = 1

            ' GetData fills sPrintingFormat with this format's template through its ByRef
            ' parameter.
            For Each kvp As String In dctFormat.Keys
                Dim dtsPrintData As DataSet = GetData(kvp, dctFormat(kvp), sPrintingFormat, htPrintingImages, typConnection)
                If Not dtsPrintData Is Nothing Then
                    ' This holds the last row index, not the count.
                    Dim iRecordCount As Integer = dtsPrintData.Tables(0).Rows.Count - 1
                    For iRow = 0 To iRecordCount
                        Dim sPageXML As String = GetPageXML(sPrintingFormat, dtsPrintData, iRow, htPrintingImages, typConnection, iImageOffset)
                        If sPageXML IsNot Nothing Then lstFile.Add(sPageXML)
                    Next
                    ' The offset moves past this format's rows. For example, if the first format
                    ' has 3 rows (images 0 to 2), the next format's row 0 uses image index 3.
                    iImageOffset += iRecordCount + 1
                End If
                ' iPalletIndex counts the formats handled so far, starting at 1, so the print
                ' block runs only on the last key. With 2 formats, the first pass gives 2 > 1 and
                ' is skipped; the second gives 2 > 2, which is false, so the pages of both formats
                ' print together.
                If dctFormat.Count > iPalletIndex Then
                    bIsEOF = True
                Else
                    bIsEOF = False
                End If
                If bIsEOF = False Then
                    ' Margins are zeroed on the shared PrintingMargin settings before printing,
                    ' and SetPrintingMargin restores them after the IsPrinted update. When the
                    ' handler suppresses messages, SuppressErrors is forced on regardless of
                    ' bSuppressErrors.
                    PrintPreview.SuppressErrors = bSuppressErrors
                    Print_Preview.PrintingMargin.Left = 0
                    Print_Preview.PrintingMargin.Bottom = 0
                    Print_Preview.PrintingMargin.Right = 0
                    Print_Preview.PrintingMargin.Top = 0
                    Dim prpPrint As New PrintPreview(False)
                    If typConnection.chlHandler.SuppressMessages Then
                        PrintPreview.SuppressErrors = True
                    End If

                    If bPrintToPrinter = True Then
                        Dim tpsPrinter As New Printing.PrinterSettings
                        tpsPrinter.PrinterName = sPrinterName
                        ' The image hashtable goes with the pages so that the image names written
                        ' into the XML can be resolved.
                        prpPrint.PrintToPrinter(lstFile.ToArray, typConnection.chlHandler.ApplicationObject, tpsPrinter, htPrintingImages)
                    Else
                        'Check user access for editing mode
                        If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                            ' Editing mode is offered only in preview, and only to super users.
                            prpPrint.EditingMode = True
                        End If
                        prpPrint.PrintPreview(lstFile.ToArray, typConnection.chlHandler.ApplicationObject, htPrintingImages, Nothing)
                    End If
                    ' PrintPreview reports failures through a shared ErrorException. It is cleared
                    ' after reporting so a later job does not report it again.
                    If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                        Print_Preview.PrintPreview.ErrorException = Nothing
                    End If
                End If
                iPalletIndex += 1
                ' Cleared so the next format's GetData starts from an empty template.
                sPrintingFormat = ""
            Next

            ' Covers the IDs of every format and runs after both preview and direct printing. For
            ' example, IDs 10, 11 and 12 give "... WHERE ID IN (10, 11, 12 )". A comma is added
            ' before every ID except the first.
            sChangeQuery = "UPDATE WMS_Package SET IsPrinted = " & 1 & " WHERE ID IN ("
            For Each Index As String In dctFormat.Keys
                For iL = 0 To dctFormat(Index).Count - 1
                    If Not sChangeQuery.EndsWith("(") Then sChangeQuery &= ", "
                    sChangeQuery &= CStr(dctFormat(Index)(iL))
                Next
            Next
            sChangeQuery &= " )"
            typConnection.dbcConnector.ExecSQL(sChangeQuery)

            'Return the margins back to the previous margins
            Call SetPrintingMargin(typConnection)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Gets the dataset from the database using the format name and the package ids
    ''' </summary>
    Private Shared Function GetData(ByVal sFormatName As String, ByVal lstPackages As List(Of Long), ByRef sPrintingFormat As String, ByVal hstImages As Hashtable, ByVal typConnection As clsConnectionVars) As DataSet

        ' Returns Nothing when the format's data cannot be loaded, when the dataset is empty, or
        ' on error, and PrintDocument then skips that format.
        Dim dtsPrintData As DataSet
        Try
            dtsPrintData = New DataSet

            Dim hsToken As New Hashtable()
            Dim pIDList As String = ""
            ' Builds the %PackageIDs% token. For example, [10, 11] becomes "10, 11".
            For i = 0 To lstPackages.Count - 1
                If i > 0 Then pIDList &= ", "
                pIDList &= lstPackages(i)
            Next
            hsToken("%PackageIDs%") = pIDList
            ' The template and any images come back through sPrintingFormat and hstImages.
            If clsPrinting.GetPrintingData(sFormatName, dtsPrintData, sPrintingFormat, hstImages, typConnection, hsToken, 0) = False Then Return Nothing
            ' Any result other than False, including an error result, is treated as no data.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPrintData) <> TrueFalseErrorType.False Then Return Nothing

            Return dtsPrintData
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the page xml filled with the values of a particular row
    ''' </summary>
    Private Shared Function GetPageXML(ByVal sPage As String, ByVal dtsPrintData As DataSet, ByVal iRow As Integer, ByVal hstImages As Hashtable, ByVal typConnection As clsConnectionVars, ByVal iImageOffset As Integer) As String

        ' Works on a copy of the template. Each %ColumnName% placeholder is replaced with that
        ' column's value for the row, formatted by the column's data type. The row's barcode
        ' images are then added under keys made from the row index plus the offset.
        Try
            Dim sbPageString As StringBuilder = New StringBuilder(sPage)
            Dim iIntValue As Long
            Dim dDecValue As Decimal
            Dim sDisplayValue As String = ""

            'For every column in the database
            For iColumn As Integer = 0 To dtsPrintData.Tables(0).Columns.Count - 1

                'Format the value according to the data type of the column
                Select Case dtsPrintData.Tables(0).Columns(iColumn).DataType.Name

                    'Convert it to decimal and format it according to the format defined
                    Case "Double", "Single", "Decimal"
                        ' DBNull becomes 0 before formatting, so empty numeric fields print as a
                        ' formatted zero.
                        dDecValue = 0
                        If IsDBNull(dtsPrintData.Tables(0).Rows(iRow)(iColumn)) = False Then
                            dDecValue = CType(dtsPrintData.Tables(0).Rows(iRow)(iColumn), Decimal)
                        End If
                        sDisplayValue = typConnection.mlpProcessor.FormatNumber(CDbl(dDecValue), "Decimal")

                    Case "Int16", "Int32", "Int64"
                        ' DBNull prints as "0".
                        iIntValue = 0
                        If IsDBNull(dtsPrintData.Tables(0).Rows(iRow)(iColumn)) = False Then
                            ' Values are read as Long so Int64 values keep their full range.
                            iIntValue = CType(dtsPrintData.Tables(0).Rows(iRow)(iColumn), Long)
                        End If
                        sDisplayValue = iIntValue.ToString

                    Case "DateTime"
                        Dim dtActualDate As Date
                        If IsDBNull(dtsPrintData.Tables(0).Rows(iRow)(iColumn)) Then
                            ' DBNull becomes the default Date value before it is passed to
                            ' FormatDate.
                            dtActualDate = Nothing
                        Else
                            dtActualDate = CType(dtsPrintData.Tables(0).Rows(iRow)(iColumn), Date)
                        End If
                        sDisplayValue = typConnection.mlpProcessor.FormatDate(dtActualDate, "DATE_Short")

                    Case Else
                        ' Any other type prints with ToString, so DBNull gives "". Every value is
                        ' HTML-encoded before substitution, so characters such as & or < do not
                        ' break the page markup.
                        sDisplayValue = dtsPrintData.Tables(0).Rows(iRow)(iColumn).ToString
                End Select

                'Convert the xml value for the column and replace it in the page string
                sbPageString.Replace("%" & dtsPrintData.Tables(0).Columns(iColumn).ColumnName & "%", System.Web.HttpUtility.HtmlEncode(sDisplayValue))
            Next

            'Replace the barcode placeholders with the names of the barcode images
            Dim iImageIndex As Integer = iRow + iImageOffset
            ' For example, row 1 with offset 3 gives "BarCode4", tying the template to image index
            ' 4. The ConcatBarcode2 placeholder gets the name "ConcatBarcode2Name" plus the index.
            sbPageString.Replace("%BarcodeName%", "BarCode" & CStr(iImageIndex))
            sbPageString.Replace("%Alt_BarcodeName%", "Alt_BarCode" & CStr(iImageIndex))
            sbPageString.Replace("%ConcatBarcodeName%", "ConcatBarcode" & CStr(iImageIndex))
            sbPageString.Replace("%Alt_ConcatBarcodeName%", "Alt_ConcatBarcode" & CStr(iImageIndex))
            sbPageString.Replace("%ConcatBarcode2Name%", "ConcatBarcode2Name" & CStr(iImageIndex))

            Dim bRepetitive As Boolean

            ' A BarCode of exactly 20 characters that starts with "00" is passed to the image
            ' builder as repetitive. Every other value is passed as not repetitive.
            If Len(dtsPrintData.Tables(0).Rows(iRow)("BarCode")) = 20 Then
                ' If repetitive, we are assuming that it should be for both 
                ' function is fitting for 14 digit meaning it would be 16 digit GTIN and SSCC as 14 Digit 
                ' because for now even custom application is created only for 14 digit 
                If Left(dtsPrintData.Tables(0).Rows(iRow)("BarCode"), 2) = "00" Then bRepetitive = True
            Else
                bRepetitive = False
            End If
            'Insert the barcode image to the hashtable
            hstImages("BARCODE" & iImageIndex.ToString) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_LABEL", dtsPrintData.Tables(0).Rows(iRow)("BarCode"), typConnection, bRepetitive)
            ' Both images come from the same BarCode value, using different label parameter keys.
            hstImages("ALT_BARCODE" & iImageIndex.ToString) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_ALT_LABEL", dtsPrintData.Tables(0).Rows(iRow)("BarCode"), typConnection, bRepetitive)
            ' Concatenated barcodes are built only when the dataset has a ConcatBarCode column,
            ' and always with the repetitive flag set. ConcatBarCode2 is then read as well, and
            ' its image is added only when the text is not empty, so DBNull is skipped.
            If dtsPrintData.Tables(0).Columns.Contains("ConcatBarCode") = True Then
                hstImages("CONCATBARCODE" & iImageIndex.ToString) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_PROD_LABEL", dtsPrintData.Tables(0).Rows(iRow)("ConcatBarCode").ToString, typConnection, True)
                hstImages("ALT_CONCATBARCODE" & iImageIndex.ToString) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_ALT_PROD_LABEL", dtsPrintData.Tables(0).Rows(iRow)("ConcatBarCode").ToString, typConnection, True)
                If dtsPrintData.Tables(0).Rows(iRow)("ConcatBarCode2").ToString <> "" Then
                    hstImages("CONCATBARCODE2NAME" & iImageIndex.ToString) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_ALT_PROD_LABEL", dtsPrintData.Tables(0).Rows(iRow)("ConcatBarCode2").ToString, typConnection, True)
                End If
            End If

            Return sbPageString.ToString

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        ' Nothing is returned on any failure, and the caller leaves it out of the page list.
        Return Nothing
    End Function
#End Region

#Region "Update Label Printed status"

    Public Shared Function UpdateIsPrintedFlag(ByVal lstPackageLabelIDs As List(Of Long), typConnection As clsConnectionVars) As Boolean
        Try
            ' The IDs are joined with commas. For example, [5, 7] gives "UPDATE WMS_Package SET
            ' IsPrinted = 1 WHERE ID IN (5,7 )".
            Dim sSQL = $"UPDATE WMS_Package SET IsPrinted = 1 WHERE ID IN ("
            sSQL &= String.Join(",", lstPackageLabelIDs)
            sSQL &= " )"
            typConnection.dbcConnector.ExecSQL(sSQL)
            ' The function returns the result of this ExecSQL call.
            Return typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception is reported and returns False.
            Return False
        End Try

    End Function

#End Region


End Class
