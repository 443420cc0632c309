' Turns a posted invoice or credit note into BAS detail records. GetBASDetailFromInvoice finds the
' BAS period for the invoice date, sums the taxed and untaxed amounts, and returns up to two
' cls_FMS_BAS_Detail entries. The first is a taxed entry, filed under G01, or under G07 when a
' credit note's period differs from its original invoice's period. The second is an untaxed entry
' filed under G03 or under the category of the sales order's tax type. UseG07 does the period
' comparison. ValidateBASVariables checks that a set of shared IDs in clsDebtorBAS_Variables are
' at least 1. Failures are reported through chlHandler.
Imports CentralHandlerLibrary
Imports DBConnector
Imports DBStructure.clsBAS_Calendar

Public Class clsBAS

#Region "     Update Invoice"

    ''' <summary>
    ''' Returns True only for a credit note linked to an invoice (ID above 0) whose recorded BAS
    ''' period differs from the credit note's own period. Example: a credit note in period 7 against
    ''' an invoice recorded in period 5 gives True. An exception is reported and gives False.
    ''' </summary>
    Private Shared Function UseG07(ByRef typVar As clsDebtorBAS_Variables, ByVal lCreditNotesInvoiceID As Long, ByVal lCreditNoteBASPeriodID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        UseG07 = False
        Try
            If lCreditNotesInvoiceID > 0 Then
                ' Looks up the original invoice's BAS detail using the invoice document type and
                ' compares that detail's period ID with the credit note's period ID.
                UseG07 = lCreditNoteBASPeriodID <> clsBASDetail.GetFMS_BAS_Detail(clsDebtorBAS_Variables.lBASDocTypeID_Invoice, lCreditNotesInvoiceID, typConnection).BASPeriodID
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns zero, one or two detail rows. It returns an empty array when no BAS period is found
    ''' or the line query fails. It returns Nothing when the sales order tax-type query fails or an
    ''' exception occurs, so callers need to handle both outcomes.
    ''' </summary>
    Public Shared Function GetBASDetailFromInvoice(ByRef typVar As clsDebtorBAS_Variables, ByVal lBASDocTypeID As Long, ByVal typInvHeader As cls_FMS_InvoiceHeader, ByVal bIsCreditNotes As Boolean, ByVal bIsCashSystem As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bIsReversal As Boolean = False) As cls_FMS_BAS_Detail()
        GetBASDetailFromInvoice = New cls_FMS_BAS_Detail() {}
        Try
            Dim typBASPeriod As New cls_FMS_BAS_Calendar
            ' If no BAS period covers DateField1, the user sees a message containing the short
            ' date and the empty array is returned.
            If Not clsBAS_Calendar.GetBASPeriod(typInvHeader.DateField1, typBASPeriod, True, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_9", vbExclamation, typConnection.mlpProcessor.FormatDate(typInvHeader.DateField1, "DATE_Short"))
                Exit Function
            End If
            GetBASDetailFromInvoice = New cls_FMS_BAS_Detail() {}
            Dim iCurrent As Integer
            ' The header totals are used only for invoice types other than manual invoice, manual
            ' credit note and sales order; those three types are totalled from their lines.
            Dim decInvoiceTotal As Decimal = typInvHeader.TotalAmount
            Dim decInvoiceTax As Decimal = typInvHeader.TotalTax
            Dim decTotalGross, decTotalGST, decTotalNet As Decimal
            Dim lBASCategoryID As Long

            Dim bUseG07 As Boolean = False
            Dim decTotalGrossG07 As Decimal = 0
            Dim decTotalNetG07 As Decimal = 0
            Dim decTotalTaxG07 As Decimal = 0
            Dim bG07Add As Boolean = False

            'CREDIT NOTE CHECK HERE
            Dim sSQLString As String = ""
            ' Only credit notes can have their taxed amounts moved from G01 to G07.
            If bIsCreditNotes Then
                bUseG07 = UseG07(typVar, typInvHeader.CreditNotesInvoiceID, typBASPeriod.ID, typConnection)
            End If

            'Get debtor ABN here
            Dim sABN As String = ""
            sABN = clsDebtor.GetDebtorABN(typInvHeader.CustID, typConnection)

            'GET the G03 - GST Free Sales from parameters - one of the sub categories optional
            lBASCategoryID = clsDebtorBAS_Variables.lG03_ID

            ' NumField10 is compared against the invoice type IDs held in clsDebtorBAS_Variables.
            Select Case typInvHeader.NumField10
                Case clsDebtorBAS_Variables.lInvoiceTypeID_Manual, clsDebtorBAS_Variables.lCreditNotesTypeID_Manual, clsDebtorBAS_Variables.lInvoiceTypeID_SalesOrder 'manual and sales order
                    Dim typDataset As DataSet
                    If typInvHeader.NumField10 = clsDebtorBAS_Variables.lInvoiceTypeID_SalesOrder Then
                        'get GST free sales flag and sub category
                        sSQLString = "SELECT P_TaxType.FlagField1, P_TaxType.NumField1 AS CategoryID"
                        sSQLString &= " FROM SalesOrder "
                        sSQLString &= " INNER JOIN Param AS P_TaxType ON P_TaxType.ID = SalesOrder.TaxTypeID "
                        ' For sales order invoices, the header's NumField1 is used as the
                        ' SalesOrder ID.
                        sSQLString &= " WHERE SalesOrder.ID = " & typInvHeader.NumField1
                        typDataset = typConnection.dbcConnector.GetDataSet(sSQLString)
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(typDataset)
                            Case DBConnector.TrueFalseErrorType.True
                            Case DBConnector.TrueFalseErrorType.False
                                ' When the tax type's FlagField1 is Yes, its NumField1 replaces
                                ' G03 as the category for the untaxed entry. An empty result keeps
                                ' G03.
                                If typDataset.Tables(0).Rows(0).Item("FlagField1") = DBConnector.YesNoType.Yes Then
                                    lBASCategoryID = typDataset.Tables(0).Rows(0).Item("CategoryID")
                                End If
                            Case DBConnector.TrueFalseErrorType.Error
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                                ' A failed tax-type query returns Nothing, whereas a failed line
                                ' query further down returns the empty array.
                                GetBASDetailFromInvoice = Nothing
                                Exit Function
                        End Select
                        sSQLString = "SELECT "
                        ' For a reversal, both the amount and the tax are negated in the SQL, so
                        ' every total below comes out with the opposite sign without any other
                        ' change.
                        If bIsReversal Then
                            sSQLString &= "  NumField3 * -1 AS LineExtension "
                            sSQLString &= ", NumField2 * -1 AS Tax "
                        Else
                            sSQLString &= "  NumField3 AS LineExtension "
                            sSQLString &= ", NumField2 AS Tax "
                        End If
                        sSQLString &= "FROM FMS_InvoiceLines "
                        sSQLString &= "WHERE InvoiceHeaderID = " & typInvHeader.ID
                        ' When the EXCLUDE_EXTRA_CHARGES preference equals Yes, the sales order's
                        ' extra charges are appended with UNION ALL as extra rows that have the
                        ' same two columns.
                        If clsClientPreferences.GetClientPrefDefaultID("EXCLUDE_EXTRA_CHARGES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                            sSQLString &= " UNION ALL "
                            sSQLString &= "  SELECT "
                            If bIsReversal Then
                                sSQLString &= "  ChargeTotal * -1 AS LineExtension "
                                sSQLString &= ", Tax * -1 AS Tax "
                            Else
                                sSQLString &= "  ChargeTotal AS LineExtension "
                                sSQLString &= ", Tax AS Tax "
                            End If
                            sSQLString &= " FROM SalesOrderExtraCharge WHERE SalesOrderID = " & typInvHeader.NumField1
                        End If
                    Else
                        ' Manual invoices and manual credit notes read Amount as the net value and
                        ' NumField5 as the tax.
                        sSQLString = "SELECT "
                        If bIsReversal Then
                            sSQLString &= "  Amount * -1 AS LineExtension "
                            sSQLString &= ", NumField5 * -1 AS Tax "
                        Else
                            sSQLString &= "  Amount AS LineExtension "
                            sSQLString &= ", NumField5 AS Tax "
                        End If
                        sSQLString &= "FROM FMS_InvoiceLines "
                        sSQLString &= "WHERE InvoiceHeaderID = " & typInvHeader.ID
                    End If
                    typDataset = typConnection.dbcConnector.GetDataSet(sSQLString)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(typDataset)
                        Case DBConnector.TrueFalseErrorType.True
                        Case DBConnector.TrueFalseErrorType.False
                            For iCurrent = 0 To typDataset.Tables(0).Rows.Count - 1
                                Dim row As DataRow = typDataset.Tables(0).Rows(iCurrent)
                                'find all 0 tax lines (lines or special charges) and if > 0 then finalise the G01 with the values and add G07 without the values
                                'if tax = 0 and line ext > 5c then add to G07
                                If row.Item("Tax") = 0 And row.Item("LineExtension") <> 0 Then
                                    If Math.Abs(row.Item("LineExtension")) > 0.05 Then
                                        'Add to G07
                                        bG07Add = True
                                        decTotalNetG07 = decTotalNetG07 + row.Item("LineExtension")
                                        decTotalGrossG07 = decTotalGrossG07 + row.Item("LineExtension")
                                    Else
                                        If decTotalNet = 0 Then
                                            'Add to G07
                                            bG07Add = True
                                            decTotalNetG07 = decTotalNetG07 + row.Item("LineExtension")
                                            decTotalGrossG07 = decTotalGrossG07 + row.Item("LineExtension")
                                        Else
                                            'update G01
                                            decTotalNet = decTotalNet + row.Item("LineExtension")
                                            decTotalGST = decTotalGST + row.Item("Tax")
                                            ' Gross is recomputed from the running net plus GST
                                            ' each time, so it always equals their sum.
                                            decTotalGross = decTotalNet + decTotalGST
                                        End If
                                    End If
                                Else
                                    'add to totals for G01
                                    decTotalNet = decTotalNet + row.Item("LineExtension")
                                    decTotalGST = decTotalGST + row.Item("Tax")
                                    decTotalGross = decTotalNet + decTotalGST
                                End If
                            Next
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                            Exit Function
                    End Select
                Case Else
                    ' Other invoice types take their figures from the header and produce no
                    ' untaxed entry. For example, a total of 110 with tax of 10 gives gross 110,
                    ' GST 10 and net 100.
                    decTotalGross = decInvoiceTotal
                    decTotalGST = decInvoiceTax
                    decTotalNet = decInvoiceTotal - decInvoiceTax
                    bG07Add = False
            End Select

            'G01
            If decTotalGST <> 0 Then
                iCurrent = GetBASDetailFromInvoice.Length
                ' ReDim Preserve grows the array by one slot and leaves it holding Nothing, so a
                ' new object is stored in it before the fields are set.
                ReDim Preserve GetBASDetailFromInvoice(iCurrent)
                GetBASDetailFromInvoice.SetValue(New cls_FMS_BAS_Detail, iCurrent)
                With GetBASDetailFromInvoice.ElementAt(iCurrent)
                    .ABN = sABN
                    ' When UseG07 is True, the taxed totals are filed under G07 instead of G01,
                    ' with the same amounts.
                    If bUseG07 Then   'just G07
                        .BASCategoryID = clsDebtorBAS_Variables.lG07_ID
                    Else
                        .BASCategoryID = clsDebtorBAS_Variables.lG01_ID
                    End If
                    .BASPeriodID = typBASPeriod.ID
                    .DocDate = typInvHeader.DateField1
                    .DocID = typInvHeader.ID
                    .DocTypeID = lBASDocTypeID
                    .GrossAmount = decTotalGross
                    .GSTAmount = decTotalGST
                    .ID = 0
                    .NetAmount = decTotalNet
                    .RefCode = typInvHeader.CustCode
                    .RefName = typInvHeader.CustName
                    ' DocDate carries the invoice date, while TxnDate records the time this entry
                    ' was built.
                    .TxnDate = Now()
                End With
            End If
            If bG07Add Then
                iCurrent = GetBASDetailFromInvoice.Length
                ReDim Preserve GetBASDetailFromInvoice(iCurrent)
                GetBASDetailFromInvoice.SetValue(New cls_FMS_BAS_Detail, iCurrent)
                With GetBASDetailFromInvoice.ElementAt(iCurrent)
                    .ABN = sABN
                    ' The category is G03 unless the sales order's tax type supplied one.
                    .BASCategoryID = lBASCategoryID
                    .BASPeriodID = typBASPeriod.ID
                    .DocDate = typInvHeader.DateField1
                    .DocID = typInvHeader.ID
                    .DocTypeID = lBASDocTypeID
                    .GrossAmount = decTotalGrossG07
                    ' Only zero-tax rows feed this entry, and decTotalTaxG07 is never added to, so
                    ' its GST amount is 0.
                    .GSTAmount = decTotalTaxG07
                    .ID = 0
                    .NetAmount = decTotalNetG07
                    .RefCode = typInvHeader.CustCode
                    .RefName = typInvHeader.CustName
                    .TxnDate = Now()
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' An exception gives Nothing rather than an empty array.
            GetBASDetailFromInvoice = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when all eight checked IDs are at least 1. It stops at the first one that
    ''' fails and shows that ID's own message key, so the user sees one problem at a time.
    ''' </summary>
    Public Shared Function ValidateBASVariables(ByVal typInvUpdVar As clsDebtorBAS_Variables, ByVal typConnection As clsConnectionVars) As Boolean
        ValidateBASVariables = False
        Try
            If clsDebtorBAS_Variables.lBASDocTypeID_CreditNote < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_1", vbExclamation)
                Exit Function
            End If
            If clsDebtorBAS_Variables.lBASDocTypeID_Invoice < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_2", vbExclamation)
                Exit Function
            End If
            If clsDebtorBAS_Variables.lCreditNotesTypeID_Manual < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_3", vbExclamation)
                Exit Function
            End If
            If clsDebtorBAS_Variables.lG01_ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_4", vbExclamation)
                Exit Function
            End If
            If clsDebtorBAS_Variables.lG03_ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_5", vbExclamation)
                Exit Function
            End If
            If clsDebtorBAS_Variables.lG07_ID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_6", vbExclamation)
                Exit Function
            End If
            If clsDebtorBAS_Variables.lInvoiceTypeID_Consignment < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_7", vbExclamation)
                Exit Function
            End If
            If clsDebtorBAS_Variables.lInvoiceTypeID_Manual < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_8", vbExclamation)
                Exit Function
            End If
            ValidateBASVariables = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region

End Class
