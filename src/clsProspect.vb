' Loads, checks, saves and converts CRM prospect records held in the Prospect table, their
' Prospect_ML language rows, and their address, telephone and email rows. Reads go through
' GetSQL_Prospect, which builds a language-aware SELECT. Populate_Prospect then maps one row into
' a cls_Prospect, and GetProspect can add the addresses, phones and emails. Writes build SQL text
' with the GetSQL_ functions and run it through typConnection.dbcConnector inside a transaction
' that the public method opens, commits or rolls back. Conversion to a debtor checks the lock,
' validates, inserts the debtor, copies phones and emails, then repoints notes, the prospect and
' quotes in one transaction.
Imports DBConnector
Imports AdvancedTextBox

''' <summary>
''' Every working member is Shared and takes a clsConnectionVars. GetDetails is the one instance
''' member, because the iGetDetails interface requires one, and it works from the Handler passed to
''' it instead.
''' </summary>
Public Class clsProspect
    Implements AdvancedTextBox.iGetDetails

#Region "Private Variables"
    ''' <summary>
    ''' Default invoice type ID cached by GetSQL_CreateDebtor. Zero means not loaded yet. Because
    ''' the field is Shared, one cached value serves every connection and caller in the process
    ''' until it ends.
    ''' </summary>
    Private Shared _lDefaultInvoiceTypeID As Long
    ''' <summary>
    ''' Default tax type ID, loaded in the same step as _lDefaultInvoiceTypeID. It is refreshed only
    ''' while that invoice type field is still zero, so it never reloads by itself once the invoice
    ''' type is set.
    ''' </summary>
    Private Shared _lDefaultTaxID As Long
    ''' <summary>
    ''' Lock type ID for CRM records, looked up on the first CheckRecordLocks call and reused
    ''' afterwards. A lookup that returns zero leaves the field at zero, so the lookup runs again on
    ''' the next call.
    ''' </summary>
    Private Shared _lLockTypeID As Long
#End Region

#Region " Get Prospect "
    ''' <summary>
    ''' Load a Prospect
    ''' </summary>
    ''' <param name="lProspectID">ProspectID of the Prospect to load</param>
    ''' <param name="typConnection">Connection Variables.</param>
    ''' <param name="bLoadProspectOnly">Flag to indicate if only the Prospect table should be loaded.</param>
    ''' <returns>Typed Dataset.</returns>
    ''' <remarks>
    ''' Created: 2010-10-04
    ''' </remarks>
    Public Shared Function GetProspect(ByVal lProspectID As Long, _
                                       ByVal typConnection As clsConnectionVars, _
                                       Optional ByVal bLoadProspectOnly As Boolean = False) As cls_Prospect

        Dim typProspect As New cls_Prospect

        ' Delegates to the search-clause overload with a WHERE on [ID]. That overload's early
        ' exits return Nothing, so this result is Nothing when no row matches or the read fails.
        ' Callers must test for Nothing before reading members.
        Try

            'Get Prospect
            typProspect = GetProspect(" WHERE [ID] = " & lProspectID, _
                                      typConnection, bLoadProspectOnly)


        Catch ex As Exception
            ' The error is reported through the handler rather than rethrown. The method then
            ' returns whatever typProspect held at that point.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProspect
    End Function
#End Region

#Region "Get Prospect"
    ''' <summary>
    ''' Load a Prospect by passing a Search Clause
    ''' </summary>
    ''' <param name="sSearchClause">Search Clause for the Prospect you want.</param>
    ''' <param name="typConnection">Conection Variables.</param>
    ''' <param name="bLoadProspectOnly">Flag to indicate if only the Prospect table should be loaded.</param>
    ''' <returns>Typed Dataset.</returns>
    ''' <remarks>
    ''' Created: 2010-10-04
    ''' </remarks>
    Public Shared Function GetProspect(ByVal sSearchClause As String, _
                                       ByVal typConnection As clsConnectionVars, _
                                       Optional ByVal bLoadProspectOnly As Boolean = False) As cls_Prospect

        ' This blank instance is returned only when a step after the data read throws. The Exit
        ' Function branches below return the function's own never-assigned result, which is
        ' Nothing, not this object.
        Dim typProspect As New cls_Prospect

        Try
            Dim dstDataSet As DataSet
            Dim eTrueFalseError As TrueFalseErrorType
            Dim sSQL As String = ""

            'Get SQL
            sSQL = GetSQL_Prospect(sSearchClause, typConnection)

            'Get Data
            dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty has three outcomes. Error reports the connector's stored exception.
            ' True means no row matched. False means there is data to map. Both exits give the
            ' caller Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
                Case TrueFalseErrorType.Error
                    'Error getting data set.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                Case TrueFalseErrorType.True
                    Exit Function
            End Select

            'Populate cls_Prospect
            typProspect = Populate_Prospect(dstDataSet, typConnection, 0)

            'Check if Prospect Information Only must be loaded.
            If Not bLoadProspectOnly = True Then

                'Optional
                'Get address
                clsAddress.GetAddress(typConnection, _
                                      typProspect.PostalAddressID, typProspect.PostalAddress)

                ' The address reads use the PostalAddressID and OperationalAddressID just mapped
                ' from the row, so they must follow Populate_Prospect. Setting bLoadProspectOnly
                ' skips these two reads and the telephone and email queries, leaving those members
                ' as the mapping left them.
                clsAddress.GetAddress(typConnection, _
                                      typProspect.OperationalAddressID, typProspect.OperationalAddress)

                'Telephone Numbers
                typProspect.TelephoneNumbers = clsTelephone.Populate_Telephone(typConnection, ReferenceType.PROSPECT, typProspect.ID)

                'Email Addresses
                typProspect.EmailAddresses = clsEmail.Populate_Email(typConnection, ReferenceType.PROSPECT, typProspect.ID)
            End If

        Catch ex As Exception
            ' Exceptions here keep whatever was already assigned. For example, if the email read
            ' throws after the telephones loaded, the caller gets a prospect with phones and
            ' without emails.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Normal path: a populated prospect from row 0 of the result. Any extra rows matched by
        ' the clause are ignored.
        Return typProspect
    End Function
#End Region

