' Builds and runs SQL against the ThaiTax_Detail table and turns source documents into arrays of
' cls_ThaiTax_Detail ready to be stored. Rows are read through GetSQL_ThaiTax_Detail and
' Populate_ThaiTax_Detail. Writes go through the GetSQL_* builders, which return statement text,
' so callers can join several statements into one batch and pass it to ExecSQL or ExecTransaction.
' The Get*Detail* builders read AR and AP invoices, cash receipts, creditor payments, prompt
' payments and bank reconciliation extras, and fill one detail per tax code or withholding line.
' The shared parameter IDs are loaded lazily by SetCommonVariables, and every path that reads them
' must call it first. Errors are passed to chlHandler.Err_Handler and are not rethrown; a SQL
' builder that fails returns an EXEC LogCriticalError call in place of its statement.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports DBConnector.DBConstants

''' <summary>
''' Every member is Shared, so the cached IDs and the BAS variables below are shared by all callers
''' for the life of the process.
''' </summary>
Public Class clsThaiTax_Detail

#Region "Replacement Variables"

#Region "Private"

    ''' <summary>
    ''' Created once by SetCommonVariables and passed ByRef into GetTaxDetailFromInvoice by the
    ''' replaced-invoice and cancelled-invoice paths.
    ''' </summary>
    Private Shared _typBASVars As clsDebtorBAS_Variables
    ''' <summary>
    ''' This and the five fields below are parameter IDs resolved by SetCommonVariables. A value of
    ''' zero in this field means none of the six has been loaded yet.
    ''' </summary>
    Private Shared _lDocRefTypeID_Invoice As Long
    Private Shared _lDocRefTypeID_CreditNote As Long
    Private Shared _lDocRefTypeID_PromptPayment As Long
    ''' <summary>
    ''' Compared against an invoice header's Type_InvCred in InsertCancelledInvoice to decide which
    ''' document reference type the cancelled rows use.
    ''' </summary>
    Private Shared _lRecordTypeCreditNote As Long
    Private Shared _lRecordTypeServiceInvoice As Long
    Private Shared _lRecordTypeServiceCreditNote As Long

#End Region

#End Region

