' Queues outgoing emails as database log records, and later turns queued records into emails and
' attachments. To create a log it builds one T-SQL batch and runs it as one transaction. The batch
' declares a header-ID variable, inserts a header, copies the new identity into that variable,
' inserts one or more lines that read it, and adds an SMS-log insert keyed by the same variable.
' The nested classes are front ends per document type: each holds a connection and calls the
' Shared CreateEmailLog overloads with matching header and line run types and the reference, text
' and numeric fields that document needs. Processing reads lines in Created status, maps each
' line's TypeID back to a run type and hands the line to that type's builder, marking it failed
' when building does not succeed; GetEmailAttachment makes the same kind of choice for
' attachments.
Imports DBStructure.clsEmail_Consignment

''' <summary>
''' Instances carry one connection for the status-changing and processing methods. The log-creation
''' functions are Shared and take the connection as an argument, so the nested front-end classes can
''' call them, private ones included, without an instance of this class.
''' </summary>
Public Class clsEmailLog
    Implements IDisposable

    ''' <summary>
    ''' Set by the constructor and used by every instance method, including for error reporting in
    ''' their Catch blocks.
    ''' </summary>
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Shared across all instances and connections. It is filled on the first GetEmailAttachment
    ''' call with the CONSIGNMENT defaults read through that caller's connection, then reused for
    ''' the rest of the process without being reloaded.
    ''' </summary>
    Private Shared _typConsignmentDefaults As clsDefaultValueVar

    ''' <summary>
    ''' Only stores the connection; nothing is read from the database here.
    ''' </summary>
    Sub New(ByVal typConnection As clsConnectionVars)
        _typConnection = typConnection
    End Sub

    Private Shared Function GetSQLInsert_EmailLogHeader(ByVal sSQLLogHeaderID As String,
                                                ByVal eType As EnumEmailLogRunType,
                                                ByVal typConnection As clsConnectionVars, Optional sEmailMessage As String = "",
                                                Optional eEmailAndExportType As EnumEmailAndExportType = CType(-1, EnumEmailAndExportType)) As String

        ' Pre-set to empty so that the exception path returns an empty fragment rather than
        ' Nothing.
        GetSQLInsert_EmailLogHeader = ""

        Try
            Dim typLogDetail As New cls_EmailLogHeader
            Dim sSQL As String = ""
            ' Local T-SQL variable that receives the generated running number. Its name is passed
            ' to the header insert builder so the insert reads the number from it instead of from
            ' a literal.
            Dim sRunNoVariable As String = " @RunningNo "

            ' Val turns the looked-up parameter value into a number, and text it cannot parse
            ' becomes 0. CreateEmailLog rejects a 0 here before calling; the list overload does
            ' not make that check.
            typLogDetail.RunningTypeID = Val(clsEmailLogRunTypeVar.GetValue(eType, typConnection, ManageParameters.ReturnTypes.ID))
            ' New headers start in Pending status. Resend, cancel and manual completion later call
            ' the clsEmailLogHeader status methods for the header.
            typLogDetail.StatusID = Val(clsEmailLogHeaderStatusVar.GetValue(EnumEmailLogStatus.Pending, typConnection, ManageParameters.ReturnTypes.ID))
            ' The current handler's user is recorded as both creator and last user.
            typLogDetail.CreateByID = typConnection.chlHandler.UserID
            typLogDetail.LastUserID = typConnection.chlHandler.UserID
            typLogDetail.EmailMessage = sEmailMessage
            ' -1 is the default when the caller names no email-and-export type. CreateEmail's
            ' fallback branch treats a header value of -1 as a case of its own.
            typLogDetail.EmailAndExportType = eEmailAndExportType

            ' The batch declares its variables, and T-SQL rejects declaring the same name twice in
            ' one batch. So a batch can hold only one header built with a given variable name,
            ' which is why the list overload builds one header and many lines.
            sSQL = "DECLARE " & sSQLLogHeaderID & " AS BIGINT " & vbNewLine
            sSQL &= "DECLARE " & sRunNoVariable & " AS Varchar(50) " & vbNewLine

            ' GenerateNumber's result is spliced in as SQL inside parentheses, so the next
            ' EMAIL_LOG_HEADER number is assigned as part of the same batch that inserts the
            ' header.
            sSQL &= " SET " & sRunNoVariable & " = (" & clsCommonFunctions.GenerateNumber("EMAIL_LOG_HEADER", typConnection, "", "", False, "", 0, False) & ")"
            ' The header insert reads its running number from @RunningNo, which is set just above.
            sSQL &= clsEmailLogHeader.GetSQL_Insert_EmailLogHeader(typLogDetail, typConnection, sRunNoVariable) & vbNewLine

            ' This SET must follow the header insert directly. @@IDENTITY holds the last identity
            ' value generated in the session, so any insert placed between them would change which
            ' ID the lines are attached to.
            sSQL &= "SET " & sSQLLogHeaderID & " = @@IDENTITY " & vbNewLine & vbNewLine

            GetSQLInsert_EmailLogHeader = sSQL
        Catch ex As Exception
            ' The error goes to the handler with the method name and a critical style. The caller
            ' still receives the empty string and concatenates it into its batch.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the insert SQL for one log line whose header ID is read from the T-SQL variable
    ''' sSQLLogHeaderID, so its output is only valid after the header fragment in the same batch.
    ''' The reference ID, reference number, both numeric fields and the body are stored as given;
    ''' the detail run type is mapped to its parameter ID. When an exception occurs it reports the
    ''' error and returns an empty string.
    ''' </summary>
    Private Shared Function GetSQLInsert_EmailLogLines(ByVal sSQLLogHeaderID As String,
                                                ByVal lReferenceID As Long,
                                                ByVal typConnection As clsConnectionVars,
                                                Optional eEmailLogDetailRunType As EnumEmailLogDetailRunType = CType(-1, EnumEmailLogDetailRunType),
                                                Optional sReferenceNo As String = "",
                                                Optional lNumfield1 As Long = 0,
                                                Optional lNumfield2 As Long = 0,
                                                Optional sEmailBody As String = "") As String
        GetSQLInsert_EmailLogLines = ""

        Try
            'details
            Dim typEmailLogLine As New cls_EmailLogLines
            typEmailLogLine.LastUserID = typConnection.chlHandler.UserID
            typEmailLogLine.RefID = lReferenceID
            typEmailLogLine.RefNo = sReferenceNo
            ' Lines created here are ungrouped (GroupID 0), and both the line status and the group
            ' status start as Created, the status that CreateOutstandingEmail later selects for
            ' processing.
            typEmailLogLine.GroupID = 0
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Created, typConnection, ManageParameters.ReturnTypes.ID)
            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Created, typConnection, ManageParameters.ReturnTypes.ID)
            ' Val yields 0 when the detail run type has no matching parameter, for example the -1
            ' default, and that 0 is stored as the line's TypeID.
            typEmailLogLine.TypeID = Val(clsEmailLogDetailRunTypeVar.GetValue(eEmailLogDetailRunType, typConnection, ManageParameters.ReturnTypes.ID))
            typEmailLogLine.NumField1 = lNumfield1
            typEmailLogLine.NumField2 = lNumfield2
            typEmailLogLine.Emailbody = sEmailBody

            ' The variable name is passed through so that the generated insert takes its HeaderID
            ' from the batch variable rather than from a literal value.
            GetSQLInsert_EmailLogLines = clsEmailLogLines.GetSQL_Insert_EmailLogLines(typEmailLogLine, typConnection, sSQLLogHeaderID)

        Catch ex As Exception
            ' On error the empty string set above is returned, so the batch gets no line for this
            ' reference.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Queues one email with one header and one line. It checks the header run type, builds the
    ''' header, line and SMS-log SQL into one batch and executes it, returning True only when
    ''' execution reports success. Example: EmailPurchaseOrder(15, "PO-15") arrives with run types
    ''' PurchaseOrder, RefID 15, RefNo "PO-15", both numeric fields 0 and no body, and writes one
    ''' Pending header with one Created line under it.
    ''' </summary>
    Public Shared Function CreateEmailLog(ByVal eEmailLogHeaderRunType As EnumEmailLogRunType,
                                         ByVal lReferenceID As Long,
                                         ByVal typConnection As clsConnectionVars,
                                         Optional eEmailLogDetailRunType As EnumEmailLogDetailRunType = CType(-1, EnumEmailLogDetailRunType),
                                         Optional sReferenceNo As String = "",
                                         Optional lNumfield1 As Long = 0,
                                         Optional lNumfield2 As Long = 0,
                                         Optional sEmailBody As String = "",
                                         Optional bWithinTxn As Boolean = False,
                                         Optional eEmailAndExportType As EnumEmailAndExportType = CType(-1, EnumEmailAndExportType)) As Boolean

        ' Stays False on the early exit and on any exception.
        CreateEmailLog = False

        Try
            Dim sSQL As String = ""
            ' Name of the T-SQL variable shared by the header, line and SMS fragments. All three
            ' builders must receive the same name because each fragment refers to it.
            Dim sSQLLogHeaderID As String = " @EmailLogHeaderID "

            'header
            If Val(clsEmailLogRunTypeVar.GetValue(eEmailLogHeaderRunType, typConnection, ManageParameters.ReturnTypes.ID)) = 0 Then
                CreateEmailLog = False
                ' Logged rather than shown, with the enum value concatenated into the message so
                ' the missing parameter can be identified.
                typConnection.chlHandler.LogError("CreateEmailLog", "No Reference type Param found to match EnumEmailLogRunType of " & eEmailLogHeaderRunType)
                Exit Function
            End If

            'create the sql
            sSQL = clsEmailLog.GetSQLInsert_EmailLogHeader(sSQLLogHeaderID, eEmailLogHeaderRunType, typConnection, "", eEmailAndExportType)
            ' Must follow the header fragment, because the line reads the header-ID variable that
            ' the header fragment sets.
            sSQL &= GetSQLInsert_EmailLogLines(sSQLLogHeaderID, lReferenceID, typConnection, eEmailLogDetailRunType, sReferenceNo, lNumfield1, lNumfield2, sEmailBody) & vbNewLine

            ' Check if any SMS for the same document is created. If Yes, Send the Document as Attachment
            sSQL &= clsSMSLog.GetSQL_InsertSMSLogFromEmailLog(sSQLLogHeaderID, typConnection)

            'execute it
            If bWithinTxn = True Then
                ' With bWithinTxn the batch goes through ExecTransaction on the caller's
                ' connector. EmailRejectedOrder shows this call used between BeginTransaction and
                ' CommitTransaction, so the caller must already have opened a transaction and
                ' decides whether to commit or roll back.
                CreateEmailLog = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                ' Without bWithinTxn, CompleteTransaction runs the batch for this call alone.
                CreateEmailLog = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Queues one header with one line per reference ID. All lines share the same reference number,
    ''' NumField1, header export type and header message, and they are written in a single batch.
    ''' Unlike the single-ID overload it does not check the header run type for a parameter match,
    ''' it writes NumField2 0 and an empty body on every line, and it cannot join an open
    ''' transaction. Example: EmailConsignmentPOD on IDs 4, 9 and 12 writes one Consignment_POD
    ''' header and three lines with RefIDs 4, 9 and 12, each with NumField1 27.
    ''' </summary>
    Private Shared Function CreateEmailLog(ByVal eEmailLogHeaderRunType As EnumEmailLogRunType,
                                         ByVal lstReferenceID As List(Of Long),
                                         ByVal typConnection As clsConnectionVars,
                                         Optional eEmailLogDetailRunType As EnumEmailLogDetailRunType = CType(-1, EnumEmailLogDetailRunType),
                                         Optional sReferenceNo As String = "",
                                         Optional lNumfield1 As Long = 0, Optional sEmailMessage As String = "",
                                         Optional eEmailAndExportType As EnumEmailAndExportType = CType(-1, EnumEmailAndExportType)) As Boolean

        CreateEmailLog = False

        Try
            Dim sSQL As String = ""
            Dim sSQLLogHeaderID As String = " @EmailLogHeaderID "

            'header and details
            sSQL = GetSQLInsert_EmailLogHeader(sSQLLogHeaderID, eEmailLogHeaderRunType, typConnection, sEmailMessage, eEmailAndExportType)
            ' Each ID becomes its own line in the same batch. Duplicate IDs produce duplicate
            ' lines, and an empty list still produces a header with no lines.
            For Each lReferenceID As Long In lstReferenceID
                sSQL &= GetSQLInsert_EmailLogLines(sSQLLogHeaderID, lReferenceID, typConnection, eEmailLogDetailRunType, sReferenceNo, lNumfield1, 0, "")
            Next

            ' Check if any SMS for the same document is created. If Yes, Send the Document as Attachment
            sSQL &= clsSMSLog.GetSQL_InsertSMSLogFromEmailLog(sSQLLogHeaderID, typConnection)

            'execute it
            CreateEmailLog = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gets the resend SQL for a single line and runs it as its own transaction. The header is not
    ''' touched here; ResendEmail updates it afterwards.
    ''' </summary>
    Private Function Resend_EmailLogLine(ByVal lEmailLogLineID As Long) As Boolean

        Resend_EmailLogLine = False

        Try

            Dim sSQL As String = ""

            ' The line ID is the only input; the SQL it produces comes from clsEmailLogLines.
            sSQL = clsEmailLogLines.GetSQL_Resend_EmailLogLines(lEmailLogLineID, _typConnection)
            Resend_EmailLogLine = clsCommonFunctions.CompleteTransaction(_typConnection, sSQL)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Marks one line Manual_Complete in both status and group status, passing lAddressID through
    ''' (0 by default), then asks clsEmailLogHeader to update the owning header's status from that
    ''' line ID. Returns True only when both calls succeed.
    ''' </summary>
    Public Function ManuallyComplete_EmailLog(ByVal lEmailLogLineID As Long, Optional lAddressID As Long = 0) As Boolean

        ManuallyComplete_EmailLog = False

        Try
            ' If the line update fails, the function exits with False and the header step does not
            ' run.
            If Not clsEmailLogLines.UpdateEmailLogLine_StatusAndGroupStatus(lEmailLogLineID, EnumEmailLogDetailStatus.Manual_Complete, _typConnection, lAddressID) Then Exit Function
            ' Runs second, so the header status is worked out after the line has changed.
            If Not clsEmailLogHeader.UpdateEmailLogHeaderStatus_ByLineID(lEmailLogLineID, _typConnection) Then Exit Function

            ManuallyComplete_EmailLog = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Resets one line for sending through Resend_EmailLogLine, then updates its header's status.
    ''' Returns True only if both steps succeed; the header step is skipped when the resend fails.
    ''' </summary>
    Public Function ResendEmail(ByVal lEmailLogLineID As Long) As Boolean

        ResendEmail = False

        Try
            If Not Resend_EmailLogLine(lEmailLogLineID) Then Exit Function
            If Not clsEmailLogHeader.UpdateEmailLogHeaderStatus_ByLineID(lEmailLogLineID, _typConnection) Then Exit Function

            ResendEmail = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Resends the lines selected by header ID in one SQL batch, then updates that header's status.
    ''' The status update runs only if the batch succeeded, and its result becomes the return value.
    ''' </summary>
    Public Function ResendEmail_ByLogHeaderID(ByVal lEmailLogHeaderID As Long) As Boolean

        ResendEmail_ByLogHeaderID = False

        Try

            Dim sSQL As String = ""

            sSQL = clsEmailLogLines.GetSQL_Resend_EmailLogLines_ByLogHeaderID(lEmailLogHeaderID, _typConnection)
            ' If the batch fails, the header status is left alone and the result stays False.
            If clsCommonFunctions.CompleteTransaction(_typConnection, sSQL) = True Then
                ResendEmail_ByLogHeaderID = clsEmailLogHeader.UpdateEmailLogHeaderStatus(lEmailLogHeaderID, _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Function ResendEmail(ByVal typEmailLogLineID As List(Of Long), ByVal lstEmailLogAddressID As List(Of Long)) As Boolean

        ResendEmail = False

        Try
            Dim bPass As Boolean = True

            For Each lEmailLogLineID As Long In typEmailLogLineID
                ' Calls the single-line overload, so each line gets its own resend transaction and
                ' header status update.
                If ResendEmail(lEmailLogLineID) = False Then bPass = False
            Next

            ' An empty address list skips the second batch, and the line-loop outcome remains the
            ' result.
            If lstEmailLogAddressID.Count > 0 Then
                Dim sSQL As String = ""
                sSQL = clsEmailLogLines.GetSQL_Resend_EmailLogLines_ByLogLineAddressID(lstEmailLogAddressID, _typConnection)
                ' One batch and one transaction covers all the listed address IDs.
                bPass = clsCommonFunctions.CompleteTransaction(_typConnection, sSQL)
            End If

            ResendEmail = bPass

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sets one line's status and group status to Cancel with address ID 0, then updates the owning
    ''' header's status from the line. Returns True only if both succeed; the header step is skipped
    ''' when the line update fails.
    ''' </summary>
    Public Function CancelEmail(ByVal lEmailLogLineID As Long) As Boolean

        CancelEmail = False

        Try
            If Not clsEmailLogLines.UpdateEmailLogLine_StatusAndGroupStatus(lEmailLogLineID, EnumEmailLogDetailStatus.Cancel, _typConnection, 0) Then Exit Function
            If Not clsEmailLogHeader.UpdateEmailLogHeaderStatus_ByLineID(lEmailLogLineID, _typConnection) Then Exit Function

            CancelEmail = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Cancels the lines in turn and carries on after a failure. The result is False if any
    ''' cancellation failed, and True for an empty list.
    ''' </summary>
    Public Function CancelEmail(ByVal typEmailLogLineID As List(Of Long)) As Boolean

        CancelEmail = False

        Try
            Dim bPass As Boolean = True

            For Each lEmailLogLineID As Long In typEmailLogLineID
                ' Each call runs the line and header updates of the single-line overload.
                If Not CancelEmail(lEmailLogLineID) Then bPass = False
            Next
            CancelEmail = bPass

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Processes the queue. It loads the lines that GetEmailLogLinesByStatus returns for Created
    ''' status, rebuilds each row as a cls_EmailLogLines and hands it to CreateEmail. Rows are
    ''' handled one after another in dataset order, and a failed row does not stop the rest. A load
    ''' error is reported and returns False, and an empty queue also returns False.
    ''' </summary>
    Public Function CreateOutstandingEmail() As Boolean
        CreateOutstandingEmail = False

        Try
            ' Selection is by line status only, so lines already marked CreateEmailFailed are not
            ' picked up again here.
            Dim ds As DataSet = clsEmailLogLines.GetEmailLogLinesByStatus(EnumEmailLogDetailStatus.Created, _typConnection)

            ' Using disposes the dataset when the block ends, including on the Exit Function paths
            ' below.
            Using ds
                Dim DbInterface As DBConnector.iDatabaseInterface = _typConnection.dbcConnector
                ' DatasetIsEmpty has three results: Error, True for no rows, and False for rows
                ' present. False has no case here, so it falls through to the loop.
                Select Case DbInterface.DatasetIsEmpty(ds)
                    Case DBConnector.TrueFalseErrorType.Error
                        ' The connector's stored exception is passed to the handler, because this
                        ' failure does not raise an exception of its own.
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, DbInterface.GetErrorException, MsgBoxStyle.Critical)
                        DbInterface.ClearErrorException()
                        Exit Function
                    ' No queued lines: the function returns False, the same value as a load error.
                    Case DBConnector.TrueFalseErrorType.True 'there are no records
                        Exit Function
                End Select

                'get list of all email to send.
                Dim typEmailLogLine As cls_EmailLogLines

                ' Rows are read by index from the first table only.
                For intLoop As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    ' Builds the line object from row intLoop. CreateEmail later reads its TypeID
                    ' and _HeaderEmailAndExportType.
                    typEmailLogLine = clsEmailLogLines.Populate_EmailLogLines(ds, _typConnection, CInt(intLoop))
                    ' Overwritten on each row, so after the loop the function reports only the
                    ' outcome of the last row.
                    CreateOutstandingEmail = CreateEmail(typEmailLogLine, _typConnection)
                    GC.Collect()
                    GC.Collect()

                Next intLoop

            End Using

            GC.Collect()
            GC.Collect()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Chooses the builder for a line from its TypeID, mapped back to the run type enum, and
    ''' returns that builder's result. When the result is False, the line is marked
    ''' CreateEmailFailed and the function returns whether that status update succeeded, so True
    ''' from here does not by itself mean an email was built. Every branch uses the instance
    ''' connection _typConnection.
    ''' </summary>
    Public Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, typConnection As clsConnectionVars) As Boolean

        CreateEmail = False

        Try

            ' GetEnum turns the stored parameter ID back into an enum value. The PurchaseOrder
            ' branch repeats the same lookup to pass the run type on.
            Select Case clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLine.TypeID, _typConnection)
                Case EnumEmailLogDetailRunType.ConsignmentNote
                    CreateEmail = clsEmail_Consignment.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.Consignment_POD
                    CreateEmail = clsEmail_ConsignmentPOD.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.PickupNotification
                    CreateEmail = clsEmail_PickupNotification.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.PurchaseOrder, EnumEmailLogDetailRunType.PurchaseForecast
                    ' Purchase orders and forecasts share one builder, which receives the run type
                    ' so it can tell them apart.
                    CreateEmail = clsEmail_PurchaseOrder.CreateEmail(typEmailLogLine, clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLine.TypeID, _typConnection), _typConnection)

                Case EnumEmailLogDetailRunType.Statement
                    CreateEmail = clsEmail_Statement.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.Invoice
                    CreateEmail = clsEmail_Invoice.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.RemittanceAdvice
                    CreateEmail = clsEmail_RemittanceAdvice.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.PalletLoad
                    CreateEmail = clsEmail_PalletLoad.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.CRM_Notes
                    ' CRM note lines have a builder here but no attachment case in
                    ' GetEmailAttachment, so they get an empty attachment list.
                    CreateEmail = clsEmail_CRM_Notes.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.CreditorInvoice
                    CreateEmail = clsEmail_CreditorInvoice.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.SubcontractorPayment
                    CreateEmail = clsEmail_SubcontractorPayment.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.CustomerOrderCancelled
                    CreateEmail = clsEmail_CustomerOrderCancelled.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.CustomerOrderImportExceptions
                    CreateEmail = clsEmail_CustomerOrderImportExceptions.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.SupportNote
                    ' Support note lines are built here, while GetEmailAttachment puts SupportNote
                    ' in its no-attachment case.
                    CreateEmail = clsEmail_SupportNote.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.DataWizardReport, EnumEmailLogDetailRunType.DataWizardForm
                    ' Reports and forms share one builder. EmailDataWizardDocument stores the
                    ' chosen attachment file type in NumField1 of these lines.
                    CreateEmail = clsEmail_DataWizard.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.PreDeliveryConfirmation
                    CreateEmail = clsEmail_PreDeliveryConfirmation.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.SalesOrder_Quote
                    CreateEmail = clsEmail_SalesOrderQuote.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.ProFormaInvoice_SalesQuote
                    CreateEmail = clsEmail_ProFormaInvoice_SalesQuote.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.ProFormaInvoice_SalesOrder
                    CreateEmail = clsEmail_ProFormaInvoice_SalesOrder.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.RejectedCustomerOrder
                    ' Rejected order lines written by EmailRejectedOrder are built here; their
                    ' text fields carry the order reference, customer reference and file name.
                    CreateEmail = clsEmail_RejectedCustomerOrder.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.StockOrder
                    CreateEmail = clsEmail_StockOrder.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.ConsignPreDelivery
                    CreateEmail = clsEmail_ConsignPreDelivery.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert
                    CreateEmail = clsEmail_ManifestConsignmentNonScannedAlert.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.Consignment_AuditLog
                    CreateEmail = clsEmail_ConsignmentAuditLog.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.Consignment_InTransit_Alert
                    CreateEmail = clsEmail_ConsignmentInTransitAlert.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.Document_Template
                    CreateEmail = clsEmail_DocumentTemplate.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.Consignment_Pickup_InTransit_Alert
                    CreateEmail = clsEmail_ConsignPickupInTransitAlert.CreateEmail(typEmailLogLine, _typConnection)

                Case EnumEmailLogDetailRunType.ConsignInvoiceCustSummary
                    CreateEmail = clsEmail_ConsignInvCustSummary.CreateEmail(typEmailLogLine, _typConnection)

                ' SalesOrder has a case with no body, so the result stays False and the line is
                ' marked CreateEmailFailed below.
                Case EnumEmailLogDetailRunType.SalesOrder

                ' Run types without a case of their own, such as CustomerOrder and PurchaseCredit
                ' lines from the front-end classes, go to the generic builder when GetFlag returns
                ' True for EXPORT_MAILING_TYPE matched on NumField1 against the header's export
                ' type. Example: EmailCustomerOrder stores export type CustomerOrder on its
                ' header, so its lines are built here only if that parameter's flag is set.
                Case Else
                    If clsParamVar.GetFlag(_typConnection, "EXPORT_MAILING_TYPE", ManageParameters.ReturnTypes.NumField1,
                                           typEmailLogLine._HeaderEmailAndExportType,
                                           ManageParameters.ReturnTypes.FlagField1,
                                           False) = True Then

                        CreateEmail = clsEmail_Generic.CreateEmail(typEmailLogLine, _typConnection)

                    ElseIf typEmailLogLine._HeaderEmailAndExportType = -1 Then
                        ' The header has no export type, because -1 is the default CreateEmailLog
                        ' stores when the caller names none. Message clsEmailLog_9 is shown and
                        ' the line will be marked failed.
                        _typConnection.chlHandler.MLMsg_Handler("clsEmailLog_9", MsgBoxStyle.OkOnly)
                        CreateEmail = False

                    Else
                        ' The header has an export type, but the flag lookup did not return True.
                        ' Message clsEmailLog_8 is shown with that type's numeric value.
                        _typConnection.chlHandler.MLMsg_Handler("clsEmailLog_8", MsgBoxStyle.OkOnly, CStr(typEmailLogLine._HeaderEmailAndExportType))
                        CreateEmail = False

                    End If

            End Select

            ' Any False result reaches this step: from a builder, from the empty SalesOrder case
            ' or from the fallback messages. The line is marked CreateEmailFailed with address ID
            ' 0, and the return value becomes the outcome of that update.
            If CreateEmail = False Then
                CreateEmail = clsEmailLogLines.UpdateEmailLogLine_StatusAndGroupStatus(typEmailLogLine.ID, EnumEmailLogDetailStatus.CreateEmailFailed, _typConnection, 0)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the attachments for one log line, choosing the source by the line's run type. Files
    ''' are written under sOutputFolder by the builders that take it. Invoice lines can collect
    ''' several extra files, depending on the consignment defaults and debtor settings. Run types
    ''' without attachment support return an empty list, and so does any exception, because the
    ''' result is replaced by the collected list only at the end of the Try block.
    ''' </summary>
    Public Function GetEmailAttachment(sOutputFolder As String, typEmailLogLines As cls_EmailLogLines) As List(Of System.Net.Mail.Attachment) 'attachments
        ' Initial empty result, returned as is if anything below throws.
        GetEmailAttachment = New List(Of System.Net.Mail.Attachment) 'attachments

        Try

            Dim attachments As New List(Of System.Net.Mail.Attachment) 'attachments
            ' The same TypeID-to-enum mapping that CreateEmail uses, so both methods choose by the
            ' same run type.
            Dim eEmailType As EnumEmailLogDetailRunType = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, _typConnection)
            ' For invoice lines NumField1 is read as the invoice run type. CInt throws on values
            ' beyond the Integer range, and the catch then returns the empty list.
            Dim iInvoiceRunType As Integer = CInt(typEmailLogLines.NumField1)

            Dim bWithinInvoice As Boolean = False
            ' Loaded on the first call in the process and reused afterwards, including by
            ' instances that hold other connections.
            If _typConsignmentDefaults Is Nothing Then
                _typConsignmentDefaults = New clsDefaultValueVar(_typConnection, "CONSIGNMENT")
            End If
            ' Both sides go through Val, so the stored default is compared numerically with the
            ' Yes parameter's ID. bWithinInvoice is True only when they match.
            If Val(_typConsignmentDefaults.GetValue("EMAILPOD_WITHINVOICE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                bWithinInvoice = True
            End If

            ' Inside this block .RefID and .NumField1 are the line's own fields; for invoice lines
            ' RefID is the invoice ID.
            With typEmailLogLines
                Select Case eEmailType

                    Case EnumEmailLogDetailRunType.ConsignmentNote
                        attachments = clsEmail_Consignment.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.Consignment_POD
                        attachments = clsEmail_ConsignmentPOD.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.Invoice
                        ' The invoice document itself comes first. The steps below either add to
                        ' this list or replace it with a list that GetPODInvoiceAttachments
                        ' returns.
                        attachments = clsEmail_Invoice.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                        ' POD files are added for WMS invoices when the EMAILPOD_WITHINVOICE
                        ' default is Yes. GetPODInvoiceAttachments receives the current list and
                        ' its return value replaces it, so the earlier attachments survive only if
                        ' it keeps them.
                        If iInvoiceRunType = eInvoiceRunType.WMS_Invoice And bWithinInvoice = True Then
                            attachments = clsEmail_ConsignmentPOD.GetPODInvoiceAttachments(.RefID, sOutputFolder, attachments, _typConnection, iInvoiceRunType)
                        End If

                        ' The same call for consignment invoices. iInvoiceRunType is compared
                        ' against two different enum members, so at most one of these two POD
                        ' passes runs for a line.
                        If iInvoiceRunType = eInvoiceRunType.Consignment And bWithinInvoice = True Then
                            attachments = clsEmail_ConsignmentPOD.GetPODInvoiceAttachments(.RefID, sOutputFolder, attachments, _typConnection, iInvoiceRunType)
                        End If

                        ' A debtor setting adds a consignment listing for consignment invoices or
                        ' a warehouse attachment for WMS invoices, rendered from the named form.
                        ' sOutputFolder is joined to the file name by plain concatenation, so it
                        ' must already end with a path separator.
                        If clsDebtor.AttachConsignmentListWithInvoiceForEmailing(.RefID, _typConnection) = True Then
                            Dim sFileName As String = ""
                            Dim sFormReferenceName As String = ""
                            ' NumField1 is converted again, this time to the enum, to choose the
                            ' form; it holds the same value as iInvoiceRunType.
                            Dim eRunType As eInvoiceRunType = CType(.NumField1, eInvoiceRunType)

                            Select Case eRunType
                                Case eInvoiceRunType.Consignment
                                    sFormReferenceName = "frmConsignmentInvoice_ConsignmentListing"
                                    ' The file name comes from a language message filled with the
                                    ' invoice number, read through a fresh GetInvoiceDetail
                                    ' lookup.
                                    sFileName = _typConnection.chlHandler.GetMLMessage("ConsignmentInvoice_CosignmentListFileName", clsInvoice.GetInvoiceDetail(.RefID, _typConnection).InvoiceNo)
                                    ' The file is attached only when CreateAttachment reports that
                                    ' it was written.
                                    If clsInvoiceAttachment.CreateAttachment(.RefID, sOutputFolder & sFileName, sFormReferenceName, _typConnection) = True Then
                                        attachments.Add(New System.Net.Mail.Attachment(sOutputFolder & sFileName))
                                    End If

                                Case eInvoiceRunType.WMS_Invoice
                                    sFormReferenceName = "frmWarehouseInvoice_FileAttachment"
                                    sFileName = _typConnection.chlHandler.GetMLMessage("WarehouseInvoice_AttachmentFileName", clsInvoice.GetInvoiceDetail(.RefID, _typConnection).InvoiceNo)
                                    If clsInvoiceAttachment.CreateAttachment(.RefID, sOutputFolder & sFileName, sFormReferenceName, _typConnection) = True Then
                                        attachments.Add(New System.Net.Mail.Attachment(sOutputFolder & sFileName))
                                    End If

                                ' Other invoice run types get no listing file even when the debtor
                                ' setting is on.
                                Case Else
                                    'not supported
                            End Select

                        End If

                        ' An invoice summary is added when the debtor setting asks for it.
                        ' PrintSingleInvoice writes it to sOutputFolder under a message-built
                        ' name, and it is attached only if printing reports success.
                        If clsDebtor.AttachInvoiceSummaryWithInvoiceForEmailing(.RefID, _typConnection) = True Then
                            Dim sFileName = _typConnection.chlHandler.GetMLMessage("InvoiceSummary_AttachmentFileName", clsInvoice.GetInvoiceDetail(.RefID, _typConnection).InvoiceNo)

                            If clsEmail_Invoice.PrintSingleInvoice(.RefID, enumICSFormsReportItem.InvoiceStateSummary, sOutputFolder, sFileName, _typConnection, 0) = True Then
                                attachments.Add(New System.Net.Mail.Attachment(sOutputFolder & sFileName))
                            End If
                        End If

                    Case EnumEmailLogDetailRunType.PurchaseOrder, EnumEmailLogDetailRunType.PurchaseForecast
                        ' Orders and forecasts share the builder here, as they do in CreateEmail.
                        attachments = clsEmail_PurchaseOrder.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.Statement
                        attachments = clsEmail_Statement.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.RemittanceAdvice
                        attachments = clsEmail_RemittanceAdvice.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.PalletLoad
                        attachments = clsEmail_PalletLoad.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.CreditorInvoice
                        attachments = clsEmail_CreditorInvoice.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.SubcontractorPayment
                        attachments = clsEmail_SubcontractorPayment.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.DataWizardReport, EnumEmailLogDetailRunType.DataWizardForm
                        ' These builders are instance classes. Using disposes each one once its
                        ' list has been returned, and the list stays with the caller.
                        Using objEmail As New clsEmail_DataWizard
                            ' This overload takes no output folder, so where these files come from
                            ' is decided inside the builder.
                            attachments = objEmail.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case EnumEmailLogDetailRunType.PreDeliveryConfirmation
                        Using objEmail As New clsEmail_PreDeliveryConfirmation
                            attachments = objEmail.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case EnumEmailLogDetailRunType.PickupNotification
                        Using objEmail As New clsEmail_PickupNotification
                            attachments = objEmail.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case EnumEmailLogDetailRunType.CustomerOrderImportExceptions
                        Using objEmail As New clsEmail_CustomerOrderImportExceptions
                            attachments = objEmail.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case EnumEmailLogDetailRunType.SalesOrder_Quote
                        attachments = clsEmail_SalesOrderQuote.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.ProFormaInvoice_SalesQuote
                        attachments = clsEmail_ProFormaInvoice_SalesQuote.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.ProFormaInvoice_SalesOrder
                        attachments = clsEmail_ProFormaInvoice_SalesOrder.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.StockOrder
                        attachments = clsEmail_StockOrder.GetMailAttachment(sOutputFolder, typEmailLogLines, _typConnection)

                    Case EnumEmailLogDetailRunType.ConsignPreDelivery
                        Using objEmail As New clsEmail_ConsignPreDelivery
                            attachments = objEmail.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert
                        Using objEmail As New clsEmail_ManifestConsignmentNonScannedAlert
                            attachments = objEmail.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case EnumEmailLogDetailRunType.Consignment_AuditLog
                        Using objEmail As New clsEmail_ConsignmentAuditLog
                            attachments = objEmail.GetMailAttachment(typEmailLogLines, _typConnection)
                        End Using

                    Case EnumEmailLogDetailRunType.Consignment_InTransit_Alert
                        Using objEmail As New clsEmail_ConsignmentInTransitAlert
                            ' The in-transit alert builders expose GetMailAttachments (plural)
                            ' rather than GetMailAttachment.
                            attachments = objEmail.GetMailAttachments(typEmailLogLines, _typConnection)
                        End Using

                    Case EnumEmailLogDetailRunType.Consignment_Pickup_InTransit_Alert
                        Using objEmail As New clsEmail_ConsignPickupInTransitAlert
                            attachments = objEmail.GetMailAttachments(typEmailLogLines, _typConnection)
                        End Using

                    ' These types get no attachments here, so the empty list from above is
                    ' returned.
                    Case EnumEmailLogDetailRunType.SalesOrder, EnumEmailLogDetailRunType.SupportNote, EnumEmailLogDetailRunType.RejectedCustomerOrder
                        'not implemented

                    Case Else
                        ' The same EXPORT_MAILING_TYPE check that CreateEmail uses for types
                        ' without their own case. A line sent by the generic builder therefore
                        ' gets its attachments from the generic builder, and when the flag is off
                        ' the list stays empty.
                        If clsParamVar.GetFlag(_typConnection, "EXPORT_MAILING_TYPE", ManageParameters.ReturnTypes.NumField1, typEmailLogLines._HeaderEmailAndExportType, ManageParameters.ReturnTypes.FlagField1, False) = True Then
                            Using objEmail As New clsEmail_Generic
                                ' The generic builder is the only instance builder here that
                                ' receives the output folder.
                                attachments = objEmail.GetMailAttachments(typEmailLogLines, _typConnection, sOutputFolder)
                            End Using
                        End If

                End Select

                ' Runs only when the Select finished without an exception.
                GetEmailAttachment = attachments

            End With

        Catch ex As Exception
            ' Any failure, including one partway through the invoice steps, leaves the empty list
            ' as the result, and files already written stay in the folder.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            GC.Collect()
            GC.Collect()
        End Try

    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set once Dispose has run. The dispose methods in this file release nothing, so a second call
    ''' only sets the flag again.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Stops the finalizer from running, although the class defines none.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Front end for debtor invoices and invoice customer summaries. All four calls tag the header
    ''' with export type ConsignInvoiceCustSummary. Both kinds of line have cases of their own in
    ''' CreateEmail, so that export type does not change which builder runs.
    ''' </summary>
    Public Class Invoice
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls

        ''' <summary>
        ''' Supplied by the constructor and passed to every CreateEmailLog call from this class.
        ''' </summary>
        Private _typConnection As clsConnectionVars

        ''' <summary>
        ''' Queues one invoice line with the invoice number as its reference number.
        ''' </summary>
        Public Function EmailInvoice(ByVal lInvoiceID As Long, Optional sInvoiceNo As String = "") As Boolean
            EmailInvoice = False

            Try
                ' NumField1 is left at 0, and that 0 is what GetEmailAttachment later reads as the
                ' invoice run type for this line.
                EmailInvoice = CreateEmailLog(EnumEmailLogRunType.Invoice, lInvoiceID, _typConnection, EnumEmailLogDetailRunType.Invoice, sInvoiceNo, eEmailAndExportType:=EnumEmailAndExportType.ConsignInvoiceCustSummary)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailInvoice(ByVal lstInvoiceID As List(Of Long)) As Boolean
            EmailInvoice = False

            Try
                ' One header covers every invoice ID in the list, and the lines have empty
                ' reference numbers.
                EmailInvoice = CreateEmailLog(EnumEmailLogRunType.Invoice, lstInvoiceID, _typConnection, EnumEmailLogDetailRunType.Invoice, eEmailAndExportType:=EnumEmailAndExportType.ConsignInvoiceCustSummary)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Same as EmailInvoice but with the ConsignInvoiceCustSummary header and line run types,
        ''' which CreateEmail sends to the customer-summary builder.
        ''' </summary>
        Public Function EmailInvoiceCustSummary(ByVal lInvoiceID As Long, Optional sInvoiceNo As String = "") As Boolean
            EmailInvoiceCustSummary = False

            Try
                ' No case for ConsignInvoiceCustSummary exists in GetEmailAttachment, so these
                ' lines only get attachments if the generic flag for that export type is set.
                EmailInvoiceCustSummary = CreateEmailLog(EnumEmailLogRunType.ConsignInvoiceCustSummary, lInvoiceID, _typConnection, EnumEmailLogDetailRunType.ConsignInvoiceCustSummary, sInvoiceNo, eEmailAndExportType:=EnumEmailAndExportType.ConsignInvoiceCustSummary)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailInvoiceCustSummary(ByVal lstInvoiceID As List(Of Long)) As Boolean
            EmailInvoiceCustSummary = False

            Try
                ' One header with a summary line per invoice ID, each with an empty reference
                ' number.
                EmailInvoiceCustSummary = CreateEmailLog(EnumEmailLogRunType.ConsignInvoiceCustSummary, lstInvoiceID, _typConnection, EnumEmailLogDetailRunType.ConsignInvoiceCustSummary, eEmailAndExportType:=EnumEmailAndExportType.ConsignInvoiceCustSummary)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Same empty dispose pattern as the outer class; it only sets the flag.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' The connection is only stored; nothing is checked or loaded.
        ''' </summary>
        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub


    End Class

    ''' <summary>
    ''' Front end for debtor statements. The debtor is the reference, and the GL period ID goes into
    ''' NumField1.
    ''' </summary>
    Public Class DebtorStatement
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        ''' <summary>
        ''' The period's display text becomes the line's reference number.
        ''' </summary>
        Public Function EmailDebtorStatement(ByVal lDebtorID As Long, ByVal lGLPeriodID As Long, Optional sGLPeriod As String = "") As Boolean
            EmailDebtorStatement = False

            Try
                ' Positional arguments: sGLPeriod fills sReferenceNo and lGLPeriodID fills
                ' lNumfield1.
                EmailDebtorStatement = CreateEmailLog(EnumEmailLogRunType.Statement, lDebtorID, _typConnection, EnumEmailLogDetailRunType.Statement, sGLPeriod, lGLPeriodID)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' The list form leaves reference numbers empty and puts sEmailText on the header as its
        ''' email message. Among the front ends shown, it is the only one that sets a header
        ''' message.
        ''' </summary>
        Public Function EmailDebtorStatement(ByVal lstDebtorID As List(Of Long), ByVal lGLPeriodID As Long, Optional sEmailText As String = "") As Boolean
            EmailDebtorStatement = False

            Try
                ' All debtors in the list share one header and the same GL period in NumField1.
                EmailDebtorStatement = CreateEmailLog(EnumEmailLogRunType.Statement, lstDebtorID, _typConnection, EnumEmailLogDetailRunType.Statement, lNumfield1:=lGLPeriodID, sEmailMessage:=sEmailText)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for consignment notes. The caller's EnumConsignmentEmailType value is stored in
    ''' NumField1 of each line.
    ''' </summary>
    Public Class Consignment
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailConsignment(ByVal lConsignmentID As Long,
                                         ByVal eType As clsEmail_Consignment.EnumConsignmentEmailType, Optional sConsignmentNo As String = "") As Boolean

            EmailConsignment = False

            Try
                ' eType is the sixth positional argument, lNumfield1, widened from the enum to
                ' Long.
                EmailConsignment = CreateEmailLog(EnumEmailLogRunType.Consignment, lConsignmentID, _typConnection, EnumEmailLogDetailRunType.ConsignmentNote, sConsignmentNo, eType)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailConsignment(ByVal typConsignmentID As List(Of Long),
                                         ByVal eType As clsEmail_Consignment.EnumConsignmentEmailType) As Boolean
            EmailConsignment = False

            Try
                ' All consignments share one header and the same email type in NumField1, with
                ' empty reference numbers.
                EmailConsignment = CreateEmailLog(EnumEmailLogRunType.Consignment, typConsignmentID, _typConnection, EnumEmailLogDetailRunType.ConsignmentNote, lNumfield1:=eType)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for proof-of-delivery emails. Both overloads store the fixed value 27 in
    ''' NumField1.
    ''' </summary>
    Public Class ConsignmentPOD
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailConsignmentPOD(ByVal lConsignmentID As Long, Optional sConsignmentNo As String = "") As Boolean

            EmailConsignmentPOD = False

            Try
                ' The consignment number becomes the reference number and 27 fills NumField1
                ' positionally.
                EmailConsignmentPOD = CreateEmailLog(EnumEmailLogRunType.Consignment_POD, lConsignmentID, _typConnection, EnumEmailLogDetailRunType.Consignment_POD, sConsignmentNo, 27)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailConsignmentPOD(ByVal typConsignmentID As List(Of Long)) As Boolean
            EmailConsignmentPOD = False

            Try
                ' One header with a line per consignment, each with NumField1 27 and no reference
                ' number.
                EmailConsignmentPOD = CreateEmailLog(EnumEmailLogRunType.Consignment_POD, typConsignmentID, _typConnection, EnumEmailLogDetailRunType.Consignment_POD, lNumfield1:=27)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for consignment audit-log emails, keyed on a manifest queue entry.
    ''' </summary>
    Public Class ConsignmentAuditLog
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailConsignmentAuditLog(ByVal lManifestQueueID As Long) As Boolean

            EmailConsignmentAuditLog = False
            ' Example: queue ID 1502 gives RefID 1502 and RefNo "1502". The conversion is outside
            ' the Try, but converting a Long to text cannot fail.
            Dim sReferenceNo As String = CStr(lManifestQueueID)

            Try
                ' NumField1 is fixed at 33.
                EmailConsignmentAuditLog = CreateEmailLog(EnumEmailLogRunType.Consignment_AuditLog, lManifestQueueID, _typConnection, EnumEmailLogDetailRunType.Consignment_AuditLog, sReferenceNo, 33)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Both overloads use the ManifestConsignmentNonScannedAlert run types and store 32 in
    ''' NumField1. The single form makes one header and one line; the list form makes one header
    ''' with a line per ID.
    ''' </summary>
    Public Class ManifestNonScannedAlert
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailConsignmentNonScannedAlert(ByVal lManifestID As Long) As Boolean

            EmailConsignmentNonScannedAlert = False

            Try
                ' No reference number is given, so RefNo is empty.
                EmailConsignmentNonScannedAlert = CreateEmailLog(EnumEmailLogRunType.ManifestConsignmentNonScannedAlert, lManifestID, _typConnection, EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert, lNumfield1:=32)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailConsignmentNonScannedAlert(ByVal typConsignmentID As List(Of Long)) As Boolean
            EmailConsignmentNonScannedAlert = False

            Try
                EmailConsignmentNonScannedAlert = CreateEmailLog(EnumEmailLogRunType.ManifestConsignmentNonScannedAlert, typConsignmentID, _typConnection, EnumEmailLogDetailRunType.ManifestConsignmentNonScannedAlert, lNumfield1:=32)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Queues delivery in-transit alerts, gated by the CONSIGNMENT_IN_TRANSIT_ALERT client
    ''' preference and by the receiver having an address for the template's email type. Every entry
    ''' point ends in the single-consignment overload, which writes a separate header and line per
    ''' consignment in its own transaction.
    ''' </summary>
    Public Class ConsignmentInTransitAlert
        Implements IDisposable

        ''' <summary>
        ''' -1 marks the preference as not yet loaded. After the first lookup the ID is cached for
        ''' this instance, so a changed preference is seen only by new instances.
        ''' </summary>
        Private _lClientPref_ConsignmentInTransitAlert As Long = -1
        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        ''' <summary>
        ''' From consignment details the caller has already loaded, selects those whose manifest
        ''' status is the in-transit status and whose line type is Delivery, and queues an alert for
        ''' each. Example: with three details, two of them Delivery lines in transit, at most two
        ''' alerts are queued; a consignment listed twice is queued twice.
        ''' </summary>
        Public Function EmailConsignmentInTransitAlert(ByVal lstConsignmentDetails As List(Of cls_ConsignmentDetails)) As Boolean

            EmailConsignmentInTransitAlert = False

            ' Checked once here so that nothing is looked up when the preference is off; the
            ' single overload checks it again using the cached value.
            If IsClientPref_ConsignmentInTransitAlert() = True Then
                Try
                    ' The in-transit status is found in MANIFEST_STATUS by the value 1 against
                    ' NumField1, and its ID is compared with each detail's ManifestStatusID.
                    Dim lManifestStatusInTransitID As Long = clsParamVar.GetID(_typConnection, "MANIFEST_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)

                    ' And rather than AndAlso, so both comparisons are evaluated for each detail.
                    For Each typDetail As cls_ConsignmentDetails In lstConsignmentDetails.Where(Function(f) f.ManifestStatusID = lManifestStatusInTransitID And f.ManifestLineType = e_ManifestType.Delivery)
                        EmailConsignmentInTransitAlert(typDetail.ConsignmentID)
                    Next

                Catch ex As Exception
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
            End If
        End Function

        ''' <summary>
        ''' Queues alerts for the given IDs without any status or line-type filtering; the single
        ''' overload still applies the receiver-address check.
        ''' </summary>
        Public Function EmailConsignmentInTransitAlert(ByVal lstConsignmentIDs As List(Of Long)) As Boolean

            EmailConsignmentInTransitAlert = False

            If IsClientPref_ConsignmentInTransitAlert() = True Then
                Try
                    For Each lConsignmentID As Long In lstConsignmentIDs
                        EmailConsignmentInTransitAlert(lConsignmentID)
                    Next

                Catch ex As Exception
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
            End If
        End Function

        ''' <summary>
        ''' Loads the distinct delivery consignments on a manifest and queues an alert for each.
        ''' Returns True when the query succeeded, whether or not rows came back or alerts were
        ''' queued; a query error is reported and returns False.
        ''' </summary>
        Public Function EmailManifestConsignmentsInTransitAlert(ByVal lManifestID As Long) As Boolean
            EmailManifestConsignmentsInTransitAlert = False

            If IsClientPref_ConsignmentInTransitAlert() = True Then
                Try
                    Dim sSQL As String = ""

                    ' DISTINCT means a consignment on several delivery lines of the manifest gets
                    ' one alert. Both concatenated values are numeric, a Long and an enum.
                    sSQL = " SELECT DISTINCT ConsignmentID FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID & " AND ManifestType = " & e_ManifestType.Delivery
                    Dim ds As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)

                    Select Case _typConnection.dbcConnector.DatasetIsEmpty(ds)
                        Case DBConnector.TrueFalseErrorType.Error
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                            Exit Function
                        ' False here means rows were found. A True result (no rows) goes to Case
                        ' Else and still ends with a True return.
                        Case DBConnector.TrueFalseErrorType.False

                            For Each dRow As Data.DataRow In ds.Tables(0).Rows
                                ' Implicit conversion of the column value to Long. A DBNull would
                                ' throw, and the catch would end the loop with a False return.
                                Dim lConsignmentID As Long = dRow.Item("ConsignmentID")

                                EmailConsignmentInTransitAlert(lConsignmentID)
                            Next
                            Exit Select

                        Case Else
                    End Select

                    EmailManifestConsignmentsInTransitAlert = True
                Catch ex As Exception
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
            End If
        End Function

        ''' <summary>
        ''' Queues an in-transit alert for one consignment when the preference is on and
        ''' GetReceiverEmail finds at least one address for the receiver, under the receiver email
        ''' type of the Consignment_InTransit_Alert template. Otherwise it returns False without
        ''' writing. NumField1 is fixed at 34.
        ''' </summary>
        Public Function EmailConsignmentInTransitAlert(ByVal lConsignmentID As Long) As Boolean

            EmailConsignmentInTransitAlert = False

            Try
                Dim lReceiverID As Long = 0

                If IsClientPref_ConsignmentInTransitAlert() = True Then
                    ' Loads the consignment only to read its receiver ID.
                    Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, _typConnection, False)
                    lReceiverID = typConsignment.ReceiverID

                    ' The template is fetched only for its ReceiverEmailTypeID, which decides
                    ' which of the receiver's addresses count.
                    Dim typEmailTemplate As cls_EmailDocumentTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_InTransit_Alert, lConsignmentID, _typConnection, False, 0)

                    ' Consignments with no matching receiver address are skipped, so no log line
                    ' exists for them to fail later.
                    If clsEmail.GetReceiverEmail(ReferenceType.SENDERRECEIVER, lReceiverID, typEmailTemplate.ReceiverEmailTypeID, _typConnection).Count > 0 Then
                        EmailConsignmentInTransitAlert = CreateEmailLog(EnumEmailLogRunType.Consignment_InTransit_Alert, lConsignmentID, _typConnection, EnumEmailLogDetailRunType.Consignment_InTransit_Alert,
                                                                        lNumfield1:=34)
                    End If
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Returns whether the cached preference ID equals the Yes ID.
        ''' </summary>
        Public Function IsClientPref_ConsignmentInTransitAlert() As Boolean
            ' A lookup that itself returns -1 is not cached, and it is repeated on the next call.
            If _lClientPref_ConsignmentInTransitAlert = -1 Then _lClientPref_ConsignmentInTransitAlert = clsClientPreferences.GetClientPrefDefaultID("CONSIGNMENT_IN_TRANSIT_ALERT", _typConnection)
            Return _lClientPref_ConsignmentInTransitAlert = clsYesNoVar.Yes(_typConnection)
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Mirror of ConsignmentInTransitAlert for pickups. It filters Pickup manifest lines, checks
    ''' the consignment's sender rather than its receiver, and uses the
    ''' CONSIGNMENT_PICKUP_IN_TRANSIT_ALERT preference, the pickup alert template and run types, and
    ''' 36 in NumField1.
    ''' </summary>
    Public Class ConsignmentPickupInTransitAlert
        Implements IDisposable

        ''' <summary>
        ''' Same -1 not-loaded marker as the delivery class, cached for this instance.
        ''' </summary>
        Private _lClientPref_ConsignmentPickupInTransitAlert As Long = -1
        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailConsignmentPickupInTransitAlert(ByVal lstConsignmentDetails As List(Of cls_ConsignmentDetails)) As Boolean

            EmailConsignmentPickupInTransitAlert = False

            If IsClientPref_ConsignmentPickupInTransitAlert() = True Then
                Try
                    ' The same MANIFEST_STATUS lookup by the value 1 against NumField1 as in the
                    ' delivery version.
                    Dim lManifestStatusInTransitID As Long = clsParamVar.GetID(_typConnection, "MANIFEST_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)

                    For Each typDetail As cls_ConsignmentDetails In lstConsignmentDetails
                        ' Same test as the delivery version, written as a loop with If: the status
                        ' must be the in-transit ID and the line type Pickup.
                        If typDetail.ManifestStatusID = lManifestStatusInTransitID And typDetail.ManifestLineType = e_ManifestType.Pickup Then
                            EmailConsignmentPickupInTransitAlert(typDetail.ConsignmentID)
                        End If
                    Next

                Catch ex As Exception
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
            End If
        End Function

        Public Function EmailConsignmentPickupInTransitAlert(ByVal lstConsignmentIDs As List(Of Long)) As Boolean

            EmailConsignmentPickupInTransitAlert = False

            If IsClientPref_ConsignmentPickupInTransitAlert() = True Then
                Try
                    For Each lConsignmentID As Long In lstConsignmentIDs
                        EmailConsignmentPickupInTransitAlert(lConsignmentID)
                    Next

                Catch ex As Exception
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
            End If
        End Function

        ''' <summary>
        ''' Same flow as EmailManifestConsignmentsInTransitAlert but for pickup lines; it returns
        ''' True after a successful query even when no rows come back.
        ''' </summary>
        Public Function EmailManifestConsignmentPickupsInTransitAlert(ByVal lManifestID As Long) As Boolean
            EmailManifestConsignmentPickupsInTransitAlert = False

            If IsClientPref_ConsignmentPickupInTransitAlert() = True Then
                Try
                    Dim sSQL As String = ""

                    ' DISTINCT gives one alert per consignment even when it has several pickup
                    ' lines on the manifest.
                    sSQL = " SELECT DISTINCT ConsignmentID FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID & " AND ManifestType = " & e_ManifestType.Pickup
                    Dim ds As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)

                    Select Case _typConnection.dbcConnector.DatasetIsEmpty(ds)
                        Case DBConnector.TrueFalseErrorType.Error
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                            Exit Function
                        Case DBConnector.TrueFalseErrorType.False

                            For Each dRow As Data.DataRow In ds.Tables(0).Rows
                                ' The same implicit Long conversion as the delivery version; a
                                ' DBNull ends the loop through the catch.
                                Dim lConsignmentID As Long = dRow.Item("ConsignmentID")
                                EmailConsignmentPickupInTransitAlert(lConsignmentID)
                            Next
                            Exit Select

                        Case Else
                    End Select

                    EmailManifestConsignmentPickupsInTransitAlert = True
                Catch ex As Exception
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
            End If
        End Function

        ''' <summary>
        ''' Looks up the consignment's sender and queues the alert only when at least one sender
        ''' address exists for the pickup template's email type.
        ''' </summary>
        Public Function EmailConsignmentPickupInTransitAlert(ByVal lConsignmentID As Long) As Boolean

            EmailConsignmentPickupInTransitAlert = False

            Try
                Dim lSenderID As Long = 0

                If IsClientPref_ConsignmentPickupInTransitAlert() = True Then
                    Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, _typConnection, False)
                    lSenderID = typConsignment.SenderID

                    Dim typEmailTemplate As cls_EmailDocumentTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_Pickup_InTransit_Alert, lConsignmentID, _typConnection, False, 0)

                    ' The sender, looked up under the SENDERRECEIVER reference type, is the
                    ' recipient checked here.
                    If clsEmail.GetReceiverEmail(ReferenceType.SENDERRECEIVER, lSenderID, typEmailTemplate.ReceiverEmailTypeID, _typConnection).Count > 0 Then
                        EmailConsignmentPickupInTransitAlert = CreateEmailLog(EnumEmailLogRunType.Consignment_Pickup_InTransit_Alert, lConsignmentID, _typConnection, EnumEmailLogDetailRunType.Consignment_Pickup_InTransit_Alert, lNumfield1:=36)
                    End If
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Same caching and comparison as the delivery preference, with its own key.
        ''' </summary>
        Public Function IsClientPref_ConsignmentPickupInTransitAlert() As Boolean
            If _lClientPref_ConsignmentPickupInTransitAlert = -1 Then _lClientPref_ConsignmentPickupInTransitAlert = clsClientPreferences.GetClientPrefDefaultID("CONSIGNMENT_PICKUP_IN_TRANSIT_ALERT", _typConnection)
            Return _lClientPref_ConsignmentPickupInTransitAlert = clsYesNoVar.Yes(_typConnection)
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for emails driven by a document template. The template ID goes into NumField1 and
    ''' the referenced record's ID becomes RefID.
    ''' </summary>
    Public Class DocumentTemplate
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailDocumentTemplate(ByVal lDocumentTemplateID As Long, ByVal lReferenceID As Long) As Boolean
            EmailDocumentTemplate = False

            Try
                ' No reference number is given, so RefNo is empty.
                EmailDocumentTemplate = CreateEmailLog(EnumEmailLogRunType.Document_Template, lReferenceID, _typConnection,
                                                       EnumEmailLogDetailRunType.Document_Template, lNumfield1:=lDocumentTemplateID)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Unlike the other list overloads, this one queues a separate header and line per
        ''' reference by calling the single form, each in its own transaction; a failure does not
        ''' stop the loop.
        ''' </summary>
        Public Function EmailDocumentTemplate(ByVal lDocumentTemplateID As Long, ByVal lstReferenceIDs As List(Of Long)) As Boolean
            EmailDocumentTemplate = False

            Try
                For Each lRefID As Long In lstReferenceIDs
                    EmailDocumentTemplate(lDocumentTemplateID, lRefID)
                Next

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for pickup notifications. Both overloads store the fixed value 28 in NumField1.
    ''' </summary>
    Public Class PickupNotification
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars
        Public Function EmailPickupNotification(ByVal lConsignmentID As Long, Optional sConsignmentNo As String = "") As Boolean
            EmailPickupNotification = False

            Try
                ' The consignment number becomes the reference number and 28 fills NumField1
                ' positionally.
                EmailPickupNotification = CreateEmailLog(EnumEmailLogRunType.PickupNotification, lConsignmentID, _typConnection, EnumEmailLogDetailRunType.PickupNotification, sConsignmentNo, 28)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailPickupNotification(ByVal typConsignmentID As List(Of Long)) As Boolean
            EmailPickupNotification = False

            Try
                EmailPickupNotification = CreateEmailLog(EnumEmailLogRunType.PickupNotification, typConsignmentID, _typConnection, EnumEmailLogDetailRunType.PickupNotification, lNumfield1:=28)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function


        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for remittance advice. There is only a list form: all IDs go under one header,
    ''' with empty reference numbers and both numeric fields 0.
    ''' </summary>
    Public Class Remittance
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailRemittance(ByVal lstRemittanceID As List(Of Long)) As Boolean
            EmailRemittance = False

            Try
                EmailRemittance = CreateEmailLog(EnumEmailLogRunType.Remittance, lstRemittanceID, _typConnection, EnumEmailLogDetailRunType.RemittanceAdvice)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for customer orders. Both overloads tag the header with export type CustomerOrder.
    ''' The CustomerOrder line run type has no case in CreateEmail or GetEmailAttachment, so these
    ''' lines are built and attached through the generic path only when EXPORT_MAILING_TYPE flags
    ''' that export type.
    ''' </summary>
    Public Class CustomerOrder
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        ''' <summary>
        ''' bWithinTxn lets a caller with an open transaction queue the email inside it; the list
        ''' overload always runs its own transaction.
        ''' </summary>
        Public Function EmailCustomerOrder(ByVal lCustomerOrderID As Long, Optional sCustomerOrderNo As String = "", Optional bWithinTxn As Boolean = False) As Boolean

            EmailCustomerOrder = False

            Try
                EmailCustomerOrder = CreateEmailLog(EnumEmailLogRunType.CustomerOrder, lCustomerOrderID, _typConnection, EnumEmailLogDetailRunType.CustomerOrder, sCustomerOrderNo, bWithinTxn:=bWithinTxn, eEmailAndExportType:=EnumEmailAndExportType.CustomerOrder)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailCustomerOrder(ByVal typCustomerOrderID As List(Of Long)) As Boolean
            EmailCustomerOrder = False

            Try
                EmailCustomerOrder = CreateEmailLog(EnumEmailLogRunType.CustomerOrder, typCustomerOrderID, _typConnection, EnumEmailLogDetailRunType.CustomerOrder, eEmailAndExportType:=EnumEmailAndExportType.CustomerOrder)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for cancelled customer orders. No export type is passed, so the header keeps the
    ''' -1 default, and dispatch uses the CustomerOrderCancelled case.
    ''' </summary>
    Public Class CustomerOrderCancelled
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailCustomerOrderCancelled(ByVal lCustomerOrderID As Long, Optional sCustomerOrderNo As String = "") As Boolean

            EmailCustomerOrderCancelled = False

            Try
                EmailCustomerOrderCancelled = CreateEmailLog(EnumEmailLogRunType.CustomerOrderCancelled, lCustomerOrderID, _typConnection, EnumEmailLogDetailRunType.CustomerOrderCancelled, sCustomerOrderNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailCustomerOrderCancelled(ByVal typCustomerOrderID As List(Of Long)) As Boolean
            EmailCustomerOrderCancelled = False

            Try
                EmailCustomerOrderCancelled = CreateEmailLog(EnumEmailLogRunType.CustomerOrderCancelled, typCustomerOrderID, _typConnection, EnumEmailLogDetailRunType.CustomerOrderCancelled)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for customer-order import exceptions. The scheduled task ID is the reference and
    ''' the task description the reference number.
    ''' </summary>
    Public Class SendCOImportExceptions
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailCOImportExceptions(ByVal lScheduledTaskID As Long,
                                                Optional sTaskDescription As String = "") As Boolean
            EmailCOImportExceptions = False

            Try
                EmailCOImportExceptions = CreateEmailLog(EnumEmailLogRunType.CustomerOrderImportExceptions, lScheduledTaskID, _typConnection, EnumEmailLogDetailRunType.CustomerOrderImportExceptions, sTaskDescription)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for support note reminders; support note lines get no attachments in
    ''' GetEmailAttachment.
    ''' </summary>
    Public Class SupportNote
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        ''' <summary>
        ''' The note is the reference. The Overdue enum value goes in NumField1, the task ID in
        ''' NumField2 and the prepared body in EmailBody, filled positionally.
        ''' </summary>
        Public Function EmailSupportReminder(ByVal lSupportNoteID As Long, ByVal lSupportTaskID As Long, ByVal sSupportNoteNo As String, Optional sEmailBody As String = "") As Boolean

            EmailSupportReminder = False

            Try
                Dim iType As EnumSupportNoteEmailType = EnumSupportNoteEmailType.Overdue
                EmailSupportReminder = CreateEmailLog(EnumEmailLogRunType.SupportNote, lSupportNoteID, _typConnection, EnumEmailLogDetailRunType.SupportNote, sSupportNoteNo, iType, lSupportTaskID, sEmailBody)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for purchase orders, which share their builder with purchase forecasts in
    ''' CreateEmail and GetEmailAttachment.
    ''' </summary>
    Public Class PurchaseOrder
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailPurchaseOrder(ByVal lPurchaseOrderID As Long, Optional sPurchaseOrderNo As String = "") As Boolean
            EmailPurchaseOrder = False

            Try
                EmailPurchaseOrder = CreateEmailLog(EnumEmailLogRunType.PurchaseOrder, lPurchaseOrderID, _typConnection, EnumEmailLogDetailRunType.PurchaseOrder, sPurchaseOrderNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailPurchaseOrder(ByVal typPurchaseOrderID As List(Of Long)) As Boolean
            EmailPurchaseOrder = False

            Try
                EmailPurchaseOrder = CreateEmailLog(EnumEmailLogRunType.PurchaseOrder, typPurchaseOrderID, _typConnection, EnumEmailLogDetailRunType.PurchaseOrder)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for purchase forecasts. Only the run types differ from PurchaseOrder; the rest of
    ''' the call is the same.
    ''' </summary>
    Public Class PurchaseForecast
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailPurchaseForecast(ByVal lPurchaseOrderID As Long, Optional sPurchaseOrderNo As String = "") As Boolean
            EmailPurchaseForecast = False

            Try
                EmailPurchaseForecast = CreateEmailLog(EnumEmailLogRunType.PurchaseForecast, lPurchaseOrderID, _typConnection, EnumEmailLogDetailRunType.PurchaseForecast, sPurchaseOrderNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailPurchaseForecast(ByVal typPurchaseOrderID As List(Of Long)) As Boolean
            EmailPurchaseForecast = False

            Try
                EmailPurchaseForecast = CreateEmailLog(EnumEmailLogRunType.PurchaseForecast, typPurchaseOrderID, _typConnection, EnumEmailLogDetailRunType.PurchaseForecast)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for purchase credits. PurchaseCredit has no case in CreateEmail or
    ''' GetEmailAttachment, so these lines depend on the generic path for export type
    ''' PurchaseCredit. The charged setting goes into NumField1.
    ''' </summary>
    Public Class PurchaseCredit
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        ''' <summary>
        ''' Nothing as the default of an enum parameter is that enum's zero value, so both overloads
        ''' default iCharged to 0.
        ''' </summary>
        Public Function EmailPurchaseCredit(ByVal lPurchaseCreditID As Long, Optional sPurchaseCreditNo As String = "", Optional iCharged As ePurchaseCreditCharged = Nothing) As Boolean

            EmailPurchaseCredit = False

            Try
                EmailPurchaseCredit = CreateEmailLog(EnumEmailLogRunType.PurchaseCredit, lPurchaseCreditID, _typConnection, EnumEmailLogDetailRunType.PurchaseCredit, sPurchaseCreditNo, iCharged, eEmailAndExportType:=EnumEmailAndExportType.PurchaseCredit)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailPurchaseCredit(ByVal typPurchaseCreditID As List(Of Long), Optional iCharged As ePurchaseCreditCharged = 0) As Boolean
            EmailPurchaseCredit = False

            Try
                ' One header for all the credits, with the same charged value on every line.
                EmailPurchaseCredit = CreateEmailLog(EnumEmailLogRunType.PurchaseCredit, typPurchaseCreditID, _typConnection, EnumEmailLogDetailRunType.PurchaseCredit, lNumfield1:=iCharged, eEmailAndExportType:=EnumEmailAndExportType.PurchaseCredit)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function


        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for pallet loads. There is only a list form, which writes one header with a line
    ''' per pallet load and no reference numbers.
    ''' </summary>
    Public Class PalletLoad
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailPalletLoad(ByVal lstPalletLoadID As List(Of Long)) As Boolean
            EmailPalletLoad = False

            Try
                EmailPalletLoad = CreateEmailLog(EnumEmailLogRunType.PalletLoad, lstPalletLoadID, _typConnection, EnumEmailLogDetailRunType.PalletLoad)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for CRM note reminders. The note ID is the reference and the transaction number
    ''' the reference number.
    ''' </summary>
    Public Class CRM_Notes
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailCRMReminder(ByVal lCRM_Notes As Long, Optional sCRM_TxnNo As String = "") As Boolean
            EmailCRMReminder = False

            Try
                EmailCRMReminder = CreateEmailLog(EnumEmailLogRunType.CRM_Notes, lCRM_Notes, _typConnection, EnumEmailLogDetailRunType.CRM_Notes, sCRM_TxnNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for creditor invoices. The invoice number becomes the reference number in the
    ''' single form; the list form leaves it empty.
    ''' </summary>
    Public Class CreditorInvoices
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailCreditorInvoice(ByVal lCreditorInvoiceID As Long, Optional sInvoiceNo As String = "") As Boolean
            EmailCreditorInvoice = False

            Try
                EmailCreditorInvoice = CreateEmailLog(EnumEmailLogRunType.CreditorInvoice, lCreditorInvoiceID, _typConnection, EnumEmailLogDetailRunType.CreditorInvoice, sInvoiceNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailCreditorInvoice(ByVal typCreditorInvoice As List(Of Long)) As Boolean
            EmailCreditorInvoice = False

            Try
                EmailCreditorInvoice = CreateEmailLog(EnumEmailLogRunType.CreditorInvoice, typCreditorInvoice, _typConnection, EnumEmailLogDetailRunType.CreditorInvoice)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for subcontractor payments. The payment number becomes the reference number in the
    ''' single form; the list form leaves it empty.
    ''' </summary>
    Public Class SubcontractorPayments
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailSubcontractorPayment(ByVal lPaymentID As Long, Optional sPaymentNo As String = "") As Boolean
            EmailSubcontractorPayment = False

            Try
                EmailSubcontractorPayment = CreateEmailLog(EnumEmailLogRunType.SubcontractorPayment, lPaymentID, _typConnection, EnumEmailLogDetailRunType.SubcontractorPayment, sPaymentNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailSubcontractorPayment(ByVal typPayments As List(Of Long)) As Boolean
            EmailSubcontractorPayment = False

            Try
                EmailSubcontractorPayment = CreateEmailLog(EnumEmailLogRunType.SubcontractorPayment, typPayments, _typConnection, EnumEmailLogDetailRunType.SubcontractorPayment)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for Data Wizard reports and forms, each queued with a chosen attachment file type.
    ''' Each overload accepts only its own header run type; any other value exits with False and
    ''' queues nothing.
    ''' </summary>
    Public Class DataWizard
        Implements IDisposable

        Private _typConnection As clsConnectionVars
        Private disposedValue As Boolean ' To detect redundant calls

        Public Sub New(ByVal typConnection As clsConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Function EmailDataWizardDocument(ByVal typReport As cls_DWZ_Report, ByVal eEmailLogHeaderRunType As EnumEmailLogRunType) As Boolean
            EmailDataWizardDocument = False

            Try
                Dim lAttachmentFileTypeID As Long = 0
                Dim sOutputType As String = ""

                Select Case eEmailLogHeaderRunType
                    Case EnumEmailLogRunType.DataWizard_Report
                        ' The output type code is read from the report's task schedule
                        ' configuration and trimmed before the lookup, so surrounding spaces in
                        ' the configured value do not stop the Code match.
                        sOutputType = typReport._TaskSchedule.GetConfigValue("DATAWIZARDREPORT_OUTPUT_TYPE").Trim
                        ' The matched EMAIL_ATTACH_FILE_TYPE parameter's NumField1 becomes the
                        ' line's NumField1.
                        lAttachmentFileTypeID = clsParamVar.GetClass(_typConnection, "EMAIL_ATTACH_FILE_TYPE", ManageParameters.ReturnTypes.Code, sOutputType, False).NumField1

                        ' The report name becomes the reference number, and the caller's run type
                        ' is passed through as the header run type.
                        EmailDataWizardDocument = CreateEmailLog(eEmailLogHeaderRunType, typReport.ID, _typConnection, EnumEmailLogDetailRunType.DataWizardReport, typReport.Name, lAttachmentFileTypeID)

                    Case Else
                        Exit Function
                End Select

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailDataWizardDocument(ByVal typForm As cls_DWZ_Form, ByVal eEmailLogHeaderRunType As EnumEmailLogRunType) As Boolean
            EmailDataWizardDocument = False

            Try
                Dim lAttachmentFileTypeID As Long = 0
                Dim sOutputType As String = ""

                Select Case eEmailLogHeaderRunType
                    Case EnumEmailLogRunType.DataWizard_Form
                        sOutputType = typForm._TaskSchedule.GetConfigValue("DATAWIZARDFORM_OUTPUT_TYPE").Trim
                        ' The same file-type lookup as for reports, using the form's
                        ' DATAWIZARDFORM_OUTPUT_TYPE setting.
                        lAttachmentFileTypeID = clsParamVar.GetClass(_typConnection, "EMAIL_ATTACH_FILE_TYPE", ManageParameters.ReturnTypes.Code, sOutputType, False).NumField1

                        EmailDataWizardDocument = CreateEmailLog(eEmailLogHeaderRunType, typForm.ID, _typConnection, EnumEmailLogDetailRunType.DataWizardForm, typForm.Name, lAttachmentFileTypeID)

                    Case Else
                        Exit Function
                End Select

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                End If
            End If
            disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Front end for pre-delivery confirmations. It accepts only the PreDeliveryConfirmation header
    ''' run type and exits with False for any other value.
    ''' </summary>
    Public Class PreDeliveryConfirmation
        Implements IDisposable

        Private _typConnection As clsConnectionVars
        Private disposedValue As Boolean ' To detect redundant calls

        Public Sub New(ByVal typConnection As clsConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Function EmailPreDeliveryConfirmation(ByVal typPreDelConfirm As cls_TMS_PreDeliveryConfirmation, ByVal eEmailLogHeaderRunType As EnumEmailLogRunType) As Boolean
            EmailPreDeliveryConfirmation = False

            Try
                Dim lAttachmentFileTypeID As Long = 0

                Select Case eEmailLogHeaderRunType
                    Case EnumEmailLogRunType.PreDeliveryConfirmation

                        ' lAttachmentFileTypeID is not changed after its declaration, so NumField1
                        ' is stored as 0; the sender/receiver code becomes the reference number.
                        EmailPreDeliveryConfirmation = CreateEmailLog(eEmailLogHeaderRunType, typPreDelConfirm.ID, _typConnection, EnumEmailLogDetailRunType.PreDeliveryConfirmation,
                                                                      typPreDelConfirm._SenderReceiverCode, lAttachmentFileTypeID)

                    Case Else
                        Exit Function
                End Select

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Front end for consignment pre-delivery notices, which can be queued inside a caller's
    ''' transaction.
    ''' </summary>
    Public Class ConsignPreDelivery
        Implements IDisposable

        Private _typConnection As clsConnectionVars
        Private disposedValue As Boolean ' To detect redundant calls

        Public Sub New(ByVal typConnection As clsConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Function EmailPConsignPreDelivery(ByVal typConsignPreDeliv As cls_TMS_CNPreDelivery, Optional bWithinTxn As Boolean = False) As Boolean
            EmailPConsignPreDelivery = False

            Try
                Dim sSenderCode As String = ""
                ' sSenderCode starts empty and is handed to GetDetail together with the
                ' SenderReceiverID and the table and column names. Whatever it holds afterwards
                ' becomes the line's reference number.
                clsCommonFunctions.GetDetail(typConsignPreDeliv.SenderReceiverID, sSenderCode, "", AdvancedTextBox.eSearchField.Code,
                                             "SenderReceiver", "Code", "Name", True, "SenderReceiverID", _typConnection.chlHandler, "")


                ' bWithinTxn is passed through, so this insert can join a transaction the caller
                ' already has open.
                EmailPConsignPreDelivery = CreateEmailLog(EnumEmailLogRunType.ConsignPreDelivery, typConsignPreDeliv.ID, _typConnection,
                                                          EnumEmailLogDetailRunType.ConsignPreDelivery, sSenderCode, bWithinTxn:=bWithinTxn)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Front end for sales order quotes; the quote number becomes the reference number.
    ''' </summary>
    Public Class SalesOrder_Quote
        Implements IDisposable

        Private _typConnection As clsConnectionVars
        Private disposedValue As Boolean ' To detect redundant calls

        Public Sub New(ByVal typConnection As clsConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Function EmailSalesOrder_Quote(ByVal lSalesOrderQuoteID As Long, Optional sQuoteNo As String = "") As Boolean
            EmailSalesOrder_Quote = False

            Try
                EmailSalesOrder_Quote = CreateEmailLog(EnumEmailLogRunType.SalesOrder_Quote, lSalesOrderQuoteID, _typConnection, EnumEmailLogDetailRunType.SalesOrder_Quote, sQuoteNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub


    End Class

    ''' <summary>
    ''' Front end for pro-forma invoices raised from sales quotes; the quote number becomes the
    ''' reference number.
    ''' </summary>
    Public Class ProFormaInvoice_SalesQuote
        Implements IDisposable

        Private _typConnection As clsConnectionVars
        Private disposedValue As Boolean ' To detect redundant calls

        Public Sub New(ByVal typConnection As clsConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Function EmailProFormaInvoice_SalesQuote(ByVal lSalesOrderQuoteID As Long, Optional sQuoteNo As String = "") As Boolean
            EmailProFormaInvoice_SalesQuote = False

            Try
                EmailProFormaInvoice_SalesQuote = CreateEmailLog(EnumEmailLogRunType.ProFormaInvoice_SalesQuote, lSalesOrderQuoteID, _typConnection, EnumEmailLogDetailRunType.ProFormaInvoice_SalesQuote, sQuoteNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Front end for pro-forma invoices raised from sales orders; the order number becomes the
    ''' reference number.
    ''' </summary>
    Public Class ProFormaInvoice_SalesOrder
        Implements IDisposable

        Private _typConnection As clsConnectionVars
        Private disposedValue As Boolean ' To detect redundant calls

        Public Sub New(ByVal typConnection As clsConnectionVars)
            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Function EmailProFormaInvoice_SalesOrder(ByVal lSalesOrderID As Long, Optional sOrderNo As String = "") As Boolean
            EmailProFormaInvoice_SalesOrder = False

            Try
                EmailProFormaInvoice_SalesOrder = CreateEmailLog(EnumEmailLogRunType.ProFormaInvoice_SalesOrder, lSalesOrderID, _typConnection, EnumEmailLogDetailRunType.ProFormaInvoice_SalesOrder, sOrderNo)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Front end for rejected customer orders. It writes the header and line directly in an
    ''' explicit transaction instead of through CreateEmailLog.
    ''' </summary>
    Public Class RejectedCustomerOrder
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        ''' <summary>
        ''' The line refers to the customer: RefID and NumField2 both hold the customer ID,
        ''' NumField1 holds the product ID, and the three text fields hold the order reference,
        ''' customer reference and file name. No SMS-log SQL is added and no export type is assigned
        ''' to the header. Returns True only after a successful commit.
        ''' </summary>
        Public Function EmailRejectedOrder(ByVal typOrder As cls_CustomerOrder, ByVal sFileName As String, ByVal lProductID As Long) As Boolean

            Try
                Dim sSQL As String = ""
                Dim lRunTypeID As Long
                Dim typHeader As New cls_EmailLogHeader
                Dim typLine As New cls_EmailLogLines

                ' Unlike CreateEmailLog, the run type is not checked for a 0 ID before it is used.
                lRunTypeID = Val(clsEmailLogRunTypeVar.GetValue(EnumEmailLogRunType.RejectedCustomerOrder, _typConnection, ManageParameters.ReturnTypes.ID))
                typHeader.RunningTypeID = lRunTypeID
                typHeader.StatusID = Val(clsEmailLogHeaderStatusVar.GetValue(EnumEmailLogStatus.Pending, _typConnection, ManageParameters.ReturnTypes.ID))
                typHeader.CreateByID = _typConnection.chlHandler.UserID
                typHeader.LastUserID = _typConnection.chlHandler.UserID

                typLine.LastUserID = _typConnection.chlHandler.UserID
                typLine.RefID = typOrder.CustomerID
                typLine.RefNo = typOrder.Reference
                typLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Created, _typConnection, ManageParameters.ReturnTypes.ID)
                typLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Created, _typConnection, ManageParameters.ReturnTypes.ID)
                typLine.TypeID = Val(clsEmailLogDetailRunTypeVar.GetValue(EnumEmailLogDetailRunType.RejectedCustomerOrder, _typConnection, ManageParameters.ReturnTypes.ID))
                typLine.NumField1 = lProductID
                typLine.NumField2 = typOrder.CustomerID
                typLine.TextField1 = typOrder.Reference
                typLine.TextField2 = typOrder.CustomerReference
                typLine.TextField3 = sFileName


                ' Each later step runs only while bPass is True, so the first failure skips the
                ' remaining steps and leads to the rollback.
                Dim bPass As Boolean = _typConnection.dbcConnector.BeginTransaction

                'header
                If bPass = True Then

                    ' This batch declares only the running-number variable. The header ID is not
                    ' captured in SQL; it is read from the connector afterwards.
                    sSQL &= "DECLARE @RunningNo AS Varchar(50) " & vbNewLine
                    sSQL &= " SET @RunningNo = (" & clsCommonFunctions.GenerateNumber("EMAIL_LOG_HEADER", _typConnection, "", "", False, "", 0, False) & ")"
                    sSQL &= clsEmailLogHeader.GetSQL_Insert_EmailLogHeader(typHeader, _typConnection, "@RunningNo")

                    bPass = _typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If bPass = True Then
                    ' Identity is read before any other statement runs on the connector, and its
                    ' value is written into the line's HeaderID. Because the ID is set directly,
                    ' the header-variable argument below is empty.
                    typHeader.ID = _typConnection.dbcConnector.Identity
                    typLine.HeaderID = typHeader.ID
                    sSQL = clsEmailLogLines.GetSQL_Insert_EmailLogLines(typLine, _typConnection, "")
                    bPass = _typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If bPass = True Then
                    ' A commit failure is treated like any earlier failure and leads to the
                    ' rollback below.
                    bPass = _typConnection.dbcConnector.CommitTransaction
                End If

                ' Rollback and error reporting cover a failed begin, header insert, line insert or
                ' commit in the same way; the exception reported is whatever the connector last
                ' stored.
                If bPass = False Then
                    _typConnection.dbcConnector.RollbackTransaction()
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                Return bPass
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            ' Reached only after a caught exception, since the Try block returns on every other
            ' path.
            Return False

        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Front end for stock orders. No reference number is passed, and the single form can join the
    ''' caller's transaction through bWithinTxn.
    ''' </summary>
    Public Class StockOrder
        Implements IDisposable

        Private disposedValue As Boolean ' To detect redundant calls
        Private _typConnection As clsConnectionVars

        Public Function EmailStockOrder(ByVal lStockOrderID As Long, Optional bWithinTxn As Boolean = False) As Boolean
            EmailStockOrder = False

            Try
                EmailStockOrder = CreateEmailLog(EnumEmailLogRunType.StockOrder, lStockOrderID, _typConnection, EnumEmailLogDetailRunType.StockOrder, bWithinTxn:=bWithinTxn)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Function EmailStockOrder(ByVal typStockOrderID As List(Of Long)) As Boolean
            EmailStockOrder = False

            Try
                ' One header for all stock orders in the list, run in its own transaction.
                EmailStockOrder = CreateEmailLog(EnumEmailLogRunType.StockOrder, typStockOrderID, _typConnection, EnumEmailLogDetailRunType.StockOrder)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal typConnection As clsConnectionVars)

            Try
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

End Class
