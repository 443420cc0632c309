' Reads, writes and deactivates account rows in the FMS_Account table, and keeps a parent
' company's account mappings in step with them. SaveAccounts runs a batch of edited accounts
' inside one local transaction, building statements with the GetSQL_ helpers and handing
' translated names to clsAccount_ML. When every row succeeds, it calls UpdateMappings, which opens
' a second connection to the parent database, writes or deletes mapping rows there in a separate
' transaction, and can mail the parent a list of accounts newly marked for approval. Reads go
' through GetSQL_FMS_Account and Populate_FMS_Account; Populate_FMS_Account also records original
' flag values, which UpdateMappings later compares against. GetDetails serves single-account
' lookups for the find control, and IsBalanceAccount caches one parameter ID in a shared field for
' the life of the process.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Almost every member is Shared and works through the clsConnectionVars passed in. GetDetails is
''' the exception: it is an instance method because the interface requires one, and it works through
''' the Handler it receives instead.
''' </summary>
Public Class clsAccount
    'implements the interface for findmodule to get details for a single account.
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Cached parameter ID for the balance account type. 0 means it has not been loaded yet, so
    ''' IsBalanceAccount looks it up on first use. The value is then shared by every caller until
    ''' the process ends.
    ''' </summary>
    Private Shared _lAccountType_BalanceAccount As Long