#Region "Common Variables Handler"

    ''' <summary>
    ''' Fills the shared IDs on first use and builds the BAS variables. Calling it again is cheap
    ''' because both steps are guarded, and it has to run before any method that reads the
    ''' underscore fields.
    ''' </summary>
    Public Shared Sub SetCommonVariables(typConnection As clsConnectionVars)

        Try

            ' Only the invoice reference ID is tested, so all six lookups run together. If that
            ' first lookup returns 0, the whole block runs again on the next call.
            If _lDocRefTypeID_Invoice = 0 Then
                _lDocRefTypeID_Invoice = _
                typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, _
                                                       eDocumentReferenceType.Debtor_Invoice, SearchParam_SortByTypes.NumField1)
                _lDocRefTypeID_CreditNote = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, _
                                                       eDocumentReferenceType.Credit, SearchParam_SortByTypes.NumField1)
                _lDocRefTypeID_PromptPayment = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, _
                                                       eDocumentReferenceType.PromptPayment, SearchParam_SortByTypes.NumField1)
                _lRecordTypeCreditNote = _
                typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.NumField1, _
                                                       eInvoiceRecordType.CreditNotes, SearchParam_SortByTypes.NumField1)
                _lRecordTypeServiceInvoice = _
                typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.NumField1, _
                                                       eInvoiceRecordType.ServiceInvoice, SearchParam_SortByTypes.NumField1)
                _lRecordTypeServiceCreditNote = _
                typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.NumField1, _
                                                       eInvoiceRecordType.ServiceCreditNote, SearchParam_SortByTypes.NumField1)
            End If

            ' This has its own guard, so the BAS variables are still built when the IDs were
            ' cached by an earlier call whose construction step failed.
            If _typBASVars Is Nothing Then _
                _typBASVars = New clsDebtorBAS_Variables(typConnection)

        Catch ex As Exception
            ' The exception is logged and swallowed. Callers carry on with whichever fields were
            ' set before the failure, and any still at 0 remain 0.
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Populate 1 Record Only"

    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_ThaiTax_Detail. The result is never
    ''' Nothing: for an empty dataset, a dataset error or an exception, the caller gets a blank or
    ''' partly filled object.
    ''' </summary>
    Public Shared Function Populate_ThaiTax_Detail(dtsDataset As DataSet, _
                                                   typConnection As clsConnectionVars, _
                                                   Optional lRow As Long = 0) As cls_ThaiTax_Detail

        Dim typThaiTax_Detail As New cls_ThaiTax_Detail

        Try

            ' DatasetIsEmpty returns a three-state value. True, meaning no rows, has no Case here,
            ' so the blank object is returned without any message.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.False

                    ' lRow defaults to the first row. An index past the row count throws, and the
                    ' exception is caught and logged below.
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' CLng and the implicit conversions throw on a NULL column. Properties
                        ' assigned before the failing column keep their values, and the partly
                        ' filled object is still returned.
                        typThaiTax_Detail.ID = CLng(.Item("ID"))
                        typThaiTax_Detail.GLPeriodID = CLng(.Item("GLPeriodID"))
                        typThaiTax_Detail.TaxCategory = .Item("TaxCategory")
                        typThaiTax_Detail.TaxCodeID = .Item("TaxCodeID")
                        typThaiTax_Detail.GrossAmount = .Item("GrossAmount")
                        typThaiTax_Detail.NetAmount = .Item("NetAmount")
                        typThaiTax_Detail.TaxAmount = .Item("TaxAmount")
                        typThaiTax_Detail.Percentage = .Item("Percentage")
                        typThaiTax_Detail.DocTypeID = .Item("DocTypeID")
                        typThaiTax_Detail.DocID = .Item("DocID")
                        ' DocDate and TxnDate are the only columns checked for NULL. When they are
                        ' NULL the property keeps its default value and does not throw.
                        If Not IsDBNull(.Item("DocDate")) Then _
                            typThaiTax_Detail.DocDate = .Item("DocDate")
                        typThaiTax_Detail.RefID = CLng(.Item("RefID"))
                        ' ToString turns a NULL string column into an empty string instead of
                        ' throwing.
                        typThaiTax_Detail.RefCode = .Item("RefCode").ToString
                        typThaiTax_Detail.RefName = .Item("RefName").ToString
                        typThaiTax_Detail.TaxIDCode = .Item("TaxIDCode").ToString
                        typThaiTax_Detail.CompBranch = .Item("CompBranch").ToString
                        If Not IsDBNull(.Item("TxnDate")) Then _
                            typThaiTax_Detail.TxnDate = .Item("TxnDate")
                        ' The three flag columns are stored as numbers and cast straight to
                        ' YesNoType.
                        typThaiTax_Detail.Claimable = CType(.Item("Claimable"), YesNoType)
                        typThaiTax_Detail.Individual = CType(.Item("Individual"), YesNoType)
                        typThaiTax_Detail.Overseas = CType(.Item("Overseas"), YesNoType)
                        typThaiTax_Detail.PNDType = .Item("PNDType")
                        typThaiTax_Detail.Status = .Item("Status")
                        typThaiTax_Detail.ReplDetailID = CLng(.Item("ReplDetailID"))
                        typThaiTax_Detail.Notes = .Item("Notes").ToString

                    End With

                Case TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler( _
                    System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return typThaiTax_Detail

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Builds the full-row UPDATE for the object's ID and runs it as one statement. Returns False
    ''' when the statement fails or an exception is raised, and in both cases the error is reported.
    ''' </summary>
    Public Shared Function UpdateThaiTax_Detail(typThaiTax_Detail As cls_ThaiTax_Detail, _
                                            typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQLUpdate As String = ""
            ' If the builder failed, this holds the LogCriticalError call, and that call is what
            ' gets executed.
            sSQLUpdate = GetSQL_Update_ThaiTax_Detail(typThaiTax_Detail, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQLUpdate)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Builds one INSERT for the object and runs it on its own. The return value follows the same
    ''' rules as UpdateThaiTax_Detail.
    ''' </summary>
    Public Shared Function InsertThaiTax_Detail(typThaiTax_Detail As cls_ThaiTax_Detail, _
                                            typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQLInsert As String = ""
            sSQLInsert = GetSQL_Insert_ThaiTax_Detail(typThaiTax_Detail, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQLInsert)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

#End Region

#Region "Insert: (Get SQL String)"

    ''' <summary>
    ''' Returns one INSERT statement for the object. The column list and the VALUES list must stay
    ''' in the same order when a column is added. ID is not supplied, so the database assigns it.
    ''' sDocID_AutoID, when not empty, is raw SQL text that replaces the DocID value without
    ''' quoting.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ThaiTax_Detail(typThaiTax_Detail As cls_ThaiTax_Detail, _
                                                        typConnection As clsConnectionVars, _
                                                        Optional sDocID_AutoID As String = "") As String

        Dim sSQLInsert As String = ""

        Try

            With typThaiTax_Detail

                ' Numbers and enum values are concatenated as they are. Text fields pass through
                ' Str2SQL and dates through Date2SQL, which own the quoting and formatting.
                sSQLInsert = " INSERT INTO [ThaiTax_Detail] "
                sSQLInsert += " ( "

                sSQLInsert += "  [GLPeriodID] "
                sSQLInsert += ", [TaxCategory] "
                sSQLInsert += ", [TaxCodeID] "
                sSQLInsert += ", [GrossAmount] "
                sSQLInsert += ", [NetAmount] "
                sSQLInsert += ", [TaxAmount] "
                sSQLInsert += ", [Percentage] "
                sSQLInsert += ", [DocTypeID] "
                sSQLInsert += ", [DocID] "
                sSQLInsert += ", [DocDate] "
                sSQLInsert += ", [RefID] "
                sSQLInsert += ", [RefCode] "
                sSQLInsert += ", [RefName] "
                sSQLInsert += ", [TaxIDCode] "
                sSQLInsert += ", [CompBranch] "
                sSQLInsert += ", [TxnDate] "
                sSQLInsert += ", [Claimable] "
                sSQLInsert += ", [Individual] "
                sSQLInsert += ", [Overseas] "
                sSQLInsert += ", [PNDType] "
                sSQLInsert += ", [Status] "
                sSQLInsert += ", [ReplDetailID] "
                sSQLInsert += ", [Notes] "

                sSQLInsert += " ) "
                sSQLInsert += " VALUES "
                sSQLInsert += " ( "

                ' For example, GrossAmount 107, NetAmount 100 and TaxAmount 7 appear as ", 107,
                ' 100, 7" in the same positions as their column names above.
                sSQLInsert += "  " & .GLPeriodID
                sSQLInsert += ", " & .TaxCategory
                sSQLInsert += ", " & .TaxCodeID
                sSQLInsert += ", " & .GrossAmount
                sSQLInsert += ", " & .NetAmount
                sSQLInsert += ", " & .TaxAmount
                sSQLInsert += ", " & .Percentage
                sSQLInsert += ", " & .DocTypeID
                ' An empty override, which is the default, falls back to the object's own DocID.
                If sDocID_AutoID <> "" Then
                    sSQLInsert += ", " & sDocID_AutoID
                Else
                    sSQLInsert += ", " & .DocID
                End If
                sSQLInsert += ", " & typConnection.dbcConnector.Date2SQL(.DocDate)
                sSQLInsert += ", " & .RefID
                sSQLInsert += ", " & typConnection.dbcConnector.Str2SQL(.RefCode)
                sSQLInsert += ", " & typConnection.dbcConnector.Str2SQL(.RefName)
                sSQLInsert += ", " & typConnection.dbcConnector.Str2SQL(.TaxIDCode)
                sSQLInsert += ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                ' TxnDate is filled from the database server's clock, so the object's TxnDate
                ' property is not written on insert. GetSQL_Update_ThaiTax_Detail writes it from
                ' the object instead.
                sSQLInsert += ", getdate() "
                ' YesNoType and the other enum values are concatenated as their underlying
                ' numbers.
                sSQLInsert += ", " & .Claimable
                sSQLInsert += ", " & .Individual
                sSQLInsert += ", " & .Overseas
                sSQLInsert += ", " & .PNDType
                sSQLInsert += ", " & .Status
                sSQLInsert += ", " & .ReplDetailID
                sSQLInsert += ", " & typConnection.dbcConnector.Str2SQL(.Notes)

                sSQLInsert += " ) "

            End With

        Catch ex As Exception
            ' On failure the whole statement becomes a call to LogCriticalError with this method's
            ' name. A batch built from several of these strings still holds one statement for this
            ' slot.
            sSQLInsert = "EXEC LogCriticalError '" & _
            System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLInsert

    End Function

#End Region

#Region "Update: (Get SQL String)"

    ''' <summary>
    ''' Returns an UPDATE that overwrites every column except ID for the row whose ID matches the
    ''' object. Unlike the insert, DocID cannot be overridden and TxnDate comes from the object.
    ''' </summary>
    Public Shared Function GetSQL_Update_ThaiTax_Detail(typThaiTax_Detail As cls_ThaiTax_Detail, _
                                                        typConnection As clsConnectionVars) As String

        Dim sSQLUpdate As String = ""

        Try

            With typThaiTax_Detail

                sSQLUpdate = " UPDATE [ThaiTax_Detail] "
                sSQLUpdate += " SET "

                sSQLUpdate += "  [GLPeriodID] = " & .GLPeriodID
                sSQLUpdate += ", [TaxCategory] = " & .TaxCategory
                sSQLUpdate += ", [TaxCodeID] = " & .TaxCodeID
                sSQLUpdate += ", [GrossAmount] = " & .GrossAmount
                sSQLUpdate += ", [NetAmount] = " & .NetAmount
                sSQLUpdate += ", [TaxAmount] = " & .TaxAmount
                sSQLUpdate += ", [Percentage] = " & .Percentage
                sSQLUpdate += ", [DocTypeID] = " & .DocTypeID
                sSQLUpdate += ", [DocID] = " & .DocID
                sSQLUpdate += ", [DocDate] = " & typConnection.dbcConnector.Date2SQL(.DocDate)
                sSQLUpdate += ", [RefID] = " & .RefID
                sSQLUpdate += ", [RefCode] = " & typConnection.dbcConnector.Str2SQL(.RefCode)
                sSQLUpdate += ", [RefName] = " & typConnection.dbcConnector.Str2SQL(.RefName)
                sSQLUpdate += ", [TaxIDCode] = " & typConnection.dbcConnector.Str2SQL(.TaxIDCode)
                sSQLUpdate += ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                sSQLUpdate += ", [TxnDate] = " & typConnection.dbcConnector.Date2SQL(.TxnDate)
                sSQLUpdate += ", [Claimable] = " & .Claimable
                sSQLUpdate += ", [Individual] = " & .Individual
                sSQLUpdate += ", [Overseas] = " & .Overseas
                sSQLUpdate += ", [PNDType] = " & .PNDType
                sSQLUpdate += ", [Status] = " & .Status
                sSQLUpdate += ", [ReplDetailID] = " & .ReplDetailID
                sSQLUpdate += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)

                ' Only ID selects the row, so a new object whose ID was never loaded gives a WHERE
                ' clause on its default ID.
                sSQLUpdate += " WHERE "

                sSQLUpdate += " [ID] "
                sSQLUpdate += " = "
                sSQLUpdate &= .ID

            End With

        Catch ex As Exception
            sSQLUpdate = "EXEC LogCriticalError '" & _
            System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLUpdate

    End Function

#End Region

#Region "Delete: (Get SQL String)"

    ''' <summary>
    ''' Returns a DELETE of the single row with the object's ID. No other property of the object is
    ''' read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ThaiTax_Detail(typThaiTax_Detail As cls_ThaiTax_Detail, _
                                                        typConnection As clsConnectionVars) As String

        Dim sSQLDelete As String = ""

        Try
            sSQLDelete = " DELETE [ThaiTax_Detail] "
            sSQLDelete += " WHERE "
            sSQLDelete += " [ID] = " & typThaiTax_Detail.ID
        Catch ex As Exception
            sSQLDelete = "EXEC LogCriticalError '" & _
            System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLDelete

    End Function

    ''' <summary>
    ''' Removes every detail row of one source document, matched on DocTypeID and DocID.
    ''' SaveThaiTaxDetail_PromptPayment puts this first in its batch so that saving again replaces
    ''' rows instead of adding more.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ThaiTax_Detail(lDocTypeID As Long, _
                                                       lDocID As Long, _
                                                       typConnection As clsConnectionVars) As String

        Dim sSQLDelete As String = ""

        Try
            sSQLDelete = " DELETE [ThaiTax_Detail] "
            sSQLDelete += " WHERE [DocTypeID] = " & lDocTypeID
            sSQLDelete += " AND   [DocID] = " & lDocID
        Catch ex As Exception
            sSQLDelete = "EXEC LogCriticalError '" & _
            System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLDelete

    End Function

#End Region


#Region "Cancel :(Get SQL String)"

    ''' <summary>
    ''' Marks one row as Cancelled and not claimable. The row is kept and not deleted.
    ''' </summary>
    Public Shared Function GetSQL_Cancel_ThaiTax_Detail(typThaiTax_Detail As cls_ThaiTax_Detail, _
                                                        typConnection As clsConnectionVars) As String

        Dim sSQLCancel As String = ""

        Try
            sSQLCancel = " UPDATE [ThaiTax_Detail] "
            sSQLCancel += "     SET Status = " & eThaiTaxStatus.Cancelled
            sSQLCancel += "     , Claimable = " & YesNoType.No
            sSQLCancel += " WHERE [ID] = " & typThaiTax_Detail.ID
        Catch ex As Exception
            sSQLCancel = "EXEC LogCriticalError '" & _
            System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLCancel

    End Function

    ''' <summary>
    ''' Marks every row of one source document as Cancelled and not claimable.
    ''' CancelThaiTaxDetail_PromptPayment uses this with the prompt payment reference type.
    ''' </summary>
    Public Shared Function GetSQL_Cancel_ThaiTax_Detail(lDocRefTypeID As Long, _
                                                        lDocID As Long, _
                                                        typConnection As clsConnectionVars) As String

        Dim sSQLCancel As String = ""

        Try
            sSQLCancel = " UPDATE [ThaiTax_Detail] "
            sSQLCancel += "     SET Status = " & eThaiTaxStatus.Cancelled
            sSQLCancel += "     , Claimable = " & YesNoType.No
            sSQLCancel += " WHERE [DocTypeID] = " & lDocRefTypeID
            sSQLCancel += " AND   [DocID] = " & lDocID
        Catch ex As Exception
            sSQLCancel = "EXEC LogCriticalError '" & _
            System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLCancel

    End Function

#End Region

#Region "Get Dataset: (Get SQL String)"

    ''' <summary>
    ''' Returns a SELECT of all columns, with sCondition appended unchanged after FROM. A filter
    ''' must therefore start with WHERE, and an empty condition selects the whole table. The column
    ''' list matches the columns Populate_ThaiTax_Detail reads.
    ''' </summary>
    Public Shared Function GetSQL_ThaiTax_Detail(typConnection As clsConnectionVars, _
                                                 Optional sCondition As String = "") As String

        Dim sSQLSelect As String = ""

        Try

            sSQLSelect = " SELECT "

            sSQLSelect += "  [ID] "
            sSQLSelect += ", [GLPeriodID] "
            sSQLSelect += ", [TaxCategory] "
            sSQLSelect += ", [TaxCodeID] "
            sSQLSelect += ", [GrossAmount] "
            sSQLSelect += ", [NetAmount] "
            sSQLSelect += ", [TaxAmount] "
            sSQLSelect += ", [Percentage] "
            sSQLSelect += ", [DocTypeID] "
            sSQLSelect += ", [DocID] "
            sSQLSelect += ", [DocDate] "
            sSQLSelect += ", [RefID] "
            sSQLSelect += ", [RefCode] "
            sSQLSelect += ", [RefName] "
            sSQLSelect += ", [TaxIDCode] "
            sSQLSelect += ", [CompBranch] "
            sSQLSelect += ", [TxnDate] "
            sSQLSelect += ", [Claimable] "
            sSQLSelect += ", [Individual] "
            sSQLSelect += ", [Overseas] "
            sSQLSelect += ", [PNDType] "
            sSQLSelect += ", [Status] "
            sSQLSelect += ", [ReplDetailID] "
            sSQLSelect += ", [Notes] "

            sSQLSelect += " FROM [ThaiTax_Detail] "
            sSQLSelect += sCondition

        Catch ex As Exception
            sSQLSelect = "EXEC LogCriticalError '" & _
            System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLSelect

    End Function

#End Region

#Region "Reverse: (Get SQL String)"


    ''' <summary>
    ''' Sets Status on every row of one document to the status held by the passed object. Only
    ''' DocTypeID, DocID and Status are read from it.
    ''' </summary>
    Public Shared Function GetSQL_Reverse_ThaiTax_Detail(typThaiTax_Detail As cls_ThaiTax_Detail, _
                                                         typConnection As clsConnectionVars) As String

        Dim sSQLUpdate As String = ""

        Try

            With typThaiTax_Detail

                sSQLUpdate = " UPDATE [ThaiTax_Detail] "
                sSQLUpdate += " SET "

                sSQLUpdate += "  [Status] = " & .Status

                sSQLUpdate += " WHERE [DocTypeID] = " & .DocTypeID
                sSQLUpdate += " AND   [DocID] = " & .DocID

            End With

        Catch ex As Exception
            sSQLUpdate = "EXEC LogCriticalError '" & _
            System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLUpdate

    End Function

#End Region

#Region "GetSQL_Insert_Replaced: (Get SQL String)"

    ''' <summary>
    ''' Returns INSERT statements that re-record the original invoice's tax as Replaced. Returns an
    ''' empty string when the invoice has no details, and the LogCriticalError call when they could
    ''' not be built.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Replaced(lReplDetailID As Long, _
                                                  typConnection As clsConnectionVars) As String

        Dim sSQLInsert As String = ""

        Try
            ' Needed first because _typBASVars and _lDocRefTypeID_Invoice are passed to
            ' GetTaxDetailFromInvoice below.
            Call SetCommonVariables(typConnection)

            Dim typOrigHeader As cls_FMS_InvoiceHeader
            Dim typOrigReplDetail As cls_FMS_ReplacementDetail
            Dim typThaiTaxDetails() As cls_ThaiTax_Detail

            ' The replacement detail record gives the original invoice ID. The original header is
            ' then loaded from it, and its tax is re-derived as a non-reversal.
            typOrigReplDetail = clsFMS_ReplacementDetail.GetFMS_ReplacementDetail(lReplDetailID, typConnection, False)

            ' Retrieve the Orig Invoice info. from Orig Repl. Detail table
            typOrigHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(typOrigReplDetail.OrigInvoiceID, typConnection)
            ' And get the list of Tax Details from the original invoice
            typThaiTaxDetails = GetTaxDetailFromInvoice(_typBASVars, _lDocRefTypeID_Invoice, typOrigHeader, False, typConnection)

            ' GetTaxDetailFromInvoice returns Nothing only after it caught an exception. An empty
            ' array skips the loop and leaves the result as an empty string.
            If Not typThaiTaxDetails Is Nothing Then
                For j As Integer = 0 To typThaiTaxDetails.Length - 1
                    ' these ones get a STATUS of REPLACED
                    typThaiTaxDetails(j).Status = eThaiTaxStatus.Replaced

                    ' The Status the builder set, Normal or Replacement, is overwritten here
                    ' before the SQL is built. Each INSERT is followed by a blank line in the
                    ' combined batch.
                    sSQLInsert &= GetSQL_Insert_ThaiTax_Detail(typThaiTaxDetails(j), typConnection) & vbNewLine & vbNewLine
                Next
            Else
                sSQLInsert = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            End If
        Catch ex As Exception
            sSQLInsert = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLInsert

    End Function

#End Region

#Region "Get 1 Record Only"

    ''' <summary>
    ''' Loads one row by primary key. When no row matches, the result is a blank object rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetThaiTax_Detail(lThaiTax_DetailID As Long, _
                                             typConnection As clsConnectionVars) As cls_ThaiTax_Detail

        Dim typTD As New cls_ThaiTax_Detail

        Try
            ' The key is formatted into a WHERE clause and passed to the string overload.
            typTD = GetThaiTax_Detail(" WHERE [ID] = " & lThaiTax_DetailID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return typTD

    End Function

    ''' <summary>
    ''' Runs the select with the given clause and keeps the first row returned. Any further matching
    ''' rows are ignored.
    ''' </summary>
    Public Shared Function GetThaiTax_Detail(sSearchClause As String, _
                                              typConnection As clsConnectionVars) As cls_ThaiTax_Detail

        Dim typThaiTax_Detail As New cls_ThaiTax_Detail

        Try

            Dim sSQLSelect As String = ""
            sSQLSelect = GetSQL_ThaiTax_Detail(typConnection, sSearchClause)
            typThaiTax_Detail = Populate_ThaiTax_Detail(typConnection.dbcConnector.GetDataSet(sSQLSelect), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return typThaiTax_Detail

    End Function

#End Region

#Region "Update: (Actual Processing)"

    ''' <summary>
    ''' Changes only the Claimable flag of one row by ID. It runs the statement at once and reports
    ''' failure through Err_Handler.
    ''' </summary>
    Public Shared Function Update_Claimable(lThaiTaxID As Long, _
                                            iClaimable As YesNoType, _
                                            typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Try

            Dim sSQLUpdate As String = ""
            sSQLUpdate = " UPDATE [ThaiTax_Detail] "
            sSQLUpdate &= " SET [Claimable] = " & iClaimable
            sSQLUpdate &= " WHERE [ID] = " & lThaiTaxID
            bResult = typConnection.dbcConnector.ExecSQL(sSQLUpdate)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

#End Region

#Region "Manage :(Actual Processing)"

#Region "Get from Debtor Invoices Lines (AR) :(Actual Processing)"

    ''' <summary>
    ''' Returns one detail per distinct tax code on an AR invoice. The GL period comes from the
    ''' invoice date and the party fields come from the debtor. Line amounts are summed per tax
    ''' code, and bIsReversal flips their sign. Returns an empty array when no GL period is found or
    ''' there are no lines, and Nothing after an exception.
    ''' </summary>
    Public Shared Function GetTaxDetailFromInvoice(ByRef typVar As clsDebtorBAS_Variables, _
                                                   ByVal lDocRefTypeID As Long, _
                                                   ByVal typInvHeader As cls_FMS_InvoiceHeader, _
                                                   ByVal bIsReversal As Boolean, _
                                                   typConnection As clsConnectionVars) As cls_ThaiTax_Detail()

        ' The empty array is what callers get back when the period lookup fails at the next step.
        Dim typThaiTax_Details() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}

        Try

            Dim typPeriod As cls_FMS_GL_Calendar = New cls_FMS_GL_Calendar
            Dim sSQLSelect As String = ""
            Dim dtsDataset As DataSet
            Dim typDebtor As cls_Debtor
            Dim typTaxParam As cls_Param
            Dim typTaxAmount As clsThaiTax_Amounts = New clsThaiTax_Amounts
            Dim sTaxID As String = ""
            Dim hashTaxID_NumItems As New Hashtable

            ' Use the AR Invoice date
            If Not clsGL_CalendarFunction.GetGLPeriodID(typInvHeader.DateField1, typPeriod, True, typConnection, eGLPeriodStatusField.PeriodStatus) Then

                ' When the invoice date has no GL period, the user sees this message and no
                ' details are built.
                typConnection.chlHandler.MLMsg_Handler( _
                "GLPeriod_Generic_1", _
                MsgBoxStyle.Exclamation, _
                New String() {typConnection.mlpProcessor.FormatDate(typInvHeader.DateField1, "DATE_Short")})

            Else

                ' The debtor supplies TaxIDCode, CompBranch and the Overseas flag for every detail
                ' produced below.
                typDebtor = clsDebtor.GetDebtor(typInvHeader.CustID, typConnection, True, False)

                ' Each invoice type reads a different set of columns from FMS_InvoiceLines, and
                ' each aliases them to TaxCodeID, NetAmount, TaxAmount and GrossAmount so the
                ' aggregation below can handle them the same way.
                Select Case typInvHeader.NumField10

                    Case clsDebtorBAS_Variables.lInvoiceTypeID_Manual, _
                         clsDebtorBAS_Variables.lCreditNotesTypeID_Manual, _
                         clsDebtorBAS_Variables.lInvoiceTypeID_ManualService, _
                         clsDebtorBAS_Variables.lCreditNotesTypeID_ManualService

                        ' From FMS_InvoiceLines for Manual Sales Invoice
                        sSQLSelect = " SELECT "
                        sSQLSelect += "  NumField3 AS TaxCodeID "
                        ' The sign is flipped in SQL, so the sums below already carry it. For
                        ' example, a line with Amount 100, NumField5 7 and NumField7 107 becomes
                        ' -100, -7 and -107.
                        If bIsReversal Then
                            sSQLSelect += ", Amount * -1 AS NetAmount "
                            sSQLSelect += ", NumField5 * -1 AS TaxAmount "
                            sSQLSelect += ", NumField7 * -1 AS GrossAmount "
                        Else
                            sSQLSelect += ", Amount AS NetAmount "
                            sSQLSelect += ", NumField5 AS TaxAmount "
                            sSQLSelect += ", NumField7 AS GrossAmount "
                        End If

                        sSQLSelect += "FROM FMS_InvoiceLines "
                        sSQLSelect += "WHERE InvoiceHeaderID = " & typInvHeader.ID

                    ' Sales order invoices use the same table with different columns for the tax
                    ' code and the three amounts.
                    Case clsDebtorBAS_Variables.lInvoiceTypeID_SalesOrder

                        ' From SO_Lines for Sales Order Invoice
                        sSQLSelect = "SELECT "
                        sSQLSelect += "  NumField8 AS TaxCodeID "
                        If bIsReversal Then
                            sSQLSelect += ", NumField3 * -1 AS NetAmount "
                            sSQLSelect += ", NumField2 * -1 AS TaxAmount "
                            sSQLSelect += ", NumField1 * -1 AS GrossAmount "
                        Else
                            sSQLSelect += ", NumField3 AS NetAmount "
                            sSQLSelect += ", NumField2 AS TaxAmount "
                            sSQLSelect += ", NumField1 AS GrossAmount "
                        End If

                        sSQLSelect += "FROM FMS_InvoiceLines "
                        sSQLSelect += "WHERE InvoiceHeaderID = " & typInvHeader.ID

                    ' Every line gets the same tax code, so a consignment invoice gives at most
                    ' one detail.
                    Case clsDebtorBAS_Variables.lInvoiceTypeID_Consignment

                        ' From Consignments for Consignment Invoices
                        ' There is no tax codeID on consignments, so set to a default tax code, then extract
                        sSQLSelect = "SELECT "
                        ' The default tax ID is placed in the statement as a literal, so it comes
                        ' back in every row.
                        sSQLSelect &= clsTax.GetDefaultTaxID(typConnection) & " AS TaxCodeID "
                        If bIsReversal Then
                            sSQLSelect += ", (NumField2 + NumField4) * -1 AS NetAmount "
                            sSQLSelect += ", NumField3 * -1 AS TaxAmount "
                            sSQLSelect += ", Amount * -1 AS GrossAmount "
                        Else
                            ' Net is the sum of two columns. For example, NumField2 80 and
                            ' NumField4 20 give a NetAmount of 100.
                            sSQLSelect += ", NumField2 + NumField4 AS NetAmount "
                            sSQLSelect += ", NumField3 AS TaxAmount "
                            sSQLSelect += ", Amount AS GrossAmount "
                        End If

                        sSQLSelect += "FROM FMS_InvoiceLines "
                        sSQLSelect += "WHERE InvoiceHeaderID = " & typInvHeader.ID

                End Select

                ' Runs whichever statement the Select Case built.
                dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLSelect)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                    Case TrueFalseErrorType.False

                        ' Groups the lines by tax code and keeps running totals of gross, net and
                        ' tax for each code.
                        For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                            With dtsDataset.Tables(0).Rows(i)

                                ' The key is the tax code converted to a string, so lines with the
                                ' same code share one Hashtable entry.
                                sTaxID = .Item("TaxCodeID")

                                ' The Hashtable indexer returns Nothing for a key not seen yet,
                                ' which starts a new total below.
                                typTaxAmount = hashTaxID_NumItems(sTaxID)

                                ' For example, two lines with the same tax code, 107/100/7 and
                                ' 53.5/50/3.5, finish as gross 160.5, net 150 and tax 10.5.
                                If typTaxAmount Is Nothing Then
                                    typTaxAmount = New clsThaiTax_Amounts
                                    typTaxAmount.GrossAmount = .Item("GrossAmount")
                                    typTaxAmount.NetAmount = .Item("NetAmount")
                                    typTaxAmount.TaxAmount = .Item("TaxAmount")
                                Else
                                    typTaxAmount.GrossAmount += .Item("GrossAmount")
                                    typTaxAmount.NetAmount += .Item("NetAmount")
                                    typTaxAmount.TaxAmount += .Item("TaxAmount")
                                End If

                                ' For an existing key this stores the same object again. For a new
                                ' key it adds the entry.
                                hashTaxID_NumItems(sTaxID) = typTaxAmount

                            End With
                        Next

                    ' A failed query is reported, and the method goes on to return an empty array.
                    Case TrueFalseErrorType.Error

                        typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                End Select

                ' Resets the output to zero elements before one element is added per tax code.
                ReDim typThaiTax_Details(-1)

                If Not IsNothing(hashTaxID_NumItems) Then

                    ' Hashtable does not keep insertion order, so the details do not come out in
                    ' any fixed tax-code order.
                    For Each sTaxID In hashTaxID_NumItems.Keys

                        Dim iPos As Integer = typThaiTax_Details.Length
                        ' The array grows by one element per key, and ReDim Preserve keeps the
                        ' elements already filled.
                        ReDim Preserve typThaiTax_Details(iPos)
                        typThaiTax_Details(iPos) = New cls_ThaiTax_Detail

                        typTaxAmount = hashTaxID_NumItems(sTaxID)
                        ' The TAX parameter supplies the stored TaxCodeID and the rate, taken from
                        ' NumField1, for this code.
                        typTaxParam = typConnection.prmParameters.GetParamClass("TAX", CLng(sTaxID))

                        With typThaiTax_Details(iPos)

                            .GLPeriodID = typPeriod.ID
                            ' Category 1 is used by the invoice, expense and bank builders here.
                            ' The withholding builders use 2.
                            .TaxCategory = 1
                            .TaxCodeID = typTaxParam.ID
                            .GrossAmount = typTaxAmount.GrossAmount
                            .NetAmount = typTaxAmount.NetAmount
                            .TaxAmount = typTaxAmount.TaxAmount
                            .Percentage = typTaxParam.NumField1
                            .DocTypeID = lDocRefTypeID
                            .DocID = typInvHeader.ID
                            .DocDate = typInvHeader.DateField1
                            .RefID = typInvHeader.CustID
                            .RefCode = typInvHeader.CustCode
                            .RefName = typInvHeader.CustName
                            .TaxIDCode = typDebtor.ABN
                            .CompBranch = typDebtor.CompBranch
                            ' Overwritten by getdate() when the row goes through
                            ' GetSQL_Insert_ThaiTax_Detail.
                            .TxnDate = Now
                            .Claimable = YesNoType.Yes
                            .Overseas = typDebtor.OverseasDebtor
                            .PNDType = ePNDType.None
                            .Individual = YesNoType.No

                            ' Status depends on two things. With no replacement link, a reversal
                            ' is Reversed and anything else is Normal. With a link, a reversal is
                            ' Replaced and anything else is Replacement.
                            If typInvHeader.ReplacementDetailID = 0 Then

                                If bIsReversal Then
                                    .Status = eThaiTaxStatus.Reversed
                                Else
                                    .Status = eThaiTaxStatus.Normal
                                End If

                            Else

                                ' ReplDetailID is set only for replacement invoices. For ordinary
                                ' invoices it stays at its default.
                                .ReplDetailID = typInvHeader.ReplacementDetailID
                                ' This must come after DocID is assigned above, because
                                ' GetReplacementDetail compares DocID with the replacement's
                                ' invoice ID to pick the note text.
                                GetReplacementDetail(typThaiTax_Details(iPos), typConnection)

                                If bIsReversal Then
                                    .Status = eThaiTaxStatus.Replaced
                                Else
                                    .Status = eThaiTaxStatus.Replacement
                                End If

                            End If

                        End With

                    Next

                End If

            End If

        Catch ex As Exception

            ' The exception is reported here, and the result is then cleared in the next step.
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)

            ' Erase sets the array to Nothing. GetSQL_Insert_Replaced and InsertCancelledInvoice
            ' test for Nothing to tell failure apart from an empty result.
            Erase typThaiTax_Details

        End Try

Exit_Sub:

        Return typThaiTax_Details

    End Function

#End Region

    ''' <summary>
    ''' Fills Notes and _OrigUpdated on a detail that already has ReplDetailID and DocID set. Only
    ''' members of the object are changed, and the reference itself is not replaced.
    ''' </summary>
    Public Shared Sub GetReplacementDetail(ByRef typThaiTax_Detail As cls_ThaiTax_Detail, typConnection As clsConnectionVars)

        Try

            Dim typReplacementDetail As cls_FMS_ReplacementDetail

            ' The replacement record is loaded with True as its third argument, unlike the False
            ' used in GetSQL_Insert_Replaced.
            typReplacementDetail = clsFMS_ReplacementDetail.GetFMS_ReplacementDetail(typThaiTax_Detail.ReplDetailID, typConnection, True)
            ' Single Replacement
            If typThaiTax_Detail.DocID = typReplacementDetail.InvoiceID Then
                ' DocID equals the replacement's InvoiceID, so this detail belongs to the new
                ' invoice. The note cites the original invoice number and the reason.
                typThaiTax_Detail.Notes = typConnection.chlHandler.GetMLMessage( _
                                          "ReplacementTaxInvoice", New String() _
                                          {typReplacementDetail._OrigInvoiceNo, typReplacementDetail._ReasonDesc})
            Else
                ' This detail belongs to the invoice that was replaced. The note cites the
                ' replacing invoice number and the reason.
                typThaiTax_Detail.Notes = typConnection.chlHandler.GetMLMessage( _
                                          "ReplacedTaxInvoice", New String() _
                                          {typReplacementDetail._ReplInvoiceNo, typReplacementDetail._ReasonDesc})
            End If
            ' The first = assigns and the second compares, so _OrigUpdated becomes True only when
            ' OrigUpdated is Yes.
            typThaiTax_Detail._OrigUpdated = typReplacementDetail.OrigUpdated = YesNoType.Yes
            typReplacementDetail = Nothing

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)

        End Try

    End Sub

#Region "Get from Creditor Invoices (AP) Parent Class :(Actual Processing)"

    ''' <summary>
    ''' Returns one detail for the creditor invoice's single BAS category. A second, zero-tax detail
    ''' is added when BasGSTFreeAmount is positive. Amounts are stored with the sign flipped from
    ''' the header. An empty array means no GL period was found, and Nothing follows an exception.
    ''' </summary>
    Public Shared Function GetTaxDetailFromCreditorInvoice(lDocRefTypeID As Long, _
                                                           typInvHeader As cls_FMS_CreditorInvoice, _
                                                           bIsReverse As Boolean, _
                                                           typConnection As clsConnectionVars) As cls_ThaiTax_Detail()

        Dim typThaiTax_Details() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}

        Try

            Dim typPeriod As cls_FMS_GL_Calendar = New cls_FMS_GL_Calendar
            Dim typCreditor As cls_Creditor
            Dim typTaxParam As cls_Param
            Dim iPos As Integer
            Dim bIndividual As YesNoType = YesNoType.No

            ' Starts empty, so a failed period lookup returns zero elements.
            ReDim typThaiTax_Details(-1)

            ' Use the AP Invoice date
            If Not clsGL_CalendarFunction.GetGLPeriodID(typInvHeader.InvoiceDate, typPeriod, True, typConnection, eGLPeriodStatusField.PeriodStatus) Then

                ' Same message as the AR path when the invoice date falls outside every GL period.
                typConnection.chlHandler.MLMsg_Handler( _
                "GLPeriod_Generic_1", _
                MsgBoxStyle.Exclamation, _
                New String() {typConnection.mlpProcessor.FormatDate(typInvHeader.InvoiceDate, "DATE_Short")})

            Else

                ' The creditor supplies ABN, CompBranch and Overseas. The Individual flag comes
                ' from FlagField1 of its CREDITOR_TYPE parameter and is shared by both details.
                typCreditor = clsCreditor.GetCreditor(typInvHeader.CreditorID, typConnection, False)

                ' Is Individual?
                ' Get the Flag from the Creditor Type Parameter
                bIndividual = typConnection.prmParameters.GetParamClass("CREDITOR_TYPE", typCreditor.CreditorTypeID).FlagField1

                ' Get the tax code ID
                typTaxParam = typConnection.prmParameters.GetParamClass("TAX", typInvHeader.BasCategoryID)

                ' NOTE: There should only be 1 BAS Category per Creditor Invoice as it is a Manual Invoice

                ' Add Tax Amount for this line
                iPos = typThaiTax_Details.Length
                ' This is always the first element here, because the array was reset to zero
                ' length above.
                ReDim Preserve typThaiTax_Details(iPos)
                typThaiTax_Details(iPos) = New cls_ThaiTax_Detail

                With typThaiTax_Details(iPos)

                    .GLPeriodID = typPeriod.ID
                    .TaxCategory = 1
                    .TaxCodeID = typTaxParam.ID
                    ' The header's NettAmount becomes the gross. For example, NettAmount 107 and
                    ' TaxAmount 7 give Gross -107 and Tax -7.
                    .GrossAmount = (typInvHeader.NettAmount) * (-1)
                    .TaxAmount = (typInvHeader.TaxAmount) * (-1)
                    ' Must come after the two lines above. Continuing the example, -107 - (-7)
                    ' gives a NetAmount of -100.
                    .NetAmount = .GrossAmount - .TaxAmount
                    .Percentage = typTaxParam.NumField1
                    .DocTypeID = lDocRefTypeID
                    .DocID = typInvHeader.ID
                    .DocDate = typInvHeader.InvoiceDate
                    .RefID = typInvHeader.CreditorID
                    .RefCode = typInvHeader._Creditor.Code
                    .RefName = typInvHeader._Creditor.Name
                    .TaxIDCode = typCreditor.ABN
                    .CompBranch = typCreditor.CompBranch
                    .TxnDate = Now
                    .Claimable = YesNoType.Yes
                    ' The creditor's overseas value is cast straight to YesNoType.
                    .Overseas = CType(typCreditor.IsOverseasCreditor, YesNoType)
                    .Individual = bIndividual
                    .PNDType = ePNDType.None
                    If bIsReverse Then
                        .Status = eThaiTaxStatus.Reversed
                    Else
                        .Status = eThaiTaxStatus.Normal
                    End If

                End With

                ' Add another Tax Detail for the GST Free Lines Amount
                If typInvHeader.BasGSTFreeAmount > 0 Then

                    ' The tax code for the tax-free part is found with a NumField4 search for the
                    ' value 0, not from the invoice.
                    typTaxParam = typConnection.prmParameters.GetParamClass("TAX", SearchParam_SortByTypes.NumField4, 0)

                    ' Add Tax Amount for this line
                    iPos = typThaiTax_Details.Length
                    ReDim Preserve typThaiTax_Details(iPos)
                    typThaiTax_Details(iPos) = New cls_ThaiTax_Detail

                    With typThaiTax_Details(iPos)

                        .GLPeriodID = typPeriod.ID
                        .TaxCategory = 1
                        .TaxCodeID = typTaxParam.ID
                        ' Gross and net are equal and tax is zero. For example, BasGSTFreeAmount
                        ' 50 gives -50, -50 and 0.
                        .GrossAmount = typInvHeader.BasGSTFreeAmount * (-1)
                        .NetAmount = typInvHeader.BasGSTFreeAmount * (-1)
                        .TaxAmount = 0
                        .Percentage = 0
                        .DocTypeID = lDocRefTypeID
                        .DocID = typInvHeader.ID
                        .DocDate = typInvHeader.InvoiceDate
                        .RefID = typInvHeader.CreditorID
                        .RefCode = typInvHeader._Creditor.Code
                        .RefName = typInvHeader._Creditor.Name
                        .TaxIDCode = typCreditor.ABN
                        .CompBranch = typCreditor.CompBranch
                        .TxnDate = Now
                        .Claimable = YesNoType.Yes
                        .Overseas = CType(typCreditor.IsOverseasCreditor, YesNoType)
                        .Individual = bIndividual
                        .PNDType = ePNDType.None
                        If bIsReverse Then
                            .Status = eThaiTaxStatus.Reversed
                        Else
                            .Status = eThaiTaxStatus.Normal
                        End If

                    End With

                End If

            End If

        Catch ex As Exception

            ' The exception is reported, and the array is then cleared so the caller receives
            ' Nothing.
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)

            Erase typThaiTax_Details

        End Try

Exit_Sub:

        Return typThaiTax_Details

    End Function

#End Region

#Region "Get from Receipts - WTax :(Actual Processing)"

    ''' <summary>
    ''' Returns one category 2 detail per withholding line on a cash receipt. Amounts are negated,
    ''' and the GL period is supplied by the caller instead of being looked up. Status is never
    ''' assigned here, so each detail keeps the class's default status.
    ''' </summary>
    Public Shared Function GetWTaxDetailFromCashReceipt(ByVal lDocRefTypeID As Long, _
                                                        ByVal typCashReceipt As cls_FMS_CashReceiptsHeader, _
                                                        ByVal lGLPeriodID As Long, _
                                                        typConnection As clsConnectionVars) As cls_ThaiTax_Detail()

        Dim typThaiTax_Details() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}

        Try

            Dim typDebtor As cls_Debtor

            ReDim typThaiTax_Details(-1)

            ' Loaded once and used for every line's TaxIDCode, CompBranch and Overseas.
            typDebtor = clsDebtor.GetDebtor(typCashReceipt.CustomerID, typConnection, True, False)

            ' For each WTax line
            For j As Integer = 0 To typCashReceipt.WithholdingTax.Count - 1

                ' Add Tax Amount for this line
                Dim iPos As Integer = typThaiTax_Details.Length
                ReDim Preserve typThaiTax_Details(iPos)
                typThaiTax_Details(iPos) = New cls_ThaiTax_Detail

                With typThaiTax_Details(iPos)

                    .GLPeriodID = lGLPeriodID
                    .TaxCategory = 2
                    .TaxCodeID = typCashReceipt.WithholdingTax.Item(j).TaxID
                    ' For example, PaymentAmount 1000 and WTAmount 30 give Gross -1000 and Tax
                    ' -30. The net is then -1000 - (-30) = -970.
                    .GrossAmount = (typCashReceipt.WithholdingTax.Item(j).PaymentAmount) * (-1)
                    .TaxAmount = (typCashReceipt.WithholdingTax.Item(j).WTAmount * (-1))
                    .NetAmount = .GrossAmount - .TaxAmount
                    .Percentage = typCashReceipt.WithholdingTax.Item(j).TaxRate
                    .DocTypeID = lDocRefTypeID
                    .DocID = typCashReceipt.ID
                    .DocDate = typCashReceipt.ReceiptDate
                    .RefID = typCashReceipt.CustomerID
                    .RefCode = typCashReceipt._CustomerCode
                    .RefName = typCashReceipt._CustomerName
                    .TaxIDCode = typDebtor.ABN
                    .CompBranch = typDebtor.CompBranch
                    .TxnDate = Now
                    .Claimable = YesNoType.Yes
                    .Overseas = typDebtor.OverseasDebtor
                    .Individual = YesNoType.No
                    .PNDType = ePNDType.None

                End With

            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)

            Erase typThaiTax_Details

        End Try

