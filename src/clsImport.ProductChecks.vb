' Validates one imported product row at a time for unit-of-measure, scan-type and
' short-description rules, as further members of the partial import class. Each check returns
' straight away unless the import destination is an IMS or WMS product. Each one finds its source
' columns by searching _lstInFields for fields whose mapping carries a given column type, and
' reads the row by the mapped input column name. A rule that fails does not stop the row; its
' message is added through AppendErrorDescColumn, so one row can collect several errors. Any
' exception goes to the connection's error handler under the method's name. CheckScanTypes also
' reads each scan type's working field column from the row, so that column must already be in the
' row when it is called.
Imports DBConnector
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports ICS_Security
Imports SystemPublicInterface
Imports CommonLibrary
Imports ICSGrid
Imports AdvancedTextBox
Imports AdvancedSearch
Imports System.Reflection
Imports System.ComponentModel
Imports Multilingual
Imports StdGrid.StandardGrid
Imports System.Windows.Forms
Imports PrintPreview
Imports System.Drawing
Imports ManageParameters
Imports ClientSpecificInterface
Imports DevExpress.XtraEditors

Partial Public Class clsImport
    Implements IDisposable

#Region "Private Variables / Properties"

#End Region
#Region "Private Sub/Functions"
    ''' <summary>
    ''' Reads the main code, three alternate codes and four usage codes (purchase, storage, sales,
    ''' shipping) from the row. It then checks that the main and alternate codes differ from each
    ''' other, and that every usage code is one of them.
    ''' </summary>
    Private Sub CheckUnitsOfMeasure(drRow As DataRow)
        Try
            ' Other import destinations have no product units to check, so the row is left
            ' untouched.
            If Not ((_eThisImportDestination = enumImportGenDestinationType.IMS_Product) Or (_eThisImportDestination = enumImportGenDestinationType.WMS_Product)) Then Exit Sub

            'Check Units of Measure
            Dim incUOMCode = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.UnitOfMeasureCode).FirstOrDefault
            Dim incUOMCode1 = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ALT1_UOMCode).FirstOrDefault
            Dim incUOMCode2 = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ALT2_UOMCode).FirstOrDefault
            Dim incUOMCode3 = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ALT3_UOMCode).FirstOrDefault

            Dim incPromotionUOM = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProductUOMPurchase).FirstOrDefault
            Dim incStorageUOM = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProductUOMStorage).FirstOrDefault
            Dim incSalesUOM = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProductUOMSales).FirstOrDefault
            Dim incShippingUOM = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProductUOMShipping).FirstOrDefault

            ' Nothing here means the column is not mapped at all. That is different from a mapped
            ' but blank cell, and every check below skips a pair when either side is Nothing.
            Dim sUOMCode As String = Nothing
            Dim sUOMCode1 As String = Nothing
            Dim sUOMCode2 As String = Nothing
            Dim sUOMCode3 As String = Nothing

            Dim sPromotionUOMCode As String = Nothing
            Dim sStorageUOMCode As String = Nothing
            Dim sSalesUOMCode As String = Nothing
            Dim sShippingUOMCode As String = Nothing

            ' A mapped but empty cell reads as "" rather than Nothing, so it still takes part in
            ' the uniqueness and match checks below. Two empty alternate codes are not a clash.
            If incUOMCode IsNot Nothing Then sUOMCode = drRow(incUOMCode.MapMatrix.InColumnName).ToString
            If incUOMCode1 IsNot Nothing Then sUOMCode1 = drRow(incUOMCode1.MapMatrix.InColumnName).ToString
            If incUOMCode2 IsNot Nothing Then sUOMCode2 = drRow(incUOMCode2.MapMatrix.InColumnName).ToString
            If incUOMCode3 IsNot Nothing Then sUOMCode3 = drRow(incUOMCode3.MapMatrix.InColumnName).ToString

            If incPromotionUOM IsNot Nothing Then sPromotionUOMCode = drRow(incPromotionUOM.MapMatrix.InColumnName).ToString
            If incStorageUOM IsNot Nothing Then sStorageUOMCode = drRow(incStorageUOM.MapMatrix.InColumnName).ToString
            If incSalesUOM IsNot Nothing Then sSalesUOMCode = drRow(incSalesUOM.MapMatrix.InColumnName).ToString
            If incShippingUOM IsNot Nothing Then sShippingUOMCode = drRow(incShippingUOM.MapMatrix.InColumnName).ToString

            ' The main-versus-alternate pairs have no blank exclusion. With UOM_CODE mapped but
            ' blank and ALT1 also blank, "" = "" is true and the uniqueness error is added.
            If sUOMCode IsNot Nothing And sUOMCode1 IsNot Nothing Then
                If sUOMCode = sUOMCode1 Then
                    AppendErrorDescColumn(drRow, "Unit of Measure for " & incUOMCode.MapMatrix.InColumnName.ToString & " and " & incUOMCode1.MapMatrix.InColumnName.ToString & " must be unique")
                End If
            End If
            If sUOMCode IsNot Nothing And sUOMCode2 IsNot Nothing Then
                If sUOMCode = sUOMCode2 Then
                    AppendErrorDescColumn(drRow, "Unit of Measure for " & incUOMCode.MapMatrix.InColumnName.ToString & " and " & incUOMCode2.MapMatrix.InColumnName.ToString & " must be unique")
                End If
            End If
            If sUOMCode IsNot Nothing And sUOMCode3 IsNot Nothing Then
                If sUOMCode = sUOMCode3 Then
                    AppendErrorDescColumn(drRow, "Unit of Measure for " & incUOMCode.MapMatrix.InColumnName.ToString & " and " & incUOMCode3.MapMatrix.InColumnName.ToString & " must be unique")
                End If
            End If

            ' Testing only sUOMCode1 <> "" is enough, since equal values must both be non-blank.
            ' So ALT1 "" with ALT2 "" passes, while ALT1 "BOX" with ALT2 "BOX" fails.
            If sUOMCode1 IsNot Nothing And sUOMCode2 IsNot Nothing And sUOMCode1 <> "" Then
                If sUOMCode1 = sUOMCode2 Then
                    AppendErrorDescColumn(drRow, "Unit of Measure for " & incUOMCode1.MapMatrix.InColumnName.ToString & " and " & incUOMCode2.MapMatrix.InColumnName.ToString & " must be unique")
                End If
            End If

            If sUOMCode1 IsNot Nothing And sUOMCode3 IsNot Nothing And sUOMCode1 <> "" Then
                If sUOMCode1 = sUOMCode3 Then
                    AppendErrorDescColumn(drRow, "Unit of Measure for " & incUOMCode1.MapMatrix.InColumnName.ToString & " and " & incUOMCode3.MapMatrix.InColumnName.ToString & " must be unique")
                End If
            End If

            If sUOMCode2 IsNot Nothing And sUOMCode3 IsNot Nothing And sUOMCode2 <> "" Then
                If sUOMCode2 = sUOMCode3 Then
                    AppendErrorDescColumn(drRow, "Unit of Measure for " & incUOMCode2.MapMatrix.InColumnName.ToString & " and " & incUOMCode3.MapMatrix.InColumnName.ToString & " must be unique")
                End If
            End If

            ' Usage codes are checked only when the main code column is mapped. VB string
            ' comparison treats Nothing as "", so an unmapped alternate equals a blank usage code.
            ' With PURCHASE "" and ALT1 unmapped, "" <> Nothing is False, so no error is raised.
            If sPromotionUOMCode IsNot Nothing And sUOMCode IsNot Nothing Then
                If sPromotionUOMCode <> sUOMCode And sPromotionUOMCode <> sUOMCode1 And sPromotionUOMCode <> sUOMCode2 And sPromotionUOMCode <> sUOMCode3 Then
                    AppendErrorDescColumn(drRow, incPromotionUOM.MapMatrix.InColumnName.ToString & " must match " & incUOMCode.MapMatrix.InColumnName.ToString & " or a UOM_CODE_# for this product")
                End If
            End If
            If sStorageUOMCode IsNot Nothing And sUOMCode IsNot Nothing Then
                If sStorageUOMCode <> sUOMCode And sStorageUOMCode <> sUOMCode1 And sStorageUOMCode <> sUOMCode2 And sStorageUOMCode <> sUOMCode3 Then
                    AppendErrorDescColumn(drRow, incStorageUOM.MapMatrix.InColumnName.ToString & " must match " & incUOMCode.MapMatrix.InColumnName.ToString & " or a UOM_CODE_# for this product")
                End If
            End If
            If sSalesUOMCode IsNot Nothing And sUOMCode IsNot Nothing Then
                If sSalesUOMCode <> sUOMCode And sSalesUOMCode <> sUOMCode1 And sSalesUOMCode <> sUOMCode2 And sSalesUOMCode <> sUOMCode3 Then
                    AppendErrorDescColumn(drRow, incSalesUOM.MapMatrix.InColumnName.ToString & " must match " & incUOMCode.MapMatrix.InColumnName.ToString & " or a UOM_CODE_# for this product")
                End If
            End If
            If sShippingUOMCode IsNot Nothing And sUOMCode IsNot Nothing Then
                If sShippingUOMCode <> sUOMCode And sShippingUOMCode <> sUOMCode1 And sShippingUOMCode <> sUOMCode2 And sShippingUOMCode <> sUOMCode3 Then
                    AppendErrorDescColumn(drRow, incShippingUOM.MapMatrix.InColumnName.ToString & " must match " & incUOMCode.MapMatrix.InColumnName.ToString & " or a UOM_CODE_# for this product")
                End If
            End If

        Catch ex As Exception
            ' Only the handler is called here, so a row whose check threw gets no error text from
            ' this method.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Checks that all four scan types are present when the WMS settings ask for them. For a
    ''' serialised product, it also rejects any scan type whose parameter record is flagged in
    ''' NumField1.
    ''' </summary>
    Private Sub CheckScanTypes(drRow As DataRow)
        Try
            If Not ((_eThisImportDestination = enumImportGenDestinationType.IMS_Product) Or (_eThisImportDestination = enumImportGenDestinationType.WMS_Product)) Then Exit Sub

            'Check Scan Types
            Dim lstMatchedColumns = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).ToList.Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).ToList
            Dim incScantype = lstMatchedColumns.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProdScanType_In).FirstOrDefault
            Dim incScanTypeOut = lstMatchedColumns.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProdScanType_Out).FirstOrDefault
            Dim incScanTypeMvt = lstMatchedColumns.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProdScanType_Mvt).FirstOrDefault
            Dim incScanTypeCount = lstMatchedColumns.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProdScanType_Count).FirstOrDefault
            Dim incTrace = lstMatchedColumns.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProdTraceability).FirstOrDefault

            ' An unmapped column leaves its code at 0 and its text at "". So an unmapped scan type
            ' counts as missing in the WMS check below.
            Dim iScanTypeIn As Long = 0
            Dim iScanTypeOut As Long = 0
            Dim iScanTypeMvt As Long = 0
            Dim iScanTypeCount As Long = 0
            Dim iTrace As Long = 0

            Dim sScanTypeIn As String = ""
            Dim sScanTypeOut As String = ""
            Dim sScanTypeMvt As String = ""
            Dim sScanTypeCount As String = ""
            Dim sTrace As String = ""

            If incScantype IsNot Nothing Then
                ' The message text comes from the raw input column, but the code compared is read
                ' from the column's working field in the same row. Val reads leading digits only,
                ' so "12abc" gives 12 and a non-numeric value gives 0.
                sScanTypeIn = drRow(incScantype.MapMatrix.InColumnName).ToString
                iScanTypeIn = CLng(Val(drRow(incScantype.MapMatrix.ColumnType.WorkingFieldName).ToString))
            End If
            If incScanTypeOut IsNot Nothing Then
                sScanTypeOut = drRow(incScanTypeOut.MapMatrix.InColumnName).ToString
                iScanTypeOut = CLng(Val(drRow(incScanTypeOut.MapMatrix.ColumnType.WorkingFieldName).ToString))
            End If
            If incScanTypeMvt IsNot Nothing Then
                sScanTypeMvt = drRow(incScanTypeMvt.MapMatrix.InColumnName).ToString
                iScanTypeMvt = CLng(Val(drRow(incScanTypeMvt.MapMatrix.ColumnType.WorkingFieldName).ToString))
            End If
            If incScanTypeCount IsNot Nothing Then
                sScanTypeCount = drRow(incScanTypeCount.MapMatrix.InColumnName).ToString
                iScanTypeCount = CLng(Val(drRow(incScanTypeCount.MapMatrix.ColumnType.WorkingFieldName).ToString))
            End If
            If incTrace IsNot Nothing Then
                sTrace = drRow(incTrace.MapMatrix.InColumnName).ToString
                iTrace = CLng(Val(drRow(incTrace.MapMatrix.ColumnType.WorkingFieldName).ToString))
            End If

            ' Requiring scan types depends on two things: the WMS module being installed and the
            ' PRODUCT default SHOW_SCAN_TYPES being Yes. When both hold, a 0 in any one of the
            ' four codes adds a single combined error.
            If clsModulesInstalled.IsModuleInst(enumICSModules.WMS, _typConnection, False) Then
                Dim clsDefaultValue As New clsDefaultValueVar(_typConnection, "PRODUCT")
                If clsDefaultValue.GetValue_DefaultValue("SHOW_SCAN_TYPES") = clsYesNoVar.Yes(_typConnection) Then
                    If iScanTypeIn = 0 Or iScanTypeMvt = 0 Or iScanTypeOut = 0 Or iScanTypeCount = 0 Then
                        AppendErrorDescColumn(drRow, "Missing or Invalid Scan Type(s)")
                    End If
                End If
            End If

            ' iTrace is 0 when no traceability column is mapped, and that 0 is passed to the rule
            ' lookup as is.
            Dim typTrace = clsProductTraceability.GetProductTraceabilityRule(iTrace, _typConnection)

            ' The serialised check runs whether or not the WMS requirement above applied. Each
            ' scan type is looked up in the PRODUCT_SCAN_TYPE parameters, and a NumField1 value of
            ' 2 adds an error naming that column and its raw text.
            If typTrace.IsSerialised Then
                If clsParamVar.GetEnum(_typConnection, "PRODUCT_SCAN_TYPE", iScanTypeIn, ManageParameters.ReturnTypes.NumField1, False) = 2 Then
                    AppendErrorDescColumn(drRow, incScantype.MapMatrix.InColumnName.ToString & " '" & sScanTypeIn & "' not valid for serialised products")
                End If
                If clsParamVar.GetEnum(_typConnection, "PRODUCT_SCAN_TYPE", iScanTypeOut, ManageParameters.ReturnTypes.NumField1, False) = 2 Then
                    AppendErrorDescColumn(drRow, incScanTypeOut.MapMatrix.InColumnName.ToString & " '" & sScanTypeOut & "' not valid for serialised products")
                End If
                If clsParamVar.GetEnum(_typConnection, "PRODUCT_SCAN_TYPE", iScanTypeMvt, ManageParameters.ReturnTypes.NumField1, False) = 2 Then
                    AppendErrorDescColumn(drRow, incScanTypeMvt.MapMatrix.InColumnName.ToString & " '" & sScanTypeMvt & "' not valid for serialised products")
                End If
                If clsParamVar.GetEnum(_typConnection, "PRODUCT_SCAN_TYPE", iScanTypeCount, ManageParameters.ReturnTypes.NumField1, False) = 2 Then
                    AppendErrorDescColumn(drRow, incScanTypeCount.MapMatrix.InColumnName.ToString & " '" & sScanTypeCount & "' not valid for serialised products")
                End If
            End If

        Catch ex As Exception
            ' As in CheckUnitsOfMeasure, a failure is reported through the handler and the row
            ' keeps only the errors added before it.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Requires a non-blank product short description, but only when the PDA_WAREHOUSING default
    ''' USE_SHORT_DESCRIPTION is Yes.
    ''' </summary>
    Private Sub CheckShortDesc(drRow As DataRow)
        Try
            If Not ((_eThisImportDestination = enumImportGenDestinationType.IMS_Product) Or (_eThisImportDestination = enumImportGenDestinationType.WMS_Product)) Then Exit Sub

            'Check Short Descriptions
            Dim clsVar = New clsDefaultValueVar(_typConnection, "PDA_WAREHOUSING")
            ' The setting is converted with Val before it is compared with the Yes value. Any
            ' other result ends the check before the columns are searched.
            If Val(clsVar.GetValue("USE_SHORT_DESCRIPTION", clsDefaultValueVar.EnumReturnValue.DefaultValue)) <> clsYesNoVar.Yes(_typConnection) Then Exit Sub

            ' The lookup is done only when the setting is on, and it ends at the first
            ' ProductShortDesc mapping found.
            Dim lstMatchedColumns = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing)
            Dim inc = lstMatchedColumns.Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProductShortDesc).ToList.FirstOrDefault

            If inc IsNot Nothing Then
                ' A DBNull cell also reads as "", so a null counts as empty. The error is added
                ' only when the mapping is not flagged AlwaysRequired.
                If drRow(inc.MapMatrix.InColumnName).ToString = "" And Not inc.MapMatrix.AlwaysRequired Then
                    AppendErrorDescColumn(drRow, "'" & inc.MapMatrix.InColumnName.ToString & "' cannot be empty")
                End If
            End If


        Catch ex As Exception
            ' Errors are reported through the same handler as the other checks, with this method's
            ' name.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
