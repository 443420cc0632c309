' Builds and runs the SQL for bulk creditor payments. A bulk payment is a header row in
' FMS_CreditorPayment_Bulk that groups payment headers and lines, and this code also fills the
' grids a user works in while preparing one. A bulk payment is either a draft, carrying a FolioNo,
' or a committed payment, carrying a PaymentNo. The Insert and Update builders choose between the
' two through a Boolean, and the public wrappers pass their commit flag to it inverted. Most
' GetSQL methods only return T-SQL text for callers to combine and run, while the Get, Load and
' Rollback methods execute through typConnection.dbcConnector or CompleteTransaction. Errors are
' reported through chlHandler.Err_Handler and are not rethrown.
Imports ManageParameters
Imports DBStructure.clsPayment
Imports FMS_DBInterface
Imports DBStructure.FMS_DBCommon

''' <summary>
''' All members are Shared, so the class keeps no per-instance state; the only shared state is the
''' five cached document-type IDs below, which stay filled for the life of the process.
''' </summary>
Public Class clsCreditorPayment_Bulk

    ''' <summary>
    ''' Parameter ID of the creditor invoice document type. It also acts as the cache flag: while it
    ''' is 0, the transaction-grid query looks up all five IDs again.
    ''' </summary>
    Private Shared _lCreditorDocTypeID_Invoice As Int64
    Private Shared _lCreditorDocTypeID_CreditorPayment As Int64
    ''' <summary>
    ''' Document-type ID used to join FMS_CreditorPaymentsHeader as the source of the reference
    ''' number for unallocated payments.
    ''' </summary>
    Private Shared _lCreditorDocTypeID_UnAllocatedPayment As Int64
	''' <summary>
	''' Document-type ID used to join FMS_CreditorJournal so that journal numbers appear as
	''' references in the transaction grid.
	''' </summary>
	Private Shared _lCreditorDocTypeID_CreditorJournal As Int64
    ''' <summary>
    ''' Document-type ID used to join FMS_CreditorInitialLoad so that the initial-load reference
    ''' appears in the transaction grid.
    ''' </summary>
    Private Shared _lCreditorDocTypeID_InitialLoad As Int64

