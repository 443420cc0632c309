' Reads, creates, edits and cancels prompt payments stored in FMS_PromptPayment, building SQL text
' and running it through the connector held by the caller's clsConnectionVars. Insert and update
' share one chain inside a single transaction: the address is saved, then the header row, then
' distribution and detail lines, then the withholding-tax and Thai-tax pieces when that module is
' installed, then adjustments, then the cheque register row. A step runs only while every earlier
' step returned True, so the first failure skips the rest and ends in a rollback. Reads go from
' GetFMS_PromptPayment by ID to the clause overload, then GetSQL_FMS_PromptPayment, then
' Populate_FMS_PromptPayment; detail collections are added only on request. Cancelling marks the
' payment Cancelled, or, when it was already distributed, marks it Corrected and inserts a
' reversing Correcting payment with negated amounts in the same transaction.
Imports AdvancedTextBox
Imports DBConnector
Imports ManageParameters
Imports CentralHandlerLibrary
Imports ICS_Security
Imports ICS_Enums
Imports CommonLibrary
''' <summary>
''' Nearly all logic is in Shared methods that take the connection as a parameter; GetDetails (the
''' iGetDetails lookup) and Dispose are the only instance members.
''' </summary>
Public Class clsPromptPayment
    Implements IDisposable, iGetDetails
#Region "Variables"
    Private Shared _lAutoChequeTypeID As Long

    ''' <summary>
    ''' Defaults for the "CREDITOR_PAYMENT" group, created on the first detailed read in
    ''' GetFMS_PromptPayment. Because the field is Shared, every later call reuses it, even a call
    ''' made with a different typConnection.
    ''' </summary>
    Private Shared _typPaymentDefaults As clsDefaultValueVar
#End Region

#Region "Populate / Update / Insert FMS CreditorPayment"
    ''' <summary>
    ''' Copies row lRow (0 by default) of the first table into a new cls_FMS_PromptPayment.
    ''' DatasetIsEmpty gives 0 for rows present and -1 for an error; any other result (an empty set)
    ''' skips both branches and returns the unfilled object. Callers such as CancelPayment read an
    ''' ID of 0 as "not found".
    ''' </summary>
    Public Shared Function Populate_FMS_PromptPayment(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars, _
                                    Optional lRow As Long = 0) As cls_FMS_PromptPayment
        Dim typFMS_PromptPayment As New cls_FMS_PromptPayment

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case 0 ' Not Empty
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' Non-date columns are cast directly, so a NULL in any of them throws, is
                        ' reported by the Catch below, and a partly filled object is returned.
                        typFMS_PromptPayment.ID = CType(.Item("ID"), Long)
                        typFMS_PromptPayment.PaymentNo = .Item("PaymentNo").ToString
                        typFMS_PromptPayment.PayeeName = .Item("PayeeName").ToString
                        typFMS_PromptPayment.AddressID = CType(.Item("AddressID"), Long)
                        typFMS_PromptPayment.ChequeID = CType(.Item("ChequeID"), Long)
                        typFMS_PromptPayment.StatusID = CType(.Item("StatusID"), Long)
                        typFMS_PromptPayment.EnteredByID = CType(.Item("EnteredByID"), Long)
                        ' The three date columns are checked for NULL first, so a NULL leaves the
                        ' property at whatever value the new object already had.
                        If IsDBNull(.Item("DateEntered")) = False Then _
                         typFMS_PromptPayment.DateEntered = CType(.Item("DateEntered"), Date)
                        If IsDBNull(.Item("LastUpdated")) = False Then _
                         typFMS_PromptPayment.LastUpdated = CType(.Item("LastUpdated"), Date)
                        typFMS_PromptPayment.LastUserID = CType(.Item("LastUserID"), Long)
                        typFMS_PromptPayment.BankAccountID = CType(.Item("BankAccountID"), Long)
                        typFMS_PromptPayment.Amount = CType(.Item("Amount"), Double)
                        typFMS_PromptPayment.PaymentMethodID = CType(.Item("PaymentMethodID"), Long)
                        typFMS_PromptPayment.Notes = .Item("Notes").ToString
                        typFMS_PromptPayment.PaymentRef = .Item("PaymentRef").ToString
                        If IsDBNull(.Item("PaymentDate")) = False Then _
                         typFMS_PromptPayment.PaymentDate = CType(.Item("PaymentDate"), Date)
                        typFMS_PromptPayment.GLPeriodID = CType(.Item("GLPeriodID"), Long)
                        typFMS_PromptPayment.ReconciliatedFlag = CType(.Item("ReconciliatedFlag"), Integer)
                        typFMS_PromptPayment.DistributedFlag = CType(.Item("DistributedFlag"), Integer)
                        typFMS_PromptPayment.DoNotApplyTax = CType(.Item("DoNotApplyTax"), YesNoType)
                        ' Snapshot of the loaded payment date. It is taken after PaymentDate is
                        ' set, so it holds the stored value, or the unset default when the column
                        ' was NULL.
                        typFMS_PromptPayment._OrigPaymentDate = typFMS_PromptPayment.PaymentDate
                        typFMS_PromptPayment.DDEFT_BankAccountName = CType(.Item("DDEFT_BankAccountName"), String)
                        typFMS_PromptPayment.DDEFTBSB = CType(.Item("DDEFTBSB"), String)
                        typFMS_PromptPayment.DDEFTAccountNo = CType(.Item("DDEFTAccountNo"), String)
                        ' The column is spelled DDEFTLodgementReference and the property
                        ' DDEFTLodgmentReference. The insert, update and select builders below use
                        ' the same column spelling.
                        typFMS_PromptPayment.DDEFTLodgmentReference = CType(.Item("DDEFTLodgementReference"), String)
                        typFMS_PromptPayment.ABAFileCreatedFlag = CType(.Item("ABA_FILE_CreatedFlag"), YesNoType)
                        typFMS_PromptPayment.TaxID = CType(.Item("TaxID"), String)
                        typFMS_PromptPayment.CompBranch = CType(.Item("CompBranch"), String)
                        typFMS_PromptPayment.WarehouseID = CType(.Item("WarehouseID"), Long)
                        typFMS_PromptPayment.DepositID = CType(.Item("DepositID"), Long)
                    End With

                Case -1 ' Error
                    ' On a read error the connector's stored exception is reported, and the blank
                    ' object is still returned.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_PromptPayment
    End Function
    ''' <summary>
    ''' Saves an edited payment in one transaction and returns True only when the commit succeeds.
    ''' Cheques are handled in two steps: RollbackChequeStatus first frees every register row linked
    ''' to this payment, then CommitCheque near the end marks the chosen cheque as Used. For
    ''' example, if payment 42 used cheque 7 and now uses cheque 9, cheque 7 goes back to Available
    ''' and cheque 9 becomes Used with PromptPaymentID 42. If the cheque did not change, the same
    ''' row is freed and then marked again.
    ''' </summary>
    Public Shared Function UpdateFMS_PromptPayment(ByVal typFMS_PromptPayment As cls_FMS_PromptPayment, typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False

        Try
            ' The transaction begins before any write, so the address save and every later
            ' statement commit or roll back together. If it cannot start, False is returned and
            ' nothing has been written.
            Dim strSQL As String = ""
            '-------------- BeginTransaction ------------------------
            If typConnection.dbcConnector.BeginTransaction = False Then Return False
            '--------------------------------------------------------

            ' Save Address
            typFMS_PromptPayment.AddressID = clsAddress.SaveAddress(typFMS_PromptPayment.Address, typConnection)
            ' SaveAddress returns the address ID, and any value above -1 (including 0) counts as
            ' success. The ID is stored on the object before the header SQL is built, so the row
            ' points at the saved address.
            If typFMS_PromptPayment.AddressID > -1 Then bOK = True

            ' Update FMS_PromptPayment
            If bOK = True Then
                ' The update SQL keeps EnteredByID and DateEntered unchanged and stamps
                ' LastUpdated with the server time.
                strSQL = GetSQL_Update_FMS_PromptPayment(typFMS_PromptPayment, typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' reset Cheque if payment edited was using the cheque
            If bOK Then
                ' This clears the link on every register row that currently points at this payment
                ' ID, whether or not the cheque changed. CommitCheque below sets the link again
                ' for the current ChequeID.
                bOK = RollbackChequeStatus(typFMS_PromptPayment.ID, typConnection)
            End If

            ' Update details - Distribution
            If bOK Then
                ' Distribution lines and then detail lines receive the whole payment object, so
                ' both read the payment's ID and their collections from it.
                bOK = clsPromptPaymentDist.SavePromptPaymentDistLines(typFMS_PromptPayment, typConnection)
            End If

            ' Update Prompt Payment Detail Lines
            If bOK Then
                bOK = clsPromptPaymentLine.SavePromptPaymentLines(typFMS_PromptPayment, typConnection)
            End If

            With typFMS_PromptPayment
                ' Withholding-tax forms, withholding-tax entries and Thai tax details are touched
                ' only when the WithholdingTax module is installed. Without the module, the whole
                ' block is skipped and bOK is carried through unchanged.
                If clsModulesInstalled.IsModuleInst(enumICSModules.WithholdingTax, typConnection, False) = True Then
                    If bOK Then
                        ' The _WasWithholdingTax flag is set by GetFMS_PromptPayment when a form
                        ' existed at load time. Now 1 and before 1 updates the form; now 1 and
                        ' before not 1 inserts one; now not 1 and before 1 deletes the old form;
                        ' neither does nothing.
                        If ._IsWithholdingTax = 1 Then
                            If ._WasWithholdingTax = 1 Then
                                ' update WTAX form
                                bOK = clsWithholdingTaxForm.UpdateFMS_WithholdingTaxForm(.WithholdingTaxForm, typConnection)
                            Else
                                ' add new WTAX form
                                bOK = clsWithholdingTaxForm.InsertFMS_WithholdingTaxForm(.WithholdingTaxForm, typConnection)
                            End If
                        ElseIf ._WasWithholdingTax = 1 Then
                            ' delete previous wtax form
                            bOK = clsWithholdingTaxForm.DeleteWithholdingTaxForm(.ID, eWTReferenceType.Prompt_Payment, typConnection)
                        End If
                    End If

                    ' withholding Tax
                    If bOK Then
                        ' Called in every case with a Boolean of _IsWithholdingTax = 1, so it also
                        ' runs when the payment no longer withholds tax.
                        bOK = clsWithholdingTax.SaveWithholdingTax(._IsWithholdingTax = 1, .ID, eWTReferenceType.Prompt_Payment, .WithholdingTax, typConnection)
                    End If

                    If bOK Then
                        ' this section handles the TAX % and Code from CRTX
                        bOK = clsThaiTax_Detail.SaveThaiTaxDetail_PromptPayment(typFMS_PromptPayment, typConnection)
                    End If
                End If

                ' Save adjustments
                If bOK Then
                    ' Adjustments are saved whether or not the withholding-tax module is
                    ' installed.
                    bOK = clsPaymentAdjustments.SaveAdjustments(.ID, ePaymentAdjustmentRefType.Prompt_Payment, .Adjustments, typConnection)
                End If
            End With

            ' Not applies to the comparison, so this reads as ChequeID > 0. A payment with
            ' ChequeID 0, or a negative value, writes nothing to the register here.
            If bOK And Not typFMS_PromptPayment.ChequeID <= 0 Then
                bOK = CommitCheque(typFMS_PromptPayment, typConnection)
            End If

            '-------------- CommitTransaction ----------------------
            If bOK Then
                ' Commit is attempted only when every step succeeded. A failed commit leaves bOK
                ' False and falls into the rollback below.
                bOK = typConnection.dbcConnector.CommitTransaction
            End If
            '--------------------------------------------------------

            If bOK = False Then
                ' Rollback runs on any failure. The connector's exception is reported only if one
                ' is held, because failing callees usually report their own errors.
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Creates a new payment in one transaction and returns True only when the commit succeeds. The
    ''' order of steps matches UpdateFMS_PromptPayment, with three differences: the payment number
    ''' is generated inside the insert batch, the new identity is read back before any child rows
    ''' are saved, and no earlier cheque is released. lWarehouseID (0 by default) selects the number
    ''' prefix passed to GenerateNumber.
    ''' </summary>
    Public Shared Function InsertFMS_PromptPayment(ByVal typFMS_PromptPayment As cls_FMS_PromptPayment, typConnection As clsConnectionVars, Optional lWarehouseID As Long = 0) As Boolean
        Dim bOK As Boolean = False

        Try
            ' The prefix is read before the transaction begins, so this lookup is not part of the
            ' rollback scope.
            Dim strUseOrderPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(lWarehouseID, typConnection)

            Dim strSQL As String = ""
            '-------------- BeginTransaction ------------------------
            If typConnection.dbcConnector.BeginTransaction = False Then Return False
            '--------------------------------------------------------

            ' Save Address
            typFMS_PromptPayment.AddressID = clsAddress.SaveAddress(typFMS_PromptPayment.Address, typConnection)
            ' As in the update, the address is saved first and its ID is written back so the
            ' header row stores it. Any value above -1 counts as success.
            If typFMS_PromptPayment.AddressID > -1 Then bOK = True

            ' Insert FMS_PromptPayment
            If bOK = True Then
                ' The batch declares @PaymentNo and sets it from the SQL expression that
                ' GenerateNumber returns, so the number is produced in the same batch and
                ' transaction as the insert. GetSQL_Insert_FMS_PromptPayment refers to @PaymentNo,
                ' so it only works when prefixed by this declaration.
                strSQL = " DECLARE @PaymentNo AS NVarchar(20) "
                strSQL &= " SET @PaymentNo = (" & clsCommonFunctions.GenerateNumber("PROMPT_PAYMENT", typConnection, strUseOrderPrefix) & ")"
                strSQL &= GetSQL_Insert_FMS_PromptPayment(typFMS_PromptPayment, typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                ' The identity is read straight after the insert so that lines, distributions,
                ' forms, adjustments and the cheque all link to the new row. The generated
                ' PaymentNo is not read back into the object.
                If bOK Then typFMS_PromptPayment.ID = typConnection.dbcConnector.Identity
            End If

            ' Insert Distributions
            If bOK = True Then
                bOK = clsPromptPaymentDist.SavePromptPaymentDistLines(typFMS_PromptPayment, typConnection)
            End If

            ' Insert Prompt Payment Detail Lines
            If bOK = True Then
                bOK = clsPromptPaymentLine.SavePromptPaymentLines(typFMS_PromptPayment, typConnection)
            End If

            With typFMS_PromptPayment
                If clsModulesInstalled.IsModuleInst(enumICSModules.WithholdingTax, typConnection, False) = True Then
                    ' A new payment has no earlier form, so the form is only ever inserted here.
                    ' Its RefID is set to the new ID first.
                    If bOK And ._IsWithholdingTax = YesNoType.Yes Then
                        .WithholdingTaxForm.RefID = .ID
                        bOK = clsWithholdingTaxForm.InsertFMS_WithholdingTaxForm(.WithholdingTaxForm, typConnection)
                    End If
                    ' withholding Tax
                    If bOK Then
                        ' As in the update, the withholding-tax entries are saved with the Boolean
                        ' flag and the new payment ID.
                        bOK = clsWithholdingTax.SaveWithholdingTax(._IsWithholdingTax = 1, .ID, eWTReferenceType.Prompt_Payment, .WithholdingTax, typConnection)
                    End If

                    If bOK Then
                        ' this section handles the TAX % and Code from CRTX
                        bOK = clsThaiTax_Detail.SaveThaiTaxDetail_PromptPayment(typFMS_PromptPayment, typConnection)
                    End If
                End If

                ' Adjustments are saved against the new ID whether or not the module is installed.
                If bOK Then
                    ' Insert Adjustments
                    bOK = clsPaymentAdjustments.SaveAdjustments(.ID, ePaymentAdjustmentRefType.Prompt_Payment, .Adjustments, typConnection)
                End If
            End With

            ' handle Cheque
            If bOK And Not typFMS_PromptPayment.ChequeID <= 0 Then
                ' This must follow the identity read, because CommitCheque writes .ID into the
                ' register row's PromptPaymentID.
                bOK = CommitCheque(typFMS_PromptPayment, typConnection)
            End If

            '-------------- CommitTransaction ----------------------
            If bOK = True Then
                bOK = typConnection.dbcConnector.CommitTransaction
            End If
            '--------------------------------------------------------

            If bOK = False Then
                ' Any failure, including a failed commit, rolls back the address, header and child
                ' rows together.
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Builds and runs one UPDATE that returns every register row linked to lPromptPaymentID to the
    ''' Available status. It also clears the creditor, cheque date, amount, written date and the
    ''' link itself. The status ID comes from a lookup rather than a constant, and the statement
    ''' runs through ExecTransaction, so it belongs to the caller's open transaction.
    ''' </summary>
    Private Shared Function RollbackChequeStatus(ByVal lPromptPaymentID As Long, _
                                            typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = " UPDATE FMS_ChequeRegister "
            sSQL &= " SET CreditorID = 0 "
            sSQL &= " , ChequeDate = NULL "
            sSQL &= " , StatusID = " & clsChequeStatusVar.GetValue(eChequeStatus.Available, typConnection)
            sSQL &= " , Amount = 0 "
            sSQL &= " , WrittenTxnDate = NULL"
            sSQL &= " , PromptPaymentID = 0 "
            sSQL &= " FROM FMS_ChequeRegister"
            sSQL &= " WHERE FMS_ChequeRegister.PromptPaymentID =" & lPromptPaymentID

            Return typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marks the single register row with ID = ChequeID as Used. It copies in the payment date, the
    ''' payment amount and the payment ID, and uses the server time as WrittenTxnDate. For example,
    ''' payment ID 42 with Amount 150.5 and ChequeID 9 gives row 9 the Used status, Amount 150.5 and
    ''' PromptPaymentID 42. It must run inside the caller's transaction, after the payment ID is
    ''' known.
    ''' </summary>
    Private Shared Function CommitCheque(ByVal typPromptPayment As cls_FMS_PromptPayment, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            With typPromptPayment
                sSQL = " UPDATE FMS_ChequeRegister "
                sSQL &= " SET CreditorID = 0 "
                sSQL &= " , ChequeDate = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                sSQL &= " , StatusID = " & clsChequeStatusVar.GetValue(eChequeStatus.Used, typConnection)
                sSQL &= " , Amount = " & .Amount
                sSQL &= " , WrittenTxnDate = GetDate() "
                sSQL &= " , PromptPaymentID = " & .ID
                sSQL &= " FROM FMS_ChequeRegister WHERE ID = " & .ChequeID
            End With

            Return typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Exit Try leaves the handler, and control reaches the final Return False.
            Exit Try
        End Try
        Return False
    End Function
    Public Shared Function GetSQL_Insert_FMS_PromptPayment(ByVal typFMS_PromptPayment As cls_FMS_PromptPayment, typConnection As clsConnectionVars) As String
        Dim strInsertSQL As String = ""

        Try
            With typFMS_PromptPayment
                strInsertSQL = " INSERT INTO [FMS_PromptPayment] "
                strInsertSQL &= " ( "
                strInsertSQL &= "  [PaymentNo] "
                strInsertSQL &= ", [PayeeName] "
                strInsertSQL &= ", [AddressID] "
                strInsertSQL &= ", [ChequeID] "
                strInsertSQL &= ", [StatusID] "
                strInsertSQL &= ", [EnteredByID] "
                strInsertSQL &= ", [DateEntered] "
                strInsertSQL &= ", [LastUpdated] "
                strInsertSQL &= ", [LastUserID] "
                strInsertSQL &= ", [BankAccountID] "
                strInsertSQL &= ", [Amount] "
                strInsertSQL &= ", [PaymentMethodID] "
                strInsertSQL &= ", [Notes] "
                strInsertSQL &= ", [PaymentRef] "
                strInsertSQL &= ", [PaymentDate] "
                strInsertSQL &= ", [GLPeriodID] "
                strInsertSQL &= ", [ReconciliatedFlag] "
                strInsertSQL &= ", [DistributedFlag] "
                strInsertSQL &= ", [DoNotApplyTax] "
                strInsertSQL &= ", [DDEFT_BankAccountName]"
                strInsertSQL &= ", [DDEFTBSB]"
                strInsertSQL &= ", [DDEFTAccountNo]"
                strInsertSQL &= ", [ABA_FILE_CreatedFlag]"
                strInsertSQL &= ", [DDEFTLodgementReference]"
                strInsertSQL &= ", [TaxID]"
                strInsertSQL &= ", [CompBranch]"
                strInsertSQL &= ", [WarehouseID] "
                strInsertSQL &= ", [DepositID] "
                strInsertSQL &= " ) "
                strInsertSQL &= " VALUES "
                strInsertSQL &= " ( "
                strInsertSQL &= "  @PaymentNo"
                strInsertSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PayeeName)
                strInsertSQL &= ", " & .AddressID
                strInsertSQL &= ", " & .ChequeID
                strInsertSQL &= ", " & .StatusID
                strInsertSQL &= ", " & .EnteredByID
                ' DateEntered and LastUpdated both come from the server clock, and the object's
                ' own values for these fields are ignored.
                strInsertSQL &= ", getdate() "
                strInsertSQL &= ", getdate() "
                strInsertSQL &= ", " & .LastUserID
                strInsertSQL &= ", " & .BankAccountID
                strInsertSQL &= ", " & .Amount
                strInsertSQL &= ", " & .PaymentMethodID
                strInsertSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strInsertSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PaymentRef)
                strInsertSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                strInsertSQL &= ", " & .GLPeriodID
                strInsertSQL &= ", " & .ReconciliatedFlag
                strInsertSQL &= ", " & .DistributedFlag
                ' The enum flags are written as their integer values, and text goes through
                ' Str2SQL. Amounts and IDs are concatenated directly.
                strInsertSQL &= ", " & CInt(.DoNotApplyTax)
                strInsertSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DDEFT_BankAccountName)
                strInsertSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DDEFTBSB)
                strInsertSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DDEFTAccountNo)
                strInsertSQL &= ", " & CInt(.ABAFileCreatedFlag)
                strInsertSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DDEFTLodgmentReference)
                strInsertSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TaxID)
                strInsertSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                strInsertSQL &= ", " & .WarehouseID
                strInsertSQL &= ", " & .DepositID
                strInsertSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure, the text returned is a call to LogCriticalError naming this method, so
            ' the caller's batch runs that call instead of an insert.
            strInsertSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strInsertSQL
    End Function
    ''' <summary>
    ''' Returns UPDATE text for the row with the object's ID. It writes every column except
    ''' EnteredByID and DateEntered, so those keep the values from the original insert, and
    ''' LastUpdated always takes the server time.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_PromptPayment(ByVal typFMS_PromptPayment As cls_FMS_PromptPayment, typConnection As clsConnectionVars) As String
        Dim strUpdateSQL As String = ""

        Try
            With typFMS_PromptPayment
                strUpdateSQL = " UPDATE [FMS_PromptPayment] "
                strUpdateSQL &= " SET "
                strUpdateSQL &= "  [PaymentNo] = " & typConnection.dbcConnector.Str2SQL(.PaymentNo)
                strUpdateSQL &= ", [PayeeName] = " & typConnection.dbcConnector.Str2SQL(.PayeeName)
                strUpdateSQL &= ", [AddressID] = " & .AddressID
                strUpdateSQL &= ", [ChequeID] = " & .ChequeID
                strUpdateSQL &= ", [StatusID] = " & .StatusID
                strUpdateSQL &= ", [LastUpdated] = getdate() "
                strUpdateSQL &= ", [LastUserID] = " & .LastUserID
                strUpdateSQL &= ", [BankAccountID] = " & .BankAccountID
                strUpdateSQL &= ", [Amount] = " & .Amount
                strUpdateSQL &= ", [PaymentMethodID] = " & .PaymentMethodID
                strUpdateSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strUpdateSQL &= ", [PaymentRef] = " & typConnection.dbcConnector.Str2SQL(.PaymentRef)
                strUpdateSQL &= ", [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                strUpdateSQL &= ", [GLPeriodID] = " & .GLPeriodID
                strUpdateSQL &= ", [ReconciliatedFlag] = " & .ReconciliatedFlag
                strUpdateSQL &= ", [DistributedFlag] = " & .DistributedFlag
                strUpdateSQL &= ", [DoNotApplyTax] = " & CInt(.DoNotApplyTax)
                strUpdateSQL &= ", [DDEFT_BankAccountName] = " & typConnection.dbcConnector.Str2SQL(.DDEFT_BankAccountName)
                strUpdateSQL &= ", [DDEFTBSB] = " & typConnection.dbcConnector.Str2SQL(.DDEFTBSB)
                strUpdateSQL &= ", [DDEFTAccountNo] = " & typConnection.dbcConnector.Str2SQL(.DDEFTAccountNo)
                strUpdateSQL &= ", [ABA_FILE_CreatedFlag] = " & CInt(.ABAFileCreatedFlag)
                strUpdateSQL &= ", [DDEFTLodgementReference] = " & typConnection.dbcConnector.Str2SQL(.DDEFTLodgmentReference)
                strUpdateSQL &= ", [TaxID] = " & typConnection.dbcConnector.Str2SQL(.TaxID)
                strUpdateSQL &= ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                strUpdateSQL &= ", [WarehouseID] = " & .WarehouseID
                strUpdateSQL &= ", [DepositID] = " & .DepositID
                strUpdateSQL &= " WHERE "
                strUpdateSQL &= " [ID] "
                strUpdateSQL &= " = "
                strUpdateSQL &= .ID
            End With
        Catch ex As Exception
            strUpdateSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strUpdateSQL
    End Function
    ''' <summary>
    ''' Builds, but does not run, a status-only UPDATE. CancelPayment appends it to a larger batch.
    ''' </summary>
    Public Shared Function GetSQL_UpdatePaymentStatus(ByVal lPaymentID As Long, ByVal lStatusID As Long, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " UPDATE FMS_PromptPayment SET StatusID = " & lStatusID
            strSQL &= " WHERE ID = " & lPaymentID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' sCondition is appended directly after FROM, so it must carry its own leading space and
    ''' keyword, for example " WHERE [ID] = 5". An empty condition selects every row. Each column
    ''' read by name in Populate_FMS_PromptPayment must stay in this list.
    ''' </summary>
    Public Shared Function GetSQL_FMS_PromptPayment(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSelectSQL As String = ""

        Try
            strSelectSQL = " SELECT "
            strSelectSQL &= "  [ID] "
            strSelectSQL &= ", [PaymentNo] "
            strSelectSQL &= ", [PayeeName] "
            strSelectSQL &= ", [AddressID] "
            strSelectSQL &= ", [ChequeID] "
            strSelectSQL &= ", [StatusID] "
            strSelectSQL &= ", [EnteredByID] "
            strSelectSQL &= ", [DateEntered] "
            strSelectSQL &= ", [LastUpdated] "
            strSelectSQL &= ", [LastUserID] "
            strSelectSQL &= ", [BankAccountID] "
            strSelectSQL &= ", [Amount] "
            strSelectSQL &= ", [PaymentMethodID] "
            strSelectSQL &= ", [Notes] "
            strSelectSQL &= ", [PaymentRef] "
            strSelectSQL &= ", [PaymentDate] "
            strSelectSQL &= ", [GLPeriodID] "
            strSelectSQL &= ", [ReconciliatedFlag] "
            strSelectSQL &= ", [DistributedFlag] "
            strSelectSQL &= ", [DoNotApplyTax] "
            strSelectSQL &= ", [DDEFT_BankAccountName]"
            strSelectSQL &= ", [DDEFTBSB]"
            strSelectSQL &= ", [DDEFTAccountNo]"
            strSelectSQL &= ", [ABA_FILE_CreatedFlag]"
            strSelectSQL &= ", [DDEFTLodgementReference]"
            strSelectSQL &= ", [TaxID]"
            strSelectSQL &= ", [CompBranch]"
            strSelectSQL &= ", [WarehouseID] "
            strSelectSQL &= ", [DepositID] "
            strSelectSQL &= " FROM [FMS_PromptPayment] "
            ' The condition text is added exactly as given and is not escaped here.
            strSelectSQL &= sCondition
        Catch ex As Exception
            strSelectSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSelectSQL
    End Function
#End Region

    ''' <summary>
    ''' Returns two newline-separated statements without running them. The first points the payment
    ''' at the cheque; the second stamps the register row with the cheque object's status, run,
    ''' dates, amount and remittance flag, and records the current user as StatusChangedBy. The
    ''' creditor is set to 0 and PromptPaymentID to the given payment.
    ''' </summary>
    Public Shared Function GetSQL_UseAutoCheque(ByVal typCheque As cls_ChequeRegister, _
                                                 ByVal lPromptPaymentID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = "UPDATE FMS_PromptPayment SET ChequeID = " & typCheque.ID & " WHERE ID = " & lPromptPaymentID & vbNewLine
            sSQL &= "  UPDATE FMS_ChequeRegister "
            sSQL &= " SET StatusID = " & typCheque.StatusID
            sSQL &= " , CreditorID = 0 "
            sSQL &= " , StatusChangedBy = " & typConnection.chlHandler.UserID
            sSQL &= " , ChequeRunID = " & typCheque.ChequeRunID
            sSQL &= " , ChequeDate = " & typConnection.dbcConnector.Date2SQL(typCheque.ChequeDate)
            sSQL &= " , WrittenTxnDate = " & typConnection.dbcConnector.Date2SQL(typCheque.WrittenTxnDate)
            sSQL &= " , Amount = " & typCheque.Amount
            sSQL &= " , PromptPaymentID = " & lPromptPaymentID
            sSQL &= " , RemittanceNotPrint = " & typCheque.RemittanceNotPrint
            sSQL &= " WHERE ID = " & typCheque.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Loads the header through the clause overload. With bGetDetails, it also loads lines,
    ''' distributions, withholding-tax entries (module installed only) and adjustments (only when
    ''' the CRPAY_ADJUSTMENTS default equals the Yes value). Without bGetDetails, those collections
    ''' are left as the new object created them.
    ''' </summary>
    Public Shared Function GetFMS_PromptPayment(ByVal lFMS_PromptPaymentID As Long, _
                                     typConnection As clsConnectionVars, _
                                     Optional bGetDetails As Boolean = False) As cls_FMS_PromptPayment
        Dim typFMS_PromptPayment As New cls_FMS_PromptPayment

        Try
            typFMS_PromptPayment = GetFMS_PromptPayment(" WHERE [ID] = " & lFMS_PromptPaymentID, typConnection)
            With typFMS_PromptPayment
                If bGetDetails = True Then
                    .Lines = clsPromptPaymentLine.GetPromptPaymentLines(lFMS_PromptPaymentID, typConnection)
                    .DistLines = clsPromptPaymentDist.GetPromptPaymentDistLines(lFMS_PromptPaymentID, typConnection)
                    If clsModulesInstalled.IsModuleInst(enumICSModules.WithholdingTax, typConnection, False) = True Then
                        .WithholdingTax = clsWithholdingTax.GetWithholdingTax(lFMS_PromptPaymentID, eWTReferenceType.Prompt_Payment, typConnection)
                    End If

                    ' This is the first use of the shared defaults cache, so it is built here with
                    ' the current connection and reused afterwards.
                    If _typPaymentDefaults Is Nothing Then
                        _typPaymentDefaults = New clsDefaultValueVar(typConnection, "CREDITOR_PAYMENT")
                    End If

                    ' Val turns both sides into numbers, so the values compare numerically; for
                    ' example "1" and "1.0" are equal. A non-numeric default reads as 0.
                    If Val(_typPaymentDefaults.GetValue("CRPAY_ADJUSTMENTS", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes)) Then
                        .Adjustments = clsPaymentAdjustments.GetPaymentAdjustments(lFMS_PromptPaymentID, ePaymentAdjustmentRefType.Prompt_Payment, typConnection)
                    End If
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_PromptPayment
    End Function
    ''' <summary>
    ''' Runs the select with the given clause and fills the object from the first row only, even
    ''' when the clause matches several rows. The address is fetched only when AddressID &gt; 0.
    ''' With the withholding-tax module installed, the linked form is loaded too.
    ''' </summary>
    Public Shared Function GetFMS_PromptPayment(ByVal sSearchClause As String, _
                                             typConnection As clsConnectionVars) As cls_FMS_PromptPayment
        Dim typFMS_PromptPayment As New cls_FMS_PromptPayment
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_FMS_PromptPayment(typConnection, sSearchClause)
            typFMS_PromptPayment = Populate_FMS_PromptPayment(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            If typFMS_PromptPayment.AddressID > 0 Then _
             clsAddress.GetAddress(typConnection, typFMS_PromptPayment.AddressID, typFMS_PromptPayment.Address)

            If clsModulesInstalled.IsModuleInst(enumICSModules.WithholdingTax, typConnection, False) = True Then
                With typFMS_PromptPayment
                    .WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eWTReferenceType.Prompt_Payment, .ID, typConnection)
                    ' A form found with ID > 0 sets both flags to 1. UpdateFMS_PromptPayment uses
                    ' _WasWithholdingTax to choose between updating, inserting and deleting the
                    ' form.
                    If .WithholdingTaxForm.ID > 0 Then
                        ._IsWithholdingTax = 1
                        ._WasWithholdingTax = 1
                    End If
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_PromptPayment
    End Function

    ''' <summary>
    ''' Lookup for iGetDetails. An ID search matches one row exactly; a Code search matches
    ''' PaymentNo against sCode; a Description search filters on ID -1 instead of the payee. On a
    ''' single match, the ByRef lID, sCode and sDescription are overwritten with that row's ID,
    ''' PaymentNo and PayeeName, and the result is True.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            sSQL = ""
            sSQL &= " SELECT "
            ' For searches other than by ID, two rows are fetched so that a duplicate PaymentNo
            ' can be detected without reading the whole table.
            If eSearch <> eSearchField.ID Then
                sSQL &= " TOP 2 "
            End If
            sSQL &= "    [FMS_PromptPayment].[ID] "
            sSQL &= "  , [FMS_PromptPayment].[PaymentNo] "
            sSQL &= "  , [FMS_PromptPayment].[PayeeName] "
            sSQL &= " FROM "
            sSQL &= "   [FMS_PromptPayment] "

            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [FMS_PromptPayment].[ID] = " & lID
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " [PaymentNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        ' A description search does not look at PayeeName at all; it only returns
                        ' a row stored with ID -1.
                        sSQL &= " ID = -1 "
                End Select
            End If

            Dim dtsData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the code is ambiguous, so False is returned and the ByRef
                    ' values are left untouched.
                    If dtsData.Tables(0).Rows.Count > 1 Then Return False

                    sCode = dtsData.Tables(0).Rows(0).Item("PaymentNo")
                    sDescription = dtsData.Tables(0).Rows(0).Item("PayeeName")
                    lID = dtsData.Tables(0).Rows(0).Item("ID")

                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Cancels a payment in one transaction. A distributed payment in the Entered status is marked
    ''' Corrected, and a reversing copy is inserted; any other status that is allowed is simply
    ''' marked Cancelled. For example, a distributed payment PP100 for 500 becomes Corrected, and a
    ''' new payment PP100R for -500 in the Correcting status gets contra lines, contra
    ''' distributions, negated withholding tax and negated adjustments. A supplied typCheque has its
    ''' link cleared in the same batch.
    ''' </summary>
    Public Shared Function CancelPayment(ByVal lPromptPaymentID As Long, ByVal typCheque As cls_ChequeRegister, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean
        Dim bHasCRRegItem As Boolean
        Dim sSQL As String

        Try
            sSQL = ""
            bOK = True
            bHasCRRegItem = False

            Dim typPromptPaymentStatus As New clsPromptPaymentStatusVar

            ' The header is loaded without details. Withholding-tax entries and adjustments are
            ' then fetched regardless of the module check or the defaults, because the reversal
            ' has to negate them.
            Dim typPromptPayment As cls_FMS_PromptPayment = clsPromptPayment.GetFMS_PromptPayment(lPromptPaymentID, typConnection)
            If typPromptPayment.ID = 0 Then
                Return False
            Else
                typPromptPayment.WithholdingTax = clsWithholdingTax.GetWithholdingTax(typPromptPayment.ID, eWTReferenceType.Prompt_Payment, typConnection)
                typPromptPayment.Adjustments = clsPaymentAdjustments.GetPaymentAdjustments(typPromptPayment.ID, ePaymentAdjustmentRefType.Prompt_Payment, typConnection)
            End If

            With typPromptPayment
                ' Payments already Cancelled, Corrected or Correcting are refused with message
                ' clsPromptPayment_1, which is passed the PaymentNo. Only an Entered payment with
                ' DistributedFlag 1 takes the correcting path; any other status goes on as a plain
                ' cancel.
                Select Case .StatusID
                    Case CLng(clsPromptPaymentStatusVar.GetValue(ePromptPaymentStatus.Cancelled, typConnection)), _
                    CLng(clsPromptPaymentStatusVar.GetValue(ePromptPaymentStatus.Corrected, typConnection)), _
                    CLng(clsPromptPaymentStatusVar.GetValue(ePromptPaymentStatus.Correcting, typConnection))
                        typConnection.chlHandler.MLMsg_Handler("clsPromptPayment_1", MsgBoxStyle.Exclamation, .PaymentNo)
                        Return False
                    Case CLng(clsPromptPaymentStatusVar.GetValue(ePromptPaymentStatus.Entered, typConnection))
                        If .DistributedFlag = 1 Then bHasCRRegItem = True
                End Select
            End With

            ' The transaction begins only after the checks above, so the early returns leave
            ' nothing to roll back.
            If typConnection.dbcConnector.BeginTransaction() = False Then Return False

            With typPromptPayment
                If bHasCRRegItem = True Then    ' Correct the CRPayment
                    ' The status change, the form cancellation and the optional cheque update are
                    ' collected into one sSQL string and run as a single batch.
                    sSQL &= GetSQL_UpdatePaymentStatus(lPromptPaymentID, clsPromptPaymentStatusVar.GetValue(ePromptPaymentStatus.Corrected, typConnection), typConnection)
                Else    ' Cancel the CRPayment
                    sSQL &= GetSQL_UpdatePaymentStatus(lPromptPaymentID, clsPromptPaymentStatusVar.GetValue(ePromptPaymentStatus.Cancelled, typConnection), typConnection)
                End If

                ' The form-cancel SQL is added whether or not the withholding-tax module is
                ' installed.
                sSQL &= clsWithholdingTaxForm.GetSQL_CancelWithholdingTaxForm(lPromptPaymentID, eWTReferenceType.Prompt_Payment, typConnection)

                ' The cheque's PromptPaymentID is cleared before its SQL is built, so the register
                ' row no longer points at this payment.
                If typCheque IsNot Nothing Then
                    typCheque.PromptPaymentID = 0
                    sSQL &= clsCheque.GetSQL_UpdateChequeStatus(typCheque, typConnection)
                End If


                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

                If bHasCRRegItem And bOK Then    ' Correct the CRPayment
                    ' Create a new record with the OPPOSITE values of the original record, if distribution had been completed
                    Dim typCRPaym As cls_FMS_PromptPayment = typPromptPayment

                    ' Modify the copied CRPayment record
                    With typCRPaym
                        ' Get the accounting period, according to the current period status
                        Dim typGLPeriod As New cls_FMS_GL_Calendar
                        ' The accounting period is looked up from the original payment date using
                        ' the creditor period status. If no period is found, the reversal stops
                        ' and the whole transaction is rolled back below.
                        If clsGL_CalendarFunction.GetGLPeriodID(.PaymentDate, typGLPeriod, True, typConnection, eGLPeriodStatusField.CreditorStatus) = False Then
                            bOK = False
                        End If

                        If bOK Then
                            ' The loaded record is turned into its reversal: the amount is negated
                            ' (500 becomes -500), the current user becomes the entering and last
                            ' user, both flags are reset to 0, and the status becomes Correcting.
                            .GLPeriodID = typGLPeriod.ID
                            .Amount *= -1
                            .EnteredByID = typConnection.chlHandler.UserID
                            .LastUserID = typConnection.chlHandler.UserID
                            .ReconciliatedFlag = 0
                            .DistributedFlag = 0
                            .StatusID = clsPromptPaymentStatusVar.GetValue(ePromptPaymentStatus.Correcting, typConnection)
                            ' The reversal's number is the original PaymentNo with "R" appended,
                            ' passed as a literal rather than generated. For example, PP100
                            ' becomes PP100R.
                            sSQL = " DECLARE @PaymentNo AS NVarchar(20) "
                            sSQL &= " SET @PaymentNo = (" & typConnection.dbcConnector.Str2SQL(.PaymentNo & "R") & ")"
                            sSQL &= GetSQL_Insert_FMS_PromptPayment(typPromptPayment, typConnection)
                            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        End If

                        ' The new identity replaces .ID so that the contra rows, form,
                        ' withholding-tax entries and adjustments attach to the reversal rather
                        ' than the original.
                        If bOK Then .ID = typConnection.dbcConnector.Identity

                        ' Contra lines and contra distributions are built from the original
                        ' payment ID into the new ID, and both run as one batch.
                        If bOK Then
                            ' Insert reverse values of CRPayment lines
                            sSQL = clsPromptPaymentLine.GetSQL_CreateContraLines(lPromptPaymentID, .ID, typConnection) & vbNewLine
                            ' Insert reverse values of CRPayment distribution
                            sSQL &= clsPromptPaymentDist.GetSQL_CreateContraDistLines(lPromptPaymentID, .ID, typConnection)

                            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                        End If


                        If clsModulesInstalled.IsModuleInst(enumICSModules.WithholdingTax, typConnection, False) = True Then
                            ' The flag is used here as a Boolean, so any non-zero value counts.
                            ' The copied form is pointed at the new payment and flagged as a
                            ' reversal before it is inserted.
                            If bOK And ._IsWithholdingTax Then
                                .WithholdingTaxForm.RefID = .ID
                                .WithholdingTaxForm.Reversal = YesNoType.Yes
                                bOK = clsWithholdingTaxForm.InsertFMS_WithholdingTaxForm(.WithholdingTaxForm, typConnection)

                                If bOK Then
                                    ' Each withholding-tax entry gets RefID 0 and negated amounts
                                    ' before being saved under the new payment ID. For example, a
                                    ' WTAmount of 15 becomes -15.
                                    For Each Item As cls_FMS_WithholdingTax In .WithholdingTax
                                        Item.RefID = 0
                                        Item.WTAmount *= -1
                                        Item.PaymentAmount *= -1
                                    Next
                                    bOK = clsWithholdingTax.SaveWithholdingTax(._IsWithholdingTax = YesNoType.Yes, .ID, eWTReferenceType.Prompt_Payment, .WithholdingTax, typConnection)
                                End If
                            End If

                            If bOK Then
                                ' this section handles the TAX % and Code from CRTX
                                bOK = clsThaiTax_Detail.SaveThaiTaxDetail_PromptPayment(typPromptPayment, typConnection)
                            End If
                        End If

                        ' Adjustments are reversed the same way, with ReferenceID 0 and a negated
                        ' Amount, then saved against the new payment ID.
                        If bOK Then
                            ' Insert reverse values of adjustments
                            For Each typAdj As cls_PaymentAdjustments In .Adjustments
                                typAdj.ReferenceID = 0
                                typAdj.Amount *= -1
                            Next

                            ' Insert Adjustments
                            bOK = clsPaymentAdjustments.SaveAdjustments(.ID, ePaymentAdjustmentRefType.Prompt_Payment, .Adjustments, typConnection)
                        End If
                    End With
                ElseIf bOK Then
                    ' On the plain-cancel path, the Thai tax detail is cancelled instead of
                    ' reversed. This runs whether or not the module is installed.
                    bOK = clsThaiTax_Detail.CancelThaiTaxDetail_PromptPayment(typPromptPayment, typConnection)
                End If

                ' A failure at any step, or a failed commit, rolls everything back, including the
                ' status change already sent, and reports the connector's exception.
                If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction()
                If bOK = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End With
            Return bOK

        Catch ex As Exception
            ' An exception also rolls back the open transaction before it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Try
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Returns the PaymentNo for the given ID. It returns "" when no row exists or when the read
    ''' fails; a failed read is also reported.
    ''' </summary>
    Public Shared Function GetPaymentNo(ByVal lCreditorPaymentID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = "SELECT [PaymentNo] FROM FMS_PromptPayment WHERE [ID] = " & lCreditorPaymentID
            With typConnection.dbcConnector
                Dim dtsData As DataSet = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsData)
                    Case TrueFalseErrorType.False
                        Return dtsData.Tables(0).Rows(0)("PaymentNo").ToString

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ""
    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' Tracks whether Dispose has already run.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Only the flag is set, because no instance field in this class holds anything to release.
        ' The Shared fields are not touched.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' The values of FMS_PromptPayment.DistributedFlag: 1 once the payment's distribution is written.
    ''' </summary>
    Public Enum ePromptPaymentDistFlags
        ''' <summary>
        ''' CancelPayment tests DistributedFlag against the literal 1 rather than this member.
        ''' </summary>
        Distributed = 1
    End Enum

End Class