Exit_Sub:

        Return typThaiTax_Details

    End Function

#End Region

#Region "Get from Creditor Payments - WTax :(Actual Processing)"

    ''' <summary>
    ''' Returns one category 2 detail per withholding line on a creditor payment. Unlike the receipt
    ''' version, amounts keep their sign. PNDType comes from the payment's withholding form, and
    ''' Individual comes from the creditor type.
    ''' </summary>
    Public Shared Function GetWTaxDetailFromCreditorPayment(lDocRefTypeID As Long, _
                                                            typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                            lGLPeriodID As Long, _
                                                            typConnection As clsConnectionVars) As cls_ThaiTax_Detail()

        Dim typThaiTax_Details() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}

        Try

            Dim typCreditor As cls_Creditor
            Dim typParam As cls_Param
            Dim iPos As Integer

            ReDim typThaiTax_Details(-1)

            typCreditor = clsCreditor.GetCreditor(typCreditorPayment.CreditorID, typConnection, False)
            ' Fetched once before the loop, because every line shares the same creditor type.
            typParam = clsParamVar.GetClass(typConnection, "CREDITOR_TYPE", ReturnTypes.ID, typCreditor.CreditorTypeID, False)

            ' For each WTax line
            For j As Integer = 0 To typCreditorPayment.WithholdingTax.Count - 1

                ' Add Tax Amount for this line
                iPos = typThaiTax_Details.Length
                ReDim Preserve typThaiTax_Details(iPos)
                typThaiTax_Details(iPos) = New cls_ThaiTax_Detail

                With typThaiTax_Details(iPos)

                    .GLPeriodID = lGLPeriodID
                    .TaxCategory = 2
                    .TaxCodeID = typCreditorPayment.WithholdingTax.Item(j).TaxID
                    ' For example, PaymentAmount 1000 and WTAmount 30 give Gross 1000, Tax 30 and
                    ' Net 970.
                    .GrossAmount = typCreditorPayment.WithholdingTax.Item(j).PaymentAmount
                    .TaxAmount = typCreditorPayment.WithholdingTax.Item(j).WTAmount
                    .NetAmount = .GrossAmount - .TaxAmount
                    .Percentage = typCreditorPayment.WithholdingTax.Item(j).TaxRate
                    .DocTypeID = lDocRefTypeID
                    .DocID = typCreditorPayment.ID
                    .DocDate = typCreditorPayment.PaymentDate
                    .RefID = typCreditor.ID
                    .RefCode = typCreditor.Code
                    ' An empty LodgementReference falls back to the creditor's name. Any other
                    ' value is used as RefName.
                    If typCreditor.LodgementReference = "" Then
                        .RefName = typCreditor.Name
                    Else
                        .RefName = typCreditor.LodgementReference
                    End If
                    .TaxIDCode = typCreditor.ABN
                    .CompBranch = typCreditor.CompBranch
                    .TxnDate = Now
                    .Claimable = YesNoType.Yes
                    .Overseas = CType(typCreditor.IsOverseasCreditor, YesNoType)
                    .Individual = CType(typParam.FlagField1, YesNoType)
                    ' Every line gets the same PNDType, because it is looked up from the one form
                    ' attached to the payment.
                    .PNDType = clsParamVar.GetEnum(typConnection, "WTAX_PNDTYPE", typCreditorPayment.WithholdingTaxForm.PNDTypeID, ReturnTypes.NumField1, False)

                End With

            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)

            Erase typThaiTax_Details

        End Try

Exit_Sub:

        Return typThaiTax_Details

    End Function

#End Region

#Region "Cash Expenses - Save Thai Tax Detail for Prompt Payment"

    ''' <summary>
    ''' Replaces all tax rows for a prompt payment. It deletes the existing rows for the payment,
    ''' then inserts the GL tax lines and the withholding lines, all in one batch passed to
    ''' ExecTransaction. Returns that call's result, or False after an exception.
    ''' </summary>
    Public Shared Function SaveThaiTaxDetail_PromptPayment(typFMS_PromptPayment As cls_FMS_PromptPayment, _
                                                           typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim sSQLInsert As String = ""
            Dim i As Integer
            Dim typThaiTaxDetails() As cls_ThaiTax_Detail
            Dim typThaiTaxWD() As cls_ThaiTax_Detail

            ' Must run first. The delete below and both builders read
            ' _lDocRefTypeID_PromptPayment, and GetWTaxDetailFromPromptPayment does not load it
            ' itself.
            Call SetCommonVariables(typConnection)
            ' If either builder caught an exception it returns Nothing. Reading Length below then
            ' throws, so the method returns False without executing anything.
            typThaiTaxDetails = GetTaxDetailFromPromptPayment(typFMS_PromptPayment, typConnection)
            typThaiTaxWD = GetWTaxDetailFromPromptPayment(typFMS_PromptPayment, typConnection)

            ' Delete any existing Thai Tax Detail for this DocRefTypeID and DocID
            sSQLInsert &= GetSQL_Delete_ThaiTax_Detail(_lDocRefTypeID_PromptPayment, typFMS_PromptPayment.ID, typConnection)
            ' Add new Thai Tax Detail Lines
            For i = 0 To typThaiTaxDetails.Length - 1
                ' Each insert follows the delete in the same batch, so saving the same payment
                ' again leaves one set of rows.
                sSQLInsert &= GetSQL_Insert_ThaiTax_Detail(typThaiTaxDetails(i), typConnection) & vbNewLine
            Next

            For i = 0 To typThaiTaxWD.Length - 1
                sSQLInsert &= GetSQL_Insert_ThaiTax_Detail(typThaiTaxWD(i), typConnection) & vbNewLine
            Next

            ' Nothing reaches the database before this call. Everything above only builds text.
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQLInsert)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