#Region "Get"


    ''' <summary>
    ''' Returns the next committed bulk payment number from clsCommonFunctions.GenerateNumber with
    ''' the key CREDITOR_PAYMENT_BULK. The insert and update builders place its text inside
    ''' parentheses in a SQL SET, so it is used as an SQL expression rather than as a quoted
    ''' literal. If an exception occurs, the error is reported and '' is returned.
    ''' </summary>
    Public Shared Function GetCreditorPaymentBulkNo(ByVal typConnection As clsConnectionVars) As String

        Dim strNo As String = ""

        Try

            strNo = clsCommonFunctions.GenerateNumber("CREDITOR_PAYMENT_BULK", typConnection)

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return strNo

    End Function

    ''' <summary>
    ''' Works the same way as the number above but uses the PRE_CREDITOR_PAYMENT_BULK key. The
    ''' insert builder uses this result as the FolioNo of a draft bulk payment.
    ''' </summary>
    Public Shared Function GetPreCreditorPaymentNo(ByVal typConnection As clsConnectionVars) As String

        Dim strNo As String = ""

        Try

            strNo = clsCommonFunctions.GenerateNumber("PRE_CREDITOR_PAYMENT_BULK", typConnection)

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return strNo

    End Function
	
	
    ''' <summary>
    ''' Copies row lRow (the first row by default) of the first table into a new
    ''' cls_FMS_CreditorPayment_Bulk. DatasetIsEmpty returns 0 when there is data and -1 on failure;
    ''' for any other result the new object is returned with its default values. The column names
    ''' read here match the SELECT list of GetSQL_FMS_CreditorPayment_Bulk, so a column added there
    ''' must be read here too.
    ''' </summary>
    Public Shared Function Populate_FMS_CreditorPayment_Bulk(ByVal dtsDataset As DataSet _
                                                , ByVal typConnection As clsConnectionVars _
                                                , Optional ByVal lRow As Int64 = 0) As cls_FMS_CreditorPayment_Bulk

        Dim typFMS_CreditorPayment_Bulk As New cls_FMS_CreditorPayment_Bulk

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case 0 'Success : Dataset is not empty

                    With dtsDataset.Tables(0).Rows(lRow)
                        typFMS_CreditorPayment_Bulk.ID = .Item("ID")
						' Text columns go through ToString, which turns DBNull into ''. ID and
						' amount columns are assigned directly, so a NULL in one of them throws
						' and is handled by the Catch below.
						typFMS_CreditorPayment_Bulk.FolioNo = .Item("FolioNo").ToString
						typFMS_CreditorPayment_Bulk.PaymentNo = .Item("PaymentNo").ToString
                        ' Date columns are assigned only when they are not NULL; otherwise the
                        ' property keeps the default date of the new object.
                        If Not IsDBNull(.Item("PaymentDate")) Then typFMS_CreditorPayment_Bulk.PaymentDate = .Item("PaymentDate")
                        If Not IsDBNull(.Item("PaymentsDueUptoDate")) Then typFMS_CreditorPayment_Bulk.PaymentsDueUptoDate = .Item("PaymentsDueUptoDate")
                        typFMS_CreditorPayment_Bulk.CreditorGroupID = .Item("CreditorGroupID")
                        typFMS_CreditorPayment_Bulk.CreditorID = .Item("CreditorID")
                        typFMS_CreditorPayment_Bulk.PaymentReference = .Item("PaymentReference").ToString
                        typFMS_CreditorPayment_Bulk.TotalAmount = .Item("TotalAmount")
                        typFMS_CreditorPayment_Bulk.DirectDebit_EFT_AccountID = .Item("DirectDebit_EFT_AccountID")
                        typFMS_CreditorPayment_Bulk.DirectDebit_Manual_AccountID = .Item("DirectDebit_Manual_AccountID")
                        typFMS_CreditorPayment_Bulk.Cheque_Auto_AccountID = .Item("Cheque_Auto_AccountID")
                        typFMS_CreditorPayment_Bulk.Cheque_Manual_AccountID = .Item("Cheque_Manual_AccountID")
                        typFMS_CreditorPayment_Bulk.CreditCard_AccountID = .Item("CreditCard_AccountID")
                        typFMS_CreditorPayment_Bulk.Cash_AccountID = .Item("Cash_AccountID")
                        typFMS_CreditorPayment_Bulk.StatusID = .Item("StatusID")
                        typFMS_CreditorPayment_Bulk.CreatedBy = .Item("CreatedBy")
                        typFMS_CreditorPayment_Bulk.LastUpdatedBy = .Item("LastUpdatedBy")
                        typFMS_CreditorPayment_Bulk.ApprovedBy = .Item("ApprovedBy")
                        If Not IsDBNull(.Item("CreatedDate")) Then typFMS_CreditorPayment_Bulk.CreatedDate = .Item("CreatedDate")
                        If Not IsDBNull(.Item("LastUpdated")) Then typFMS_CreditorPayment_Bulk.LastUpdated = .Item("LastUpdated")
                        If Not IsDBNull(.Item("ApprovedDate")) Then typFMS_CreditorPayment_Bulk.ApprovedDate = .Item("ApprovedDate")
                        If Not IsDBNull(.Item("InvoiceDate")) Then typFMS_CreditorPayment_Bulk.InvoiceDate = .Item("InvoiceDate")

                    End With

                Case -1 ' Failure
                    ' The connector's stored exception is reported, and the object is still
                    ' returned with its defaults.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorPayment_Bulk

    End Function

#End Region
	
	
#Region "GetSQL"


    ''' <summary>
    ''' Builds a batch that declares two NVARCHAR variables, fills one with a newly generated number
    ''' and the other with '', and then inserts a complete row. A draft (bIsPreCreditorPayment True)
    ''' gets a FolioNo, an empty PaymentNo, ApprovedBy 0 and a NULL ApprovedDate. A committed row
    ''' gets a PaymentNo, an empty FolioNo, and the current user and server time as approver. The
    ''' number generator is called while the text is built, before the batch runs.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_CreditorPayment_Bulk(ByVal typFMS_CreditorPayment_Bulk As cls_FMS_CreditorPayment_Bulk _
                                                        , ByVal bIsPreCreditorPayment As Boolean _
                                                        , ByVal typConnection As clsConnectionVars) As String

        Dim strInsertString As String = ""


        Try
            ' The numbers are held in batch variables so that each is computed once and then
            ' referenced from the VALUES list.
            strInsertString = strInsertString & " DECLARE  @CreditorPayment_Bulk_PaymentNo  AS NVARCHAR(50) "
            strInsertString = strInsertString & " DECLARE  @CreditorPaymentBulkFolioNo  AS NVARCHAR(50) "
            ' Only one of the two numbers is generated; the other variable is set to ''. The
            ' FolioNo/PaymentNo check in the NonML update depends on exactly this pattern.
            If bIsPreCreditorPayment = True Then
                strInsertString = strInsertString & " SET  @CreditorPayment_Bulk_PaymentNo  = '' " & vbNewLine
                strInsertString = strInsertString & " SET  @CreditorPaymentBulkFolioNo  = (" & GetPreCreditorPaymentNo(typConnection) & ") " & vbNewLine
            Else
                strInsertString = strInsertString & " SET  @CreditorPayment_Bulk_PaymentNo  = (" & GetCreditorPaymentBulkNo(typConnection) & ") " & vbNewLine
                strInsertString = strInsertString & " SET  @CreditorPaymentBulkFolioNo  = '' " & vbNewLine
            End If

            ' The VALUES list must follow the same order as the 22 column names. To add a column,
            ' add one entry to each list at the same position.
            With typFMS_CreditorPayment_Bulk
                strInsertString = strInsertString & " INSERT INTO [FMS_CreditorPayment_Bulk] "
                strInsertString = strInsertString & " ( "
                strInsertString = strInsertString & "  [FolioNo] "
                strInsertString = strInsertString & ", [PaymentNo] "
                strInsertString = strInsertString & ", [PaymentDate] "
                strInsertString = strInsertString & ", [PaymentsDueUptoDate] "
                strInsertString = strInsertString & ", [CreditorGroupID] "
                strInsertString = strInsertString & ", [CreditorID] "
                strInsertString = strInsertString & ", [PaymentReference] "
                strInsertString = strInsertString & ", [TotalAmount] "
                strInsertString = strInsertString & ", [DirectDebit_EFT_AccountID] "
                strInsertString = strInsertString & ", [DirectDebit_Manual_AccountID] "
                strInsertString = strInsertString & ", [Cheque_Auto_AccountID] "
                strInsertString = strInsertString & ", [Cheque_Manual_AccountID] "
                strInsertString = strInsertString & ", [CreditCard_AccountID] "
                strInsertString = strInsertString & ", [Cash_AccountID] "
                strInsertString = strInsertString & ", [StatusID] "
                strInsertString = strInsertString & ", [CreatedBy] "
                strInsertString = strInsertString & ", [LastUpdatedBy] "
                strInsertString = strInsertString & ", [ApprovedBy] "
                strInsertString = strInsertString & ", [CreatedDate] "
                strInsertString = strInsertString & ", [LastUpdated] "
                strInsertString = strInsertString & ", [ApprovedDate] "
                strInsertString = strInsertString & ", [InvoiceDate] "
                strInsertString = strInsertString & " ) "
                strInsertString = strInsertString & " VALUES "
                strInsertString = strInsertString & " ( "
                ' FolioNo and PaymentNo take the variables set above instead of the object's own
                ' fields.
                strInsertString = strInsertString & "   @CreditorPaymentBulkFolioNo "
                strInsertString = strInsertString & ",  @CreditorPayment_Bulk_PaymentNo "
				strInsertString = strInsertString & ", " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
				strInsertString = strInsertString & ", " & typConnection.dbcConnector.Date2SQL(.PaymentsDueUptoDate)
                ' IDs and the amount are concatenated as plain, unquoted text, while text and
                ' dates go through Str2SQL and Date2SQL.
                strInsertString = strInsertString & ", " & .CreditorGroupID
                strInsertString = strInsertString & ", " & .CreditorID
                strInsertString = strInsertString & ", " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
                strInsertString = strInsertString & ", " & .TotalAmount
                strInsertString = strInsertString & ", " & .DirectDebit_EFT_AccountID
                strInsertString = strInsertString & ", " & .DirectDebit_Manual_AccountID
                strInsertString = strInsertString & ", " & .Cheque_Auto_AccountID
                strInsertString = strInsertString & ", " & .Cheque_Manual_AccountID
                strInsertString = strInsertString & ", " & .CreditCard_AccountID
                strInsertString = strInsertString & ", " & .Cash_AccountID
                strInsertString = strInsertString & ", " & .StatusID
                ' CreatedBy and LastUpdatedBy both take the current user ID from chlHandler,
                ' whatever the object's fields hold.
                strInsertString = strInsertString & ", " & typConnection.chlHandler.UserID
                strInsertString = strInsertString & ", " & typConnection.chlHandler.UserID


                ' ApprovedBy is 0 for a draft and the current user for a committed row.
                If bIsPreCreditorPayment = True Then
                    strInsertString = strInsertString & ", 0 "
                Else
                    strInsertString = strInsertString & ", " & typConnection.chlHandler.UserID
                End If

                ' CreatedDate and LastUpdated come from the server clock through getdate(), not
                ' from the client.
                strInsertString = strInsertString & ", getdate() "
                strInsertString = strInsertString & ", getdate() "

                ' ApprovedDate is NULL for a draft and the server time for a commit, matching
                ' ApprovedBy above.
                If bIsPreCreditorPayment = True Then
                    strInsertString = strInsertString & ", NULL "
                Else
                    strInsertString = strInsertString & ", getdate() "
                End If

                strInsertString = strInsertString & ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                strInsertString = strInsertString & " ) " & vbNewLine
            End With

        Catch e As Exception
            ' On any exception the returned text becomes a call to the LogCriticalError procedure
            ' with this method's name, so a batch built from it runs that call instead of a
            ' partial statement.
            strInsertString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return strInsertString

    End Function

    ''' <summary>
    ''' Builds an UPDATE of the editable columns for the row whose ID is .ID. In draft mode, FolioNo
    ''' and PaymentNo are written back as the object holds them and the approval is cleared. In
    ''' commit mode, FolioNo is blanked, PaymentNo receives a newly generated number, ApprovedBy
    ''' becomes the current user and ApprovedDate comes from the object. CreatedBy and CreatedDate
    ''' are not written.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CreditorPayment_Bulk(ByVal typFMS_CreditorPayment_Bulk As cls_FMS_CreditorPayment_Bulk _
                                                        , ByVal bIsPreCreditorPayment As Boolean _
                                                        , ByVal typConnection As clsConnectionVars) As String

        Dim strUpdateString As String = ""

        Try
            strUpdateString = strUpdateString & " DECLARE  @CreditorPayment_Bulk_PaymentNo " & vbNewLine & " AS NVARCHAR(50) " & vbNewLine
            ' The variable is declared and a number generated in both modes, but only the commit
            ' branch assigns it to PaymentNo.
            strUpdateString = strUpdateString & " SET  @CreditorPayment_Bulk_PaymentNo " & vbNewLine & " = (" & GetCreditorPaymentBulkNo(typConnection) & ") " & vbNewLine

            With typFMS_CreditorPayment_Bulk
                strUpdateString = strUpdateString & " UPDATE [FMS_CreditorPayment_Bulk] "
                strUpdateString = strUpdateString & " SET "

                ' In draft mode the object's FolioNo passes through Str2SQL unchanged, so the
                ' draft keeps the folio number it was inserted with.
                If bIsPreCreditorPayment = True Then
                    strUpdateString = strUpdateString & "  [FolioNo] = " & typConnection.dbcConnector.Str2SQL(.FolioNo)
                    strUpdateString = strUpdateString & ", [PaymentNo] = " & typConnection.dbcConnector.Str2SQL(.PaymentNo)
                Else
                    strUpdateString = strUpdateString & "  [FolioNo] = '' "
                    strUpdateString = strUpdateString & ", [PaymentNo] = " & " @CreditorPayment_Bulk_PaymentNo " & vbNewLine
                End If

                strUpdateString = strUpdateString & ", [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                strUpdateString = strUpdateString & ", [PaymentsDueUptoDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentsDueUptoDate)
                strUpdateString = strUpdateString & ", [CreditorGroupID] = " & .CreditorGroupID
                strUpdateString = strUpdateString & ", [CreditorID] = " & .CreditorID
                strUpdateString = strUpdateString & ", [PaymentReference] = " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
                strUpdateString = strUpdateString & ", [TotalAmount] = " & .TotalAmount
                strUpdateString = strUpdateString & ", [DirectDebit_EFT_AccountID] = " & .DirectDebit_EFT_AccountID
                strUpdateString = strUpdateString & ", [DirectDebit_Manual_AccountID] = " & .DirectDebit_Manual_AccountID
                strUpdateString = strUpdateString & ", [Cheque_Auto_AccountID] = " & .Cheque_Auto_AccountID
                strUpdateString = strUpdateString & ", [Cheque_Manual_AccountID] = " & .Cheque_Manual_AccountID
                strUpdateString = strUpdateString & ", [CreditCard_AccountID] = " & .CreditCard_AccountID
                strUpdateString = strUpdateString & ", [Cash_AccountID] = " & .Cash_AccountID
                strUpdateString = strUpdateString & ", [StatusID] = " & .StatusID
                ' LastUpdatedBy and LastUpdated are always set to the current user and the server
                ' time, whatever the object holds.
                strUpdateString = strUpdateString & ", [LastUpdatedBy] = " & typConnection.chlHandler.UserID
                strUpdateString = strUpdateString & ", [LastUpdated] = getdate() "
                strUpdateString = strUpdateString & ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)

                ' Saving as a draft resets the approval (ApprovedDate NULL, ApprovedBy 0), so a
                ' row that was committed earlier loses its approver.
                If bIsPreCreditorPayment = True Then
                    strUpdateString = strUpdateString & ", [ApprovedDate] = NULL "
                    strUpdateString = strUpdateString & ", [ApprovedBy] = 0 "
                Else
                    ' In commit mode ApprovedDate is the object's own date, while ApprovedBy is
                    ' the current user rather than the object's value.
                    strUpdateString = strUpdateString & ", [ApprovedDate] = " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
                    strUpdateString = strUpdateString & ", [ApprovedBy] = " & typConnection.chlHandler.UserID
                End If

                ' The row is found only by .ID, which is concatenated as text.
                strUpdateString = strUpdateString & " WHERE "
                strUpdateString = strUpdateString & " [ID] "
                strUpdateString = strUpdateString & " = "
                strUpdateString = strUpdateString & .ID
            End With

        Catch e As Exception
            strUpdateString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return strUpdateString

    End Function

	''' <summary>
	''' Builds an UPDATE that writes the object's values as they stand, including CreatedBy,
	''' CreatedDate, LastUpdatedBy and ApprovedBy, with no switch between draft and commit mode.
	''' FolioNo, PaymentNo and PaymentReference are checked but not written, so those columns keep
	''' their stored values. Only LastUpdated comes from the server clock.
	''' </summary>
	Public Shared Function GetSQL_Update_FMS_CreditorPayment_Bulk_NonML(ByVal typFMS_CreditorPayment_Bulk As cls_FMS_CreditorPayment_Bulk _
														, ByVal typConnection As clsConnectionVars) As String

        Dim strUpdateString As String = ""

        Try
            With typFMS_CreditorPayment_Bulk

                ' Each required text must be non-empty, and Nothing also counts as empty in a VB
                ' string comparison. A draft holds only its FolioNo and a committed row only its
                ' PaymentNo, so one of the two is required. On failure the error is reported and
                ' '' is returned, so the caller has no statement to run.
                If Not (.FolioNo <> "" OrElse .PaymentNo <> "") Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[FolioNo] and [PaymentNo] cannot both be empty." , MsgBoxStyle.Critical)
                    Return strUpdateString
                End If
				
				' If PaymentReference is empty, the method also stops with an error report and
				' returns ''.
				If Not (.PaymentReference <> "") Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[PaymentReference] cannot be empty.", MsgBoxStyle.Critical)
                    Return strUpdateString
                End If
				
                strUpdateString = strUpdateString & " UPDATE [FMS_CreditorPayment_Bulk] "
                strUpdateString = strUpdateString & " SET "
                ' The SET list begins at PaymentDate with no leading comma; whichever column is
                ' placed first must likewise have no comma.
                strUpdateString = strUpdateString & "  [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                strUpdateString = strUpdateString & ", [PaymentsDueUptoDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentsDueUptoDate)
                strUpdateString = strUpdateString & ", [CreditorGroupID] = " & .CreditorGroupID
                strUpdateString = strUpdateString & ", [CreditorID] = " & .CreditorID
                strUpdateString = strUpdateString & ", [TotalAmount] = " & .TotalAmount
                strUpdateString = strUpdateString & ", [DirectDebit_EFT_AccountID] = " & .DirectDebit_EFT_AccountID
                strUpdateString = strUpdateString & ", [DirectDebit_Manual_AccountID] = " & .DirectDebit_Manual_AccountID
                strUpdateString = strUpdateString & ", [Cheque_Auto_AccountID] = " & .Cheque_Auto_AccountID
                strUpdateString = strUpdateString & ", [Cheque_Manual_AccountID] = " & .Cheque_Manual_AccountID
                strUpdateString = strUpdateString & ", [CreditCard_AccountID] = " & .CreditCard_AccountID
                strUpdateString = strUpdateString & ", [Cash_AccountID] = " & .Cash_AccountID
                strUpdateString = strUpdateString & ", [StatusID] = " & .StatusID
                strUpdateString = strUpdateString & ", [CreatedBy] = " & .CreatedBy
                ' Unlike the other update builder, this one writes LastUpdatedBy from the object
                ' instead of the current user.
                strUpdateString = strUpdateString & ", [LastUpdatedBy] = " & .LastUpdatedBy
                strUpdateString = strUpdateString & ", [ApprovedBy] = " & .ApprovedBy
                strUpdateString = strUpdateString & ", [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
                strUpdateString = strUpdateString & ", [LastUpdated] = getdate() "
                strUpdateString = strUpdateString & ", [ApprovedDate] = " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
                strUpdateString = strUpdateString & ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                strUpdateString = strUpdateString & " WHERE "
                strUpdateString = strUpdateString & " [ID] "
                strUpdateString = strUpdateString & " = "
                strUpdateString = strUpdateString & .ID
            End With

        Catch e As Exception
            strUpdateString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return strUpdateString
    End Function


    ''' <summary>
    ''' Deletes only the bulk header row. The payment lines, headers and cheque changes tied to it
    ''' are undone by RollbackPreBulkPayment_Lines, which RollbackPreBulkPayment places ahead of
    ''' this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CreditorPayment_Bulk(ByVal lBulkPaymentID As Int64 _
                                                        , ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [FMS_CreditorPayment_Bulk] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & lBulkPaymentID
        Catch e As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Returns the SELECT whose column list matches what Populate_FMS_CreditorPayment_Bulk reads.
    ''' sCondition is appended verbatim after the FROM, so it must start with a space and supply its
    ''' own WHERE or ORDER BY; the default '' selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_CreditorPayment_Bulk(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [FolioNo] "
            strSQL = strSQL & ", [PaymentNo] "
            strSQL = strSQL & ", [PaymentDate] "
            strSQL = strSQL & ", [PaymentsDueUptoDate] "
            strSQL = strSQL & ", [CreditorGroupID] "
            strSQL = strSQL & ", [CreditorID] "
            strSQL = strSQL & ", [PaymentReference] "
            strSQL = strSQL & ", [TotalAmount] "
            strSQL = strSQL & ", [DirectDebit_EFT_AccountID] "
            strSQL = strSQL & ", [DirectDebit_Manual_AccountID] "
            strSQL = strSQL & ", [Cheque_Auto_AccountID] "
            strSQL = strSQL & ", [Cheque_Manual_AccountID] "
            strSQL = strSQL & ", [CreditCard_AccountID] "
            strSQL = strSQL & ", [Cash_AccountID] "
            strSQL = strSQL & ", [StatusID] "
            strSQL = strSQL & ", [CreatedBy] "
            strSQL = strSQL & ", [LastUpdatedBy] "
            strSQL = strSQL & ", [ApprovedBy] "
            strSQL = strSQL & ", [CreatedDate] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & ", [ApprovedDate] "
            strSQL = strSQL & ", [InvoiceDate] "

            strSQL = strSQL & " FROM [FMS_CreditorPayment_Bulk] "
            strSQL = strSQL & sCondition


        Catch e As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Lists payment headers with creditor code and name, payment method, status and cheque number.
    ''' The inner SELECT resolves each description in the current language, using the Param_ML text
    ''' when a translation row exists and the base Param text otherwise. It is wrapped as a derived
    ''' table so that sCondition can filter and sort on its columns, including BulkPaymentID, which
    ''' the outer list does not return.
    ''' </summary>
    Public Shared Function GetSQL_CreditorTxnSummary(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [CreditorID] "
            strSQL = strSQL & ", [CreditorCode] "
            strSQL = strSQL & ", [Creditor] "
            strSQL = strSQL & ", [PaymentType] "
            strSQL = strSQL & ", [Reference]"
            strSQL = strSQL & ", [ChequeNo]"
            strSQL = strSQL & ", [TotalPayment] "
            strSQL = strSQL & ", [StatusDesc] "
            strSQL = strSQL & ", [PaymentTypeID]"
            strSQL = strSQL & ", [ChequeID]"
            ' Valid is the constant 1 on every row. GetInitialisedDataview_Summary declares the
            ' matching column for the empty grid.
            strSQL = strSQL & ", 1 AS [Valid]"
            strSQL = strSQL & " FROM "
            strSQL = strSQL & " ( "
            strSQL = strSQL & " SELECT "
            strSQL = strSQL & "  CPH.[ID] "
            strSQL = strSQL & ", CPH.[CreditorID] "
            strSQL = strSQL & ", C.Code AS [CreditorCode] "
            strSQL = strSQL & ", C.Name AS [Creditor] "
            strSQL = strSQL & ", CASE WHEN PayType_ML.ID IS NULL THEN "
            strSQL = strSQL & "       PayType.Description "
            strSQL = strSQL & "  ELSE "
            strSQL = strSQL & "       PayType_ML.Description "
            strSQL = strSQL & "  END "
            strSQL = strSQL & "  AS [PaymentType] "
            strSQL = strSQL & ", CASE WHEN Status_ML.ID IS NULL THEN "
            strSQL = strSQL & "       Status.Description "
            strSQL = strSQL & "  ELSE "
            strSQL = strSQL & "       Status_ML.Description "
            strSQL = strSQL & "  END "
            strSQL = strSQL & "  AS [StatusDesc] "
            strSQL = strSQL & ", CPH.[PaymentReference] AS [Reference]"
            strSQL = strSQL & ", CPH.[TotalAmount] AS [TotalPayment] "
            strSQL = strSQL & ", CPH.[PaymentMethodID] AS [PaymentTypeID]"
            strSQL = strSQL & ", CPH.[BulkPaymentID] AS [BulkPaymentID]"
            strSQL = strSQL & ", CPH.[ChequeID] "
            strSQL = strSQL & ", [Cheque].[ChequeNo] "


            strSQL = strSQL & " FROM [FMS_CreditorPaymentsHeader] CPH "
            ' The INNER JOIN on Creditor drops any header whose creditor row is missing. Every
            ' other join is LEFT, so a missing method, status or cheque only leaves that column
            ' NULL.
            strSQL = strSQL & "      INNER JOIN [Creditor] C ON CPH.CreditorID = C.ID "
            strSQL = strSQL & "      LEFT JOIN [Param] PayType ON CPH.PaymentMethodID = PayType.ID "
            ' The current language ID is concatenated into both ML joins. Because the language
            ' test sits in the ON clause of a LEFT JOIN, headers with no translation are kept and
            ' fall back to the base description.
            strSQL = strSQL & "      LEFT JOIN [Param_ML] PayType_ML ON PayType.ID = PayType_ML.ParamID AND PayType_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            strSQL = strSQL & "      LEFT JOIN [Param] Status ON CPH.StatusID = Status.ID "
            strSQL = strSQL & "      LEFT JOIN [Param_ML] Status_ML ON Status.ID = Status_ML.ParamID AND Status_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            strSQL = strSQL & "      LEFT JOIN [FMS_ChequeRegister] Cheque ON CPH.ChequeID = Cheque.ID "
            strSQL = strSQL & " ) AS [FMS_CreditorPaymentsHeader] "
            strSQL = strSQL & sCondition

        Catch e As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

#End Region

#Region "CreditorSummary"


	''' <summary>
	''' Gets the creditor transaction summary dataview
	''' </summary>
	''' <param name="lBulkPaymentID">The bulk payment ID</param>
	''' <returns>Dataview</returns>
	''' <remarks>Use this function to load data into a datagrid</remarks>

    Public Shared Function GetCreditorTxnSummary(ByVal lBulkPaymentID As Int64 _
                                        , ByVal typConnection As clsConnectionVars) As DataView

        ' Filters the summary on BulkPaymentID and sorts it by payment type, creditor code and
        ' header ID. If the query throws, a new DataView with no table is returned.
        Dim dtvDataView As New DataView

        Try
            Dim strSQL As String = ""
            Dim strCondition As String = ""

            ' BulkPaymentID can be used here because the condition applies to the derived table's
            ' columns, not to the outer column list.
            strCondition = " WHERE BulkPaymentID = " & lBulkPaymentID
            strCondition = strCondition & " ORDER BY PaymentType, CreditorCode, ID "
            strSQL = GetSQL_CreditorTxnSummary(typConnection, strCondition)


            dtvDataView = typConnection.dbcConnector.GetDataView(strSQL)

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return dtvDataView

    End Function

#End Region

	''' <summary>
	''' Get the sql to insert the bulk payment header
	''' </summary>
	''' <param name="typCreditorPayment_Bulk">The bulk payment object</param>
	''' <param name="typConnection">The <c>clsConnectionVars</c> instance.</param>
	''' <returns>SqlString.</returns>
	Public Shared Function GetSQL_InsertCreditorPayment_Bulk(ByVal typCreditorPayment_Bulk As cls_FMS_CreditorPayment_Bulk _
														, ByVal bIsCommit As Boolean _
														, ByVal typConnection As clsConnectionVars) As String

		' Wraps the row insert and passes bIsCommit inverted as the draft flag. True therefore
		' produces a committed row with a PaymentNo, and False produces a draft with a FolioNo.
		Dim strSQL As String = ""

		Try

			Dim strVar As String = " @CreditorPaymentBulkID "


			strSQL = " DECLARE " & strVar & " AS BIGINT " & vbNewLine & vbNewLine
			strSQL = strSQL & GetSQL_Insert_FMS_CreditorPayment_Bulk(typCreditorPayment_Bulk, Not bIsCommit, typConnection) & vbNewLine & vbNewLine
			' @@IDENTITY holds the last identity value created in the session, so this SET must
			' come straight after the insert. Statements appended to the same batch can then use
			' @CreditorPaymentBulkID as the new row's ID; the variable does not exist in any other
			' batch.
			strSQL = strSQL & " SET " & strVar & " = @@IDENTITY " & vbNewLine & vbNewLine

		Catch e As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
		End Try

		Return strSQL

	End Function

	''' <summary>
	''' Applies the same bIsCommit inversion as the insert wrapper, so True runs the commit branch
	''' of the update builder. The row to change is taken from the object's ID, and two newlines are
	''' added so further statements can be appended.
	''' </summary>
	Public Shared Function GetSQL_UpdateCreditorPayment_Bulk(ByVal typCreditorPayment_Bulk As cls_FMS_CreditorPayment_Bulk _
													, ByVal bIsCommit As Boolean _
													, ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""

		Try

			strSQL = GetSQL_Update_FMS_CreditorPayment_Bulk(typCreditorPayment_Bulk _
															, Not bIsCommit _
															, typConnection) & vbNewLine & vbNewLine

		Catch e As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
		End Try

		Return strSQL

	End Function

	''' <summary>
	''' Get the creditor payment bulk object.
	''' </summary>
	''' <param name="lFMS_CreditorPayment_BulkID">Creditor payment bulk to be selected
	''' </param>
	''' <param name="typConnection">The <c>clsConnectionVars</c> instance.</param>
	''' <returns>cls_FMS_CreditorPayment_Bulk object</returns>
	Public Shared Function GetFMS_CreditorPayment_Bulk(ByVal lFMS_CreditorPayment_BulkID As Int64 _
											, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorPayment_Bulk

        ' The WHERE text makes overload resolution call the String overload below, so both
        ' overloads share one query and one populate step.
        Dim typFMS_CreditorPayment_Bulk As New cls_FMS_CreditorPayment_Bulk

        Try
            typFMS_CreditorPayment_Bulk = GetFMS_CreditorPayment_Bulk(" WHERE [ID] = " & lFMS_CreditorPayment_BulkID, typConnection)
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorPayment_Bulk
    End Function

	''' <summary>
	''' Gets the Creditor Payment Bulk 
	''' </summary>
	''' <param name="sSearchClause">The search condition thats appended to the SQL</param>
	''' <remarks>Use the returned object's fields to assign data to form controls.</remarks>
	Public Shared Function GetFMS_CreditorPayment_Bulk(ByVal sSearchClause As String _
												, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorPayment_Bulk

        ' Runs the SELECT with the caller's clause and populates from the first row only. Extra
        ' matching rows are ignored, and with no match the object keeps its defaults.
        Dim typFMS_CreditorPayment_Bulk As New cls_FMS_CreditorPayment_Bulk

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_CreditorPayment_Bulk(typConnection, sSearchClause)
            typFMS_CreditorPayment_Bulk = Populate_FMS_CreditorPayment_Bulk(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorPayment_Bulk
    End Function

    ''' <summary>
    ''' Builds the query for the transaction grid. It returns one row per creditor document
    ''' (invoice, unallocated payment, journal or initial load), taken from that document's most
    ''' recent qualifying FMS_CreditorTransaction row, with the outstanding balance. When the
    ''' document already has a line in bulk payment lIDs lBulkPaymentID, it also shows the amount
    ''' allocated and a ticked Select flag. Rows can be filtered by payment types, creditor,
    ''' creditor group, view mode and two cut-off dates.
    ''' </summary>
    Private Shared Function GetSQL_LoadCreditorTxnToGrid(eType As eSearchCreditorTxnType, _
                                         lCreditorID As long, _
                                         lCreditorGroupID As Int64, _
                                         lBulkPaymentID As Int64, _
                                         dteUpToDate As Date, _
                                         lPaymentTypeID As Int64(), _
                                         dtpPaymentDate as date, _
                                         bViewMode As Boolean, _
                                         typConnection As clsConnectionVars) As String

        dim strSQL As String = ""

        Try


            Dim strCondition As String = ""

            'set global document types
            If _lCreditorDocTypeID_Invoice = 0 Then
                ' The five IDs are looked up once and shared by all later calls and connections.
                ' Only the invoice ID is tested, so if that lookup returns 0, every call repeats
                ' all five lookups. Each lookup finds the DOCUMENT_REF_TYPE parameter whose
                ' NumField1 equals the enum value.
                _lCreditorDocTypeID_Invoice = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, CStr(eDocumentReferenceType.Creditor_Invoice), SearchParam_SortByTypes.NumField1)
                _lCreditorDocTypeID_CreditorPayment = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, CStr(eDocumentReferenceType.Creditor_Payment), SearchParam_SortByTypes.NumField1)
                _lCreditorDocTypeID_UnAllocatedPayment = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, CStr(eDocumentReferenceType.UnAllocated_Payment), SearchParam_SortByTypes.NumField1)
				_lCreditorDocTypeID_CreditorJournal = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, CStr(eDocumentReferenceType.Creditor_Journal), SearchParam_SortByTypes.NumField1)
                _lCreditorDocTypeID_InitialLoad = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, CStr(eDocumentReferenceType.Creditor_InitialLoading), SearchParam_SortByTypes.NumField1)
            End If

            'Condition

            strCondition = strCondition & " WHERE " & vbNewLine
            ' Only transactions whose GLPeriodID_FullyPaid_Allocated is below 1 are listed. The
            ' column name is unqualified, so it must stay unambiguous across all the joined
            ' tables.
            strCondition = strCondition & " [GLPeriodID_FullyPaid_Allocated] < 1 " & vbNewLine
            ' For the outer row's document, this correlated subquery picks the newest
            ' FMS_CreditorTransaction row that passes the filters below. The outer row is kept
            ' only when it is that row. With a payment date set, this gives each document's latest
            ' state on or before that day.
            strCondition = strCondition & " AND CRD_TXN.ID = (" & vbNewLine
            strCondition = strCondition & "       SELECT TOP 1 CurTrans.ID "
            strCondition = strCondition & "       FROM " & vbNewLine
            strCondition = strCondition & "         FMS_CreditorTransaction AS CurTrans" & vbNewLine
            strCondition = strCondition & " WHERE "
            ' CRD is the outer query's Creditor alias, so the payment-type filter tests the
            ' creditor's payment type, not a field of the transaction.
            strCondition = strCondition & " CRD.[PaymentTypeID] IN ("
            ' For example, types {3, 7} first produce "3, 7, ", and Remove then drops the final
            ' comma and space to leave IN (3, 7). An empty array produces IN (-1) instead of an
            ' empty list, which would not parse.
            If lPaymentTypeID.Length > 0 Then
                For i As Integer = 0 To lPaymentTypeID.Length - 1
                    strCondition = strCondition & lPaymentTypeID(i) & ", "
                Next
                strCondition = strCondition.Remove(strCondition.Length - 2, 2)
            Else
                strCondition = strCondition & "-1"
            End If
            strCondition = strCondition & ")"
            ' A creditor ID or group ID of 0 or below means no filter on that field.
            If lCreditorID > 0 Then
                strCondition = strCondition & " AND " & vbNewLine
                strCondition = strCondition & " CurTrans.[CreditorID] = " & lCreditorID & vbNewLine
            End If
            If lCreditorGroupID > 0 Then
                strCondition = strCondition & " AND " & vbNewLine
                strCondition = strCondition & " CRD.CreditorGroupID = " & lCreditorGroupID & vbNewLine
            End If
            ' View mode keeps only documents that already have a line in this bulk payment, since
            ' PRE_CreditorPayment is non-NULL only for those.
            If bViewMode Then
                strCondition = strCondition & " AND " & vbNewLine
                strCondition = strCondition & " [PRE_CreditorPayment].ID IS NOT NULL " & vbNewLine
            End If

            If gcmlFunction.ValidDate(dtpPaymentDate) Then
                ' Setting the time to 23:59:59 includes the whole chosen day, so a payment date at
                ' 10:00 still admits transactions recorded later that day. The parameter is passed
                ' by value, so the caller's date is unchanged.
                dtpPaymentDate = New Date(dtpPaymentDate.Year, dtpPaymentDate.Month, dtpPaymentDate.Day, 23, 59, 59)
                strCondition = strCondition & " AND " & vbNewLine
                strCondition = strCondition & " CurTrans.[RecordDate] <= " & typConnection.dbcConnector.Date2SQL(dtpPaymentDate) & vbNewLine
            End If

            If gcmlFunction.ValidDate(dteUpToDate) then
                ' The due-date cut-off gets the same end-of-day treatment, limiting the grid to
                ' transactions due on or before that day.
                dteUpToDate = New Date(dteUpToDate.Year, dteUpToDate.Month, dteUpToDate.Day, 23, 59, 59)
                strCondition = strCondition & " AND " & vbNewLine
                strCondition = strCondition & " CurTrans.[DueDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            end if
            ' These two conditions tie the subquery to the outer row's document. Without them, TOP
            ' 1 would pick a single transaction for the whole table.
            strCondition = strCondition & "         AND CurTrans.DocumentReferenceID = CRD_TXN.DocumentReferenceID "
            strCondition = strCondition & "         AND Curtrans.DocumentTypeID = CRD_TXN.DocumentTypeID "
            ' Ordering by RecordDate DESC and then ID DESC makes the pick deterministic when two
            ' rows share a RecordDate.
            strCondition = strCondition & "       ORDER BY CurTrans.RecordDate DESC,CurTrans.ID DESC"
            strCondition = strCondition & ")"

            ' @CashDescription holds the cash payment type's description and is used when a
            ' creditor's payment type matches no Param row. NULL is replaced with '' so that
            ' appending ' *** ' cannot produce NULL under the default NULL-concatenation setting.
            strSQL = " DECLARE @CashDescription AS NVARCHAR(4000) " & vbNewLine
            strSQL = strSQL & " SET @CashDescription = "
            strSQL = strSQL & " ( SELECT " & vbNewLine
            strSQL = strSQL & "       CASE WHEN [Param_ML].ID IS NULL THEN "
            strSQL = strSQL & "           [Param].Description " & vbNewLine
            strSQL = strSQL & "       ELSE " & vbNewLine
            strSQL = strSQL & "           [Param_ML].Description " & vbNewLine
            strSQL = strSQL & "       END " & vbNewLine
            ' The cash payment type ID is read from PaymentTypeVar while the text is built and
            ' embedded as a literal.
            strSQL = strSQL & "   FROM [Param] LEFT JOIN [Param_ML] ON Param.ID = Param_ML.ParamID WHERE Param.[ID] = " & PaymentTypeVar(typConnection).lPaymentTypeID_Cash & vbNewLine
            strSQL = strSQL & " ) " & vbNewLine
            strSQL = strSQL & " IF (@CashDescription IS NULL) SET @CashDescription = '' " & vbNewLine
            strSQL = strSQL & " " & vbNewLine
            strSQL = strSQL & vbNewLine
            strSQL = strSQL & " SELECT	" & vbNewLine
            strSQL = strSQL & "     CRD_TXN.[ID] AS [ID] " & vbNewLine
            strSQL = strSQL & "   , CRD_TXN.[CreditorID] AS [CreditorID] " & vbNewLine
            strSQL = strSQL & "   , [CRD].PaymentTypeID AS [PaymentTypeID]" & vbNewLine
            ' A creditor whose resolved payment type matches no Param row is shown as the cash
            ' description followed by ' *** '.
            strSQL = strSQL & " 	, CASE WHEN [PmtType].ID IS NULL THEN " & vbNewLine
            strSQL = strSQL & "       @CashDescription + ' *** '" & vbNewLine
            strSQL = strSQL & "     ELSE " & vbNewLine
            strSQL = strSQL & " 	    CASE WHEN [PmtType_ML].ID IS NULL THEN " & vbNewLine
            strSQL = strSQL & "           [PmtType].Description " & vbNewLine
            strSQL = strSQL & "       ELSE " & vbNewLine
            strSQL = strSQL & "           [PmtType_ML].Description " & vbNewLine
            strSQL = strSQL & "       END " & vbNewLine
            strSQL = strSQL & "     END " & vbNewLine
            strSQL = strSQL & "     AS [PaymentType]" & vbNewLine
            strSQL = strSQL & "   , CRD.[Name] AS [Creditor] " & vbNewLine
            strSQL = strSQL & "   , CRD.[Code] AS [CreditorCode] " & vbNewLine
            strSQL = strSQL & "   , '' AS [LineNo]" & vbNewLine
            ' The reference comes from the first joined document with an ID above 0, checked in
            ' the order invoice, unallocated payment, journal, then initial load; if none matched,
            ' it is ''.
            strSQL = strSQL & " 	, CASE WHEN [INV].ID > 0 THEN " & vbNewLine
            strSQL = strSQL & "       [INV].InvoiceNo " & vbNewLine
            strSQL = strSQL & " 	  WHEN [CRE_PAY].ID > 0 THEN " & vbNewLine
            strSQL = strSQL & "       [CRE_PAY].PaymentNo " & vbNewLine
            strSQL = strSQL & "     WHEN [Journal].[ID] > 0 THEN " & vbNewLine
            strSQL = strSQL & "       [Journal].[JournalNo] " & vbNewLine
            strSQL = strSQL & "     WHEN [InitialLoad].[ID] > 0 THEN " & vbNewLine
            strSQL = strSQL & "       [InitialLoad].[Reference] " & vbNewLine
            strSQL = strSQL & "     ELSE " & vbNewLine
            strSQL = strSQL & "       '' " & vbNewLine
            strSQL = strSQL & "     END " & vbNewLine
            strSQL = strSQL & "     AS [Reference] " & vbNewLine
            strSQL = strSQL & " 	, CASE WHEN [PRE_CreditorPayment].PaymentReference IS NULL THEN " & vbNewLine
            strSQL = strSQL & "       '' " & vbNewLine
            strSQL = strSQL & "     ELSE " & vbNewLine
            strSQL = strSQL & "       [PRE_CreditorPayment].PaymentReference " & vbNewLine
            strSQL = strSQL & "     END " & vbNewLine
            strSQL = strSQL & "   AS [PaymentReference] " & vbNewLine
            strSQL = strSQL & "   , CRD_TXN.TransactionDate AS [TransactionDate]" & vbNewLine
            strSQL = strSQL & "   , CRD_TXN.OriginalDate AS [OriginalDate]" & vbNewLine
            strSQL = strSQL & "   , CRD_TXN.DueDate AS [DueDate] " & vbNewLine
            strSQL = strSQL & "   , CRD_TXN.RecordDate " & vbNewLine
            strSQL = strSQL & " 	, CASE WHEN [DOC_TYP_ML].ID IS NULL THEN " & vbNewLine
            strSQL = strSQL & "       [DOC_TYP].Description " & vbNewLine
            strSQL = strSQL & "     ELSE " & vbNewLine
            strSQL = strSQL & "       [DOC_TYP_ML].Description " & vbNewLine
            strSQL = strSQL & "     END " & vbNewLine
            strSQL = strSQL & "     AS [DocType]" & vbNewLine
            strSQL = strSQL & " 	, [OriginalAmount]" & vbNewLine
            strSQL = strSQL & " 	, CRD_TXN.[ClosingBalanceAmount] AS [BalanceOutstanding]" & vbNewLine
            strSQL = strSQL & " 	, CRD_TXN.[OriginalDate] AS [OriginalDate]" & vbNewLine
            ' AmountPaid_Allocated, NewBalance and Select all depend on whether the document has a
            ' line in this bulk payment. For example, a closing balance of 500 with a line paying
            ' 200 gives 200, 300 and 1; with no line they are 0.00, 500 and 0.
            strSQL = strSQL & " 	, CASE WHEN [PRE_CreditorPayment].ID IS NULL THEN " & vbNewLine
            strSQL = strSQL & "       0.00 " & vbNewLine
            strSQL = strSQL & "     ELSE " & vbNewLine
            strSQL = strSQL & "       [PRE_CreditorPayment].AmountPaid " & vbNewLine
            strSQL = strSQL & "     END " & vbNewLine
            strSQL = strSQL & "     AS [AmountPaid_Allocated]" & vbNewLine
            ' This query always returns 0 for WithholdingTaxAmount.
            strSQL = strSQL & "   , 0 AS [WithholdingTaxAmount]" & vbNewLine
            strSQL = strSQL & " 	, CASE WHEN [PRE_CreditorPayment].ID IS NULL THEN " & vbNewLine
            strSQL = strSQL & "       CRD_TXN.[ClosingBalanceAmount] " & vbNewLine
            strSQL = strSQL & "     ELSE " & vbNewLine
            strSQL = strSQL & "       CRD_TXN.[ClosingBalanceAmount] - [PRE_CreditorPayment].AmountPaid " & vbNewLine
            strSQL = strSQL & "     END " & vbNewLine
            strSQL = strSQL & " 	  AS [NewBalance]" & vbNewLine
            strSQL = strSQL & " 	, CASE WHEN [PRE_CreditorPayment].ID IS NULL THEN " & vbNewLine
            strSQL = strSQL & "       " & 0 & vbNewLine
            strSQL = strSQL & "     ELSE " & vbNewLine
            strSQL = strSQL & "       " & 1 & vbNewLine
            strSQL = strSQL & "     END " & vbNewLine
            strSQL = strSQL & " 	  AS [Select]" & vbNewLine
            strSQL = strSQL & " 	, CRD_TXN.DocumentTypeID AS [DocRefTypeID]" & vbNewLine
            strSQL = strSQL & " 	, CRD_TXN.DocumentReferenceID AS [DocRefID]" & vbNewLine
            ' Approval columns are filled only for invoices. The description is the YESNO
            ' parameter whose NumField1 equals the invoice's PaymentApprovedFlag, translated when
            ' a translation exists. For other documents the description is '' and the approver and
            ' approval time are NULL.
            strSQL = strSQL & "   , CASE WHEN INV.ID IS NULL THEN " & vbNewLine
            strSQL = strSQL & "         '' " & vbNewLine
            strSQL = strSQL & "   ELSE " & vbNewLine
            strSQL = strSQL & "       ISNULL(P_Approved_ML.Description, P_Approved.Description) " & vbNewLine
            strSQL = strSQL & "   END AS PaymentApprovedDesc " & vbNewLine
            strSQL = strSQL & "   , ApprovedByUser.UserName AS PaymentApprovedBy " & vbNewLine
            strSQL = strSQL & "   , INV.WhenApproved AS PaymentWhenApproved " & vbNewLine
            strSQL = strSQL & " FROM " & vbNewLine
            strSQL = strSQL & " 	[FMS_CreditorTransaction] AS [CRD_TXN]" & vbNewLine
            strSQL = strSQL & " 	LEFT JOIN [Param]                       AS [DOC_TYP]                ON [CRD_TXN].DocumentTypeID = DOC_TYP.ID" & vbNewLine
            strSQL = strSQL & " 	LEFT JOIN [Param_ML]                    AS [DOC_TYP_ML]             ON ([DOC_TYP].ID = DOC_TYP_ML.ParamID AND [DOC_TYP_ML].LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine
            ' Each document join also checks the document type, so a DocumentReferenceID that
            ' happens to match a row in another document table is not linked.
            strSQL = strSQL & " 	LEFT JOIN [FMS_CreditorInvoice]         AS [INV]                    ON ([CRD_TXN].DocumentReferenceID = INV.ID AND CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_Invoice & " )" & vbNewLine
            strSQL = strSQL & " 	LEFT JOIN "
            strSQL = strSQL & " 	( " & vbNewLine
            strSQL = strSQL & " 	SELECT " & vbNewLine
            strSQL = strSQL & " 	    [PRE_CreditorPayment].* " & vbNewLine
            strSQL = strSQL & " 	FROM " & vbNewLine
            strSQL = strSQL & " 	    [FMS_CreditorPaymentsHeader]  AS [CRH] " & vbNewLine
            strSQL = strSQL & " 	    INNER JOIN [FMS_CreditorPaymentsLines]   AS [PRE_CreditorPayment]    ON (CRH.ID = [PRE_CreditorPayment].CreditorPaymentsHeaderID ) " & vbNewLine
            ' The derived table collects the payment lines of every header in this bulk payment.
            ' The BulkPaymentID > 0 test means that a bulk ID of 0 or less matches no lines, so
            ' Select is 0 on every row.
            strSQL = strSQL & "   WHERE (CRH.BulkPaymentID  > 0 AND CRH.BulkPaymentID = " & lBulkPaymentID & ") " & vbNewLine
            strSQL = strSQL & " 	) AS [PRE_CreditorPayment]" & vbNewLine
            ' Lines are matched to a transaction by document type and document reference, the same
            ' pair the subquery uses to identify a document.
            strSQL = strSQL & " 	ON ([CRD_TXN].DocumentTypeID = PRE_CreditorPayment.DocRefTypeID AND [CRD_TXN].DocumentReferenceID = [PRE_CreditorPayment].DocRefID ) " & vbNewLine
            strSQL = strSQL & " 	LEFT JOIN [FMS_CreditorPaymentsHeader]  AS [CRE_PAY]                ON ([CRD_TXN].DocumentReferenceID = [CRE_PAY].ID AND  CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_UnAllocatedPayment & ") " & vbNewLine
            strSQL = strSQL & " 	LEFT JOIN [FMS_CreditorJournal]         AS [Journal]                ON ([CRD_TXN].DocumentReferenceID = [Journal].ID AND  CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_CreditorJournal & ") " & vbNewLine
            strSQL = strSQL & "   LEFT JOIN [FMS_CreditorInitialLoad]     AS [InitialLoad]            ON ([CRD_TXN].DocumentReferenceID = [InitialLoad].[ID] AND CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_InitialLoad & " ) " & vbNewLine
            strSQL = strSQL & " 	LEFT JOIN [Creditor]                    AS [CRD]                    ON CRD_TXN.CreditorID = CRD.ID " & vbNewLine
            ' A creditor PaymentTypeID of 0 is mapped to the Unspecified payment type ID before
            ' the Param lookup.
            strSQL = strSQL & " 	LEFT JOIN [Param]                       AS [PmtType]                ON ( CASE WHEN [CRD].PaymentTypeID = 0 THEN " & PaymentTypeVar(typConnection).lPaymentTypeID_Unspecified & " ELSE [CRD].PaymentTypeID END = PmtType.ID ) " & vbNewLine
            strSQL = strSQL & " 	LEFT JOIN [Param_ML]                    AS [PmtType_ML]             ON ([PmtType].ID = PmtType_ML.ParamID AND [PmtType_ML].LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine
            strSQL = strSQL & "   LEFT JOIN Param AS P_Approved ON P_Approved.Param = 'YESNO' AND P_Approved.NumField1 = INV.PaymentApprovedFlag " & vbNewLine
            strSQL = strSQL & "   LEFT JOIN Param_ML AS P_Approved_ML ON P_Approved_ML.ParamID = P_Approved.ID AND P_Approved_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            strSQL = strSQL & "   LEFT JOIN [User] AS ApprovedByUser ON ApprovedByUser.ID = INV.ApprovedByID " & vbNewLine
            strSQL = strSQL & strCondition
            ' Sorting by the computed PaymentType groups rows by payment method, then by creditor
            ' name, then by original date.
            strSQL = strSQL & " ORDER BY PaymentType, CRD.Name, CRD_TXN.[OriginalDate] "

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

#Region "Load Creditor Transaction"

    ''' <summary>
    ''' Binds the transaction query result to an XtraDBGrid. If the result has no table, from a
    ''' failed query or an eType other than the two handled values, the connector's last error is
    ''' reported and the grid is cleared. The method still returns True in that case; it returns
    ''' False only when an exception is caught.
    ''' </summary>
    Public Shared Function LoadCreditorTxnToGrid(ByVal eType As eSearchCreditorTxnType, _
                                         ByRef grdGrid As ICSGrid.XtraDBGrid, _
                                         lCreditorID As long, _
                                         lCreditorGroupID As Int64, _
                                         lBulkPaymentID As Int64, _
                                         dteUpToDate As Date, _
                                         lPaymentTypeID As Int64(), _
                                         dtpPaymentDate As Date, _
                                         bViewMode As Boolean, _
                                         typConnection As clsConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try

            Dim dtvDataview As DataView = GetCreditorTxnDataSet(eType, lCreditorID, lCreditorGroupID, lBulkPaymentID, dteUpToDate, lPaymentTypeID, dtpPaymentDate, bViewMode, typConnection)

            If dtvDataview.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                grdGrid.DataSource = Nothing
            Else
                grdGrid.DataSource = dtvDataview
            End If

            bolReturn = True

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return bolReturn

    End Function

    ''' <summary>
    ''' Behaves the same way for a StdGrid. The two overloads differ only in the grid type, so a
    ''' change to one must be made to the other.
    ''' </summary>
    Public Shared Function LoadCreditorTxnToGrid(ByVal eType As eSearchCreditorTxnType, _
                                         ByRef grdGrid As ICSGrid.StdGrid, _
                                         lCreditorID As long, _
                                         lCreditorGroupID As long, _
                                         lBulkPaymentID As Int64, _
                                         dteUpToDate As Date, _
                                         lPaymentTypeID As Int64(), _
                                         dtpPaymentDate As Date, _
                                         bViewMode As Boolean, _
                                         typConnection As clsConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try

            Dim dtvDataview As DataView = GetCreditorTxnDataSet(eType, lCreditorID, lCreditorGroupID, lBulkPaymentID, dteUpToDate, lPaymentTypeID, dtpPaymentDate, bViewMode, typConnection)

            If dtvDataview.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                grdGrid.DataSource = Nothing
            Else
                grdGrid.DataSource = dtvDataview
            End If

            bolReturn = True

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return bolReturn

    End Function

    ''' <summary>
    ''' Both handled eType values build and run the same query. Any other value leaves the DataView
    ''' without a table, which the callers treat as a failure.
    ''' </summary>
    Private Shared Function GetCreditorTxnDataSet(ByVal eType As eSearchCreditorTxnType, _
                                       ByVal lCreditorID As long, _
                                       ByVal lCreditorGroupID As Int64, _
                                       ByVal lBulkPaymentID As Int64, _
                                       ByVal dteUpToDate As Date, _
                                       ByVal lPaymentTypeID As Int64(), _
                                       ByVal dtpPaymentDate As Date, _
                                       ByVal bViewMode As Boolean, _
                                       typConnection As clsConnectionVars) As DataView

        Dim dtvDataview As New DataView

        Try


            Dim strSQL As String = ""
            Select Case eType
                Case eSearchCreditorTxnType.Creditor
                    strSQL = GetSQL_LoadCreditorTxnToGrid(eType, lCreditorID, lCreditorGroupID, lBulkPaymentID, dteUpToDate, lPaymentTypeID, dtpPaymentDate, bViewMode, typConnection)
                    dtvDataview = typConnection.dbcConnector.GetDataView(strSQL)
                Case eSearchCreditorTxnType.Payment_Type
                    strSQL = GetSQL_LoadCreditorTxnToGrid(eType, lCreditorID, lCreditorGroupID, lBulkPaymentID, dteUpToDate, lPaymentTypeID, dtpPaymentDate, bViewMode, typConnection)
                    dtvDataview = typConnection.dbcConnector.GetDataView(strSQL)
            End Select


        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return dtvDataview

    End Function


#End Region

    ''' <summary>
    ''' Initialize a dataview
    ''' </summary>
    Public Shared Function GetInitialisedDataview(typConnection As clsConnectionVars) As DataView

        ' Builds an empty table with the column names and types the transaction grid binds to, so
        ' the grid can be shown before any search. A column added to the grid query should be
        ' added here as well. On a fresh DataSet the Tables check always finds no table.
        Dim dtsDataset As New DataSet

        Try
            If dtsDataset.Tables("Table") Is Nothing Then
                dtsDataset.Tables.Add("Table")
            End If
            With dtsDataset.Tables("Table").Columns
                .Add("ID", GetType(Int64))
                .Add("LineNo", GetType(String))
                .Add("PaymentType", GetType(String))
                .Add("DocType", GetType(String))
                .Add("Creditor", GetType(String))
                .Add("CreditorCode", GetType(String))
                .Add("TransactionDate", GetType(DateTime))
                .Add("RecordDate", GetType(Date))
                .Add("Reference", GetType(String))
                .Add("PaymentReference", GetType(String))
                .Add("OriginalAmount", GetType(Decimal))
                .Add("BalanceOutstanding", GetType(Decimal))
                .Add("AmountPaid_Allocated", GetType(Decimal))
                .Add("NewBalance", GetType(Decimal))
                .Add("Select", GetType(Integer))
                .Add("CreditorID", GetType(Int64))
                .Add("DocRefTypeID", GetType(Int64))
                .Add("DocRefID", GetType(Int64))
                .Add("OriginalDate", GetType(Date))
                .Add("DueDate", GetType(Date))
                .Add("PaymentTypeID", GetType(Int64)) 'ticket #1444 
            End With

            gcmlFunction.SetDefault(dtsDataset, "Table")
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        ' The view wraps Tables(0), which is the table added above.
        Return New DataView(dtsDataset.Tables(0))

    End Function

    Public Shared Function GetInitialisedDataview_Summary(typConnection As clsConnectionVars) As DataView

        ' Empty counterpart for the summary grid. Its columns follow the outer SELECT of
        ' GetSQL_CreditorTxnSummary, including the constant Valid column.
        Dim dtsDataset As New DataSet

        Try
            If dtsDataset.Tables("Table") Is Nothing Then
                dtsDataset.Tables.Add("Table")
            End If
            With dtsDataset.Tables("Table").Columns
                .Add("ID", GetType(Int64))
                .Add("CreditorID", GetType(Int64))
                .Add("CreditorCode", GetType(String))
                .Add("Creditor", GetType(String))
                .Add("PaymentType", GetType(String))
                .Add("Reference", GetType(String))
                .Add("ChequeNo", GetType(String))
                .Add("TotalPayment", GetType(Decimal))
                .Add("PaymentTypeID", GetType(Int64))
                .Add("ChequeID", GetType(Int64))
                .Add("Valid", GetType(Int64))
            End With

            gcmlFunction.SetDefault(dtsDataset, "Table")
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return New DataView(dtsDataset.Tables(0))

    End Function


    ''' <summary>
    ''' Binds the summary of one bulk payment to a StdGrid and returns True unless an exception is
    ''' caught.
    ''' </summary>
    Public Shared Function LoadCreditorTxnSummaryToGrid(ByRef grdGrid As ICSGrid.StdGrid, _
                                        lBulkPaymentID As Int64, _
                                        typConnection As clsConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try
            Dim lParameterID As Int64 

            ' An ID of 0 is replaced by -1, so the query filters on BulkPaymentID = -1 instead of
            ' matching headers whose BulkPaymentID is 0.
            If lBulkPaymentID = 0 Then

                lParameterID = -1

            else

                lParameterID = lBulkPaymentID
            end if

            ' If the summary query fails, GetCreditorTxnSummary returns a DataView with no table,
            ' and it is bound as it is.
            grdGrid.DataSource = GetCreditorTxnSummary(lParameterID, typConnection)
            bolReturn = True

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return bolReturn

    End Function

    ''' <summary>
    ''' Returns, without running it, the SQL that undoes the contents of a bulk payment. Cheques
    ''' linked to it are set back to the Available status, then its payment lines are deleted, then
    ''' its payment headers. The cheque step comes first, while the lines and headers for the bulk
    ''' ID still exist. If an exception occurs, '' is returned.
    ''' </summary>
    Public Shared Function RollbackPreBulkPayment_Lines(ByVal lBulkPaymentID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim strUpdate As String = ""

        Try
            ' The Available status ID is resolved through cls_ChequeStatusInfo from
            ' eChequeStatus.Available and passed in as the cheque rollback target.
            Dim typChqStatus As New clsChequeStatus.cls_ChequeStatusInfo(eChequeStatus.Available, typConnection)
            strUpdate = clsCreditorPayment.GetSQL_RollbackCheque_WithBulkPaymentID(lBulkPaymentID, typChqStatus.ID, typConnection) & _
                        clsCreditorPaymentsLines.GetSQL_Delete_FMS_CreditorPaymentsLines_WithBulkPaymentID(lBulkPaymentID, typConnection) & _
                        clsCreditorPaymentsHeader.GetSQL_Delete_FMS_CreditorPaymentsHeader_WithBulkPaymentID(lBulkPaymentID, typConnection)


        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return strUpdate
    End Function
	
    ''' <summary>
    ''' Deletes a bulk payment together with everything under it. The line rollback SQL, followed by
    ''' the delete of the bulk row, is passed as one batch to CompleteTransaction, and its result is
    ''' returned. An exception leaves the result False.
    ''' </summary>
    Public Shared Function RollbackPreBulkPayment(ByVal lBulkPaymentID As Int64, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            strSQL = RollbackPreBulkPayment_Lines(lBulkPaymentID,typConnection)
            ' The bulk row is deleted last, after the statements that find headers and lines by
            ' its ID.
            strSQL = strSQL & GetSQL_Delete_FMS_CreditorPayment_Bulk(lBulkPaymentID,typConnection)

            bolReturn = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
        End Try

        Return bolReturn

    End Function


	''' <summary>
	''' Adds decAmountToBeAdded to the bulk total, then in a second statement sets the status to
	''' Corrected if the total has reached 0. For example, a total of 1000 plus -1000 becomes 0 and
	''' the row is marked Corrected; plus -400 it becomes 600 and the status is unchanged. The
	''' second UPDATE must follow the first because it reads the new total.
	''' </summary>
	Public Shared Function GetSQL_UpdateBulkPaymentAmount(lBulkPaymentID As Int64 _
														, decAmountToBeAdded As Decimal _
														, typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""

		Try

			' The Corrected status ID is looked up while the text is built and embedded as a
			' literal.
			Dim typPaymentStatus As New clsPaymentStatusVar(typConnection)

			strSQL = "  UPDATE [FMS_CreditorPayment_Bulk] "
			strSQL = strSQL & " SET TotalAmount = TotalAmount + " & decAmountToBeAdded
			strSQL = strSQL & " WHERE [ID] = " & lBulkPaymentID & vbNewLine

			strSQL = strSQL & "  UPDATE [FMS_CreditorPayment_Bulk] "
			strSQL = strSQL & " SET [StatusID] = " & typPaymentStatus.GetValue(clsPaymentStatusVar.ePaymentStatus.Corrected, ManageParameters.ReturnTypes.ID)
			strSQL = strSQL & " WHERE ([ID] = " & lBulkPaymentID & " AND [TotalAmount] = 0) " & vbNewLine

		Catch e As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
		End Try

		Return strSQL

	End Function




	''' <summary>
	''' Return the Payment No. of the bulk payment
	''' </summary>
	''' <param name="lCreditorPaymentID">The bulk payment ID</param>
	''' <param name="typConnection">The connection parameter object</param>
	''' <returns>PaymentNo</returns>
	''' <remarks>If it fails, returns blank</remarks>
	Public Shared Function GetPaymentNo(ByVal lCreditorPaymentID As Int64 _
										 , ByVal typConnection As clsConnectionVars) As String

		' Reads the PaymentNo of one row directly. A draft row returns its stored '', and a
		' missing row or a NULL value also returns '', since ToString turns DBNull into ''.
		Dim strNo As String = ""

		Try

			Dim strSQL As String = ""
			strSQL = "SELECT [PaymentNo] FROM FMS_CreditorPayment_Bulk WHERE [ID] = " & lCreditorPaymentID

			With typConnection.dbcConnector
				Dim dtsDataset As DataSet

				dtsDataset = .GetDataSet(strSQL)

				Select Case .DatasetIsEmpty(dtsDataset)
					Case 0 'Success : Dataset is not empty
						strNo = dtsDataset.Tables(0).Rows(0).Item("PaymentNo").ToString
					Case -1
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
				End Select
			End With

		Catch e As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
		End Try

		Return strNo

	End Function

	''' <summary>
	''' Return the Folio No. of the bulk payment
	''' </summary>
	''' <param name="lCreditorPaymentID">The bulk payment ID</param>
	''' <param name="typConnection">The connection parameter object</param>
	''' <returns>Folio No</returns>
	''' <remarks>If it fails, returns blank</remarks>
	Public Shared Function GetFolioNo(ByVal lCreditorPaymentID As Int64 _
										 , ByVal typConnection As clsConnectionVars) As String

		' Same lookup for FolioNo. Committed rows written by the insert builder, or by the update
		' builder in commit mode, hold '' in this column.
		Dim strNo As String = ""

		Try

			Dim strSQL As String = ""
			strSQL = "SELECT [FolioNo] FROM FMS_CreditorPayment_Bulk WHERE [ID] = " & lCreditorPaymentID

			With typConnection.dbcConnector
				Dim dtsDataset As DataSet

				dtsDataset = .GetDataSet(strSQL)

				Select Case .DatasetIsEmpty(dtsDataset)
					Case 0 'Success : Dataset is not empty
						strNo = dtsDataset.Tables(0).Rows(0).Item("FolioNo").ToString
					Case -1
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
				End Select
			End With

		Catch e As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
		End Try

		Return strNo

	End Function

End Class