#Region "IsExist_Prospect"
    ''' <summary>
    ''' Check if this Prospect Code already exists
    ''' </summary>
    ''' <param name="sCode">Prospect No to check</param>
    ''' <param name="typConnection">Connection Variables.</param>
    ''' <returns>False if error occurred.</returns>
    ''' <remarks>
    ''' Created: 2010-10-04
    ''' </remarks>
    Public Shared Function IsExist_Prospect(ByVal sCode As String, _
                                            ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal lExceptID As Long = 0) As Boolean

        ' Stays False when an exception is caught, so a failed check returns the same value as
        ' "code not found". The only other sign of failure is the reported error.
        Dim bReturn As Boolean = False

        Try
            Dim dstDS As DataSet
            Dim eTrueFalseError As TrueFalseErrorType
            ' lExceptID leaves one record out of the check. Editing prospect 42, which keeps its
            ' own code, passes lExceptID 42 and gets False. With the default 0, every prospect
            ' carrying the code counts. The code is quoted through Str2SQL before it goes into the
            ' clause.
            Dim sSQL As String = ""

            'Get SQL
            sSQL = GetSQL_Prospect(" WHERE [ProspectNo] = " & typConnection.dbcConnector.Str2SQL(sCode) _
                                    & " AND [ID] <> " & lExceptID, _
                                    typConnection)

            'Get Data
            dstDS = typConnection.dbcConnector.GetDataSet(sSQL)
            ' The SELECT goes through GetSQL_Prospect, so the WHERE compares against the
            ' ProspectNo resolved for the current language, not necessarily the raw column.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDS)
                Case TrueFalseErrorType.Error
                    'Error getting data set.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A read error also answers False, after the error is reported.
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' At least one other prospect uses this code, so the code counts as taken.
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function
#End Region

#Region "Convert Prospect To Debtor"
    ''' <summary>
    ''' Convert a prospect to debtor.
    ''' </summary>
    ''' <param name="lProspectID">ProspectID of the Prospect to convert.</param>
    ''' <param name="lDebtorID">Returns DebtorID.</param>
    ''' <param name="bFromEdit">Flag indicating if the Prospect to Convert, is selected from Edit (True) or New (False).</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>Boolean Flag indicating success</returns>
    ''' <remarks>
    ''' Created: 2010-10-06
    ''' </remarks>
    Public Shared Function ConvertProspectToDebtor(ByVal lProspectID As Long, _
                                                   ByRef lDebtorID As Long, _
                                                   ByVal bFromEdit As Boolean, _
                                                   ByVal typConnection As clsConnectionVars) As Boolean

        ' Stays False on each early exit, and Exit Function here returns the Boolean default
        ' False. Lock, validation or transaction-start failures therefore report failure, and no
        ' transaction has been opened that needs rolling back.
        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""
            ' Notes type given to the CRM notes that move to the debtor. It is read from the
            ' CRM_NOTES_TYPE parameter before any lock or transaction work.
            Dim lCRMNotesTypeID As Long

            'Get the Notes Type
            lCRMNotesTypeID = clsParamVar.GetID(typConnection, "CRM_NOTES_TYPE", 0, ManageParameters.ReturnTypes.NumField1)

            'Check Record lock
            If CheckRecordLocks(lProspectID, bFromEdit, typConnection) = False Then Exit Function

            'Validate Prospect 
            If ValidateProspect(lProspectID, typConnection) = False Then Exit Function

            'Begin Transaction
            If typConnection.dbcConnector.BeginTransaction = False Then Exit Function

            'Create Debtor
            sSQL = clsDebtor.GetSQL_Insert_Debtor(ConvertProspectToDebtor(GetProspect(lProspectID, typConnection, False), typConnection), "NULL", typConnection)

            ' The inner calls build a cls_Debtor from the fully loaded prospect, with addresses,
            ' phones and emails, using the overload further down. The debtor INSERT then runs
            ' inside the open transaction.
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bResult = True Then

                'Get New Debtor ID
                lDebtorID = typConnection.dbcConnector.Identity()
                ' Every later statement needs the new debtor's identity. A zero identity counts as
                ' failure, so nothing gets linked to debtor 0 and the rollback branch runs.
                If lDebtorID = 0 Then
                    bResult = False
                End If

            End If

            'Create Telephone Numbers for converted Prospect
            If bResult = True Then
                'Create Debtor Telephone Numbers
                sSQL = GetSQL_CreateDebtorTelephone(lProspectID, lDebtorID, typConnection)
                'Create Debtor Email
                sSQL = sSQL & GetSQL_CreateDebtorEmail(lProspectID, lDebtorID, typConnection)
                ' Phone and email rows are copied with INSERT...SELECT from the prospect's
                ' existing rows and sent as one batch. The prospect's own rows stay in place.
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Update CRM Notes
            'Update Prospect
            'Update SalesOrder_Quote
            If bResult = True Then

                'CRM Notes
                sSQL = "  UPDATE CRM_Notes "
                ' Notes written against the prospect are moved to the new debtor. They are flagged
                ' as no longer prospect notes and retyped with the CRM notes type read at the
                ' start.
                sSQL = sSQL & "    SET DebtorID = " & lDebtorID
                sSQL = sSQL & "      , IsProspect = 0 "
                sSQL = sSQL & "      , NotesTypeID = " & lCRMNotesTypeID
                sSQL = sSQL & " WHERE ProspectID = " & lProspectID & vbNewLine

                'Prospect
                sSQL = sSQL & " UPDATE Prospect "
                ' Deactivating the prospect and storing its DebtorID is what makes
                ' ValidateProspect refuse a second conversion of the same prospect.
                sSQL = sSQL & "    SET Active = 0 "
                sSQL = sSQL & "      , DebtorID = " & lDebtorID
                sSQL = sSQL & " WHERE ID = " & lProspectID & vbNewLine

                'SalesOrder_Quote
                sSQL = sSQL & " UPDATE SalesOrder_Quote "
                ' Quotes raised for the prospect are handed to the debtor as their customer, and
                ' their ProspectID is cleared to 0, so they no longer show under the prospect.
                sSQL = sSQL & "    SET CustomerID = " & lDebtorID
                sSQL = sSQL & "      , ProspectID = 0 "
                sSQL = sSQL & " WHERE ProspectID = " & lProspectID & vbNewLine

                ' The three UPDATEs run as one batch. Each statement ends with vbNewLine so the
                ' next one does not run into it.
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Commit Transaction
            If bResult = True Then
                ' The commit result becomes the method result, so a failed commit also drops into
                ' the rollback branch below.
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            'Rollback transaction if error occurred.
            If bResult = False Then
                'Rollback Transaction 
                'General SystemError Handler
                typConnection.dbcConnector.RollbackTransaction()

                ' Reports the connector's last stored exception. This one branch handles a failed
                ' insert, a zero identity, failed copies, failed updates and a failed commit.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            'Rollback Transaction --> General SystemError Handler
            typConnection.dbcConnector.RollbackTransaction()

            ' Rolls back on any exception thrown after the steps above, including one raised while
            ' building the debtor SQL.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function
#End Region

#Region " CheckRecordLocks "
    ''' <summary>
    ''' Check record locks.
    ''' </summary>
    ''' <param name="lProspectID">Pass along Prospect to lock.</param>
    ''' <param name="bFromEdit">Flag indicating if the Prospect to lock is selected from Edit (True) or New (False).</param>
    ''' <param name="typConnection">Connection Variables.</param>
    ''' <returns>Boolean Flag indicating success.</returns>
    ''' <remarks>
    ''' Created: 2010-10-18
    ''' </remarks>
    Private Shared Function CheckRecordLocks(ByVal lProspectID As Long, _
                                             ByVal bFromEdit As Boolean, _
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim eTrueFalseError As TrueFalseErrorType
            Dim sLockedBy As String = ""

            'Get the record lock type
            If _lLockTypeID = 0 Then
                ' Searches RECORD_LOCK_TYPE by its first numeric field for the CRM lock type,
                ' ordered by code. The value is stored in the shared field so later calls skip the
                ' lookup.
                _lLockTypeID = CLng(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", _
                            SearchParam_Types.NumField1, _
                            eRecordLockType.CRM, _
                            SearchParam_SortByTypes.Code))
            End If

            ' CheckLock reports through TrueFalseErrorType, and this method reads the lock
            ' holder's name from sLockedBy afterwards for the message.
            eTrueFalseError = clsRecordLock.CheckLock(_lLockTypeID, _
                                                lProspectID, bFromEdit, typConnection, sLockedBy)

            'Check if locked
            If bFromEdit = False And eTrueFalseError = TrueFalseErrorType.True Then
                'Prospect already locked
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, New String() {sLockedBy})
                ' From New, an existing lock (True) blocks the conversion, and the stdRecordLocked
                ' message names the holder.
                Return False
            End If

            'Check if not locked
            If bFromEdit = True And Not eTrueFalseError = TrueFalseErrorType.True Then
                'Prospect not locked Editing not allowed.
                typConnection.chlHandler.MLMsg_Handler("stdNotLockedError", MsgBoxStyle.Exclamation, New String() {})
                ' From Edit the rule is reversed: the record must already be locked. A False or
                ' Error result therefore stops the conversion with stdNotLockedError.
                Return False
            End If

            ' Reached from New when the lock state is False or Error, and from Edit only when it
            ' is True.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception counts as a failed lock check, so the conversion does not go ahead.
            Return False
        End Try

    End Function
#End Region