#End Region

#Region "Cash Expenses - Cancel Thai Tax for Cancelled Prompt Payment"

    ''' <summary>
    ''' Marks every tax row of the prompt payment as Cancelled and not claimable, and keeps the
    ''' rows.
    ''' </summary>
    Public Shared Function CancelThaiTaxDetail_PromptPayment(typFMS_PromptPayment As cls_FMS_PromptPayment, _
                                                             typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQLInsert As String = ""
            ' Loads the prompt payment reference type that the cancel statement filters on.
            Call SetCommonVariables(typConnection)

            ' Mark them cancelled
            sSQLInsert &= GetSQL_Cancel_ThaiTax_Detail(_lDocRefTypeID_PromptPayment, typFMS_PromptPayment.ID, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQLInsert)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

#End Region

#Region "Get from Cash Expenses - Prompt Payment (GL and WTax)"

    ''' <summary>
    ''' Returns one category 1 detail per prompt payment line that has a BAS category. Each detail
    ''' uses that category's TAX parameter for its code and rate. Status is Normal and RefID is 0,
    ''' because there is no linked party record.
    ''' </summary>
    Public Shared Function GetTaxDetailFromPromptPayment(typPromptPayment As cls_FMS_PromptPayment, _
                                                         typConnection As clsConnectionVars) As cls_ThaiTax_Detail()

        Dim typThaiTax_Details() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}

        Try
            ' This loads _lDocRefTypeID_PromptPayment, which is stored as DocTypeID on each detail
            ' below.
            Call SetCommonVariables(typConnection)

            Dim iPos As Integer
            Dim typTaxParam As cls_Param
            Dim dtsPromptPayment As DataTable

            ReDim typThaiTax_Details(-1)

            ' Get the Prompt Payment lines with amounts
            dtsPromptPayment = clsPromptPaymentLine.GetPromptPaymentLinesDataset(typPromptPayment.ID, typConnection).Tables(0)

            ' We only want the lines that have a Tax code attached to it
            For i As Integer = 0 To dtsPromptPayment.Rows.Count - 1
                ' Lines whose BASCategoryID is 0 have no tax code and produce no detail.
                If dtsPromptPayment.Rows(i)("BASCategoryID") <> 0 Then
                    ' Add Tax Amount for this line
                    iPos = typThaiTax_Details.Length
                    ReDim Preserve typThaiTax_Details(iPos)
                    typThaiTax_Details(iPos) = New cls_ThaiTax_Detail
                    typTaxParam = typConnection.prmParameters.GetParamClass("TAX", dtsPromptPayment.Rows(i)("BASCategoryID"))
                    With typThaiTax_Details(iPos)

                        .GLPeriodID = typPromptPayment.GLPeriodID
                        .TaxCategory = 1
                        .TaxCodeID = typTaxParam.ID
                        ' Signs are kept as they are. For example, Amount 107 and GSTAmount 7 give
                        ' Gross 107, Tax 7 and Net 100.
                        .GrossAmount = CDbl(dtsPromptPayment.Rows(i)("Amount"))
                        .TaxAmount = CDbl(dtsPromptPayment.Rows(i)("GSTAmount"))
                        ' The subtraction is done on the two row values before CDbl converts the
                        ' result.
                        .NetAmount = CDbl(dtsPromptPayment.Rows(i)("Amount") - dtsPromptPayment.Rows(i)("GSTAmount"))
                        .Percentage = typTaxParam.NumField1
                        .DocTypeID = _lDocRefTypeID_PromptPayment
                        .DocID = typPromptPayment.ID
                        .DocDate = typPromptPayment.PaymentDate
                        .RefID = 0
                        .RefCode = dtsPromptPayment.Rows(i)("Reference").ToString()
                        .RefName = dtsPromptPayment.Rows(i)("Description").ToString()
                        .TaxIDCode = typPromptPayment.TaxID
                        .CompBranch = typPromptPayment.CompBranch
                        .TxnDate = Now
                        .Claimable = YesNoType.Yes
                        .Overseas = YesNoType.No
                        .Individual = YesNoType.No
                        .PNDType = ePNDType.None
                        .Status = eThaiTaxStatus.Normal


                    End With

                End If

            Next

            dtsPromptPayment = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Erase typThaiTax_Details
        End Try

        Return typThaiTax_Details

    End Function

    ''' <summary>
    ''' Returns one category 2 detail per withholding line on a prompt payment. The payee data comes
    ''' from the payment's withholding form. DocTypeID uses _lDocRefTypeID_PromptPayment, so
    ''' SetCommonVariables must have run earlier in the process, as SaveThaiTaxDetail_PromptPayment
    ''' does.
    ''' </summary>
    Public Shared Function GetWTaxDetailFromPromptPayment(typPromptPayment As cls_FMS_PromptPayment, _
                                                          typConnection As clsConnectionVars) As cls_ThaiTax_Detail()

        Dim typThaiTax_Details() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}

        Try


            Dim iPos As Integer

            ReDim typThaiTax_Details(-1)

            ' For each WTax line
            For j As Integer = 0 To typPromptPayment.WithholdingTax.Count - 1

                ' Add Tax Amount for this line
                iPos = typThaiTax_Details.Length
                ReDim Preserve typThaiTax_Details(iPos)
                typThaiTax_Details(iPos) = New cls_ThaiTax_Detail

                With typThaiTax_Details(iPos)

                    .GLPeriodID = typPromptPayment.GLPeriodID
                    .TaxCategory = 2
                    .TaxCodeID = typPromptPayment.WithholdingTax.Item(j).TaxID
                    .GrossAmount = typPromptPayment.WithholdingTax.Item(j).PaymentAmount
                    .TaxAmount = typPromptPayment.WithholdingTax.Item(j).WTAmount
                    ' For example, PaymentAmount 1000 and WTAmount 30 give Net 970.
                    .NetAmount = .GrossAmount - .TaxAmount
                    .Percentage = typPromptPayment.WithholdingTax.Item(j).TaxRate
                    .DocTypeID = _lDocRefTypeID_PromptPayment
                    .DocID = typPromptPayment.ID
                    .DocDate = typPromptPayment.PaymentDate
                    ' The payment's own ID is stored as RefID, and RefCode is left empty.
                    .RefID = typPromptPayment.ID
                    .RefCode = ""
                    .RefName = typPromptPayment.PayeeName
                    .TaxIDCode = typPromptPayment.WithholdingTaxForm.TaxID
                    .CompBranch = typPromptPayment.WithholdingTaxForm.CompBranch
                    .TxnDate = Now
                    .Claimable = YesNoType.Yes
                    .Overseas = YesNoType.No
                    ' The payee counts as an individual when the form has no company branch. For
                    ' example, an empty CompBranch gives Yes.
                    .Individual = clsCommonFunctions.BooleanToYesNo(typPromptPayment.WithholdingTaxForm.CompBranch = "", typConnection)
                    .PNDType = clsParamVar.GetEnum(typConnection, "WTAX_PNDTYPE", typPromptPayment.WithholdingTaxForm.PNDTypeID, ReturnTypes.NumField1, False)

                End With

            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)

            Erase typThaiTax_Details

        End Try

Exit_Sub:

        Return typThaiTax_Details

    End Function

#End Region

#Region "Created from Bank Reconciliation - Process Extras"

    ''' <summary>
    ''' Returns at most two details for a bank reconciliation extra: one for its BAS category and
    ''' one tax-free detail when BasGSTFreeAmount is positive. Returns an empty array when it has no
    ''' category or its date has no GL period, with no message shown. Status is not assigned here.
    ''' </summary>
    Public Shared Function GetTaxDetailFromBankRecExtra(typReconciliationExtra As cls_FMS_ReconciliationExtra, _
                                                        lDocTypeID As Long, _
                                                        lDefaultTaxFreeID As Long, _
                                                        typConnection As clsConnectionVars) As cls_ThaiTax_Detail()

        Dim typThaiTaxDetail() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}

        Try

            Dim typPeriod As cls_FMS_GL_Calendar = New cls_FMS_GL_Calendar

            ' An extra with no BAS category carries no tax, so nothing is produced for it.
            If typReconciliationExtra.BAS_CategoryID <> 0 Then

                ' Use the Reconciliation Extra transaction date
                If clsGL_CalendarFunction.GetGLPeriodID(typReconciliationExtra.TranDate, typPeriod, True, typConnection, eGLPeriodStatusField.PeriodStatus) Then

                    ' Add Tax Amount for this line
                    ReDim Preserve typThaiTaxDetail(0)
                    ' The first element is created directly at index 0, because the array was
                    ' empty before.
                    typThaiTaxDetail(0) = New cls_ThaiTax_Detail

                    With typThaiTaxDetail(0)

                        .GLPeriodID = typPeriod.ID
                        .TaxCategory = 1
                        .TaxCodeID = typReconciliationExtra.BAS_CategoryID
                        .GrossAmount = typReconciliationExtra.Amount
                        .TaxAmount = typReconciliationExtra.TaxAmount
                        ' Net is derived, not read. For example, Amount 107 and TaxAmount 7 give
                        ' 100.
                        .NetAmount = .GrossAmount - .TaxAmount
                        .Percentage = typReconciliationExtra.TaxRate
                        .DocTypeID = lDocTypeID
                        ' No source document ID is recorded, so DocID and RefID are both 0.
                        .DocID = 0
                        .DocDate = typReconciliationExtra.TranDate
                        .RefID = 0
                        .RefCode = typReconciliationExtra.RefCode
                        .RefName = typReconciliationExtra.RefName
                        .TaxIDCode = typReconciliationExtra.ABN
                        .CompBranch = typReconciliationExtra.CompBranch
                        .TxnDate = Now
                        .Claimable = YesNoType.Yes
                        .Overseas = YesNoType.No
                        .Individual = YesNoType.No
                        .PNDType = ePNDType.None

                    End With

                    ' Add another Tax Detail for the GST Free Lines Amount
                    If typReconciliationExtra.BasGSTFreeAmount > 0 Then

                        ' Grows the array to two elements and keeps the first.
                        ReDim Preserve typThaiTaxDetail(1)
                        typThaiTaxDetail(1) = New cls_ThaiTax_Detail

                        With typThaiTaxDetail(1)

                            .GLPeriodID = typPeriod.ID
                            .TaxCategory = 1
                            ' The tax-free code comes from the caller, not from a parameter lookup
                            ' as in the creditor invoice builder.
                            .TaxCodeID = lDefaultTaxFreeID
                            .GrossAmount = typReconciliationExtra.BasGSTFreeAmount
                            .TaxAmount = 0
                            .NetAmount = typReconciliationExtra.BasGSTFreeAmount
                            .Percentage = 0
                            .DocTypeID = lDocTypeID
                            .DocID = 0
                            .DocDate = typReconciliationExtra.TranDate
                            .RefID = 0
                            .RefCode = typReconciliationExtra.RefCode
                            .RefName = typReconciliationExtra.RefName
                            .TaxIDCode = typReconciliationExtra.ABN
                            .CompBranch = typReconciliationExtra.CompBranch
                            .TxnDate = Now
                            .Claimable = YesNoType.Yes
                            .Overseas = YesNoType.No
                            .Individual = YesNoType.No
                            .PNDType = ePNDType.None

                        End With

                    End If

                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
            Erase typThaiTaxDetail

        End Try
