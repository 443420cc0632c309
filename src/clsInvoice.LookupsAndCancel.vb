' Reads invoice data for display and processing, updates the printed flag, cancels invoices and
' adds a warehouse admin fee to an invoice as an extra line. Each lookup builds a SQL string and
' runs it through the connector held in the shared connection variables. Failures are reported
' through that structure's handler instead of being thrown, so callers receive an empty view,
' zero, False or a default enum value. Write methods either run their statements at once or add
' them to an open transaction through ExecTransaction. The admin fee routine chains a service
' charge insert, an invoice line insert, a subline insert keyed by the new line's identity and a
' header update, and stops at the first step that fails.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports ManageParameters.clsParamVar
Imports Pricing
Imports WMS_CommonFunction
Imports WMS_CommonFunction.clsWMS_Variables
Imports DBStructure.clsCommonFunctions
Imports DBStructure.clsPreInvoice_ServiceCharge

Partial Public Class clsInvoice

#Region "Public Shared Functions"

#Region "Get"

    ''' <summary>
    ''' Fetches invoice lines by running the SQL from GetSQL_GetManualInvoiceLines; errors are
    ''' reported through the handler and never thrown to the caller.
    ''' </summary>
    Public Shared Function GetInvoiceLines(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As DataView

        ' Default result, so an empty SQL string or a caught exception still hands the caller an
        ' empty view rather than Nothing.
        GetInvoiceLines = New DataView(New DataTable("Table"))

        Try

            Dim strSQL As String = ""
            strSQL = GetSQL_GetManualInvoiceLines(lInvoiceID, typConnection)
            ' An empty string means SQL generation failed, so no query is sent and the empty
            ' default stands.
            If strSQL <> "" Then

                GetInvoiceLines = typConnection.dbcConnector.GetDataView(strSQL)

                'check for empty/error
                If GetInvoiceLines.Table Is Nothing Then
                    ' A view without a table means the connector failed; its stored exception is
                    ' reported, and that table-less view is what the caller receives.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as GetInvoiceLines, but the query comes from GetSQL_GetSalesOrderInvoiceLines,
    ''' so the columns carry sales order display names.
    ''' </summary>
    Public Shared Function GetSalesOrderInvoiceLines(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As DataView

        ' Empty default covers a blank SQL string and any caught exception.
        GetSalesOrderInvoiceLines = New DataView(New DataTable("Table"))

        Try

            Dim strSQL As String = ""
            strSQL = GetSQL_GetSalesOrderInvoiceLines(lInvoiceID, typConnection)
            If strSQL <> "" Then

                GetSalesOrderInvoiceLines = typConnection.dbcConnector.GetDataView(strSQL)

                'check for empty/error
                If GetSalesOrderInvoiceLines.Table Is Nothing Then
                    ' Reports the connector's stored exception when the returned view has no
                    ' table.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the SQL for the invoice lines associated with an invoice, based on a SO
    ''' </summary>
    ''' <param name="lInvoiceID">The ID of the invoice</param>
    ''' <returns>A string of SQL</returns>
    ''' -----------------------------------------------------------------------------
    Private Shared Function GetSQL_GetSalesOrderInvoiceLines(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        ' Stays empty if building the string throws, which callers read as "do not query".
        Dim strSQL As String = ""
        Try

            Dim strWhere As String = ""

            strWhere = " WHERE "
            ' The ID is concatenated as a number, so the clause reads for example
            ' "[InvoiceHeaderID] = 42".
            strWhere &= " [InvoiceHeaderID] = " & lInvoiceID

            strWhere &= " AND "
            ' Only lines whose FlagField3 is 0 are returned.
            strWhere &= " IVL.[FlagField3] = " & 0

            strSQL = " SELECT "
            strSQL &= "  IVL.[TextField4] AS [LineNo]"
            strSQL &= ", IVL.[TextField1] AS [Reference]"
            strSQL &= ", IVL.[TextField2] AS [Description]"
            strSQL &= ", IVL.[TextField3] AS [UOMCode]"
            strSQL &= ", IVL.[NumField4] AS [Qty]"
            strSQL &= ", IVL.[NumField5] AS [PricePreDiscount]"
            strSQL &= ", IVL.[NumField6] AS [PriceDiscount]"
            ' Net unit price is computed in SQL: a pre-discount price of 100 with a discount of 10
            ' gives a Price of 90.
            strSQL &= ", (IVL.NumField5 - IVL.NumField6) AS [Price]"
            strSQL &= ", IVL.[NumField2] AS [TaxAmount]"
            strSQL &= ", IVL.[NumField3] AS [TotalExTax]"
            ' Total adds tax to the ex-tax amount: 15 tax on 100 ex-tax gives 115.
            strSQL &= ", (IVL.NumField2 + IVL.NumField3) AS [Total]"
            strSQL &= ", IVL.[NumField8] AS [TaxID]"
            strSQL &= ", TXC.Code AS [TaxCode]"
            strSQL &= ", IVL.ID"
            strSQL &= " FROM "
            strSQL &= " FMS_InvoiceLines IVL"
            ' The left join keeps lines whose NumField8 has no matching Param row; TaxCode is then
            ' null for those lines.
            strSQL &= " LEFT JOIN [Param] TXC on TXC.ID = IVL.Numfield8 "
            strSQL &= strWhere

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Fetches extra-charge rows from GetSQL_GetManualInvoiceExtraCharges, with the same empty
    ''' default and handler reporting as GetInvoiceLines.
    ''' </summary>
    Public Shared Function GetExtraCharges(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As DataView

        GetExtraCharges = New DataView(New DataTable("Table"))

        Try

            Dim strSQL As String = ""
            strSQL = GetSQL_GetManualInvoiceExtraCharges(lInvoiceID, typConnection)
            If strSQL <> "" Then

                GetExtraCharges = typConnection.dbcConnector.GetDataView(strSQL)

                'check for empty/error
                If GetExtraCharges.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Takes the whole header object rather than an ID because the SQL builder needs it; when SQL
    ''' is produced, the connector's view is returned directly.
    ''' </summary>
    Public Shared Function GetGLDistributions(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal typConnection As clsConnectionVars) As DataView

        ' Returned when the SQL is blank or an exception is caught.
        GetGLDistributions = New DataView(New DataTable("Table"))

        Try

            Dim strSQL As String = ""
            strSQL = GetSQL_GetManualInvoiceGLDistributions(typInvoice, typConnection)
            If strSQL <> "" Then

                Return typConnection.dbcConnector.GetDataView(strSQL)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the Invoice Run Type for the Invoice
    ''' </summary>
    ''' <param name="lInvoiceID">The ID of the Invoice</param>
    ''' <param name="typConnection">The current Connection Variables structure</param>
    ''' <returns>On Success: The ID of the Run Type / On Failure: 0</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetInvoiceRunTypeID(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As Long
        ' Zero covers three cases: no matching row, a null column and any error.
        GetInvoiceRunTypeID = 0

        Try
            Dim strSQL As String = ""
            ' Reads the run type ID from NumField10 of the single header row with this ID.
            strSQL = "SELECT TOP 1 NumField10 FROM FMS_InvoiceHeader WHERE ID = " & lInvoiceID

            Dim objDS As DataSet
            With typConnection.dbcConnector
                objDS = .GetDataSet(strSQL)
                Select Case .DatasetIsEmpty(objDS)
                    ' Val on the column text turns a null into 0 and a numeric string such as "3"
                    ' into 3; when no row matches, the zero default stands.
                    Case TrueFalseErrorType.True
                        'No records found
                    Case TrueFalseErrorType.False
                        'Value returned
                        GetInvoiceRunTypeID = Val(objDS.Tables(0).Rows(0).Item("NumField10").ToString)
                    ' The connector's stored exception is reported and the result remains 0.
                    Case TrueFalseErrorType.Error
                        'Error occured
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                            .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Maps a parameter ID of type INVOICE_RECORD_TYPE to the enum through clsParamVar.GetEnum,
    ''' which reads NumField1 of that parameter.
    ''' </summary>
    Public Shared Function GetInvoiceRecordType_ByTypeID(ByVal lInvoiceRecordTypeID As Long, ByVal typConnection As clsConnectionVars) As eInvoiceRecordType
        ' All is returned if the lookup throws.
        GetInvoiceRecordType_ByTypeID = eInvoiceRecordType.All

        Try
            GetInvoiceRecordType_ByTypeID = CType(clsParamVar.GetEnum(typConnection, "INVOICE_RECORD_TYPE", _
                lInvoiceRecordTypeID, ReturnTypes.NumField1, False), eInvoiceRecordType)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Resolves the record type in two steps: it reads Type_InvCred from the header, then maps that
    ''' parameter ID through GetInvoiceRecordType_ByTypeID.
    ''' </summary>
    Public Shared Function GetInvoiceRecordType_ByInvoiceID(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As eInvoiceRecordType
        GetInvoiceRecordType_ByInvoiceID = eInvoiceRecordType.All

        Try

            Dim strSQL As String = ""        'PD-3790
            Dim objDS As DataSet
            ' Stays 0 when the header is missing, the column is null or the query fails.
            Dim lTypeID As Long = 0

            strSQL = "SELECT TOP 1 Type_InvCred FROM FMS_InvoiceHeader WHERE ID = " & lInvoiceID

            With typConnection.dbcConnector
                objDS = .GetDataSet(strSQL)

                Select Case .DatasetIsEmpty(objDS)
                    Case TrueFalseErrorType.True
                        'No records found
                    Case TrueFalseErrorType.False
                        'Value returned
                        lTypeID = Val(objDS.Tables(0).Rows(0).Item("Type_InvCred").ToString)

                    Case TrueFalseErrorType.Error
                        'Error occured
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                            .GetErrorException, MsgBoxStyle.Critical)

                End Select
            End With

            ' Zero leaves nothing to look up, so the All default is kept instead of querying the
            ' parameter table for ID 0.
            If Not lTypeID = 0 Then
                GetInvoiceRecordType_ByInvoiceID = GetInvoiceRecordType_ByTypeID(lTypeID, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Builds the update statement through clsInvoiceHeader and runs it immediately with ExecSQL,
    ''' outside any caller transaction.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(ByVal lInvoiceID As Long, ByVal ynPrinted As YesNoType, ByVal typConnection As clsConnectionVars)
        Try
            Dim strSQL As String = "" 'PD-3718
            strSQL = clsInvoiceHeader.GetSQL_UpdatePrintedFlag(lInvoiceID, ynPrinted, typConnection)
            ' A False result from ExecSQL is reported with the connector's stored exception;
            ' nothing is retried.
            If Not typConnection.dbcConnector.ExecSQL(strSQL) Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only the dictionary keys are used, as invoice IDs; the string values are ignored.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(ByVal lInvoiceIDs As Dictionary(Of Long, String), ByVal ynPrinted As YesNoType, ByVal typConnection As clsConnectionVars)
        Try
            For Each key As Long In lInvoiceIDs.Keys
                ' Each ID is updated on its own. The single-ID overload catches its own errors, so
                ' a failed update is reported and the loop continues with the next key.
                UpdatePrintedFlag(key, ynPrinted, typConnection)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#End Region

#Region "Interface Functions"

#Region "Get Details"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populates the details  the given the data selection parameters
    ''' </summary>
    ''' <param name="lID">[in/out] ID of the record</param>
    ''' <param name="sCode">[in/out] Code of the record</param>
    ''' <param name="sDescription">[in/out] Description of the record</param>
    ''' <param name="sSearch1">[in] InvoiceUpdated filter value</param>
    ''' <param name="sSearch2">[in] Customer ID filter value</param>
    ''' <param name="eSearch">[in] The field to search on</param>
    ''' <param name="chlHandler">[in]The handler for the script/business logic</param>
    ''' <returns>True if the new record is populated</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String _
          , ByVal sSearch1 As String, ByVal sSearch2 As String _
          , ByVal eSearch As AdvancedTextBox.eSearchField _
          , ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' False unless exactly one matching header row is found.
        GetDetails = False

        Try
            Dim sSQL As String = ""
            sSQL &= " SELECT "
            ' Non-ID searches ask for two rows so that a non-unique match can be detected below
            ' without reading the whole result.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL &= "  TOP 2 "
            End If
            sSQL &= "  [ID] "
            sSQL &= "  , [InvoiceNo] "
            sSQL &= " FROM "
            sSQL &= "   [FMS_InvoiceHeader] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' Searching by ID ignores sCode and matches the numeric ID only.
                sSQL &= " WHERE [ID] = " & lID
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        ' InvoiceNo is matched exactly, with sCode quoted through Str2SQL.
                        sSQL &= " [InvoiceNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
            End If

            '8160 Filter added
            If sSearch1 <> "" Then
                'Note: sSearch1 is assigned to InvoiceUpdatedFlag
                sSQL &= " AND [InvoiceUpdated] = " & chlHandler.DatabaseObject.Str2SQL(sSearch1)
            End If

            'PD-7575 filter added
            If Val(sSearch2) > 0 Then
                ' Val turns non-numeric text into 0, so "abc" or "" adds no customer filter, while
                ' "17" adds CustID = 17.
                sSQL &= " AND CustID = " & Val(sSearch2)
            End If

            Dim objDS As DataSet
            objDS = chlHandler.DatabaseObject.GetDataSet(sSQL)

            ' An error, no row and more than one row all return False; only a single row writes
            ' back through the ByRef parameters.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(objDS)

                Case TrueFalseErrorType.Error
                    'Error occured
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                        chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    'No records found
                    Return False
                Case TrueFalseErrorType.False
                    'Value returned
                    If objDS.Tables(0).Rows.Count > 1 Then
                        ' Two rows mean the code is ambiguous, so nothing is written back and the
                        ' caller gets False.
                        Return False
                    End If

                    'Return values
                    sCode = objDS.Tables(0).Rows(0).Item("InvoiceNo")
                    ' Invoices have no description to show, so the field is cleared.
                    sDescription = ""
                    lID = objDS.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select

        Catch ex As Exception
            ' Errors here use the exclamation style rather than the critical one, and fall through
            ' to the final False.
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Exclamation)
        End Try

        Return False

    End Function

#End Region


#End Region

    ''' <summary>
    ''' Cancels an invoice by setting its status to the Cancelled status ID and recording the
    ''' reason, unless a credit note that is not cancelled points to it.
    ''' </summary>
    Public Shared Function CancelInvoice(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars _
        , Optional ByVal bWithinTxn As Boolean = False _
        , Optional ByVal lCancelReasonID As Long = 0) As Boolean
        ' Also the result when an exception is caught.
        CancelInvoice = False
        Try
            Dim strSQL As String = ""
            Dim bSuccess As Boolean = False
            Dim strInvoiceNo As String = ""

            'Check if there isnt a credit note on the invoice
            strSQL = "SELECT InvoiceNo FROM FMS_InvoiceHeader WHERE CreditNotesInvoiceID = " & lInvoiceID
            ' Credit notes that are themselves cancelled do not block cancelling the invoice.
            strSQL &= " AND StatusID <> " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection)

            Dim objDS As DataSet
            With typConnection.dbcConnector
                objDS = .GetDataSet(strSQL)
                Select Case .DatasetIsEmpty(objDS)
                    Case TrueFalseErrorType.True
                        'No records found

                    Case TrueFalseErrorType.Error
                        'Error occured
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                            .GetErrorException, MsgBoxStyle.Critical)

                    Case TrueFalseErrorType.False
                        'Value returned
                        strInvoiceNo = objDS.Tables(0).Rows(0).Item("InvoiceNo").ToString
                        'Credit note on the invoice
                        Call typConnection.chlHandler.MLMsg_Handler("CancelInvoice_1", MsgBoxStyle.Exclamation, New String() {strInvoiceNo})
                        ' The number of the first blocking credit note is shown in the message,
                        ' and the header is left unchanged.
                        Return False
                End Select
            End With

            strSQL = " UPDATE [FMS_InvoiceHeader] "
            strSQL &= " SET [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection)
            ' The reason is 0 when the caller passes none.
            strSQL &= "   , [CancelReasonID] = " & lCancelReasonID
            strSQL &= " WHERE [ID] = " & lInvoiceID

            ' With bWithinTxn set, the statement joins the caller's open transaction, which the
            ' caller then finishes; otherwise CompleteTransaction runs it on its own.
            If bWithinTxn Then
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            Else
                bSuccess = CompleteTransaction(typConnection, strSQL)
            End If

            Return bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns SQL that adds to the stored TaxReported value rather than replacing it, so applying
    ''' 5 twice turns 10 into 20; the caller decides when it runs.
    ''' </summary>
    Public Shared Function GetSQL_AddTaxReportedAmount(ByVal lInvoiceID As Long, ByVal decTaxAmount As Decimal, ByVal typConnection As clsConnectionVars) As String
        GetSQL_AddTaxReportedAmount = ""
        Try
            Dim strSQL As String = ""

            strSQL = " UPDATE [FMS_InvoiceHeader] "
            ' Invariant culture keeps a dot as the decimal separator, so 12.5 is written as "12.5"
            ' whatever the session culture, which is the form SQL expects.
            strSQL &= " SET [TaxReported] = [TaxReported] + " & decTaxAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL &= " WHERE [ID] = " & lInvoiceID

            Return strSQL

        Catch ex As Exception
            ' On failure a statement that calls LogCriticalError with this method's name is
            ' returned instead of an empty string, so a batch built from the result logs the
            ' failure when it runs.
            GetSQL_AddTaxReportedAmount = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
        End Try
    End Function


#Region "Common"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Saves the admin fee service charge against the Invoice as additional lines
    ''' </summary>
    '''<param name="typInvoice">Current invoice being processed</param>
    '''<param name="lPrincipalID">ID of the principal being processed</param>
    '''<param name="bWillApplyAdminFee">Returns True when an admin fee price exists</param> 
    ''' -----------------------------------------------------------------------------
    Private Shared Function SaveWMSAdminFeeToInvoice(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal lPrincipalID As Long, ByRef bWillApplyAdminFee As Boolean _
                                               , ByVal typConnection As clsConnectionVars) As Boolean
        'PKPP-320
        SaveWMSAdminFeeToInvoice = False
        ' Returns False when the warehouse preference is missing or the service charge insert
        ' gives no number, True when the customer has no admin fee, and otherwise the result of
        ' the last insert or update that ran.
        Try
            Dim decAdminFeePrice As Decimal
            Dim eValueAddCalcType As enumValueAddCalcType
            Dim decAdminFeeCalculatedPrice As Decimal
            Dim lCodeID As Long
            ' variables declaration for saving service charge
            Dim typServiceCharge As New cls_WMS_ServiceCharge
            Dim typInvoiceLine As cls_FMS_InvoiceLines
            Dim strSQL As String = ""
            Dim strErrorMsg As String = ""

            ' Check for admin fee default client preference
            Dim lAdminFeeWarehouse As Long = clsClientPreferences.GetClientPrefDefaultID("ADMIN_FEE_WAREHOUSE", typConnection)
            ' Zero means the ADMIN_FEE_WAREHOUSE preference is not set; the connector error left
            ' by the lookup is cleared so it is not reported later, and the user is warned.
            If lAdminFeeWarehouse = 0 Then
                typConnection.dbcConnector.ClearErrorException()
                typConnection.chlHandler.MLMsg_Handler("AdminFeeWarehouseNotSet", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Reset only after the warehouse check, so that early return leaves the caller's value
            ' as it was.
            bWillApplyAdminFee = False

            ' EIP-354 : Change function to fetch details based on the invoice date
            If Not GetDebtorWMSInvoiceAdminFee(typInvoice.CustID, typInvoice.DateField1, decAdminFeePrice, eValueAddCalcType, typConnection, lCodeID) Then
                ' A customer with no admin fee at the invoice date is not a failure: True is
                ' returned with bWillApplyAdminFee still False.
                Return True
            End If

            bWillApplyAdminFee = True

            Select Case eValueAddCalcType
                Case enumValueAddCalcType.enumFlatRate, enumValueAddCalcType.enumPerUnit
                    ' Flat rate and per-unit fees are charged once at the stored price, with no
                    ' quantity applied.
                    decAdminFeeCalculatedPrice = decAdminFeePrice
                    ' Notes come from a multilingual message filled with the invoice number and
                    ' the fee formatted as currency.
                    typServiceCharge.Notes = typConnection.chlHandler.GetMLMessage("AdminFeeFlatRateMessage", New String() {typInvoice.InvoiceNo, typConnection.mlpProcessor.FormatNumber(decAdminFeeCalculatedPrice, "Currency")})

                Case enumValueAddCalcType.enumPercent
                    ' Percent fees apply to the amount before tax: 10 percent on a TotalAmount of
                    ' 1150 with TotalTax of 150 gives 0.10 × 1000 = 100.
                    decAdminFeeCalculatedPrice = (decAdminFeePrice / 100.0) * (typInvoice.TotalAmount - typInvoice.TotalTax)
                    typServiceCharge.Notes = typConnection.chlHandler.GetMLMessage("AdminFeePercentMessage", New String() _
                                               {typConnection.mlpProcessor.FormatNumber(decAdminFeePrice, "Percentage"), typInvoice.InvoiceNo, _
                                                typConnection.mlpProcessor.FormatNumber(decAdminFeeCalculatedPrice, "Currency")})
            End Select

            ' EBA-1745 : changed from invoice number to principal id
            typServiceCharge.InvoiceID = typInvoice.ID
            typServiceCharge.PrincipalID = lPrincipalID
            typServiceCharge.DebtorID = typInvoice.CustID

            ' Use default admin fee warehouse
            typServiceCharge.WarehouseID = lAdminFeeWarehouse
            ' Dated today, not with the invoice date that was used to find the price.
            typServiceCharge.ChargeDate = Today
            ' Created already in the invoiced status, since it is billed on this invoice straight
            ' away.
            typServiceCharge.StatusID = clsWMS_Variables._lServChargeFinStatusID_Invoiced

            typServiceCharge.SubTotal = Mod_GlobalVariables.gcmlFunction.RoundNumber(decAdminFeeCalculatedPrice, -1)

            ' Tax uses the default tax rate from clsTax: a subtotal of 100 at a rate of 15 gives
            ' 15 before rounding.
            typServiceCharge.Tax = CDbl(Mod_GlobalVariables.gcmlFunction.RoundNumber(typServiceCharge.SubTotal * (clsTax.GetDefaultTaxRate(typConnection) / 100), -1))
            ' The total is the rounded subtotal plus the rounded tax, so it matches the single
            ' line built below.
            typServiceCharge.ChargeTotal = CDec(typServiceCharge.SubTotal + typServiceCharge.Tax)

            ' Exactly one line is built, carrying the whole fee as quantity 1 at the subtotal.
            ReDim typServiceCharge.ServiceChargeLines(0)
            typServiceCharge.ServiceChargeLines(0) = New cls_WMS_ServiceChargeLine

            'EBA-1745 : fill in service charge line for admin fee
            With typServiceCharge.ServiceChargeLines(0)

                .ChargeTypeID = lCodeID
                .ChargeQuantity = 1
                .ChargeRate = CDbl(typServiceCharge.SubTotal)
                .LineTotal = CDbl(typServiceCharge.SubTotal)
                .Tax = typServiceCharge.Tax
                ' The line's tax ID is looked up as the TAX parameter whose code is "G".
                .TaxID = Val(typConnection.prmParameters.GetParamID("TAX", SearchParam_Types.Code, "G", SearchParam_SortByTypes.ID))
                .UOMID = 0
                ._ChargeTypeDesc = clsParamVar.GetValue(typConnection, "SERVICE_CODE", ReturnTypes.ID, lCodeID, ReturnTypes.Description, False, False)
                ._UOMCode = ""
            End With

            ' The insert returns the new service charge number; a non-empty string is treated as
            ' success and stored as ServiceChargeNo.
            strErrorMsg = clsServiceCharge.InsertWMS_ServiceCharge(typServiceCharge, WMS_CommonFunction.e_SystemType.WMS, typConnection, True)

            If strErrorMsg <> "" Then
                'Insert successful - save to Fin Invoice
                typServiceCharge.ServiceChargeNo = strErrorMsg
                SaveWMSAdminFeeToInvoice = True

                'PD-3812 : updated function to get invoice line consolidated
                Dim typPreInvoiceLine As cls_FMS_PreInvoiceLines = clsPreInvoice_ServiceCharge.GetInvoiceLines_Consolidated(typServiceCharge, typConnection)
                ' The service charge is converted into a consolidated pre-invoice line, tied to
                ' this invoice's ID, and then into an invoice line.
                typPreInvoiceLine.PreInvoiceHeaderID = typInvoice.ID
                typInvoiceLine = clsInvoiceLines.Populate_FMS_InvoiceLines(typPreInvoiceLine, typConnection)

                'Update the invoice total amount
                typInvoice.TotalAmount += typInvoiceLine.Amount
                ' The header totals are raised in memory by the new line's amounts so that the
                ' header update at the end stores them.
                typInvoice.SubTotal += typInvoiceLine.NumField2
                typInvoice.TotalTax += typInvoiceLine.NumField3
                typInvoice.TotalExtras += typInvoiceLine.NumField4

                'PD-3784 : Save service charge ID in header record to update WMSHeader table once invoice has finalised
                typInvoice.NumField3 = typServiceCharge.ID

                'PD-4944
                typInvoice.NumField5 = decAdminFeeCalculatedPrice

                ' Runs in the caller's open transaction; each later step runs only if the one
                ' before it succeeded.
                strSQL = clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typInvoiceLine, typConnection, "")
                SaveWMSAdminFeeToInvoice = typConnection.dbcConnector.ExecTransaction(strSQL)

                If SaveWMSAdminFeeToInvoice Then
                    'Get added invoice line ID 
                    typInvoiceLine.ID = typConnection.dbcConnector.Identity

                    'Insert Subline
                    typInvoiceLine.InvoiceSublines(0).InvoiceLineID = typInvoiceLine.ID
                    ' The subline's InvoiceLineID was set from the connector's Identity read
                    ' straight after the line insert, so this insert must follow that one with no
                    ' other insert in between.
                    strSQL = clsInvoiceSubLines.GetSQL_Insert_FMS_InvoiceSublines(typInvoiceLine.InvoiceSublines(0), typConnection)
                    SaveWMSAdminFeeToInvoice = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If

                'PD-8104 / PD-8207
                ' If successfully inserted the invoice and the invoice lines, update invoice header table
                If SaveWMSAdminFeeToInvoice Then
                    'Reset header total amount
                    strSQL = clsInvoiceHeader.GetSQL_Update_FMS_InvoiceHeader(typInvoice, typConnection)
                    ' Writes the raised totals, the service charge ID in NumField3 and the fee
                    ' amount in NumField5 back to the header row.
                    SaveWMSAdminFeeToInvoice = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
            ' Any exception returns False; statements already added to the caller's transaction
            ' are left for the caller to handle.
            Return False
        End Try
    End Function
#End Region
End Class
