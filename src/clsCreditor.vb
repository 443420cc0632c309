' Reads, checks, inserts and updates creditor records, and builds the SQL text for them, over the
' DBConnector held in clsConnectionVars. Reads go through GetSQL_Creditor, which wraps every
' creditor query in a derived table aliased [Creditor]; Populate_Creditor then maps one row onto a
' cls_Creditor, and GetCreditor can also load the addresses, telephones and emails. Saves run in a
' fixed order: both addresses first, because their new IDs go into the creditor row; then the
' creditor row and the child-row SQL; then the GL accounts. A save opens its own transaction
' unless the caller passes the within-transaction flag, and in that case the caller must commit or
' roll back. Most SQL builders report a failure through the handler and return an EXEC
' LogCriticalError statement in place of the SQL, so the batch that runs it still logs the
' failure.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Almost every member is Shared and takes its connection and handler from clsConnectionVars. The
''' single instance member is GetDetails, which exists so the advanced textbox lookup can resolve a
''' creditor through the iGetDetails interface.
''' </summary>
Public Class clsCreditor
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Wraps the clause-based overload with an ID filter. For ID 42 the clause is " WHERE [ID] =
    ''' 42", which the overload appends after the derived table, so it filters that table's [ID]
    ''' column.
    ''' </summary>
    Public Shared Function GetCreditor(ByVal lCreditorID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_Creditor
        ' purpose : return single cls_Creditor object (full data set) for a given ID
        ' inputs  : cls_Creditor ID, Connection Parameters
        ' outputs : cls_Creditor object
        Dim typReturn As New cls_Creditor
        Try
            typReturn = clsCreditor.GetCreditor(" WHERE [ID] = " & lCreditorID, typConnection, bHeaderOnly)
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        ' If the lookup throws or finds nothing, the caller gets a new, unpopulated cls_Creditor
        ' rather than Nothing.
        Return typReturn
    End Function

    ''' <summary>
    ''' sSearchClause is appended as-is after the derived table, so it must begin with WHERE (or be
    ''' empty) and may name only the derived table's output columns. Only the first row of the
    ''' result is mapped.
    ''' </summary>
    Public Shared Function GetCreditor(ByVal sSearchClause As String, _
                                                            ByVal typConnection As clsConnectionVars, _
                                                            Optional ByVal bHeaderOnly As Boolean = False) As cls_Creditor
        ' purpose : return cls_Creditor object, dictated by contents of sSearchClause
        ' inputs  : WHERE clause, Connection parameters
        ' outputs : cls_Creditor object
        Dim dtsDataset As DataSet
        Dim sSQL As String = ""
        Dim typReturn As New cls_Creditor
        Try
            ' The clause is placed after the ") AS [Creditor]" alias, so a condition on [Code] or
            ' [Name] compares the language-resolved column that GetSQL_Creditor produces, not the
            ' base table column.
            sSQL = GetSQL_Creditor(sSearchClause, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty is three-valued. Error is reported to the handler, True (no rows)
            ' leaves the blank object, and only False goes on to map the row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' Populate_Creditor checks the dataset a second time and always reads row 0
                    ' here, so a clause matching several creditors returns whichever row the
                    ' database lists first.
                    typReturn = clsCreditor.Populate_Creditor(dtsDataset, typConnection)
                    ' With bHeaderOnly set, the address, telephone and email members stay as the
                    ' new object left them, and only the Creditor row fields are filled.
                    If Not bHeaderOnly Then
                        ' Each address is loaded from the ID just read from the row, so this step
                        ' must follow Populate_Creditor. clsAddress receives the stored ID
                        ' together with the object's matching address member.
                        clsAddress.GetAddress(typConnection, typReturn.PostalAddressID, typReturn.PostalAddress)
                        clsAddress.GetAddress(typConnection, typReturn.OperationalAddressID, typReturn.OperationalAddress)
                        ' Telephone and email rows are found by the reference type CREDITOR plus
                        ' the creditor ID, the same pair that SaveTelephoneNumbers and SaveEmails
                        ' stamp on each child before saving.
                        typReturn.TelephoneNumbers = clsTelephone.Populate_Telephone(typConnection, ReferenceType.CREDITOR, typReturn.ID)
                        typReturn.EmailAddresses = clsEmail.Populate_Email(typConnection, ReferenceType.CREDITOR, typReturn.ID)
                    End If
            End Select
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Answers whether another creditor already uses a code. lExceptID lets an edit screen ignore
    ''' the record being edited: for code ABC and lExceptID 7, a row with ID 7 and code ABC does not
    ''' count, while any other row with that code returns True.
    ''' </summary>
    Public Shared Function IsExist_Creditor(ByVal sCode As String, _
                                            ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal lExceptID As Long = 0) As Boolean
        ' purpose : check cls_Creditor Code for existance on Database
        ' inputs  : cls_Creditor Code, Connection Parameters, Exception ID 
        ' outputs : Boolean
        Dim bReturn As Boolean = False
        Dim dtsDataset As DataSet
        Dim sSQL As String = ""
        Try
            ' With the default lExceptID of 0, only a row whose ID is 0 is excluded, so every
            ' stored row carrying the code counts as a match.
            sSQL = GetSQL_Creditor(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An empty result means the code is free (False). Any row means it is taken (True). A
            ' database error is reported and also answers False, so callers cannot tell an error
            ' apart from "not found".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
            End Select
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        ' Reached only when an exception was caught, because every Select branch returns; the
        ' answer is then False.
        Return bReturn
    End Function

    ''' <summary>
    ''' Creates a creditor together with its addresses, emails, telephones, comms details and GL
    ''' accounts. When bWithinTxn is True, no transaction is begun, committed or rolled back here,
    ''' and failure is reported only through the False return, so the caller must roll back.
    ''' </summary>
    Public Shared Function InsertCreditor(ByVal typCreditor As cls_Creditor, _
                                          ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' purpose : Insert a new cls_Creditor object into the Database
        ' inputs  : cls_Creditor object 
        ' outputs : Boolean
        Dim bReturn As Boolean
        Dim sSQL As String
        Dim typAddress As cls_Address
        Dim typTelephone As cls_Telephone
        Dim typCreditorCommsDetails As cls_CreditorCommsDetails
        Try
            sSQL = ""
            ' The transaction is opened before the first address save, so the address rows and the
            ' creditor row stand or fall together.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            ' save the Postal address 
            typCreditor.PostalAddressID = clsAddress.SaveAddress(typCreditor.PostalAddress, _
                                                         typConnection)
            ' SaveAddress signals failure with a value of -1 or below. bReturn starts as False, so
            ' a failed postal save skips every later step and leads to a rollback.
            If typCreditor.PostalAddressID > -1 Then bReturn = True
            ' save the Operational address 
            If bReturn Then
                ' The operational address is saved only after the postal one succeeds. Both IDs
                ' must exist before the creditor INSERT, which writes them into its columns.
                typCreditor.OperationalAddressID = clsAddress.SaveAddress(typCreditor.OperationalAddress, _
                                                             typConnection)
                bReturn = (typCreditor.OperationalAddressID > -1)
            End If

            If bReturn Then
                ' The INSERT lists no ID column, so the database assigns the key. It is executed
                ' on its own, ahead of the child rows, so that the new key can be read back.
                sSQL = GetSQL_Insert_Creditor(typCreditor, typConnection) & vbNewLine
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                If bReturn Then
                    ' The identity must be copied onto the object before the child SQL is built,
                    ' because SaveEmails, SaveTelephoneNumbers and SaveCreditorCommsDetails each
                    ' stamp typCreditor.ID onto every child row.
                    typCreditor.ID = typConnection.dbcConnector.Identity
                    sSQL = ""
                    ' Passing True resets each email and telephone ID to 0. Children copied from
                    ' another record are therefore written as new rows under this creditor instead
                    ' of updating the source record's rows.
                    sSQL &= SaveEmails(typCreditor, typConnection, True)
                    sSQL &= SaveTelephoneNumbers(typCreditor, typConnection, True)
                    ' Called with its default MODE_ADD, so every comms detail also gets the
                    ' "@CreditorID" placeholder set on its _SQL_CreditorID member.
                    sSQL &= SaveCreditorCommsDetails(typCreditor, typConnection)
                    ' If the creditor has no emails, telephones or comms details, the combined
                    ' string is empty and nothing is executed, so bReturn keeps the INSERT's
                    ' result.
                    If Not sSQL = "" Then bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
                If bReturn Then
                    ' GL accounts are saved last, through their own class, and only when the
                    ' creditor row and every child row were written.
                    bReturn = clsCreditorGLAccount.SaveCreditorGLAccounts(typCreditor, typConnection)
                End If
            End If

            ' Commit happens only when every step succeeded. A failed commit turns bReturn False
            ' and leads into the rollback and report below.
            If Not bWithinTxn Then
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch oException As Exception
            ' When the caller owns the transaction, an exception does not roll it back here; only
            ' False is returned after the report.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Updates an existing creditor in the same order as InsertCreditor: addresses first, then one
    ''' batch of child and creditor SQL, then language rows and GL accounts. eMode passes through to
    ''' the comms-details SQL; with the default MODE_EDIT no creditor placeholder is set on the
    ''' comms details.
    ''' </summary>
    Public Shared Function SaveCreditor(ByVal typCreditor As cls_Creditor, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal eMode As ICS_Enums.enumFormOpeningMode = ICS_Enums.enumFormOpeningMode.MODE_EDIT, _
                                        Optional ByVal bWIthinTxn As Boolean = False) As Boolean
        ' purpose : save (create / update) a cls_Creditor object in the Database
        ' inputs  : cls_Creditor object - single 
        ' outputs : Boolean
        Dim bReturn As Boolean
        Dim sSQL As String
        Dim typAddress As cls_Address
        Dim typTelephone As cls_Telephone
        Dim typCreditorCommsDetails As cls_CreditorCommsDetails

        Try
            sSQL = ""

            ' Without bWIthinTxn this method owns the transaction; with it, the caller must commit
            ' or roll back, and sees failure only as False.
            If Not bWIthinTxn Then typConnection.dbcConnector.BeginTransaction()

            ' save the Postal address 
            typCreditor.PostalAddressID = clsAddress.SaveAddress(typCreditor.PostalAddress, _
                                                         typConnection)
            ' Address IDs returned by SaveAddress are written back onto the object, so the UPDATE
            ' stores the saved address IDs. A value below 0 stops the save.
            If typCreditor.PostalAddressID > -1 Then bReturn = True

            ' save the Operational address 
            If bReturn Then
                typCreditor.OperationalAddressID = clsAddress.SaveAddress(typCreditor.OperationalAddress, _
                                                             typConnection)
                bReturn = (typCreditor.OperationalAddressID > -1)
            End If

            If bReturn Then
                ' bIsNew stays False here, so existing email and telephone IDs are kept and their
                ' rows are saved against the current creditor ID.
                sSQL &= SaveEmails(typCreditor, typConnection) & vbNewLine
                sSQL &= SaveTelephoneNumbers(typCreditor, typConnection) & vbNewLine
                ' Each fragment ends in vbNewLine, so the children's statements and the creditor
                ' UPDATE are sent as one multi-statement batch through a single ExecTransaction
                ' call.
                sSQL &= SaveCreditorCommsDetails(typCreditor, typConnection, eMode) & vbNewLine
                ' The full UPDATE, which includes the translatable text columns, runs when only
                ' the display is multilingual or when the user works in the default language.
                ' Otherwise the NonML UPDATE skips Code, Name, contact persons, Notes and the
                ' user-defined fields, and the translated values are written by clsCreditor_ML
                ' below.
                If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                    sSQL &= GetSQL_Update_Creditor(typCreditor, typConnection)
                Else
                    sSQL &= GetSQL_Update_Creditor_NonML(typCreditor, typConnection)
                End If
                ' One result covers the whole batch, so a failing child statement and a failing
                ' UPDATE both end as a single False and a rollback.
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' This condition is the exact negation of the branch test above. The language-table
            ' update runs only when the NonML UPDATE was used, so exactly one of the two writes
            ' the translatable fields.
            If bReturn AndAlso sysInfo.MultiLingualDisplayOnly = False And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                bReturn = clsCreditor_ML.Update_Creditor_ML(typCreditor, typConnection)
            End If
            If bReturn Then
                ' GL accounts are saved after the creditor row and the language rows, and only if
                ' all of them succeeded.
                bReturn = clsCreditorGLAccount.SaveCreditorGLAccounts(typCreditor, typConnection)
            End If

            ' Same commit-or-rollback ending as InsertCreditor. A False from CommitTransaction
            ' also triggers the rollback and the error report.
            If Not bWIthinTxn Then
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch oException As Exception
            If Not bWIthinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds, but does not run, the SQL that saves each email of the creditor. Each email is first
    ''' stamped with reference type CREDITOR and the creditor's current ID, which GetCreditor later
    ''' uses to find them.
    ''' </summary>
    Public Shared Function SaveEmails(ByVal typCreditor As cls_Creditor, _
                                          ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal bIsNew As Boolean = False) As String
        ' purpose : produces SQL to save (create / update) the email addresses of a cls_Creditor object in the Database
        ' inputs  : cls_Creditor object, Connection Parameters 
        ' outputs : SQL string
        Dim lLoop As Integer
        Dim sReturn As String = ""
        Try
            ' An empty EmailAddresses array produces no iterations and returns "", which
            ' InsertCreditor treats as nothing to execute.
            For lLoop = 0 To typCreditor.EmailAddresses.Length - 1
                With typCreditor.EmailAddresses(lLoop)
                    ' bIsNew forces ID 0 on every email, so clsEmail builds new-row SQL for them
                    ' instead of updates. The objects in the creditor's array are changed in
                    ' place.
                    If bIsNew Then .ID = 0
                    .ReferenceType = ReferenceType.CREDITOR
                    ' The creditor ID is read at call time, so InsertCreditor must assign the new
                    ' identity before calling this.
                    .ReferenceID = typCreditor.ID
                End With
                sReturn &= clsEmail.GetSQL_SaveEmail(typCreditor.EmailAddresses(lLoop), typConnection) & vbNewLine
            Next lLoop
        Catch oException As Exception
            ' On an exception, any SQL built so far is discarded and replaced by a call to
            ' LogCriticalError naming this method. For example, the string becomes EXEC
            ' LogCriticalError 'SaveEmails', and the batch runs that call rather than partial
            ' saves.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Same pattern as SaveEmails for telephone numbers: stamp reference type and creditor ID on
    ''' each entry, optionally reset IDs for new rows, and concatenate clsTelephone's SQL one
    ''' statement per line.
    ''' </summary>
    Public Shared Function SaveTelephoneNumbers(ByVal typCreditor As cls_Creditor, _
                                          ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal bIsNew As Boolean = False) As String
        ' purpose : produces SQL to save (create / update) the telephone numbers of a cls_Creditor object in the Database
        ' inputs  : cls_Creditor object, Connection Parameters 
        ' outputs : SQL string
        Dim lLoop As Integer
        Dim sReturn As String = ""
        Try
            ' An empty array returns "". If the array itself throws on access, the catch below
            ' returns the logging statement instead.
            For lLoop = 0 To typCreditor.TelephoneNumbers.Length - 1
                With typCreditor.TelephoneNumbers(lLoop)
                    ' Clearing the ID makes clsTelephone produce SQL for a new row. This matters
                    ' when a record is created from copied data that still carries old IDs.
                    If bIsNew Then
                        .ID = 0
                    End If
                    .ReferenceType = ReferenceType.CREDITOR
                    .ReferenceID = typCreditor.ID
                End With
                sReturn &= clsTelephone.GetSQL_SaveTelephone(typCreditor.TelephoneNumbers(lLoop), typConnection) & vbNewLine
            Next lLoop
        Catch oException As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function


    ''' <summary>
    ''' Builds the save SQL for the creditor's communication details. Unlike the email and telephone
    ''' builders, it decides whether to clear child IDs from the creditor's own ID rather than from
    ''' a flag.
    ''' </summary>
    Public Shared Function SaveCreditorCommsDetails(ByVal typCreditor As cls_Creditor, _
                                          ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal eMode As ICS_Enums.enumFormOpeningMode = ICS_Enums.enumFormOpeningMode.MODE_ADD) As String
        ' purpose : produces SQL to save (create / update) the communication details of a cls_Creditor object in the Database
        ' inputs  : cls_Creditor object, Connection Parameters 
        ' outputs : SQL string
        Dim lLoop As Integer
        Dim sReturn As String = ""
        Try
            ' An empty CreditorCommsDetails array returns "", and each entry adds one line of SQL
            ' from clsCreditorCommsDetails.
            For lLoop = 0 To typCreditor.CreditorCommsDetails.Length - 1
                With typCreditor.CreditorCommsDetails(lLoop)
                    ' A creditor ID of 0 means the creditor row has no key yet, so every comms
                    ' detail is treated as new by clearing its ID.
                    If typCreditor.ID = 0 Then
                        .ID = 0
                    End If
                    .CreditorID = typCreditor.ID
                    ' In add mode the detail is also given the literal "@CreditorID" in
                    ' _SQL_CreditorID, in addition to the numeric CreditorID set just above.
                    If eMode = ICS_Enums.enumFormOpeningMode.MODE_ADD Then
                        ._SQL_CreditorID = "@CreditorID"
                    End If
                End With
                sReturn &= clsCreditorCommsDetails.GetSQL_SaveCreditorCommsDetails(typCreditor.CreditorCommsDetails(lLoop), typConnection) & vbNewLine
            Next lLoop
        Catch oException As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Maps one row of a GetSQL_Creditor result onto a new cls_Creditor. lRow picks the row and
    ''' defaults to the first. Any conversion or index failure is reported, and the object comes
    ''' back filled only up to the failing column.
    ''' </summary>
    Public Shared Function Populate_Creditor(ByVal dtsDataset As DataSet, _
                                            ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal lRow As Long = 0) As cls_Creditor
        ' purpose : Convert a DB Dataset into an cls_Creditor object
        ' inputs  : cls_Creditor Dataset, DB Connector, (optional row number)
        ' outputs : cls_Creditor object
        Dim typReturn As New cls_Creditor
        Dim drRow As DataRow
        Try
            ' An empty dataset returns an untouched new object, and an error result is reported
            ' and does the same, so callers get an object in every case.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' An lRow past the last row throws, which the catch reports before returning
                    ' the blank object.
                    drRow = dtsDataset.Tables(0).Rows(lRow)
                    With typReturn
                        .ID = CLng(drRow.Item("ID"))
                        .Code = drRow.Item("Code").ToString
                        .Name = drRow.Item("Name").ToString
                        .PostalAddressID = CLng(drRow.Item("PostalAddressID"))
                        .PostalBranchID = CLng(drRow.Item("PostalBranchID"))
                        .PostalContactPerson = drRow.Item("PostalContactPerson").ToString
                        .OperationalAddressID = CLng(drRow.Item("OperationalAddressID"))
                        .OperationalBranchID = CLng(drRow.Item("OperationalBranchID"))
                        .OperationalContactPerson = drRow.Item("OperationalContactPerson").ToString
                        ' Numeric columns go through CLng, CDbl, CDec or CInt without a DBNull
                        ' check, so a NULL in any of them throws and stops mapping at that column.
                        ' Text columns use ToString, which turns NULL into "".
                        .OperationalSame = CType(drRow.Item("OperationalSame"), YesNoType)
                        .Notes = drRow.Item("Notes").ToString
                        .TermsID = CLng(drRow.Item("TermsID"))
                        .CreditorGroupID = CLng(drRow.Item("CreditorGroupID"))
                        .CreditorTypeID = CLng(drRow.Item("CreditorTypeID"))
                        .CreditLimit = CDbl(drRow.Item("CreditLimit"))
                        .AccountStatusID = CLng(drRow.Item("AccountStatusID"))
                        .SalesDiscountPercentage = CDbl(drRow.Item("SalesDiscountPercentage"))
                        .SettlementDiscountPercentage = CDbl(drRow.Item("SettlementDiscountPercentage"))
                        .IsParent = CInt(drRow.Item("IsParent"))
                        .ParentID = CLng(drRow.Item("ParentID"))
                        .PaymentTypeID = CLng(drRow.Item("PaymentTypeID"))
                        .GLAccountID = CLng(drRow.Item("GLAccountID"))
                        .TaxTypeID = CLng(drRow.Item("TaxTypeID"))
                        .ABN = drRow.Item("ABN").ToString
                        .IsOverseasCreditor = CInt(drRow.Item("IsOverseasCreditor"))
                        ' Only the date columns are guarded against NULL. A NULL date leaves the
                        ' member as the new object holds it, and the value is later written back
                        ' through Date2SQL.
                        If Not IsDBNull(drRow.Item("DateOpened")) Then .DateOpened = CDate(drRow.Item("DateOpened"))
                        If Not IsDBNull(drRow.Item("DateClosed")) Then .DateClosed = CDate(drRow.Item("DateClosed"))
                        .CurrencyID = CLng(drRow.Item("CurrencyID"))
                        .UserDef1 = drRow.Item("UserDef1").ToString
                        .UserDef2 = drRow.Item("UserDef2").ToString
                        .UserDef3 = drRow.Item("UserDef3").ToString
                        .UserDef4 = drRow.Item("UserDef4").ToString
                        .Active = CInt(drRow.Item("Active"))
                        If Not IsDBNull(drRow.Item("LastUpdated")) Then .LastUpdated = CDate(drRow.Item("LastUpdated"))
                        .BankName = drRow.Item("BankName").ToString
                        .BSB = drRow.Item("BSB").ToString
                        .AccountNo = drRow.Item("AccountNo").ToString
                        .AccountName = drRow.Item("AccountName").ToString
                        .LodgementReference = drRow.Item("LodgementReference").ToString
                        .CurrentBalance = CDbl(drRow.Item("CurrentBalance"))
                        .HourlyRate = CDec(drRow.Item("HourlyRate"))
                        .IsMerchant = CInt(drRow.Item("IsMerchant"))
                        .IsSundry = CInt(drRow.Item("IsSundry"))
                        .DaysLateAllowed = CInt(drRow.Item("DaysLateAllowed"))
                        .DaysEarlyAllowed = CInt(drRow.Item("DaysEarlyAllowed"))
                        .PercUnderAllowed = CDec(drRow.Item("PercUnderAllowed"))
                        .PercOverAllowed = CDec(drRow.Item("PercOverAllowed"))
                        .CompBranch = drRow.Item("CompBranch").ToString
                        .TradingName = drRow.Item("TradingName").ToString
                        ' These two columns are read only when the dataset has them, so a dataset
                        ' without them still maps. When present, Val turns a NULL (which ToString
                        ' gives as "") into 0.
                        If dtsDataset.Tables(0).Columns.Contains("GSTExempt") Then .GSTExempt = Val(drRow.Item("GSTExempt").ToString)
                        ' AttractsTax comes from the Param join in GetSQL_Creditor, not from a
                        ' Creditor column, so it is never written back by the update or insert
                        ' builders.
                        If dtsDataset.Tables(0).Columns.Contains("AttractsTax") Then ._AttractsTax = Val(drRow.Item("AttractsTax").ToString)
                        .DefaultPurchaseCategoryID = CLng(drRow.Item("DefaultPurchaseCategoryID"))
                    End With
                    drRow = Nothing
            End Select
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Builds the full single-row UPDATE keyed on the object's ID. Every listed column is
    ''' overwritten from the object, so fields never loaded are written back with whatever the
    ''' object holds. CurrentBalance and IsMerchant are not listed, so this update leaves them
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetSQL_Update_Creditor(ByVal typCreditor As cls_Creditor, _
                                              ByVal typConnection As clsConnectionVars) As String
        ' purpose : produces SQL to update a cls_Creditor object in the Database
        ' inputs  : Creditor object, connExisting Connection Parameters
        ' outputs : SQL String
        Dim sSQL As String = ""
        Try
            With typCreditor
                sSQL = " UPDATE [Creditor] "
                sSQL &= " SET "
                ' Text values go through Str2SQL and dates through Date2SQL. Numeric and enum
                ' values are concatenated directly, so an enum such as OperationalSame is written
                ' as its number.
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [PostalAddressID] = " & .PostalAddressID
                sSQL &= ", [PostalBranchID] = " & .PostalBranchID
                sSQL &= ", [PostalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
                sSQL &= ", [OperationalAddressID] = " & .OperationalAddressID
                sSQL &= ", [OperationalBranchID] = " & .OperationalBranchID
                sSQL &= ", [OperationalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
                sSQL &= ", [OperationalSame] = " & .OperationalSame
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [TermsID] = " & .TermsID
                sSQL &= ", [CreditorGroupID] = " & .CreditorGroupID
                sSQL &= ", [CreditorTypeID] = " & .CreditorTypeID
                sSQL &= ", [CreditLimit] = " & .CreditLimit
                sSQL &= ", [AccountStatusID] = " & .AccountStatusID
                sSQL &= ", [SalesDiscountPercentage] = " & .SalesDiscountPercentage
                sSQL &= ", [SettlementDiscountPercentage] = " & .SettlementDiscountPercentage
                sSQL &= ", [IsParent] = " & .IsParent
                sSQL &= ", [ParentID] = " & .ParentID
                sSQL &= ", [PaymentTypeID] = " & .PaymentTypeID
                sSQL &= ", [GLAccountID] = " & .GLAccountID
                sSQL &= ", [TaxTypeID] = " & .TaxTypeID
                sSQL &= ", [ABN] = " & typConnection.dbcConnector.Str2SQL(.ABN)
                sSQL &= ", [IsOverseasCreditor] = " & .IsOverseasCreditor
                sSQL &= ", [DateOpened] = " & typConnection.dbcConnector.Date2SQL(.DateOpened)
                sSQL &= ", [DateClosed] = " & typConnection.dbcConnector.Date2SQL(.DateClosed)
                sSQL &= ", [CurrencyID] = " & .CurrencyID
                sSQL &= ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL &= ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL &= ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL &= ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL &= ", [Active] = " & .Active
                ' LastUpdated is written from the object's value, not set by the server, so
                ' callers must set it themselves if it should change.
                sSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= ", [BankName] = " & typConnection.dbcConnector.Str2SQL(.BankName)
                sSQL &= ", [BSB] = " & typConnection.dbcConnector.Str2SQL(.BSB)
                sSQL &= ", [AccountNo] = " & typConnection.dbcConnector.Str2SQL(.AccountNo)
                sSQL &= ", [AccountName] = " & typConnection.dbcConnector.Str2SQL(.AccountName)
                sSQL &= ", [LodgementReference] = " & typConnection.dbcConnector.Str2SQL(.LodgementReference)
                sSQL &= ", [HourlyRate] = " & .HourlyRate
                sSQL &= ", [DaysLateAllowed] = " & .DaysLateAllowed
                sSQL &= ", [DaysEarlyAllowed] = " & .DaysEarlyAllowed
                sSQL &= ", [PercUnderAllowed] = " & .PercUnderAllowed
                sSQL &= ", [PercOverAllowed] = " & .PercOverAllowed
                sSQL &= ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                sSQL &= ", [GSTExempt] = " & .GSTExempt
                sSQL &= ", [DefaultPurchaseCategoryID] = " & .DefaultPurchaseCategoryID
                sSQL &= ", [TradingName] = " & typConnection.dbcConnector.Str2SQL(.TradingName)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The key comes from the object, so an object whose ID was never loaded updates
                ' only a row with that ID value, if any.
                sSQL &= .ID
            End With
        Catch oException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE used when the user edits in a non-default language. It leaves out the
    ''' translatable text columns that the full update writes, since those are saved per language
    ''' through clsCreditor_ML.
    ''' </summary>
    Public Shared Function GetSQL_Update_Creditor_NonML(ByVal typCreditor As cls_Creditor, _
                                              ByVal typConnection As clsConnectionVars) As String
        ' purpose : produces SQL to update limited fields of a cls_Creditor object in the Database
        ' ex : update limited background when importing data from a ML system
        ' inputs  : Creditor object, connExisting Connection Parameters
        ' outputs : SQL String
        Dim sSQL As String = ""
        Try
            With typCreditor
                ' The column list differs from GetSQL_Update_Creditor in more than the text
                ' fields. It also omits LodgementReference, CompBranch, GSTExempt and
                ' DefaultPurchaseCategoryID, so those keep their stored values on this path.
                sSQL = " UPDATE [Creditor] "
                sSQL &= " SET "
                sSQL &= "  [PostalAddressID] = " & .PostalAddressID
                sSQL &= ", [PostalBranchID] = " & .PostalBranchID
                sSQL &= ", [OperationalAddressID] = " & .OperationalAddressID
                sSQL &= ", [OperationalSame] = " & .OperationalSame
                sSQL &= ", [OperationalBranchID] = " & .OperationalBranchID
                sSQL &= ", [TermsID] = " & .TermsID
                sSQL &= ", [CreditorGroupID] = " & .CreditorGroupID
                sSQL &= ", [CreditorTypeID] = " & .CreditorTypeID
                sSQL &= ", [CreditLimit] = " & .CreditLimit
                sSQL &= ", [AccountStatusID] = " & .AccountStatusID
                sSQL &= ", [SalesDiscountPercentage] = " & .SalesDiscountPercentage
                sSQL &= ", [SettlementDiscountPercentage] = " & .SettlementDiscountPercentage
                sSQL &= ", [IsParent] = " & .IsParent
                sSQL &= ", [ParentID] = " & .ParentID
                sSQL &= ", [PaymentTypeID] = " & .PaymentTypeID
                sSQL &= ", [GLAccountID] = " & .GLAccountID
                sSQL &= ", [TaxTypeID] = " & .TaxTypeID
                sSQL &= ", [ABN] = " & typConnection.dbcConnector.Str2SQL(.ABN)
                sSQL &= ", [IsOverseasCreditor] = " & .IsOverseasCreditor
                sSQL &= ", [DateOpened] = " & typConnection.dbcConnector.Date2SQL(.DateOpened)
                sSQL &= ", [DateClosed] = " & typConnection.dbcConnector.Date2SQL(.DateClosed)
                sSQL &= ", [CurrencyID] = " & .CurrencyID
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= ", [BankName] = " & typConnection.dbcConnector.Str2SQL(.BankName)
                sSQL &= ", [BSB] = " & typConnection.dbcConnector.Str2SQL(.BSB)
                sSQL &= ", [AccountNo] = " & typConnection.dbcConnector.Str2SQL(.AccountNo)
                sSQL &= ", [AccountName] = " & typConnection.dbcConnector.Str2SQL(.AccountName)
                sSQL &= ", [TradingName] = " & typConnection.dbcConnector.Str2SQL(.TradingName)
                ' Unlike the full update, this one overwrites CurrentBalance from the object, so
                ' the object's balance must be current when this path is taken.
                sSQL &= ", [CurrentBalance] = " & .CurrentBalance
                sSQL &= ", [HourlyRate] = " & .HourlyRate
                sSQL &= ", [DaysLateAllowed] = " & .DaysLateAllowed
                sSQL &= ", [DaysEarlyAllowed] = " & .DaysEarlyAllowed
                sSQL &= ", [PercUnderAllowed] = " & .PercUnderAllowed
                sSQL &= ", [PercOverAllowed] = " & .PercOverAllowed

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch oException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for a new creditor. The database assigns the ID, which InsertCreditor
    ''' reads back through Identity. The column list and the VALUES list are built separately, so a
    ''' column added to one must be added to the other at the same position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Creditor(ByVal typCreditor As cls_Creditor, _
                                     ByVal typConnection As clsConnectionVars) As String
        ' purpose : produces SQL to enter a cls_Creditor object into the Database
        ' inputs  : ojbect to save, Connection Parameters
        ' outputs : SQL string
        Dim sSQL As String = ""

        Try
            With typCreditor
                ' IsMerchant is not among the inserted columns, so it starts with the database's
                ' default, and GetSQL_UpdateIsMerchant is the setter shown in this file.
                sSQL = " INSERT INTO [Creditor] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Name] "
                sSQL &= ", [PostalAddressID] "
                sSQL &= ", [PostalBranchID] "
                sSQL &= ", [PostalContactPerson] "
                sSQL &= ", [OperationalAddressID] "
                sSQL &= ", [OperationalBranchID] "
                sSQL &= ", [OperationalContactPerson] "
                sSQL &= ", [OperationalSame] "
                sSQL &= ", [Notes] "
                sSQL &= ", [TermsID] "
                sSQL &= ", [CreditorGroupID] "
                sSQL &= ", [CreditorTypeID] "
                sSQL &= ", [CreditLimit] "
                sSQL &= ", [AccountStatusID] "
                sSQL &= ", [SalesDiscountPercentage] "
                sSQL &= ", [SettlementDiscountPercentage] "
                sSQL &= ", [IsParent] "
                sSQL &= ", [ParentID] "
                sSQL &= ", [PaymentTypeID] "
                sSQL &= ", [GLAccountID] "
                sSQL &= ", [TaxTypeID] "
                sSQL &= ", [ABN] "
                sSQL &= ", [IsOverseasCreditor] "
                sSQL &= ", [DateOpened] "
                sSQL &= ", [DateClosed] "
                sSQL &= ", [CurrencyID] "
                sSQL &= ", [UserDef1] "
                sSQL &= ", [UserDef2] "
                sSQL &= ", [UserDef3] "
                sSQL &= ", [UserDef4] "
                sSQL &= ", [Active] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [BankName] "
                sSQL &= ", [BSB] "
                sSQL &= ", [AccountNo] "
                sSQL &= ", [AccountName] "
                sSQL &= ", [LodgementReference]"
                ' v2.0.98: have added CurrentBalance
                sSQL &= ", [CurrentBalance] "
                sSQL &= ", [HourlyRate] "
                sSQL &= ", [IsSundry] "
                sSQL &= ", [DaysLateAllowed] "
                sSQL &= ", [DaysEarlyAllowed] "
                sSQL &= ", [PercUnderAllowed] "
                sSQL &= ", [PercOverAllowed] "
                sSQL &= ", [CompBranch] "
                sSQL &= ", [GSTExempt] "
                sSQL &= ", [DefaultPurchaseCategoryID] "
                sSQL &= ", [TradingName] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & .PostalAddressID
                sSQL &= ", " & .PostalBranchID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
                sSQL &= ", " & .OperationalAddressID
                sSQL &= ", " & .OperationalBranchID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
                sSQL &= ", " & .OperationalSame
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .TermsID
                sSQL &= ", " & .CreditorGroupID
                sSQL &= ", " & .CreditorTypeID
                sSQL &= ", " & .CreditLimit
                sSQL &= ", " & .AccountStatusID
                sSQL &= ", " & .SalesDiscountPercentage
                sSQL &= ", " & .SettlementDiscountPercentage
                sSQL &= ", " & .IsParent
                sSQL &= ", " & .ParentID
                sSQL &= ", " & .PaymentTypeID
                sSQL &= ", " & .GLAccountID
                sSQL &= ", " & .TaxTypeID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ABN)
                sSQL &= ", " & .IsOverseasCreditor
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateOpened)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateClosed)
                sSQL &= ", " & .CurrencyID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL &= ", " & .Active
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BankName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BSB)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AccountNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AccountName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LodgementReference)
                ' This value lines up with the CurrentBalance column. A new creditor always starts
                ' at balance 0, whatever the object holds, and
                ' GetSQL_Update_CreditorCurrentBalance adjusts it afterwards.
                sSQL &= ", 0 "
                sSQL &= ", " & .HourlyRate
                sSQL &= ", " & .IsSundry
                sSQL &= ", " & .DaysLateAllowed
                sSQL &= ", " & .DaysEarlyAllowed
                sSQL &= ", " & .PercUnderAllowed
                sSQL &= ", " & .PercOverAllowed
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                sSQL &= ", " & .GSTExempt
                sSQL &= ", " & .DefaultPurchaseCategoryID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TradingName)
                sSQL &= " ) "
            End With
        Catch oException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Builds the query behind every creditor read. The inner SELECT resolves translatable fields
    ''' for the current language, and the whole inner query becomes a derived table named
    ''' [Creditor], so sCondition filters and sorts on its output columns.
    ''' </summary>
    Public Shared Function GetSQL_Creditor(ByVal sCondition As String, _
                                         ByVal typConnection As clsConnectionVars) As String
        ' purpose : produces SQL to return single/multiple cls_Creditor object(s) depending on Condition
        ' inputs  : Condition, Connection Parameters
        ' outputs : SQL string
        Dim sSQL As String = ""
        Try
            ' The derived table lets a condition such as " WHERE [Code] = ..." refer to the
            ' resolved, aliased column produced inside, which a plain WHERE on the base table
            ' could not address by that name.
            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [Creditor].[ID], "
            ' The literals around these GenerateMLFieldStatement calls carry no separating commas.
            ' The query only parses if each generated fragment supplies its own trailing comma, as
            ' the literals before them do, for example ", [Creditor].[PostalBranchID], ".
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("Code", "Creditor", "Creditor_ML", "")
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("Name", "Creditor", "Creditor_ML", "")
            sSQL &= "  [Creditor].[PostalAddressID] "
            sSQL &= ", [Creditor].[PostalBranchID], "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("PostalContactPerson", "Creditor", "Creditor_ML", "")
            sSQL &= "  [Creditor].[OperationalAddressID] "
            sSQL &= ", [Creditor].[OperationalBranchID], "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("OperationalContactPerson", "Creditor", "Creditor_ML", "")
            sSQL &= "  [Creditor].[OperationalSame], "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("Notes", "Creditor", "Creditor_ML", "")
            sSQL &= "  [Creditor].[TermsID] "
            sSQL &= ", [Creditor].[CreditLimit] "
            sSQL &= ", [Creditor].[CreditorGroupID] "
            sSQL &= ", [Creditor].[CreditorTypeID] "
            sSQL &= ", [Creditor].[AccountStatusID] "
            sSQL &= ", [Creditor].[SalesDiscountPercentage] "
            sSQL &= ", [Creditor].[SettlementDiscountPercentage] "
            sSQL &= ", [Creditor].[IsParent] "
            sSQL &= ", [Creditor].[ParentID] "
            sSQL &= ", [Creditor].[PaymentTypeID] "
            sSQL &= ", [Creditor].[GLAccountID] "
            sSQL &= ", [Creditor].[TaxTypeID] "
            sSQL &= ", [Creditor].[ABN] "
            sSQL &= ", [Creditor].[IsOverseasCreditor] "
            sSQL &= ", [Creditor].[DateOpened] "
            sSQL &= ", [Creditor].[DateClosed] "
            sSQL &= ", [Creditor].[CurrencyID] , "
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("UserDef1", "Creditor", "Creditor_ML", "")
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("UserDef2", "Creditor", "Creditor_ML", "")
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("UserDef3", "Creditor", "Creditor_ML", "")
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("UserDef4", "Creditor", "Creditor_ML", "")
            sSQL &= typConnection.chlHandler.GenerateMLFieldStatement("CompBranch", "Creditor", "Creditor_ML", "")
            sSQL &= "  [Creditor].[Active] "
            sSQL &= ", [Creditor].[LastUpdated] "
            sSQL &= ", [Creditor].[BankName] "
            sSQL &= ", [Creditor].[BSB] "
            sSQL &= ", [Creditor].[AccountNo] "
            sSQL &= ", [Creditor].[AccountName] "
            sSQL &= ", [Creditor].[LodgementReference] "
            sSQL &= ", [Creditor].[CurrentBalance] "
            sSQL &= ", [Creditor].[HourlyRate] "
            sSQL &= ", [Creditor].[IsMerchant] "
            sSQL &= ", [Creditor].[IsSundry] "
            sSQL &= ", [Creditor].[DaysLateAllowed] "
            sSQL &= ", [Creditor].[DaysEarlyAllowed] "
            sSQL &= ", [Creditor].[PercUnderAllowed] "
            sSQL &= ", [Creditor].[PercOverAllowed] "
            sSQL &= ", [Creditor].[GSTExempt] "
            sSQL &= ", [Creditor].[DefaultPurchaseCategoryID] "
            sSQL &= ", [Creditor].[TradingName] "
            ' AttractsTax is derived from the tax-type parameter row. A FlagField1 of 1 gives 0,
            ' while a flag of 0 or a missing parameter row (NULL, read as 0) gives 1.
            sSQL &= ", (1 - ISNULL(PTT.FlagField1,0)) AS [AttractsTax] "
            sSQL &= " FROM [Creditor] "
            ' A LEFT JOIN keeps creditors that have no language row for the current language.
            ' Their translatable columns then depend on how GenerateMLFieldStatement handles the
            ' missing Creditor_ML values.
            sSQL &= " LEFT JOIN [Creditor_ML] ON [Creditor_ML].[CreditorID] = [Creditor].[ID] "
            sSQL &= "      AND [Creditor_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            ' The Param table holds several parameter kinds. The 'TAX_TYPE' filter sits in the ON
            ' clause, so a creditor whose TaxTypeID matches no such row is still returned, with
            ' AttractsTax = 1.
            sSQL &= " LEFT JOIN [Param] PTT ON PTT.Param = 'TAX_TYPE' AND PTT.ID = [Creditor].[TaxTypeID]  "
            sSQL &= " ) AS [Creditor] "
            ' The condition is appended without a separator, so it must start with a space and
            ' WHERE, as callers in this file pass it. An empty condition returns every creditor.
            sSQL &= sCondition
        Catch oException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds, without executing, an in-place adjustment of a creditor's running balance, for the
    ''' caller to add to its own batch or transaction.
    ''' </summary>
    Public Shared Function GetSQL_Update_CreditorCurrentBalance(ByVal lCreditorID As Long, ByVal dAmountToBeAdded As Double, ByVal typConnection As clsConnectionVars) As String
        ' purpose : produces SQL to update the expense total assigned to a creditor in the Database
        ' inputs  : Creditor ID, Amount to be added, Connection Parameters
        ' outputs : SQL String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [Creditor] "
            sSQL &= " SET "
            ' The column is added to itself in SQL rather than set from a value read earlier, so
            ' several adjustments in one batch accumulate. For example, a balance of 100 and an
            ' amount of -25.5 give 74.5.
            sSQL &= " [CurrentBalance] = [CurrentBalance] + " & dAmountToBeAdded & " "
            sSQL &= " WHERE "
            ' The trailing newline lets the caller join several of these statements into one batch
            ' without adding separators.
            sSQL &= " [ID] = " & lCreditorID & " " & vbNewLine
        Catch oException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds, without executing, the single-column update of a creditor's merchant flag. The enum
    ''' is concatenated as its numeric value.
    ''' </summary>
    Public Shared Function GetSQL_UpdateIsMerchant(lCreditorID As Long, iFlag As YesNoType, ByVal typConnection As clsConnectionVars) As String
        ' purpose : produces SQL to update IsMerchant for a given creditor
        ' inputs  : Creditor ID, IsMerchant flag, Connection parameters
        ' outputs : SQL string
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE Creditor SET IsMerchant = " & iFlag
            sSQL &= " WHERE ID = " & lCreditorID
        Catch oException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Called by the lookup textbox to resolve a typed code or name, or a known ID, into a single
    ''' active creditor. On success it fills the ByRef lID, sCode and sDescription and returns True.
    ''' No match, more than one match, or an error all return False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, _
                               ByRef sCode As String, _
                               ByRef sDescription As String, _
                               ByVal sSearch1 As String, _
                               ByVal sSearch2 As String, _
                               ByVal eSearch As AdvancedTextBox.eSearchField, _
                               ByVal chlHandler As Handler) _
                        As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        'Purpose : Advanced Textbox will use this function to return a specific Creditor from the lookup
        'Inputs  : ID (to be populated / returned if possible)
        '        : Code (search term parameter / returned if possible)
        '        : Name (search term parameter / returned if possible)
        '        : Creditor will always search on Active = 1
        'Outputs : Return True if match found - False if no match found (populate class properly)

        Try
            Dim dtsResults As DataSet
            Dim sSQL As String = ""

            ' For code and name searches the query is wrapped so the outer WHERE can filter on the
            ' aliased Code and Name columns. TOP 2 is enough to tell one match from several.
            If Not eSearch = AdvancedTextBox.eSearchField.ID Then sSQL &= " SELECT TOP 2 * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [Creditor].[ID] "
            sSQL &= "  , " & chlHandler.DatabaseObject.GetSQL_MLField("Code", "Creditor", "Creditor_ML", "Code")
            sSQL &= "  , " & chlHandler.DatabaseObject.GetSQL_MLField("Name", "Creditor", "Creditor_ML", "Name")
            sSQL &= "  , Creditor.Active "
            sSQL &= "  , Creditor.CreditorGroupID "
            sSQL &= " FROM "
            sSQL &= "   [Creditor] "
            sSQL &= "   LEFT JOIN "
            sSQL &= "   [Creditor_ML] "
            sSQL &= "   ON "
            sSQL &= "   ( "
            sSQL &= "      [Creditor].ID = [Creditor_ML].CreditorID "
            sSQL &= "      AND [Creditor_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSQL &= "   ) "
            ' A search by ID skips the wrapper, TOP 2, the Active filter and the group filter, so
            ' it also resolves an inactive creditor, for example when an existing record points to
            ' one.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [Creditor].[ID] = " & lID
            Else
                sSQL &= " ) As [Creditor] "
                sSQL &= " WHERE "
                Select Case eSearch
                    ' Code searches use sCode and name searches use sDescription, each an exact
                    ' match after Str2SQL. Any other eSearch value adds no condition here, leaving
                    ' " WHERE  AND Active = ..." as the resulting text.
                    Case AdvancedTextBox.eSearchField.Code : sSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description : sSQL &= " [Name] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                ' YesNoType.Yes goes in as its numeric value. Val of an empty or non-numeric sSearch1
                ' is 0, which adds no group filter.
                sSQL &= " AND Active = " & YesNoType.Yes
                'Search1 = Creditor Group
                If Val(sSearch1) > 0 Then sSQL &= " AND CreditorGroupID = " & Val(sSearch1)
            End If

            ' The query runs through the handler's DatabaseObject, not a clsConnectionVars
            ' connector, because this instance method receives only the handler.
            dtsResults = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsResults)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                           chlHandler.DatabaseObject.GetErrorException, _
                                           MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the entry is ambiguous, so the lookup gives up instead of
                    ' picking one, and the ByRef values are left unchanged.
                    If dtsResults.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' The values are assigned from the row without conversion, relying on
                        ' Visual Basic's implicit conversion. A NULL Code or Name throws here, and
                        ' the catch reports it and returns False.
                        sCode = dtsResults.Tables(0).Rows(0).Item("Code")
                        sDescription = dtsResults.Tables(0).Rows(0).Item("Name")
                        lID = dtsResults.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                       ex, _
                                       MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks that a creditor paid by the direct-deposit/EFT method has bank details on file.
    ''' lPaymentMethodIDID_DD_EFT identifies that method. The creditor is loaded by ID when no
    ''' object is passed. False means a message or error was shown.
    ''' </summary>
    Public Shared Function ValidateBankDetail(ByVal lCreditorID As Long, ByVal typCreditor As cls_Creditor, ByVal lPaymentMethodIDID_DD_EFT As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lPaymentMethodID As Long = 0) As Boolean
        ' purpose : verify if bank details on file for a given creditor object for a given payment method / direct debit
        ' inputs  : Crreditor object, Connection Parameters
        ' outputs : Boolean (false = Error)
        Dim bReturn As Boolean = False
        Dim sPayee As String = ""

        Try
            ' if payment method is provided and different a EFT/DD then return true (no validations)
            ' v2.0.40 : only required checks wbhen PayMentMethodID specified
            If lPaymentMethodID > 0 And Not lPaymentMethodID = lPaymentMethodIDID_DD_EFT Then Return True

            ' The ID is used only when no object is given. A failed lookup yields a blank creditor
            ' rather than Nothing, so the check below still runs on it.
            If IsNothing(typCreditor) Then typCreditor = clsCreditor.GetCreditor(lCreditorID, typConnection)
            With typCreditor
                ' check if direct deposit for this creditor
                If (.PaymentTypeID = lPaymentMethodIDID_DD_EFT Or lPaymentMethodID = lPaymentMethodIDID_DD_EFT) AndAlso (.BSB.Trim = "" Or .AccountName.Trim = "" Or .AccountNo.Trim = "") Then
                    sPayee = .Code & " - " & .Name
                    ' The message is identified by its key, and the payee appears as "Code -
                    ' Name", for example "ACME - Acme Supplies".
                    typConnection.chlHandler.MLMsg_Handler("CreditorBankDetail_1", MsgBoxStyle.Exclamation, sPayee)
                    ' Jumps past the line that sets True, so a missing detail returns False after
                    ' the message.
                    GoTo ExitSub
                End If
            End With

            ' Reached only when no DD/EFT rule applies or all three bank fields are filled in.
            bReturn = True
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
' The jump target sits after the Try block, so both the failed-check path and the normal path
' return through the same line.
ExitSub:
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the email type chosen for a creditor under one export mailing type. The answer is 0
    ''' when the lookup throws.
    ''' </summary>
    Public Shared Function GetCreditorEmailTypeID(ByVal lCreditorID As Long, ByVal lExportMailingTypeID As Long, ByVal typConnection As clsConnectionVars) As Long
        ' purpose : return EmailTypeID for a given creditor ID and EXPORT_MAILING_LIST ParamID 
        ' inputs : CreditorID, ExportMailingID
        ' outputs : EmailTypeID
        Dim lEmailTypeID As Long = 0

        Try
            ' The comms-details row is selected by creditor ID and mailing type, and only its
            ' EmailTypeID is kept. What a match-free lookup returns depends on
            ' GetCreditorCommsDetails.
            lEmailTypeID = clsCreditorCommsDetails.GetCreditorCommsDetails(" WHERE [CreditorID] = " & lCreditorID & " AND ExportMailingTypeID =  " & lExportMailingTypeID, typConnection).EmailTypeID
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oException, MsgBoxStyle.Critical)
        End Try
        Return lEmailTypeID
    End Function

End Class