#Region " ValidateProspect "
    ''' <summary>
    ''' Validate a Prospect for creating a debtor.
    ''' </summary>
    ''' <param name="lProspectID">ProspectID of the Prospect to validate.</param>
    ''' <param name="typConnection">Connection Variables.</param>
    ''' <returns>Boolean flag indicating success.</returns>
    ''' <remarks>
    ''' Created: 2010-10-04
    ''' </remarks>
    Private Shared Function ValidateProspect(ByVal lProspectID As Long, _
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dstProspect As DataSet
            Dim sProspectNo As String = ""

            'Get Prospect
            'Check if this Prospect is not already converted --> DebtorID must be 0
            sSQL = "SELECT ProspectNo, DebtorID " & _
                   "FROM Prospect " & _
                   "WHERE ID = " & lProspectID

            ' Reads the raw ProspectNo and DebtorID directly from Prospect, without the language
            ' join that GetSQL_Prospect adds.
            dstProspect = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstProspect)
                Case TrueFalseErrorType.Error
                    'Error getting data set.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A read error stops validation after reporting the connector's exception.
                    Return False
                ' No row is not treated as a failure. Validation goes on to the debtor-number
                ' check.
                Case TrueFalseErrorType.True
                    'Should not happen since a prospect has been passed to this function.
                Case TrueFalseErrorType.False
                    sProspectNo = dstProspect.Tables(0).Rows(0).Item("ProspectNo").ToString

                    ' A positive DebtorID means the prospect was already converted. For example,
                    ' DebtorID 15 stops here with frmProspect_6, while 0 passes.
                    If dstProspect.Tables(0).Rows(0).Item("DebtorID") > 0 Then
                        'Prospect can not be converted to Debtor. Already converted.
                        typConnection.chlHandler.MLMsg_Handler("frmProspect_6", MsgBoxStyle.Exclamation)
                        Return False
                    End If
            End Select

            'if exist in Debtor then do not convert
            If clsDebtor.IsExist_Debtor(sProspectNo, typConnection) = True Then
                'Prospect No already exists as a Debtor No.
                typConnection.chlHandler.MLMsg_Handler("frmProspect_5", MsgBoxStyle.Exclamation, New String() {sProspectNo})
                ' A debtor that already uses this number also stops the conversion, and
                ' frmProspect_5 shows the number.
                Return False
            End If

            ' Passing means the prospect is unconverted and its number is not yet a debtor number.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception counts as failed validation.
            Return False
        End Try

    End Function
#End Region

#Region "Insert Prospect"
    ''' <summary>
    ''' Insert a Prospect
    ''' </summary>
    ''' <param name="typProspect">Prospect structure containing the data to insert.</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <param name="bWithinTxn">Indicate if this function has to be run within a transaction.</param>
    ''' <returns>Boolean Flag Indicating Success</returns>
    ''' <remarks>
    ''' Created: 2010-10-04
    ''' </remarks>
    Public Shared Function InsertProspect(ByVal typProspect As cls_Prospect, _
                                          ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Try
            Dim bResult As Boolean
            Dim sSQL As String = ""
            Dim newCode As New clsDefaultValueVar(typConnection, "CRM")
            ' The auto numbering setting is read from the CRM defaults. Here it only decides
            ' whether to show the generated number after commit. GetSQL_Insert_Prospect reads the
            ' same setting again for the SQL itself.
            Dim eAutoCRMProspectNo As DBConnector.YesNoType = clsCommonFunctions.DetermineYesNo(newCode.GetValue("AUTO_NUMBER_PROSPECTS", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)

            ' With bWithinTxn True the caller owns the transaction. Nothing is begun here, and on
            ' the normal path nothing is committed or rolled back.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

            'Save Postal Address
            typProspect.PostalAddressID = clsAddress.SaveAddress(typProspect.PostalAddress, typConnection)
            ' Addresses are saved first because their new IDs go into the prospect INSERT.
            ' SaveAddress signals failure with -1, so any ID of 0 or more counts as success.
            ' bResult starts False, so a failed postal save skips every later step.
            If typProspect.PostalAddressID > -1 Then bResult = True

            'Save Operational Address
            If bResult = True Then
                typProspect.OperationalAddressID = clsAddress.SaveAddress(typProspect.OperationalAddress, typConnection)
                ' The operational address is saved only after the postal address succeeded, and it
                ' uses the same -1 failure test.
                bResult = (typProspect.OperationalAddressID > -1)
            End If

            If bResult = True Then
                ' The INSERT includes the address IDs just assigned, and also the auto number
                ' DECLARE when that setting is on.
                sSQL = GetSQL_Insert_Prospect(typProspect, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bResult = True Then
                    ' The new ID is needed before SaveEmails and SaveTelephoneNumbers, which stamp
                    ' it on each child row as ReferenceID. It also keeps those builders from
                    ' resetting child IDs, which they do only for prospect ID 0.
                    typProspect.ID = typConnection.dbcConnector.Identity()

                    'Save Emails
                    sSQL = SaveEmails(typProspect, typConnection)
                    'Save Telephone Numbers
                    sSQL = sSQL & SaveTelephoneNumbers(typProspect, typConnection)
                    ' With no emails or phones, both builders return empty text and no statement
                    ' runs, so bResult stays True.
                    If sSQL <> "" Then bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If

            ' Returns without commit or rollback, success or not, so the caller must finish the
            ' transaction either way.
            If bWithinTxn Then Return bResult
            If bResult = True Then
                typConnection.dbcConnector.CommitTransaction()

                If eAutoCRMProspectNo Then
                    ' The prospect is read again because the auto number is assigned inside the
                    ' INSERT batch, so this object's ProspectNo does not hold it.
                    typConnection.chlHandler.MLMsg_Handler("frmProspect_7", MsgBoxStyle.Information, _
                                                           New String() {GetProspect(typProspect.ID, typConnection, False).ProspectNo})
                End If

            Else
                ' Undoes the address saves and the prospect insert together, since they share the
                ' transaction opened above.
                typConnection.dbcConnector.RollbackTransaction()
                'General SystemError Handler
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If
            Return bResult

        Catch ex As Exception
            ' On an exception, rolls back only when this method opened the transaction. The
            ' caller's own transaction is left alone.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
#End Region

#Region "Update Prospect"
    ''' <summary>
    ''' Update a Prospect
    ''' </summary>
    ''' <param name="typProspect">Prospect structure containing the data to update</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>Boolean Flag Indicating Success</returns>
    ''' <remarks>
    ''' Created: 2010-10-04
    ''' </remarks>
    Public Shared Function UpdateProspect(ByVal typProspect As cls_Prospect, _
                                          ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim bResult As Boolean
            Dim sSQL As String = ""

            ' Always opens its own transaction. Unlike InsertProspect, it cannot join a
            ' transaction the caller already holds.
            typConnection.dbcConnector.BeginTransaction()

            'Postal Address
            typProspect.PostalAddressID = clsAddress.SaveAddress(typProspect.PostalAddress, typConnection)

            ' Same -1 failure rule as in InsertProspect. Addresses are saved first so the new IDs
            ' go into the UPDATE.
            If typProspect.PostalAddressID > -1 Then bResult = True

            'Save Operational Address
            If bResult = True Then
                typProspect.OperationalAddressID = clsAddress.SaveAddress(typProspect.OperationalAddress, typConnection)

                bResult = (typProspect.OperationalAddressID > -1)
            End If

            'Update Prospect
            If bResult = True Then
                'Save Emails
                sSQL = sSQL & SaveEmails(typProspect, typConnection) & vbNewLine
                'Save Telephone Numbers
                sSQL = sSQL & SaveTelephoneNumbers(typProspect, typConnection) & vbNewLine

                ' Does the full update when the system only displays multilingual text or the user
                ' works in the default language. Otherwise only language-independent columns are
                ' written here, and the text goes to Prospect_ML below.
                If (Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = True) Or (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                    sSQL = sSQL & GetSQL_Update_Prospect(typProspect, typConnection)
                Else
                    ' Writes only IDs, the OperationalSame flag and Active.
                    sSQL = sSQL & GetSQL_Update_Prospect_NonML(typProspect, typConnection)
                End If

                ' Email, phone and prospect statements run as one batch. A failure anywhere in it
                ' sends the whole transaction to rollback.
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Do ML Update
            If bResult = True AndAlso (Not Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly And Not (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID)) Then
                ' Its condition is the exact negation of the branch choice above, so the ML update
                ' runs only when the non-ML SQL was used. It stays inside the same transaction.
                bResult = clsProspect_ML.Update_Prospect_ML(typProspect, typConnection)
            End If

            If bResult = True Then
                ' The commit result decides success, so a failed commit also rolls back and
                ' reports.
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Rolls back everything from this call, including both address saves.
            If bResult = False Then
                'Rollback Transaction 
                typConnection.dbcConnector.RollbackTransaction()
                'General SystemError Handler
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bResult

        Catch ex As Exception
            'Rollback Transaction 
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Rolls back and answers False on any exception.
            Return False
        End Try

    End Function
#End Region

#Region "SaveEmails"
    ''' <summary>
    ''' Save a Email Address.
    ''' </summary>
    ''' <param name="typProspect">Prospect to save Email details for</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>Saves Email Addresses for a Prospect</returns>
    ''' <remarks>
    ''' Created: 2010-10-09
    ''' </remarks>
    Public Shared Function SaveEmails(ByVal typProspect As cls_Prospect, _
                                      ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            Dim i As Integer

            ' Nothing means there is no email array and gives empty text. An empty array also
            ' gives empty text, because the loop body never runs.
            If typProspect.EmailAddresses Is Nothing Then Return ""

            'Save Email Addresses
            For i = 0 To typProspect.EmailAddresses.Length - 1
                With typProspect.EmailAddresses(i)
                    ' For an unsaved prospect (ID 0), every email ID is reset to 0. Any ID carried
                    ' in from elsewhere therefore does not reach the save SQL.
                    If typProspect.ID = 0 Then .ID = 0
                    .ReferenceType = ReferenceType.PROSPECT
                    .ReferenceID = typProspect.ID
                    ' Each email is marked as a prospect reference with the numeric ReferenceID.
                    ' It also gets the SQL text @ProspectID as its _SQL_ReferenceID.
                    ._SQL_ReferenceID = "@ProspectID"
                End With
                ' One statement per email, each followed by a newline, is added to a single batch
                ' that the caller executes.
                sSQL = sSQL & clsEmail.GetSQL_SaveEmail(typProspect.EmailAddresses(i), _
                                                        typConnection) & vbNewLine
            Next i

        Catch ex As Exception
            ' On failure the partial SQL is replaced by a LogCriticalError call naming this
            ' method. The caller's batch then logs the failure instead of running half the
            ' statements.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "SaveTelephoneNumbers"
    ''' <summary>
    ''' Save Telephone Numbers that belong to a Prospect.
    ''' </summary>
    ''' <param name="typProspect">Prospect to save Telephone numbers for.</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>Saves Telephone Numbers for a Prospect</returns>
    ''' <remarks>
    ''' Created: 2010-10-09
    ''' </remarks>
    Public Shared Function SaveTelephoneNumbers(ByVal typProspect As cls_Prospect, _
                                                ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            Dim i As Integer

            ' Nothing gives empty text. InsertProspect then skips execution if the email text is
            ' empty too.
            If typProspect.TelephoneNumbers Is Nothing Then Return ""

            'Save Telephone Numbers
            For i = 0 To typProspect.TelephoneNumbers.Length - 1
                With typProspect.TelephoneNumbers(i)
                    ' IDs are reset for an unsaved prospect, the same rule as in SaveEmails.
                    If typProspect.ID = 0 Then .ID = 0
                    .ReferenceType = ReferenceType.PROSPECT
                    .ReferenceID = typProspect.ID
                    ' The phone is tied to the prospect by reference type and ID, plus the
                    ' @ProspectID SQL text.
                    ._SQL_ReferenceID = "@ProspectID"
                End With
                ' Adds one save statement per telephone, each ending with a newline.
                sSQL = sSQL & clsTelephone.GetSQL_SaveTelephone(typProspect.TelephoneNumbers(i), _
                                                                typConnection) & vbNewLine
            Next i

        Catch ex As Exception
            ' On failure the partial SQL is replaced by the LogCriticalError call, as in
            ' SaveEmails.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Populate Prospect"
    ''' <summary>
    ''' Populate a Prospect.
    ''' </summary>
    ''' <param name="dstDataset">Dataset passed as result of SQL from GetSQL_Prospect</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <param name="lRow">Row to process from the Dataset: Default first row (0)</param>
    ''' <returns>Typed Dataset for Prospect</returns>
    ''' <remarks>
    ''' Created: 2010-10-05
    ''' </remarks>
    Public Shared Function Populate_Prospect(ByVal dstDataset As DataSet, _
                                             ByVal typConnection As clsConnectionVars, _
                                             Optional ByVal lRow As Long = 0) As cls_Prospect

        ' Returned blank when the dataset is empty or errors, so the result of this method is
        ' never Nothing.
        Dim typProspect As New cls_Prospect

        Try
            Dim eTrueFalseError As TrueFalseErrorType

            ' Rechecks emptiness, so callers can pass any GetSQL_Prospect result directly.
            eTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            Select Case eTrueFalseError
                Case TrueFalseErrorType.False
                    'There is data thus load the first row.
                    With dstDataset.Tables(0).Rows(lRow)
                        ' CLng on ID and the other ID columns needs non-null values. A DBNull in
                        ' any of them throws, and the prospect comes back only partly filled.
                        typProspect.ID = CLng(.Item("ID"))
                        typProspect.ProspectNo = .Item("ProspectNo").ToString
                        typProspect.ProspectName = .Item("ProspectName").ToString
                        typProspect.PostalAddressID = CLng(.Item("PostalAddressID"))
                        typProspect.PostalBranchID = CLng(.Item("PostalBranchID"))
                        typProspect.PostalContactPerson = .Item("PostalContactPerson").ToString
                        typProspect.OperationalAddressID = CLng(.Item("OperationalAddressID"))
                        typProspect.OperationalBranchID = CLng(.Item("OperationalBranchID"))
                        typProspect.OperationalContactPerson = .Item("OperationalContactPerson").ToString
                        ' The stored flag is cast straight to YesNoType, so the column holds the
                        ' enum's numeric value.
                        typProspect.OperationalSame = CType(.Item("OperationalSame"), DBConnector.YesNoType)
                        typProspect.Notes = .Item("Notes").ToString
                        typProspect.CustomerGroupID = CLng(.Item("CustomerGroupID"))
                        typProspect.SalesGroupID = CLng(.Item("SalesGroupID"))
                        typProspect.SalesAreaID = CLng(.Item("SalesAreaID"))
                        typProspect.SalesmanID = CLng(.Item("SalesmanID"))
                        typProspect.UserDef1 = .Item("UserDef1").ToString
                        typProspect.UserDef2 = .Item("UserDef2").ToString
                        typProspect.UserDef3 = .Item("UserDef3").ToString
                        typProspect.UserDef4 = .Item("UserDef4").ToString
                        typProspect.DebtorID = CLng(.Item("DebtorID"))
                        ' Val accepts null or text. For example, Priority '3' gives 3, while '' or
                        ' 'abc' gives 0.
                        typProspect.Priority = CInt(Val(.Item("Priority").ToString))
                        ' Clamped to the range 1 to 5. Priority 0 becomes 1 and 7 becomes 5, so a
                        ' blank priority reads as 1.
                        If typProspect.Priority < 1 Then typProspect.Priority = 1
                        If typProspect.Priority > 5 Then typProspect.Priority = 5
                        ' Val turns a null or non-numeric sale value into 0 instead of throwing.
                        typProspect.EstimatedSaleValue = CDec(Val(.Item("EstimatedSaleValue").ToString))
                        Dim EstimatedSaleDateString As String = .Item("EstimatedSaleDate").ToString
                        ' An unparseable or null EstimatedSaleDate falls back to today's date
                        ' rather than failing. The value saved later may therefore differ from
                        ' what was stored.
                        If IsDate(EstimatedSaleDateString) = True Then
                            typProspect.EstimatedSaleDate = Convert.ToDateTime(EstimatedSaleDateString)
                        Else
                            typProspect.EstimatedSaleDate = Today()
                        End If
                        ' Val again, so a null confidence reads as 0. No range is enforced here.
                        typProspect.ConfidenceOfSale = CInt(Val(.Item("ConfidenceOfSale").ToString))
                        typProspect.Active = CInt(.Item("Active"))
                        ' LastUpdated keeps the cls_Prospect default when the column is null.
                        If Not IsDBNull(.Item("LastUpdated")) Then typProspect.LastUpdated = CDate(.Item("LastUpdated"))
                    End With
                ' An empty result leaves the blank prospect with no message, which is how
                ' GetProspect's callers see "not found" if they call this directly.
                Case TrueFalseErrorType.True
                    'No Data Found do nothing.
                Case TrueFalseErrorType.Error
                    'Error getting data set.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProspect
    End Function
#End Region

#Region " Convert"

#Region "ConvertProspectToDebtor"
    ''' <summary>
    ''' Convert a prospect to debtor.
    ''' </summary>
    ''' <param name="typProspect">Prospect to convert.</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>Debtor</returns>
    ''' <remarks>
    ''' Created: 2010-10-06
    ''' </remarks>
    Public Shared Function ConvertProspectToDebtor(ByVal typProspect As cls_Prospect, _
                                                   ByVal typConnection As clsConnectionVars) As cls_Debtor
        ' On an exception the error is reported and the function ends without a Return, so the
        ' result is Nothing.
        Try

            Dim typDebtor As New cls_Debtor

            'Create Debtor
            Dim sDebtorNo As String = typProspect.ProspectNo
            ' Suffix counter used only when the prospect number is already a debtor number.
            Dim i As Integer = 0

            'Get QuickDefaults
            Dim QuickDefaults As New clsDefaultValueVar(typConnection, "DEBTOR_QUICKDEFAULTS")

            'Check if the prospect number already exists as a debtor number. 
            If clsDebtor.IsExist_Debtor(sDebtorNo, typConnection) = True Then
                'A debtor already exists with this prospect number.
                'If it exists, add digit
                While clsDebtor.IsExist_Debtor(sDebtorNo & i, typConnection) = True
                    ' Appends 0, 1, 2 and so on directly to the number. If P100 and P1000 are
                    ' taken, the loop tries P1001 next and uses it if free.
                    i = i + 1
                End While
                ' The first free suffixed number becomes the debtor number.
                sDebtorNo = sDebtorNo & i
            End If

            With typDebtor
                ' ID 0 marks a new debtor for the insert SQL.
                .ID = 0
                .DebtorNo = sDebtorNo
                .DebtorName = typProspect.ProspectName
                .PostalAddressID = typProspect.PostalAddressID
                .PostalBranchID = typProspect.PostalBranchID
                .PostalContactPerson = typProspect.PostalContactPerson
                .OperationalAddressID = typProspect.OperationalAddressID
                .OperationalBranchID = typProspect.OperationalBranchID
                .OperationalContactPerson = typProspect.OperationalContactPerson
                .OperationalSame = typProspect.OperationalSame
                .Notes = typProspect.Notes
                ' A zero grouping ID on the prospect means unset and is replaced by the
                ' DEBTOR_QUICKDEFAULTS value. Val turns a missing or non-numeric default into 0.
                If typProspect.CustomerGroupID = 0 Then
                    .CustomGroupID = CLng(Val(QuickDefaults.GetValue("DQDEF_CUSTOMERGROUP", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                Else
                    .CustomGroupID = typProspect.CustomerGroupID
                End If
                ' Salesman follows the same rule: the prospect's value wins when non-zero.
                If typProspect.SalesmanID = 0 Then
                    .SalesManID = CLng(Val(QuickDefaults.GetValue("DQDEF_SALESMAN", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                Else
                    .SalesManID = typProspect.SalesmanID
                End If
                If typProspect.SalesGroupID = 0 Then
                    .SalesGroupID = CLng(Val(QuickDefaults.GetValue("DQDEF_SALESGROUPID", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                Else
                    .SalesGroupID = typProspect.SalesGroupID
                End If
                ' The sales area has the same fallback to DQDEF_SALESAREA when the prospect's is
                ' zero.
                If typProspect.SalesAreaID = 0 Then
                    .SalesAreaID = CLng(Val(QuickDefaults.GetValue("DQDEF_SALESAREA", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                Else
                    .SalesAreaID = typProspect.SalesAreaID
                End If
                ' Terms, credit, invoicing, currency, insurance, pricing, tax and discount
                ' settings come only from the quick defaults, since a prospect has no such fields.
                .TermsID = CLng(Val(QuickDefaults.GetValue("DQDEF_TERMS", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .CreditTypeID = CLng(Val(QuickDefaults.GetValue("DQDEF_CREDITTYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .CreditLimit = Val(QuickDefaults.GetValue("DQDEF_CREDITLIMIT", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                .AccountStatusID = CLng(Val(QuickDefaults.GetValue("DQDEF_STATUS", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                ' Yes/no defaults go through DetermineYesNo, which maps the stored setting to a
                ' YesNoType.
                .CreditorAppicationlOnFile = clsCommonFunctions.DetermineYesNo(QuickDefaults.GetValue("DQDEF_CREDITAPPLICATION", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
                .CreditCheck = clsCommonFunctions.DetermineYesNo(QuickDefaults.GetValue("DQDEF_CREDITCHECK", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
                .ProofOfDelivery = clsCommonFunctions.DetermineYesNo(QuickDefaults.GetValue("DQDEF_PROOFOFDELIVERY", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
                .OrderNoRequired = clsCommonFunctions.DetermineYesNo(QuickDefaults.GetValue("DQDEF_ORDERNOREQD", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
                .Partial_BackOrder = clsCommonFunctions.DetermineYesNo(QuickDefaults.GetValue("DQDEF_ALLOWBACKORDER", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
                .InvoiceTypeID = CLng(Val(QuickDefaults.GetValue("DQDEF_INVOICETYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .PrintInvoice = clsCommonFunctions.DetermineYesNo(QuickDefaults.GetValue("DQDEF_PRINTINVOICE", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
                .InvoiceMethodID = CLng(Val(QuickDefaults.GetValue("DQDEF_INVOICEMETHOD", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .StatementPrint = clsCommonFunctions.DetermineYesNo(QuickDefaults.GetValue("DQDEF_STATEMENTPRINT", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
                .CurrencyID = CLng(Val(QuickDefaults.GetValue("DQDEF_CURRENCY", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .InsuranceFlag = clsCommonFunctions.DetermineYesNo(QuickDefaults.GetValue("DQDEF_INSURANCE", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
                .InsuranceChargeType = CLng(Val(QuickDefaults.GetValue("DQDEF_INSCHARGETYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .ApplyDGRateFlag = clsCommonFunctions.DetermineYesNo(QuickDefaults.GetValue("DQDEF_APPLYDGRATE", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
                .ApplyDGRateChargeType = CLng(Val(QuickDefaults.GetValue("DQDEF_DGRATECHAERGETYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .DebtorPricingMethod = CLng(Val(QuickDefaults.GetValue("DQDEF_PRICINGMETHOD", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .CostCentreID = CLng(Val(QuickDefaults.GetValue("DQDEF_COSTCENTRE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .TaxTypeID = CLng(Val(QuickDefaults.GetValue("DQDEF_TAXTYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .SalesDiscountPercentage = Val(QuickDefaults.GetValue("DQDEF_SALESDISCOUNT", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                .SettlementDiscountPercentage = Val(QuickDefaults.GetValue("DQDEF_SETTDISCOUNT", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                .DebtorPricingMethod = CLng(Val(QuickDefaults.GetValue("DQDEF_PRICINGMETHOD", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .PricingCodeID = CLng(Val(QuickDefaults.GetValue("DQDEF_PRICINGGROUP", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .MinimumOrderValue = Val(QuickDefaults.GetValue("DQDEF_MINORDERVALUE", clsDefaultValueVar.EnumReturnValue.DefaultValue))

                ' Addresses, phones and emails are taken from the prospect loaded with
                ' bLoadProspectOnly False, so they hold the stored rows.
                .PostalAddress = typProspect.PostalAddress
                .OperationalAddress = typProspect.OperationalAddress

                'Telephone Numbers
                .TelephoneNumbers = typProspect.TelephoneNumbers

                'Email Addresses
                .EmailAddresses = typProspect.EmailAddresses

                ' DateClosed and LastUpdated are both stamped with the current local time.
                .DateClosed = Now()
                .LastUpdated = Now()
            End With

            ' The debtor is only built here. Saving it is left to the caller's INSERT.
            Return typDebtor
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#End Region

#Region "SQL Functions"

#Region "Update Prospect_NonML"
    ''' <summary>
    ''' Returns the SQL for updating the non multilingual fields of the Prospect table
    ''' </summary>
    ''' <param name="typProspect">Structure of type cls_Prospect that has the details of the Prospect that has to be updated.</param>
    ''' <param name="typConnection">Structure of type clsConnectionVars that contains the connection variables.</param>
    ''' <returns>SQL for updating the non multilingual details of the Prospect table</returns>
    ''' <remarks>
    ''' Created 2011-06-20
    ''' </remarks>
    Public Shared Function GetSQL_Update_Prospect_NonML(ByVal typProspect As cls_Prospect, _
                                                        ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            'Prospect
            With typProspect
                ' Writes only IDs, the OperationalSame flag and Active. ProspectNo, name,
                ' contacts, notes, UserDef fields, priority and sale estimates are left untouched,
                ' because UpdateProspect sends text to Prospect_ML in this mode.
                sSQL = " UPDATE [Prospect] "

                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [PostalAddressID] = " & .PostalAddressID
                sSQL = sSQL & ", [PostalBranchID] = " & .PostalBranchID
                sSQL = sSQL & ", [OperationalAddressID] = " & .OperationalAddressID
                sSQL = sSQL & ", [OperationalSame] = " & .OperationalSame
                sSQL = sSQL & ", [OperationalBranchID] = " & .OperationalBranchID
                sSQL = sSQL & ", [CustomerGroupID] = " & .CustomerGroupID
                sSQL = sSQL & ", [SalesmanID] = " & .SalesmanID
                sSQL = sSQL & ", [SalesGroupID] = " & .SalesGroupID
                sSQL = sSQL & ", [SalesAreaID] = " & .SalesAreaID
                sSQL = sSQL & ", [Active] = " & .Active
                ' LastUpdated takes the server's getdate(), not the object's value.
                sSQL = sSQL & ", [LastUpdated] = getdate() "

                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' The ID is concatenated as a number, so the UPDATE changes only the row with that
                ' ID.
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            ' On failure the returned text becomes the LogCriticalError call, which UpdateProspect
            ' then runs in place of the update.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Update Prospect"
    ''' <summary>
    ''' Returns the SQL for update to the Prospect table
    ''' </summary>
    ''' <param name="typProspect">Structure of type cls_Prospect that has the details of the Prospect that has to be updated.</param>
    ''' <param name="typConnection">Structure of type clsConnectionVars that contains the connection variables.</param>
    ''' <returns>SQL for updating details to the Prospect table</returns>
    ''' <remarks>
    ''' Created 2010-10-04
    ''' </remarks>
    Public Shared Function GetSQL_Update_Prospect(ByVal typProspect As cls_Prospect, _
                                                  ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            'Prospect
            With typProspect
                sSQL = " UPDATE [Prospect] "

                sSQL = sSQL & " SET "
                ' Text fields are quoted through Str2SQL. Numeric and enum fields are concatenated
                ' as they are.
                sSQL = sSQL & "  [ProspectNo] = " & typConnection.dbcConnector.Str2SQL(.ProspectNo)
                sSQL = sSQL & ", [ProspectName] = " & typConnection.dbcConnector.Str2SQL(.ProspectName)
                sSQL = sSQL & ", [PostalAddressID] = " & .PostalAddressID
                sSQL = sSQL & ", [PostalBranchID] = " & .PostalBranchID
                sSQL = sSQL & ", [PostalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
                sSQL = sSQL & ", [OperationalAddressID] = " & .OperationalAddressID
                sSQL = sSQL & ", [OperationalBranchID] = " & .OperationalBranchID
                sSQL = sSQL & ", [OperationalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
                sSQL = sSQL & ", [OperationalSame] = " & .OperationalSame
                sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & ", [CustomerGroupID] = " & .CustomerGroupID
                sSQL = sSQL & ", [SalesmanID] = " & .SalesmanID
                sSQL = sSQL & ", [SalesGroupID] = " & .SalesGroupID
                sSQL = sSQL & ", [SalesAreaID] = " & .SalesAreaID
                sSQL = sSQL & ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL = sSQL & ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL = sSQL & ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL = sSQL & ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                ' Priority is written as held. Populate_Prospect's 1 to 5 clamp applies only when
                ' reading.
                sSQL = sSQL & ", [Priority] = " & .Priority
                sSQL = sSQL & ", [EstimatedSaleValue] = " & .EstimatedSaleValue
                ' The date goes through Date2SQL to become a SQL date literal.
                sSQL = sSQL & ", [EstimatedSaleDate] = " & typConnection.dbcConnector.Date2SQL(.EstimatedSaleDate)
                sSQL = sSQL & ", [ConfidenceOfSale] = " & .ConfidenceOfSale
                sSQL = sSQL & ", [Active] = " & .Active
                ' As in the non-ML variant, LastUpdated is set by the server, not taken from the
                ' object.
                sSQL = sSQL & ", [LastUpdated] = getdate() "

                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            ' The same failure pattern: the LogCriticalError call replaces the partial SQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Insert Prospect"
    ''' <summary>
    ''' Returns the SQL for insert to the Prospect table
    ''' </summary>
    ''' <param name="typProspect">Structure of type cls_Prospect that has the details of the Prospect that has to be added.</param>
    ''' <param name="typConnection">Structure of type clsConnectionVars that contains the connection variables.</param>
    ''' <returns>SQL for inserting details to the Prospect table</returns>
    ''' <remarks>
    ''' Created 2010-10-04
    ''' </remarks>
    Public Shared Function GetSQL_Insert_Prospect(ByVal typProspect As cls_Prospect, _
                                                  ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            Dim newCode As New clsDefaultValueVar(typConnection, "CRM")
            ' The setting is read here rather than passed in, so both the SQL and InsertProspect's
            ' message depend on the same stored setting.
            Dim eAutoCRMProspectNo As DBConnector.YesNoType = clsCommonFunctions.DetermineYesNo(newCode.GetValue("AUTO_NUMBER_PROSPECTS", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
            If eAutoCRMProspectNo = YesNoType.Yes Then
                ' DECLARE and the INSERT run in one batch, so the variable set from
                ' GenerateNumber's SQL for CRM_PROSPECT is in scope for the VALUES list.
                sSQL = sSQL & " DECLARE @CRM_PROSPECTNO AS NVARCHAR(50) "
                sSQL = sSQL & " SET @CRM_PROSPECTNO = (" & clsCommonFunctions.GenerateNumber(typConnection, _
                        "CRM_PROSPECT") & ") " & vbNewLine
            End If

            'Prospect
            With typProspect
                sSQL = sSQL & " INSERT INTO [Prospect] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ProspectNo] "
                sSQL = sSQL & ", [ProspectName] "
                sSQL = sSQL & ", [PostalAddressID] "
                sSQL = sSQL & ", [PostalBranchID] "
                sSQL = sSQL & ", [PostalContactPerson] "
                sSQL = sSQL & ", [OperationalAddressID] "
                sSQL = sSQL & ", [OperationalBranchID] "
                sSQL = sSQL & ", [OperationalContactPerson] "
                sSQL = sSQL & ", [OperationalSame] "
                sSQL = sSQL & ", [Notes] "
                sSQL = sSQL & ", [CustomerGroupID] "
                sSQL = sSQL & ", [SalesmanID] "
                sSQL = sSQL & ", [SalesGroupID] "
                sSQL = sSQL & ", [SalesAreaID] "
                sSQL = sSQL & ", [UserDef1] "
                sSQL = sSQL & ", [UserDef2] "
                sSQL = sSQL & ", [UserDef3] "
                sSQL = sSQL & ", [UserDef4] "
                sSQL = sSQL & ", [Priority] "
                sSQL = sSQL & ", [EstimatedSaleValue] "
                sSQL = sSQL & ", [EstimatedSaleDate] "
                sSQL = sSQL & ", [ConfidenceOfSale] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [CreatedByUserID] "
                sSQL = sSQL & " ) "

                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' With auto numbering on, the object's ProspectNo is ignored.
                If eAutoCRMProspectNo = YesNoType.Yes Then
                    sSQL = sSQL & " @CRM_PROSPECTNO "
                Else
                    sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.ProspectNo)
                End If
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ProspectName)
                sSQL = sSQL & ", " & .PostalAddressID
                sSQL = sSQL & ", " & .PostalBranchID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
                sSQL = sSQL & ", " & .OperationalAddressID
                sSQL = sSQL & ", " & .OperationalBranchID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
                sSQL = sSQL & ", " & .OperationalSame
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & ", " & .CustomerGroupID
                sSQL = sSQL & ", " & .SalesmanID
                sSQL = sSQL & ", " & .SalesGroupID
                sSQL = sSQL & ", " & .SalesAreaID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL = sSQL & ", " & .Priority
                sSQL = sSQL & ", " & .EstimatedSaleValue
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EstimatedSaleDate)
                sSQL = sSQL & ", " & .ConfidenceOfSale
                sSQL = sSQL & ", " & .Active
                ' Unlike the UPDATE SQL, LastUpdated and CreatedByUserID come from the object
                ' here.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL = sSQL & ", " & .CreatedByUserID
                ' The column list and the VALUES list each have 25 entries in the same order.
                ' Adding a column means adding it at the same position in both.
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            ' On failure the LogCriticalError call replaces the INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "GetSQL_Prospect"
    ''' <summary>
    ''' Select a or more Prospect
    ''' </summary>
    ''' <param name="sCondition">Condition used to Select Prospect</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>SQL to Select Prospect</returns>
    ''' <remarks>
    ''' Created: 2010-10-04
    ''' </remarks>
    Public Shared Function GetSQL_Prospect(ByVal sCondition As String, _
                                           ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            'Prospect
            sSQL = sSQL & " SELECT * FROM ( "
            ' The inner SELECT is wrapped and aliased [Prospect] so sCondition can filter on the
            ' resolved column names. For example, " WHERE [ProspectNo] = 'X'" matches the
            ' language-specific value.
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [Prospect].[ID] "
            ' GetSQL_MLField supplies the column expression for a text field that may have a
            ' translation in Prospect_ML. The resolved column keeps the name ProspectNo.
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ProspectNo", "Prospect", "Prospect_ML", "ProspectNo")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ProspectName", "Prospect", "Prospect_ML", "ProspectName")
            sSQL = sSQL & ", [PostalAddressID] "
            sSQL = sSQL & ", [PostalBranchID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "PostalContactPerson", "Prospect", "Prospect_ML", "PostalContactPerson")
            sSQL = sSQL & ", [OperationalAddressID] "
            sSQL = sSQL & ", [OperationalBranchID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "OperationalContactPerson", "Prospect", "Prospect_ML", "OperationalContactPerson")
            sSQL = sSQL & ", [OperationalSame] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "Prospect", "Prospect_ML", "Notes")
            sSQL = sSQL & ", [CustomerGroupID] "
            sSQL = sSQL & ", [SalesmanID] "
            sSQL = sSQL & ", [SalesGroupID] "
            sSQL = sSQL & ", [SalesAreaID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef1", "Prospect", "Prospect_ML", "UserDef1")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef2", "Prospect", "Prospect_ML", "UserDef2")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef3", "Prospect", "Prospect_ML", "UserDef3")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef4", "Prospect", "Prospect_ML", "UserDef4")
            sSQL = sSQL & ", [Priority] "
            sSQL = sSQL & ", [EstimatedSaleValue] "
            sSQL = sSQL & ", [EstimatedSaleDate] "
            sSQL = sSQL & ", [ConfidenceOfSale] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [DebtorID] "
            sSQL = sSQL & " FROM [Prospect] "
            ' The LEFT JOIN keeps prospects that have no Prospect_ML row for the current language.
            sSQL = sSQL & " LEFT JOIN [Prospect_ML] ON [Prospect_ML].[ProspectID] = [Prospect].[ID] "
            ' The language is fixed when the SQL is built, from the handler's current language.
            sSQL = sSQL & " AND [Prospect_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL = sSQL & " ) AS [Prospect] "
            ' sCondition is appended as it is, so it must start with WHERE. An empty sCondition
            ' selects every prospect.
            sSQL = sSQL & sCondition


        Catch ex As Exception
            ' On failure the returned SQL is the LogCriticalError call, which GetDataSet then runs
            ' in place of the SELECT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "GetSQL_CreateDebtor"
    ''' <summary>
    ''' Get the SQL needed to create a new debtor.
    ''' </summary>
    ''' <param name="lProspectID">ProspectID</param>
    ''' <returns>SQL</returns>
    ''' <remarks>
    ''' Created: 2010-10-06
    ''' </remarks>
    Private Shared Function GetSQL_CreateDebtor(ByVal lProspectID As Long, _
                                                ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim newCode As clsDefaultValueVar
        Dim debtorAccountStatus As clsDebtorAccountStatusVar
        Dim ePOD As DBConnector.YesNoType
        Try
            ' Debtor defaults and the account status lookup are created for each call. Only the
            ' invoice type and tax IDs are cached.
            newCode = New clsDefaultValueVar(typConnection, "Debtor")
            debtorAccountStatus = New clsDebtorAccountStatusVar(typConnection)
            ' Both cached IDs load together while the invoice type is still 0. The tax lookup goes
            ' through Val, so a non-numeric result becomes 0.
            If _lDefaultInvoiceTypeID = 0 Then
                _lDefaultInvoiceTypeID = CLng(typConnection.prmParameters.GetParamID("INVOICE_TYPE", SearchParam_Types.Code, "DETAIL", SearchParam_SortByTypes.Code))
                _lDefaultTaxID = CLng(Val(typConnection.prmParameters.GetParamID("TAX_TYPE", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.Code)))
            End If
            ' ePOD stays at its default unless the Debtor "POD" default equals the stored Yes
            ' value.
            If Val(newCode.GetValue("POD", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes) Then
                ePOD = DBConnector.YesNoType.Yes
            End If

            sSQL = sSQL & "INSERT INTO [Debtor] "
            sSQL = sSQL & " ( [DebtorNo] "
            sSQL = sSQL & " , [DebtorName] "
            sSQL = sSQL & " , [PostalContactPerson] "
            sSQL = sSQL & " , [OperationalContactPerson] "
            sSQL = sSQL & " , [OperationalSame] "
            sSQL = sSQL & " , [Notes] "
            sSQL = sSQL & " , [DateOpened] "
            sSQL = sSQL & " , [PostalAddressID] "
            sSQL = sSQL & " , [OperationalAddressID] "
            sSQL = sSQL & " , [Active] "
            sSQL = sSQL & " , [LastUpdated] "
            sSQL = sSQL & " , [CustomGroupID] "
            sSQL = sSQL & " , [SalesmanID] "
            sSQL = sSQL & " , [SalesGroupID] "
            sSQL = sSQL & " , [SalesAreaID] "
            sSQL = sSQL & " , [AccountStatusID] "
            sSQL = sSQL & " , [StatementPrint]"
            sSQL = sSQL & " , [TaxTypeID] "
            sSQL = sSQL & " , [PrintInvoice] "
            sSQL = sSQL & " , [SalesAreaID] "
            sSQL = sSQL & " , [InvoiceTypeID] "
            sSQL = sSQL & " , [ProofOfDelivery] "
            sSQL = sSQL & " )"

            ' INSERT...SELECT takes the prospect's own columns straight from the Prospect table,
            ' not through the language join.
            sSQL = sSQL & "SELECT "
            sSQL = sSQL & "  ProspectNo "
            sSQL = sSQL & ", ProspectName "
            sSQL = sSQL & ", [PostalContactPerson] "
            sSQL = sSQL & ", [OperationalContactPerson] "
            sSQL = sSQL & ", [OperationalSame] "
            ' Notes are prefixed with "Created from prospect" and a space. The cast to
            ' NVARCHAR(4000) is needed for the + concatenation with the stored notes.
            sSQL = sSQL & ", N'Created from prospect' + ' ' + CAST(Prospect.Notes AS NVarchar(4000)) "
            sSQL = sSQL & ", GETDATE() "
            sSQL = sSQL & ", [CustomerGroupID] "
            sSQL = sSQL & ", [SalesmanID] "
            sSQL = sSQL & ", [SalesGroupID] "
            sSQL = sSQL & ", [SalesAreaID] "
            sSQL = sSQL & ", [PostalAddressID] "
            sSQL = sSQL & ", [OperationalAddressID] "
            sSQL = sSQL & ", 1 " 'Debtor stauts active
            sSQL = sSQL & ", GETDATE() " 'Get current Date
            ' Uses the account status ID for Open, matching the inline comment.
            sSQL = sSQL & ", " & debtorAccountStatus.GetValue(EnumDebtorAccountStatus.Open, ManageParameters.ReturnTypes.ID, typConnection) 'New Debtor Account Status must be open.
            sSQL = sSQL & ", 1 "  'Statement Print
            sSQL = sSQL & ", " & _lDefaultTaxID  'Tax Type
            sSQL = sSQL & ", 1 " 'Print Invoice
            ' The sales area comes from the DEF_DB_SALESAREA default via Val, so a missing setting
            ' becomes 0.
            sSQL = sSQL & ", " & Val(newCode.GetValue("DEF_DB_SALESAREA", clsDefaultValueVar.EnumReturnValue.DefaultValue)) 'Default Sales Area
            sSQL = sSQL & ", " & _lDefaultInvoiceTypeID  'Invoice Type.
            sSQL = sSQL & ", " & ePOD 'Proof of delivery.

            sSQL = sSQL & "FROM Prospect "
            ' The WHERE on the prospect ID means one inserted row, or none when no prospect has
            ' that ID.
            sSQL = sSQL & "WHERE Prospect.ID = " & lProspectID

        Catch ex As Exception
            ' On failure the LogCriticalError call replaces the INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "GetSQL_CreateDebtorTelephone"
    ''' <summary>
    ''' Get the SQL needed to create the telephone numbers of a prospect as Debtor Telephone numbers.
    ''' </summary>
    ''' <param name="lProspectID">ProspectID</param>
    ''' <param name="lDebtorID">DebtorID</param>
    ''' <returns>SQL</returns>
    ''' <remarks>
    ''' Created: 2010-10-11
    ''' </remarks>
    Private Shared Function GetSQL_CreateDebtorTelephone(ByVal lProspectID As Long, _
                                                         ByVal lDebtorID As Long, _
                                                         ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Copies every telephone row of the prospect to the debtor with INSERT...SELECT. Type,
            ' number, default flag and description are kept, and the source rows stay in place.
            sSQL = sSQL & "INSERT INTO Telephone  "
            sSQL = sSQL & "(  TelephoneTypeID "
            sSQL = sSQL & " , ReferenceID "
            sSQL = sSQL & " , ReferenceType "
            sSQL = sSQL & " , TelephoneNo "
            sSQL = sSQL & " , IsDefault "
            sSQL = sSQL & " , [Description]"
            sSQL = sSQL & ") "
            sSQL = sSQL & "SELECT "
            sSQL = sSQL & "  TelephoneTypeID "
            ' lDebtorID must already hold the new identity, because it is written into every
            ' copied row.
            sSQL = sSQL & " , " & lDebtorID
            sSQL = sSQL & " , " & 6 'Debtors
            sSQL = sSQL & " , TelephoneNo "
            sSQL = sSQL & " , IsDefault "
            sSQL = sSQL & " , [Description] "
            sSQL = sSQL & "FROM "
            sSQL = sSQL & "  Telephone "
            sSQL = sSQL & "WHERE ReferenceType = " & 9 'The prospect reference is 9
            ' A prospect with no phones copies nothing, which is not an error.
            sSQL = sSQL & " AND ReferenceID = " & lProspectID

        Catch ex As Exception
            ' On failure the LogCriticalError call replaces the copy, and it is sent in the same
            ' batch as the email copy.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "GetSQL_CreateDebtorEmail"
    ''' <summary>
    ''' Get the SQL needed to create the Email Addresses of a prospect as Debtor Email Addresses.
    ''' </summary>
    ''' <param name="lProspectID">ProspectID</param>
    ''' <param name="lDebtorID">DebtorID</param>
    ''' <returns>SQL</returns>
    ''' <remarks>
    ''' Created: 2010-10-11
    ''' </remarks>
    Private Shared Function GetSQL_CreateDebtorEmail(ByVal lProspectID As Long, _
                                                     ByVal lDebtorID As Long, _
                                                     ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Copies every email row of the prospect to the debtor the same way as the telephone
            ' copy, keeping type, address, default flag and description.
            sSQL = sSQL & "INSERT INTO Email  "
            sSQL = sSQL & "(  EmailTypeID "
            sSQL = sSQL & " , ReferenceID "
            sSQL = sSQL & " , ReferenceType "
            sSQL = sSQL & " , EmailAddress "
            sSQL = sSQL & " , IsDefault "
            sSQL = sSQL & " , [Description]"
            sSQL = sSQL & ") "
            sSQL = sSQL & "SELECT "
            sSQL = sSQL & "  EmailTypeID "
            ' The new debtor's identity is written into every copied email row.
            sSQL = sSQL & " , " & lDebtorID
            sSQL = sSQL & " , " & 6 'Debtors
            sSQL = sSQL & " , EmailAddress "
            sSQL = sSQL & " , IsDefault "
            sSQL = sSQL & " , [Description] "
            sSQL = sSQL & "FROM "
            sSQL = sSQL & "  Email "
            sSQL = sSQL & "WHERE ReferenceType = " & 9 'The prospect reference is 9
            ' A prospect with no emails copies nothing.
            sSQL = sSQL & " AND ReferenceID = " & lProspectID

        Catch ex As Exception
            ' On failure the LogCriticalError call replaces the copy.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#End Region

#Region " iGetDetails Interface "

#Region "Get Details"
    ''' <summary>
    ''' Get details for the AdvancedTextBox Prospect lookup.
    ''' </summary>
    ''' <param name="lID">ProspectID</param>
    ''' <param name="sCode">Code to look up.</param>
    ''' <param name="sDescription">Description of code to look up.</param>
    ''' <param name="sSearch1">Not used</param>
    ''' <param name="sSearch2">Not used</param>
    ''' <param name="eSearch">Search</param>
    ''' <param name="chlHandler">Connection Variables</param>
    ''' <returns>Boolean Flag indicating success.</returns>
    Public Function GetDetails(ByRef lID As Long, _
                               ByRef sCode As String, _
                               ByRef sDescription As String, _
                               ByVal sSearch1 As String, _
                               ByVal sSearch2 As String, _
                               ByVal eSearch As AdvancedTextBox.eSearchField, _
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean _
                               Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""

            ' A code search with an empty code answers False at once, without querying.
            If eSearch = eSearchField.Code And sCode = "" Then Return False

            If eSearch <> eSearchField.ID Then
                ' Non-ID searches are wrapped so the WHERE can use the resolved ProspectNo and
                ' ProspectName. TOP 2 is enough to tell one match from several.
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT Prospect.[ID] "
            ' Uses the Handler overload of GetSQL_MLField, because this instance method receives
            ' no clsConnectionVars.
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "ProspectNo", "Prospect", "Prospect_ML", "ProspectNo")
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "ProspectName", "Prospect", "Prospect_ML", "ProspectName")
            sSQL = sSQL & "  , Prospect.Active "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "   [Prospect] "
            sSQL = sSQL & "   LEFT JOIN "
            sSQL = sSQL & "   [Prospect_ML] "
            sSQL = sSQL & "   ON "
            sSQL = sSQL & "   ( "
            sSQL = sSQL & "      [Prospect].ID = [Prospect_ML].ProspectID "
            sSQL = sSQL & "      AND [Prospect_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSQL = sSQL & "   ) "

            If eSearch = eSearchField.ID Then

                ' ID searches query the table directly with no Active filter, so inactive
                ' prospects are still found by ID.
                sSQL = sSQL & " WHERE [Prospect].[ID] = " & lID

            Else

                sSQL = sSQL & " ) As [Prospect] "
                sSQL = sSQL & " WHERE "

                Select Case eSearch
                    Case eSearchField.Code
                        ' A code search matches ProspectNo exactly, quoted through Str2SQL.
                        sSQL = sSQL & " [ProspectNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        ' A description search matches ProspectName exactly. There is no partial
                        ' match.
                        sSQL = sSQL & " [ProspectName] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' Code and name lookups return only active prospects.
                sSQL = sSQL & " AND Active = " & 1

            End If

            ' Queries through the handler's DatabaseObject, not a clsConnectionVars connector.
            Dim dstDS As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstDS)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    ' A read error reports the stored exception and answers False.
                    Return False
                Case TrueFalseErrorType.True
                    ' No match answers False and leaves the ByRef values unchanged.
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows means the code or name is ambiguous. The method answers False and
                    ' leaves the ByRef values unchanged.
                    If dstDS.Tables(0).Rows.Count > 1 Then
                        'Too manny rows returned
                        Return False
                    Else
                        ' A single match writes the code, name and ID back through the ByRef
                        ' parameters, so the lookup box shows the stored values.
                        sCode = dstDS.Tables(0).Rows(0).Item("ProspectNo").ToString
                        sDescription = dstDS.Tables(0).Rows(0).Item("ProspectName").ToString
                        lID = CLng(dstDS.Tables(0).Rows(0).Item("ID"))

                        Return True
                    End If

            End Select

        Catch ex As Exception
            ' Exceptions are shown as exclamations rather than critical errors, and the method
            ' falls through to False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Exclamation)
        End Try

        ' Reached after an exception, with any ByRef values written before it left as they are.
        Return False
    End Function

#End Region

#End Region

End Class