Exit_Sub:

        Return typThaiTaxDetail

    End Function

#End Region

#Region "Create Cancelled Invoice"

    ''' <summary>
    ''' Writes cancelled copies of an AR invoice's tax rows. It returns True when there is nothing
    ''' to write, which happens when the total is zero or the invoice is a service invoice or
    ''' service credit note. It returns False when the tax details could not be built, and otherwise
    ''' returns the ExecSQL result.
    ''' </summary>
    Public Shared Function InsertCancelledInvoice(lInvoiceID As Long, _
                                                  lCancelReasonID As Long, _
                                                  typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim sSQLInsert As String = ""
            Dim typInvHeader As cls_FMS_InvoiceHeader
            Dim typThaiTaxDetails() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}
            Dim sCancelNote, sCancelled As String
            ' The note text is read from parameters before anything else. An exception here
            ' returns False before the invoice is even loaded.
            sCancelNote = typConnection.prmParameters.GetParamClass("INV_CANCEL_REASON", lCancelReasonID).Description
            sCancelled = typConnection.prmParameters.GetParamClass("TRANSLATIONS", SearchParam_SortByTypes.Code, "Cancelled").Description

            ' Needed before the Type_InvCred comparisons and the calls below, which read the
            ' cached record types, document reference types and _typBASVars.
            Call SetCommonVariables(typConnection)
            typInvHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)
            ' An invoice with a zero total leaves the array empty, and the method returns True.
            If typInvHeader.TotalAmount <> 0 Then

                ' Credit notes are recorded under the credit-note reference type. Service types
                ' are skipped, and every other type falls to the invoice reference type.
                If typInvHeader.Type_InvCred = _lRecordTypeCreditNote Then
                    typThaiTaxDetails = GetTaxDetailFromInvoice(_typBASVars, _lDocRefTypeID_CreditNote, typInvHeader, False, typConnection)
                ElseIf typInvHeader.Type_InvCred = _lRecordTypeServiceInvoice Or _
                       typInvHeader.Type_InvCred = _lRecordTypeServiceCreditNote Then
                    ' Do nothing - no tax
                Else
                    typThaiTaxDetails = GetTaxDetailFromInvoice(_typBASVars, _lDocRefTypeID_Invoice, typInvHeader, False, typConnection)
                End If
            End If

            ' Nothing here comes only from GetTaxDetailFromInvoice catching an exception.
            If typThaiTaxDetails Is Nothing Then
                bResult = False
            ElseIf typThaiTaxDetails.Length = 0 Then
                bResult = True
            Else

                For i As Integer = 0 To typThaiTaxDetails.Length - 1

                    ' these ones get a STATUS of CANCELLED
                    typThaiTaxDetails(i).Status = eThaiTaxStatus.Cancelled
                    ' The note reads as the translated word for Cancelled, then a colon, then the
                    ' reason's description.
                    typThaiTaxDetails(i).Notes = sCancelled & ": " & sCancelNote
                    sSQLInsert &= GetSQL_Insert_ThaiTax_Detail(typThaiTaxDetails(i), typConnection) & vbNewLine & vbNewLine

                Next

                ' All the inserts run in one ExecSQL call, not through ExecTransaction as in the
                ' prompt payment path.
                bResult = typConnection.dbcConnector.ExecSQL(sSQLInsert)
                If Not bResult Then

                    typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

#End Region

#End Region

End Class