#Region "Save Account Functions"
    ''' <summary>
    ''' Saves a batch of accounts that may be new, deleted or changed. It returns True only when
    ''' every local statement, the parent mapping update and the local commit path all succeed. Any
    ''' failure rolls back all local changes made by this call.
    ''' </summary>
    Public Shared Function SaveAccounts(ByVal lstAccounts As SortedList, ByVal typParent As cls_CompanyParent, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnSuccess As Boolean
        Try
            Dim strSQL As String = ""
            Dim dtsDataSet As DataSet

            'create a hashtable so we can keep the correct id for the updating of the mappings
            Dim htbAccountIDs As New Hashtable


            ' Every local insert, update and deactivation below runs in this one transaction, so a
            ' failure part way through leaves none of the batch applied.
            typConnection.dbcConnector.BeginTransaction()

            'loop through and save each account
            For i As Integer = 0 To lstAccounts.Count - 1
                ' The list is walked by index in SortedList key order. The ParentID remapping
                ' below relies on this: a new parent account must come earlier in the order than
                ' its children so that its real ID is already in htbAccountIDs.
                Dim typCurAccount As cls_FMS_Account = CType(lstAccounts.GetByIndex(i), cls_FMS_Account)

                'see if parentID has been set (as part of the transaction) and if so change to correct ID
                If typCurAccount.ParentID > 0 Then
                    ' Rewrites ParentID through the table of saved IDs. For example, a new account
                    ' held as ID 5 that was inserted and received identity 120 has the entry 5 ->
                    ' 120, so a child carrying ParentID 5 is written with 120. Existing accounts
                    ' map to themselves, so their children keep the same value.
                    typCurAccount.ParentID = htbAccountIDs(typCurAccount.ParentID)
                End If

                If typCurAccount._IsNew Then
                    'nothing has been set yet
                    'retrieve the SQL statement to insert row into UDTTable for this account
                    strSQL = GetSQL_Insert_FMS_Account(typCurAccount, typConnection)
                    ' The identity query is appended to the insert and runs in the same batch, so
                    ' the dataset's first row carries the ID the database just assigned to this
                    ' row.
                    strSQL &= "SELECT @@IDENTITY AS [ID] "
                    dtsDataSet = typConnection.dbcConnector.GetDataSet(strSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                        Case TrueFalseErrorType.Error
                            'error getting details.  
                            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            blnSuccess = False
                        Case Else
                            ' Records the in-memory ID against the database-assigned one. Both
                            ' later ParentID lookups and UpdateMappings read the real ID from this
                            ' entry.
                            htbAccountIDs(typCurAccount.ID) = dtsDataSet.Tables(0).Rows(0).Item("ID")
                            blnSuccess = True
                    End Select
                Else
                    ' eID value not required for Delete processing.  use ID
                    If typCurAccount._IsDeleted Then
                        ' A deleted account keeps its own ID in the table so that UpdateMappings
                        ' can still resolve it when deleting the parent's mapping.
                        htbAccountIDs(typCurAccount.ID) = typCurAccount.ID
                        'new code to delete the corresponding GL account of this cash account 
                        strSQL = "UPDATE FMS_Account SET Active = 0 WHERE ID = " & typCurAccount.ID
                        ' Deletion is a soft deactivation of both the account and its GL account
                        ' rows, sent as one two-statement batch in the open transaction.
                        strSQL &= " UPDATE FMS_GL_Account SET Active = 0 WHERE AccountID = " & typCurAccount.ID
                        blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                    Else

                        htbAccountIDs(typCurAccount.ID) = typCurAccount.ID
                        'node already exists.  therefor retrieve SQL statement to update UDTTable for this Area

                        If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                            strSQL = GetSQL_Update_FMS_Account(typCurAccount, typConnection)
                        Else
                            strSQL = GetSQL_Update_FMS_Account_NonML(typCurAccount, typConnection)
                        End If
                        blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

                        If blnSuccess Then
                            'update each language field
                            'check if calendar is multilingual or language is set to not the default language
                            If Not sysInfo.MultiLingualDisplayOnly And typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                                'calendar is multilingual, so go save all the non-default language fields
                                blnSuccess = clsAccount_ML.Update_FMS_Account_ML(typCurAccount, typConnection)
                            End If
                            blnSuccess = blnSuccess AndAlso typConnection.dbcConnector.ExecTransaction(strSQL)
                        End If
                    End If
                End If
                ' The first failure ends the loop, so the remaining accounts are not attempted and
                ' the rollback below discards the rows already written.
                If Not blnSuccess Then
                    Exit For
                End If
            Next

            ' Mappings are updated while the local transaction is still open. A failure here
            ' therefore also rolls back the local account changes.
            If blnSuccess Then
                'we have update this dataset first so now update all the t_accounts for all items that have been deleted
                blnSuccess = clsAccount.UpdateMappings(lstAccounts, typParent, htbAccountIDs, typConnection)

            End If

            ' The parent transaction has already been committed inside UpdateMappings by the time
            ' this local commit runs.
            If blnSuccess Then
                typConnection.dbcConnector.CommitTransaction()
            Else
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception at any point rolls back the local transaction and returns False,
            ' whatever blnSuccess held.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Sends mapping rows for this batch to the parent company's database, using the IDs resolved
    ''' in SaveAccounts. It returns True at once for a company with no parent. It returns False if
    ''' the parent cannot be reached, the company's child record is not found there, or any mapping
    ''' write, mail or commit fails. Each of those paths closes the parent connection.
    ''' </summary>
    Private Shared Function UpdateMappings(ByVal lstAccounts As SortedList, ByVal typParent As cls_CompanyParent, ByVal hstAccountIDs As Hashtable, ByVal typConnection As clsConnectionVars) As Boolean

        ' One mapping object is reused for every account. Each iteration overwrites all four of
        ' its fields before it is passed on.
        Dim typNewMapping As New cls_ChildAccountMapping
        Dim clsParent As New SQLServer
        Dim strPassword As String = ""
        Dim blnSuccess As Boolean = True
        Dim lParentChildID As Long
        Dim strPopulatedMessage As String = ""
        Dim strPopulatedSubject As String = ""
        Dim strApprovalList As String = ""

        Try
            'if this company is not a child we can just drop out as we have not mappings to update
            If typParent.ID = 0 Then
                Return True
            End If

            With typParent
                'set & decrypt the password
                strPassword = .Password
                gEncryption.Decrypt(strPassword)


                'connect up to the parent database
                If Not clsParent.OpenConnection(.IPAddress,
                                           .PortNumber,
                                           .DatabaseName,
                                           .UserName,
                                           strPassword) Then
                    'cant connect to parent database so tell the user
                    typConnection.chlHandler.MLMsg_Handler("ParentUpdateConnectError", MsgBoxStyle.Exclamation, clsParent.GetErrorException.Message)
                    Return False
                End If

                ' Now check the Parent database and get its Child ID that relates to this Child ID
                ' (we know the details of the child)
                lParentChildID = clsCompanyChild.GetCompanyChildIDFromCode(typParent.CompanyCode, clsParent, typConnection)
                ' An ID below 1 means the parent database has no child record for this company
                ' code, so no mapping can be tied to it.
                If lParentChildID < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("ParentChildNotFound", MsgBoxStyle.Exclamation)
                    'Can't do mappings so return message, 
                    clsParent.CloseDatabase()
                    Return False
                End If
            End With

            ' Parent-side writes get their own transaction on the parent connection. It is
            ' separate from the caller's local transaction and is committed or rolled back
            ' independently.
            If Not clsParent.BeginTransaction Then
                clsParent.CloseDatabase()
                Return False
            End If

            For i As Integer = 0 To lstAccounts.Count - 1
                Dim typCurAccount As cls_FMS_Account = CType(lstAccounts.GetByIndex(i), cls_FMS_Account)
                ' Only accounts whose ParentCompanyID is 0 are mapped to the parent. Any other
                ' account in the list is skipped.
                If typCurAccount.ParentCompanyID = 0 Then
                    'if its a parent item then update the t_accountmappng 
                    typNewMapping.ChildAccountID = CType(hstAccountIDs.Item(typCurAccount.ID), Long)
                    typNewMapping.ChildAccountCode = typCurAccount.AccountNo
                    typNewMapping.ChildAccountDesc = typCurAccount.AccountName
                    typNewMapping.CompanyChildID = lParentChildID

                    If typCurAccount._IsDeleted Then
                        'call delete routine
                        blnSuccess = clsChildAccountMapping.DeleteChildAccountMappingFromChild(typNewMapping, clsParent, typConnection)
                        'if success then delete successful
                        If Not blnSuccess Then
                            'if failed then exit loop and rollback transaction
                            Exit For
                        End If
                    Else
                        'call save routine
                        blnSuccess = clsChildAccountMapping.SaveChildAccountMappingFromChild(typNewMapping, clsParent, typConnection)
                        'if success then save successful
                        If Not blnSuccess Then
                            'if failed then exit loop and rollback transaction
                            Exit For
                        End If
                    End If

                    'only send emails if the the companies postings are being approved by the parent and if the account being mapped has itself been changed to requiring approval
                    If blnSuccess Then
                        ' Lists only accounts that have just been switched to requiring approval.
                        ' For example, an account loaded with RequiresApproval No and now set to
                        ' Yes is listed. One that was already Yes when loaded is not listed again.
                        If (typCurAccount.RequiresApproval = YesNoType.Yes) And Not (typCurAccount._OrigRequiresApproval = YesNoType.Yes) Then
                            'add the account no is not marked as requiring approval before
                            strApprovalList &= vbTab & typCurAccount.AccountNo & " - " & typCurAccount.AccountName & vbNewLine
                        End If
                    End If
                End If
            Next

            ' One mail covers the whole batch and is sent before the parent commit. A failed send
            ' therefore rolls back the parent mapping changes.
            If blnSuccess And strApprovalList <> "" Then
                'send a mail to the parent that contains the list of mapped accounts that the user has asked approval for

                strPopulatedMessage = typConnection.chlHandler.GetMLMessage("AccountMappingEmailMessage", typParent.CompanyCode, strApprovalList)
                strPopulatedSubject = typConnection.chlHandler.GetMLMessage("AccountMappingEmailSubject", typParent.CompanyCode)
                blnSuccess = clsCompanyParent.SendParentMail(typParent, strPopulatedSubject, strPopulatedMessage, typConnection)

            End If

            If blnSuccess Then
                blnSuccess = clsParent.CommitTransaction()
            End If


            ' The error handler is called only when the parent connection recorded an exception.
            ' Failures such as a false return from the mail step roll back without a message here,
            ' and the caller reports them.
            If Not blnSuccess Then
                clsParent.RollbackTransaction()
                If Not clsParent.GetErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, clsParent.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
            clsParent.CloseDatabase()

        Catch ex As Exception
            clsParent.RollbackTransaction()
            clsParent.CloseDatabase()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return blnSuccess

    End Function
#End Region

#Region "Account Update Functions"
    ''' <summary>
    ''' Loads all active accounts into a SortedList keyed by Position. If anything fails, the list
    ''' is returned empty or as far as it was filled, so an empty list does not prove there are no
    ''' accounts.
    ''' </summary>
    Public Shared Function GetAccounts(ByVal typConnection As clsConnectionVars) As SortedList
        'initialise array
        Dim lstAccounts As New SortedList
        Dim strSQL As String = ""

        Try
            Dim ds As DataSet
            Dim typAccount As cls_FMS_Account
            Dim strWhere As String = ""

            'generate the SQL query to get the Account details from with in the database
            strWhere &= "WHERE Active = " & YesNoType.Yes & "ORDER BY Position"
            ' The condition is appended after the derived table, so it filters on the resolved,
            ' language-specific columns.
            strSQL = GetSQL_FMS_Account(typConnection, strWhere)
            'run the generated SQL select statement against the database and return the result into a dataset
            ds = typConnection.dbcConnector.GetDataSet(strSQL)
            'check that when the query ran it returns information rather than an error
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    'error getting details.  
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    For intRow As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        typAccount = Populate_FMS_Account(ds, typConnection, intRow)
                        ' Assigning through Item replaces any entry with the same key. If two
                        ' active accounts share a Position, only the later row in the result stays
                        ' in the list.
                        lstAccounts.Item(typAccount.Position) = typAccount
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstAccounts

    End Function

    ''' <summary>
    ''' Returns the first account matching a caller-supplied clause. The clause is appended verbatim
    ''' after the derived table, so it must be a complete WHERE or ORDER BY fragment written against
    ''' that table's columns. If nothing matches or an error occurs, a new, unpopulated account
    ''' object is returned.
    ''' </summary>
    Public Shared Function GetFMS_Account(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_Account

        Dim typFMS_Account As New cls_FMS_Account
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_FMS_Account(typConnection, sSearchClause)
            typFMS_Account = Populate_FMS_Account(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_Account

    End Function

    ''' <summary>
    ''' Writes one account with the full update, including AccountNo and AccountName in the base
    ''' table. It uses ExecSQL rather than ExecTransaction, so the statement is not part of
    ''' SaveAccounts' transaction.
    ''' </summary>
    Public Shared Function UpdateFMS_Account(ByVal typFMS_Account As cls_FMS_Account, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_FMS_Account(typFMS_Account, typConnection)
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                blnSuccess = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Inserts one account through ExecSQL without reading back the new identity. Callers that need
    ''' the new ID must go through SaveAccounts instead.
    ''' </summary>
    Public Shared Function InsertFMS_Account(ByVal typFMS_Account As cls_FMS_Account, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_FMS_Account(typFMS_Account, typConnection)
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                blnSuccess = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Builds an account from row lRow of the first table. It defaults to the first row, which is
    ''' how GetFMS_Account takes a single match. On an empty dataset or an error, a new, unpopulated
    ''' object is returned.
    ''' </summary>
    Public Shared Function Populate_FMS_Account(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_Account

        Dim typFMS_Account As New cls_FMS_Account
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    'error getting details.  
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim drwRow As DataRow
                    ' lRow must be within the table's row count. If it is out of range, the
                    ' exception is caught below and the unpopulated object is returned.
                    drwRow = dtsDataset.Tables(0).Rows(lRow)
                    typFMS_Account.ID = drwRow.Item("ID")
                    typFMS_Account.ClassificationID = drwRow.Item("ClassificationID")
                    typFMS_Account.AccountTypeID = drwRow.Item("AccountTypeID")
                    typFMS_Account.IsDetailAccount = CType(drwRow.Item("IsDetailAccount"), YesNoType)
                    typFMS_Account.AccountNo = drwRow.Item("AccountNo").ToString
                    typFMS_Account.AccountName = drwRow.Item("AccountName").ToString
                    typFMS_Account.ParentID = drwRow.Item("ParentID")
                    typFMS_Account.Position = drwRow.Item("Position")
                    'drwRow(DataRow.LastUpdatedColumname) check for DBNUll
                    If Not IsDBNull(drwRow.Item("LastUpdated")) Then
                        typFMS_Account.LastUpdated = drwRow.Item("LastUpdated")
                    End If
                    typFMS_Account.Active = CType(drwRow.Item("Active"), YesNoType)
                    typFMS_Account.Level = drwRow.Item("Level")
                    typFMS_Account.ParentCompanyID = drwRow.Item("ParentCompanyID")
                    typFMS_Account.RequiresApproval = drwRow.Item("RequiresApproval")
                    typFMS_Account.DebitCreditID = drwRow.Item("DebitCreditID")
                    ' Stores the loaded flag values a second time as originals. UpdateMappings
                    ' compares RequiresApproval against its original to detect a newly added
                    ' approval requirement.
                    typFMS_Account._OrigIsDetailAccount = CType(drwRow.Item("IsDetailAccount"), YesNoType)
                    typFMS_Account._OrigRequiresApproval = CType(drwRow.Item("RequiresApproval"), YesNoType)
                    drwRow = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_Account

    End Function

    ''' <summary>
    ''' Builds the INSERT text for one account. The ID column is left out so the database assigns
    ''' it, and SaveAccounts reads it back. The column list and the VALUES list must stay in the
    ''' same order, field for field.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_Account(ByVal typFMS_Account As cls_FMS_Account, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            With typFMS_Account
                strSQL = " INSERT INTO [FMS_Account] "
                strSQL &= " ( "
                strSQL &= "  [ClassificationID] "
                strSQL &= ", [AccountTypeID] "
                strSQL &= ", [IsDetailAccount] "
                strSQL &= ", [AccountNo] "
                strSQL &= ", [AccountName] "
                strSQL &= ", [ParentID] "
                strSQL &= ", [Position] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [Active] "
                strSQL &= ", [Level] "
                strSQL &= ", [ParentCompanyID] "
                strSQL &= ", [RequiresApproval] "
                strSQL &= ", [DebitCreditID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .ClassificationID
                strSQL &= ", " & .AccountTypeID
                ' Concatenating the YesNoType enum writes its underlying numeric value into the
                ' SQL text.
                strSQL &= ", " & CType(.IsDetailAccount, YesNoType)
                ' Text fields go through Str2SQL to be turned into SQL literals. Numeric and enum
                ' fields are concatenated directly.
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AccountNo)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AccountName)
                strSQL &= ", " & .ParentID
                strSQL &= ", " & .Position

                'datatype is "D" so must use date2SQL function
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)


                strSQL &= ", " & CType(.Active, DBConnector.YesNoType)
                strSQL &= ", " & .Level

                strSQL &= ", " & .ParentCompanyID
                strSQL &= ", " & CType(.RequiresApproval, YesNoType)
                strSQL &= ", " & .DebitCreditID
                strSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the caller receives a call to LogCriticalError instead of a partial
            ' statement, so executing the result records the failure rather than running broken
            ' SQL.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Full update of every column except ID, matched on ID. SaveAccounts uses it when the names
    ''' belong in the base table.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_Account(ByVal typFMS_Account As cls_FMS_Account, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typFMS_Account
                strSQL = " UPDATE [FMS_Account] "
                strSQL &= " SET "
                strSQL &= "  [ClassificationID] = " & .ClassificationID
                strSQL &= ", [AccountTypeID] = " & .AccountTypeID
                strSQL &= ", [IsDetailAccount] = " & CType(.IsDetailAccount, YesNoType)
                strSQL &= ", [AccountNo] = " & typConnection.dbcConnector.Str2SQL(.AccountNo)
                strSQL &= ", [AccountName] = " & typConnection.dbcConnector.Str2SQL(.AccountName)
                strSQL &= ", [ParentID] = " & .ParentID
                strSQL &= ", [Position] = " & .Position
                strSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strSQL &= ", [Active] = " & CType(.Active, DBConnector.YesNoType)
                strSQL &= ", [Level] = " & .Level
                strSQL &= ", [ParentCompanyID] = " & .ParentCompanyID
                strSQL &= ", [RequiresApproval] = " & CType(.RequiresApproval, YesNoType)
                strSQL &= ", [DebitCreditID] = " & .DebitCreditID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Same as the full update minus AccountNo and AccountName. It lets the base table keep its
    ''' default-language names while translated values are stored through clsAccount_ML.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_Account_NonML(ByVal typFMS_Account As cls_FMS_Account, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typFMS_Account
                strSQL = " UPDATE [FMS_Account] "
                strSQL &= " SET "
                strSQL &= "  [ClassificationID] = " & .ClassificationID
                strSQL &= ", [AccountTypeID] = " & .AccountTypeID
                strSQL &= ", [IsDetailAccount] = " & CType(.IsDetailAccount, YesNoType)
                strSQL &= ", [ParentID] = " & .ParentID
                strSQL &= ", [Position] = " & .Position
                strSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strSQL &= ", [Active] = " & CType(.Active, DBConnector.YesNoType)
                strSQL &= ", [Level] = " & .Level
                strSQL &= ", [ParentCompanyID] = " & .ParentCompanyID
                strSQL &= ", [RequiresApproval] = " & CType(.RequiresApproval, YesNoType)
                strSQL &= ", [DebitCreditID] = " & .DebitCreditID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Produces a hard DELETE of the row by ID, unlike the Active = 0 deactivation that
    ''' SaveAccounts uses.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_Account(ByVal typFMS_Account As cls_FMS_Account, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [FMS_Account] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typFMS_Account.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Wraps the account query in a derived table aliased FMS_Account. This lets sCondition filter
    ''' and sort on the language-resolved AccountNo and AccountName columns by name.
    ''' </summary>
    Public Shared Function GetSQL_FMS_Account(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT * FROM ("
            strSQL &= " SELECT "
            strSQL &= "  [FMS_Account].[ID] "
            strSQL &= ", [FMS_Account].[ClassificationID] "
            strSQL &= ", [FMS_Account].[AccountTypeID] "
            strSQL &= ", [FMS_Account].[IsDetailAccount] "
            strSQL &= ", [FMS_Account].[ParentID] "
            strSQL &= ", [FMS_Account].[Position] "
            strSQL &= ", [FMS_Account].[LastUpdated] "
            strSQL &= ", [FMS_Account].[Active] "
            strSQL &= ", [FMS_Account].[Level] "
            strSQL &= ", [FMS_Account].[ParentCompanyID] "
            strSQL &= ", [FMS_Account].[RequiresApproval] "
            strSQL &= ", [FMS_Account].[DebitCreditID] "
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountNo", "FMS_Account", "FMS_Account_ML", "AccountNo")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "AccountName")
            strSQL &= " FROM [FMS_Account] "
            ' The LEFT JOIN is limited to the current language, so each account appears once and
            ' accounts with no ML row for that language are still returned.
            strSQL &= " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] "
            strSQL &= " AND [FMS_Account_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            strSQL &= " ) AS FMS_Account "
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds a query that goes from a GL account ID to the AccountTypeID of its linked account.
    ''' The result is a single row when the GL account exists and no rows when it does not.
    ''' </summary>
    Public Shared Function GetSQL_GetAccountTypeID(ByVal lGLACcountID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "   FMS_Account.AccountTypeID "
            strSQL &= " FROM "
            strSQL &= "   [FMS_GL_Account] "
            strSQL &= "   INNER JOIN "
            strSQL &= "   [FMS_Account] ON FMS_GL_Account.AccountID = FMS_Account.ID "
            strSQL &= " WHERE "
            strSQL &= "   [FMS_GL_Account].ID = " & lGLACcountID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

#End Region

#Region "Find Interface Functions"

    ''' <summary>
    ''' GetDetails
    ''' 
    ''' Get Account Details for supplied ID/code/description
    ''' </summary>
    ''' <param name="lID">the ID of the account</param>
    ''' <param name="sCode">the account number</param>
    ''' <param name="sDescription">the account name</param>
    ''' <param name="sSearch1">assigned to type of record</param>
    ''' <param name="sSearch2">assigned to type of detail account or not</param>
    ''' <param name="eSearch">str2SQL format of the field to be searched on ID, Text or Code</param>
    ''' <param name="chlHandler"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' Interface method. Implemented to allow FindModule to retrieve information  (ID,Code,Description) 
    ''' Results dependendon the search value eg. 
    ''' ID value will return the code and description for a specific entry.
    ''' Code and Description values supplied will look for matches.
    ''' </remarks>
    Public Overloads Function GetDetails(ByRef lID As Long,
                              ByRef sCode As String,
                              ByRef sDescription As String,
                              ByVal sSearch1 As String,
                              ByVal sSearch2 As String,
                              ByVal eSearch As AdvancedTextBox.eSearchField,
                              ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        ' Looks up one account for the find control. An ID search returns that account's code and
        ' name. A Code or Description search succeeds only when exactly one account matches. The
        ' ByRef arguments are overwritten only on success.
        Try

            Dim strSQL As String = ""
            Dim ds As DataSet
            'determine supplied search parameter
            'build SQL statement
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' Text searches are wrapped so they can filter on the resolved AccountNo and
                ' AccountName. TOP 2 is enough to tell a unique match from an ambiguous one
                ' without reading every matching row.
                strSQL &= " SELECT TOP 2 * FROM ("
            End If
            strSQL &= " SELECT "
            strSQL &= "  [FMS_Account].[ID], "
            strSQL &= "  [FMS_Account].[IsDetailAccount], "
            strSQL &= chlHandler.GenerateMLFieldStatement("AccountNo", "FMS_Account", "FMS_Account_ML", "")
            strSQL &= chlHandler.GenerateMLFieldStatement("AccountName", "FMS_Account", "FMS_Account_ML", "")
            'Now remove last comma from string before running SQL
            strSQL = strSQL.Substring(0, strSQL.Length - 4)
            strSQL &= " FROM [FMS_Account] "
            strSQL &= " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] "
            strSQL &= " AND [FMS_Account_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                strSQL &= " WHERE [FMS_Account].[ID] = " & lID
            Else
                strSQL &= " ) As [FMS_Account] "
                strSQL &= " WHERE "
                'Add the search clause as required
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        strSQL &= " [AccountNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        strSQL &= " [AccountName] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                ' sSearch2 is inserted as raw text, so it must already be a numeric YesNoType
                ' value. An empty string leaves detail and summary accounts both eligible.
                If sSearch2 <> "" Then
                    strSQL &= " AND [IsDetailAccount] = " & sSearch2
                End If
            End If

            'run SQL statement
            ds = chlHandler.DatabaseObject.GetDataSet(strSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows means the code or name is ambiguous, so False is returned and the
                    ' caller's values are left as they were. For example, two accounts named alike
                    ' in the current language both match a Description search.
                    If ds.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    'return code/description in the variables provided
                    sCode = ds.Tables(0).Rows(0).Item("AccountNo")
                    sDescription = ds.Tables(0).Rows(0).Item("AccountName")
                    lID = ds.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tells whether a GL account's linked account has the balance account type. An ID of 0 returns
    ''' False without querying. An error or a GL account with no row falls through without a Return,
    ''' so the Boolean default, False, comes back.
    ''' </summary>
    Public Shared Function IsBalanceAccount(ByVal lGLAccountID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            If lGLAccountID = 0 Then Return False

            ' The type ID is fetched from parameters only while the cache still holds 0. If
            ' GetParamID itself returns 0, the lookup is repeated on each call.
            If _lAccountType_BalanceAccount = 0 Then
                'get the ID for the "GL_ACCOUNT_TYPE" paramter value "Balance Statement"
                'we only want to do this once in this execution of the program
                _lAccountType_BalanceAccount =
                    typConnection.prmParameters.GetParamID("GL_ACCOUNT_TYPE",
                                                           ManageParameters.SearchParam_Types.NumField1,
                                                           1,
                                                           ManageParameters.SearchParam_SortByTypes.ID)
            End If

            'get datasert
            strSQL = GetSQL_GetAccountTypeID(lGLAccountID, typConnection)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            'check that when the query ran it returns information rather than an error
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    'error getting details.  
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' For example, if the cached balance type ID is 3 and the GL account's linked
                    ' account has AccountTypeID 3, the result is True. Any other type gives False.
                    Return ds.Tables(0).Rows(0).Item("AccountTypeID") = _lAccountType_BalanceAccount
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Returns the AccountTypeID linked to a GL account. On an error or an unknown GL account, the
    ''' function ends without a Return and so yields the Long default, 0.
    ''' </summary>
    Public Shared Function GetAccountTypeID(ByVal lGLAccountID As Long, ByVal typConnection As clsConnectionVars) As Long
        Try
            Dim strSQL As String = ""

            'get data
            strSQL = GetSQL_GetAccountTypeID(lGLAccountID, typConnection)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            'check that when the query ran it returns information rather than an error
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    'error getting details.  
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Return ds.Tables(0).Rows(0).Item("AccountTypeID")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

#End Region

End Class
