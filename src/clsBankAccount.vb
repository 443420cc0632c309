''' <summary>
''' Loads, saves and looks up bank account records in the FMS_BankAccount table, with text for each
''' language held in FMS_BankAccount_ML. Reads go through GetSQL_FMS_BankAccount, whose rows are
''' turned into an object by Populate_FMS_BankAccount and then Populate_CreditCardType. Writes build
''' SQL strings with the GetSQL_ builders and run them in one transaction, together with statements
''' that set the linked creditor's merchant flag. The creditor captured when a record is loaded is
''' what lets an update clear that flag on a creditor being replaced. GetDetails serves
''' AdvancedTextBox lookups by ID, code or description, and the other shared functions answer
''' duplicate-code, creditor-in-use and single-active-account questions. Every method catches its
''' own exceptions and passes them to an Err_Handler.
''' </summary>
Public Class clsBankAccount
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Looks up CardTypeID in the CREDIT_CARD_TYPES parameter list and caches the display text in
    ''' _CreditCardTypeName. GetFMS_BankAccount calls this right after Populate_FMS_BankAccount, so
    ''' CardTypeID must already be loaded when it runs.
    ''' </summary>
    Public Shared Sub Populate_CreditCardType(ByRef typBankAccount As cls_FMS_BankAccount, ByVal typConnection As clsConnectionVars)
        Try

            With typBankAccount
                ._CreditCardTypeName = typConnection.prmParameters.GetParamID("CREDIT_CARD_TYPES", ManageParameters.SearchParam_Types.ID, .CardTypeID, ManageParameters.SearchParam_SortByTypes.Description)
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Populate FMS_BankAccount data object
    ''' </summary>
    ''' <param name="dtsDataset">Data set containing FMS_BankAccount data</param>
    ''' <param name="lRow">Row in data set - default is first row</param>
    ''' <returns>Populated FMS_BankAccount data object</returns>
    Public Shared Function Populate_FMS_BankAccount(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_BankAccount
        ' Created up front so that an empty result, a database error or a failed conversion still
        ' returns an object rather than Nothing. In those cases it holds only the defaults of
        ' cls_FMS_BankAccount, plus any fields filled before the failure.
        Dim typResult As New cls_FMS_BankAccount
        Try

            ' Only the False case, meaning the dataset has rows, fills the object. True, meaning
            ' no rows, falls through silently and returns the blank object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow picks the row to read and defaults to the first. An lRow past the last
                    ' row raises an exception, which the Catch below reports.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Populate regular fields
                        typResult.ID = CType(.Item("ID"), Long)
                        typResult.Code = .Item("Code").ToString
                        typResult.Description = .Item("Description").ToString
                        typResult.BankID = CType(.Item("BankID").ToString, Long)

                        typResult.BSBNo = .Item("BSBNo").ToString
                        typResult.AccountNo = .Item("AccountNo").ToString
                        typResult.AccountName = .Item("AccountName").ToString
                        typResult.ElecDepositNo = .Item("ElecDepositNo").ToString
                        typResult.CardTypeID = CLng(.Item("CardTypeID"))
                        ' ExpDate and LastUpdated are the only columns checked for DBNull, and a
                        ' null leaves the property at its default. A null in any other numeric
                        ' column that is converted directly throws an exception, and the object
                        ' comes back with only the fields set before it.
                        If Not IsDBNull(.Item("ExpDate")) Then
                            typResult.ExpDate = CDate(.Item("ExpDate"))
                        End If
                        typResult.GL_AccountID = CLng(.Item("GL_AccountID"))
                        typResult.GL_LocationID = CLng(.Item("GL_LocationID"))
                        ' Creditor
                        typResult.CreditorID = CType(.Item("CreditorID"), Long)
                        typResult.Notes = .Item("Notes").ToString
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typResult.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        ' Active is stored as a number and cast to YesNoType. The SQL builders
                        ' write it back as CInt of that value.
                        typResult.Active = CType(.Item("Active"), DBConnector.YesNoType)

                        typResult.ChequeNumber = CType(.Item("ChequeNumber"), Long)
                        typResult.ChequeNoLength = CType(.Item("ChequeNoLength"), Integer)
                        typResult.CurrencyID = CType(.Item("CurrencyID"), Long)
                        ' Keeps the creditor as it was loaded, so UpdateFMS_BankAccount can tell
                        ' whether CreditorID was changed and clear the merchant flag on the old
                        ' creditor.
                        typResult._OrigCreditorID = .Item("CreditorID")

                        ' Loads the related bank through clsParamVar.GetClass using the BankID
                        ' read above, so BankID must be set before this line.
                        typResult._FMS_BANK = clsParamVar.GetClass(typConnection, "FMS_BANK", typResult.BankID, False)
                    End With
                Case DBConnector.TrueFalseErrorType.Error
                    ' On a database error the connector's stored exception is reported, and the
                    ' blank object is still returned.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Update data object in database
    ''' </summary>
    ''' <param name="typFMS_BankAccount">FMS_BankAccount data object to update in database</param>
    ''' <returns>Success</returns>
    Public Shared Function UpdateFMS_BankAccount(ByVal typFMS_BankAccount As cls_FMS_BankAccount, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            ' All statements below share one transaction. Every failing path rolls it back, and
            ' only a path where every step succeeds commits.
            typConnection.dbcConnector.BeginTransaction()

            ' The full update rewrites the text columns in the base table. It is used when the
            ' system only displays multiple languages, or when the user works in the default
            ' language. Otherwise the NonML update leaves those columns alone, and their text is
            ' written to the language table afterwards.
            If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSQL = GetSQL_Update_FMS_BankAccount(typFMS_BankAccount, typConnection)
            Else
                ' Revert to NonML SQL
                sSQL = GetSQL_Update_FMS_BankAccount_NonML(typFMS_BankAccount, typConnection)
            End If

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Not applies to the whole comparison, so this runs only after a successful base
            ' update, with MultiLingualDisplayOnly off and the current language differing from the
            ' default. That is exactly the case that took the NonML branch above.
            If bResult AndAlso Not sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                ' ML flag is on, and the current language is not the default language
                bResult = clsBankAccount_ML.Update_FMS_BankAccount_ML(typFMS_BankAccount, typConnection)
            End If

            ' Merchant flags are changed only for accounts that carry a card type. With CardTypeID
            ' of 0 or less, neither the new nor the original creditor is touched.
            If bResult And typFMS_BankAccount.CardTypeID > 0 Then

                If typFMS_BankAccount.CardTypeID > 0 Then
                    ' Replaces sSQL rather than appending to it, so the update statement already
                    ' executed is not run a second time.
                    sSQL = clsCreditor.GetSQL_UpdateIsMerchant(typFMS_BankAccount.CreditorID, DBConnector.YesNoType.Yes, typConnection) & vbCrLf
                End If

                ' Example: an account loaded with creditor 7 and saved with creditor 9 produces
                ' two statements, one setting creditor 9 to Yes and one setting creditor 7 to No.
                ' Both run as one batch in the same transaction.
                If typFMS_BankAccount._OrigCreditorID <> typFMS_BankAccount.CreditorID Then
                    ' creditor has changed 
                    ' reset previous original creditor to no
                    sSQL &= clsCreditor.GetSQL_UpdateIsMerchant(typFMS_BankAccount._OrigCreditorID, DBConnector.YesNoType.No, typConnection)
                End If

                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If


            If bResult Then
                ' The commit result becomes the final result, so a failed commit also leads to the
                ' rollback below.
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A False result from any step (base update, ML update, merchant statements or commit)
            ' rolls back and reports the connector's last error.
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Ex As Exception
            ' An exception at any point after BeginTransaction is reported, the transaction is
            ' rolled back and False is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            typConnection.dbcConnector.RollbackTransaction()
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Insert FMS_BankAccount data object into database
    ''' </summary>
    ''' <param name="typFMS_BankAccount">FMS_BankAccount data object to insert into database</param>
    ''' <returns>Success</returns>
    Public Shared Function InsertFMS_BankAccount(ByVal typFMS_BankAccount As cls_FMS_BankAccount, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try

            Dim sSQL As String = ""
            ' The insert and the merchant-flag statement are joined with line breaks into one
            ' batch and handed to clsCommonFunctions.CompleteTransaction, whose result is
            ' returned. Unlike the update, there is no multilingual branch and no original
            ' creditor to reset.
            sSQL = GetSQL_Insert_FMS_BankAccount(typFMS_BankAccount, typConnection) & vbCrLf

            If typFMS_BankAccount.CardTypeID > 0 Then
                sSQL &= clsCreditor.GetSQL_UpdateIsMerchant(typFMS_BankAccount.CreditorID, DBConnector.YesNoType.Yes, typConnection) & vbCrLf
            End If

            bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Creates the SQL to insert a FMS_BankAccount object
    ''' </summary>
    ''' <param name="typFMS_BankAccount">FMS_BankAccount data object to insert into database</param>
    ''' <returns>SQL statement</returns>
    Public Shared Function GetSQL_Insert_FMS_BankAccount(ByVal typFMS_BankAccount As cls_FMS_BankAccount, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""
        Try

            ' ID is not in the column list, so the statement leaves that column to the database.
            ' Strings go through Str2SQL, dates through Date2SQL, and numeric fields are
            ' concatenated as they are. The value list must stay in the same order as the column
            ' list.
            With typFMS_BankAccount
                sResult = " INSERT INTO [FMS_BankAccount] "
                sResult &= " ( "
                sResult &= "  [Code] "
                sResult &= ", [Description] "
                sResult &= ", [BankID] "
                sResult &= ", [BSBNo] "
                sResult &= ", [AccountNo] "
                sResult &= ", [AccountName] "
                sResult &= ", [ElecDepositNo] "
                sResult &= ", [CardTypeID] "
                sResult &= ", [ExpDate] "
                sResult &= ", [GL_AccountID] "
                sResult &= ", [GL_LocationID] "
                sResult &= ", [CreditorID] "
                sResult &= ", [Notes] "
                sResult &= ", [LastUpdated] "
                sResult &= ", [Active] "
                sResult &= ", [ChequeNumber] "
                sResult &= ", [ChequeNoLength] "
                sResult &= ", [CurrencyID] "
                sResult &= " ) "
                sResult &= " VALUES "
                sResult &= " ( "

                sResult &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sResult &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sResult &= ", " & .BankID

                sResult &= ", " & typConnection.dbcConnector.Str2SQL(.BSBNo)
                sResult &= ", " & typConnection.dbcConnector.Str2SQL(.AccountNo)
                sResult &= ", " & typConnection.dbcConnector.Str2SQL(.AccountName)
                sResult &= ", " & typConnection.dbcConnector.Str2SQL(.ElecDepositNo)
                sResult &= ", " & .CardTypeID
                sResult &= ", " & typConnection.dbcConnector.Date2SQL(.ExpDate)
                sResult &= ", " & .GL_AccountID
                sResult &= ", " & .GL_LocationID
                sResult &= ", " & .CreditorID
                sResult &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sResult &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sResult &= ", " & CInt(.Active)
                sResult &= ", " & .ChequeNumber
                sResult &= ", " & .ChequeNoLength
                sResult &= ", " & .CurrencyID
                sResult &= " ) "
            End With
        Catch Ex As Exception
            ' On an exception the builder returns a call to the LogCriticalError procedure,
            ' carrying this method's name, instead of a partly built statement. Whatever runs the
            ' string therefore executes that call.
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Creates the SQL to update a FMS_BankAccount object
    ''' </summary>
    ''' <param name="typFMS_BankAccount">FMS_BankAccount data object to update in database</param>
    ''' <returns>SQL statement</returns>
    Public Shared Function GetSQL_Update_FMS_BankAccount(ByVal typFMS_BankAccount As cls_FMS_BankAccount, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""
        Try

            ' Rewrites every column, the text columns included. The WHERE on ID means an ID that
            ' matches no row changes nothing.
            With typFMS_BankAccount
                sResult = " UPDATE [FMS_BankAccount] "
                sResult &= " SET "
                sResult &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sResult &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sResult &= ", [BankID] = " & .BankID

                sResult &= ", [BSBNo] = " & typConnection.dbcConnector.Str2SQL(.BSBNo)
                sResult &= ", [AccountNo] = " & typConnection.dbcConnector.Str2SQL(.AccountNo)
                sResult &= ", [AccountName] = " & typConnection.dbcConnector.Str2SQL(.AccountName)
                sResult &= ", [ElecDepositNo] = " & typConnection.dbcConnector.Str2SQL(.ElecDepositNo)
                sResult &= ", [CardTypeID] = " & .CardTypeID
                sResult &= ", [ExpDate] = " & typConnection.dbcConnector.Date2SQL(.ExpDate)
                sResult &= ", [GL_AccountID] = " & .GL_AccountID
                sResult &= ", [GL_LocationID] = " & .GL_LocationID
                ' Creditor
                sResult &= ", [CreditorID] = " & .CreditorID
                sResult &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sResult &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sResult &= ", [Active] = " & CInt(.Active)
                sResult &= ", [ChequeNumber] = " & .ChequeNumber
                sResult &= ", [ChequeNoLength] = " & .ChequeNoLength
                sResult &= ", [CurrencyID] = " & .CurrencyID
                sResult &= " WHERE [ID] = " & .ID
            End With
        Catch Ex As Exception
            ' Same fallback as the insert builder: a LogCriticalError call in place of the update.
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Creates the SQL to update a FMS_BankAccount object without its multilingual fields
    ''' </summary>
    ''' <param name="typFMS_BankAccount">FMS_BankAccount data object to update in database</param>
    ''' <param name="typConnection">Database connection</param>
    ''' <returns>SQL statement</returns>
    Public Shared Function GetSQL_Update_FMS_BankAccount_NonML(ByVal typFMS_BankAccount As cls_FMS_BankAccount, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""
        Try
            ' Sets only the columns that GetSQL_FMS_BankAccount reads straight from the base
            ' table. Code, Description, BSBNo, AccountNo, AccountName and Notes are left out
            ' because that query reads them through GetSQL_MLField, and UpdateFMS_BankAccount
            ' writes them through clsBankAccount_ML instead.
            With typFMS_BankAccount
                sResult = " UPDATE [FMS_BankAccount] "
                sResult &= " SET "
                sResult &= "  [BankID] = " & .BankID
                sResult &= ", [ElecDepositNo] = " & typConnection.dbcConnector.Str2SQL(.ElecDepositNo)
                sResult &= ", [CardTypeID] = " & .CardTypeID
                sResult &= ", [ExpDate] = " & typConnection.dbcConnector.Date2SQL(.ExpDate)
                sResult &= ", [GL_AccountID] = " & .GL_AccountID
                sResult &= ", [GL_LocationID] = " & .GL_LocationID
                ' Creditor
                sResult &= ", [CreditorID] = " & .CreditorID
                sResult &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sResult &= ", [Active] = " & CInt(.Active)
                sResult &= ", [ChequeNumber] = " & .ChequeNumber
                sResult &= ", [ChequeNoLength] = " & .ChequeNoLength
                sResult &= ", [CurrencyID] = " & .CurrencyID
                sResult &= " WHERE [ID] = " & .ID
            End With
        Catch Ex As Exception
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Creates the SQL to delete a FMS_BankAccount object
    ''' </summary>
    ''' <param name="typFMS_BankAccount">FMS_BankAccount data object to delete</param>
    ''' <returns>SQL statement</returns>
    Public Shared Function GetSQL_Delete_FMS_BankAccount(ByVal typFMS_BankAccount As cls_FMS_BankAccount, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""
        Try
            ' Deletes by ID only. Nothing here touches the creditor's merchant flag or any rows in
            ' FMS_BankAccount_ML.
            sResult = " DELETE [FMS_BankAccount] "
            sResult &= " WHERE "
            sResult &= " [ID] = " & typFMS_BankAccount.ID
        Catch Ex As Exception
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Creates the SQL to get a FMS_BankAccount object
    ''' </summary>
    ''' <param name="sCondition">SQL condition</param>
    ''' <returns>SQL statement</returns>
    Public Shared Function GetSQL_FMS_BankAccount(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sResult As String = ""
        Try

            ' The inner query resolves the text columns for the current language and is wrapped as
            ' the derived table BankAccount. This lets sCondition refer to the resolved columns by
            ' plain names such as [Code] or [ID]. The caller must include the WHERE keyword
            ' itself, as GetFMS_BankAccount and IsExist_FMS_BankAccount do, and an empty
            ' sCondition returns every account.
            sResult = " SELECT " & vbCrLf
            sResult &= " * " & vbCrLf
            sResult &= " FROM " & vbCrLf
            sResult &= " ( " & vbCrLf
            sResult &= " SELECT " & vbCrLf
            sResult &= "  [FMS_BankAccount].[ID] " & vbCrLf
            sResult &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_BankAccount", "FMS_BankAccount_ML", "Code")
            sResult &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "FMS_BankAccount", "FMS_BankAccount_ML", "Description")
            sResult &= ", [FMS_BankAccount].[BankID] " & vbCrLf
            sResult &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "BSBNo", "FMS_BankAccount", "FMS_BankAccount_ML", "BSBNo")
            sResult &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountNo", "FMS_BankAccount", "FMS_BankAccount_ML", "AccountNo")
            sResult &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_BankAccount", "FMS_BankAccount_ML", "AccountName")
            sResult &= ", [FMS_BankAccount].[ElecDepositNo] " & vbCrLf
            sResult &= ", [FMS_BankAccount].[CardTypeID] " & vbCrLf
            sResult &= ", [FMS_BankAccount].[ExpDate] " & vbCrLf
            sResult &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "FMS_BankAccount", "FMS_BankAccount_ML", "Notes")
            sResult &= ", [FMS_BankAccount].[GL_AccountID] " & vbCrLf
            sResult &= ", [FMS_BankAccount].[GL_LocationID] " & vbCrLf
            ' Creditor
            sResult &= ", [FMS_BankAccount].[CreditorID] " & vbCrLf
            sResult &= ", [FMS_BankAccount].[LastUpdated] " & vbCrLf
            sResult &= ", [FMS_BankAccount].[Active] " & vbCrLf
            sResult &= ", [FMS_BankAccount].[ChequeNumber] " & vbCrLf
            sResult &= ", [FMS_BankAccount].[ChequeNoLength] " & vbCrLf
            sResult &= ", [FMS_BankAccount].[CurrencyID] " & vbCrLf
            sResult &= " FROM [FMS_BankAccount] " & vbCrLf
            sResult &= " LEFT JOIN [FMS_BankAccount_ML] " & vbCrLf
            ' The language filter sits in the ON clause rather than in a WHERE, so an account with
            ' no row for the current language is still returned, and the columns from the language
            ' table come back null from the join.
            sResult &= "   ON ([FMS_BankAccount].ID = [FMS_BankAccount_ML].BankAccountID AND FMS_BankAccount_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbCrLf
            sResult &= " ) AS [BankAccount] " & vbCrLf
            sResult &= sCondition & vbCrLf

        Catch Ex As Exception
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Get FMS_BankAccount data object for FMS_BankAccount ID
    ''' </summary>
    ''' <param name="lFMS_BankAccountID">FMS_BankAccount to find</param>
    ''' <returns>FMS_BankAccount data object for FMS_BankAccount ID</returns>
    Public Shared Function GetFMS_BankAccount(ByVal lFMS_BankAccountID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_BankAccount
        Dim typResult As New cls_FMS_BankAccount
        Try

            ' Builds the clause from the ID, so an ID of 42 gives " WHERE [ID] = 42". Because the
            ' argument is a String, the call resolves to the String overload below.
            typResult = GetFMS_BankAccount(" WHERE [ID] = " & lFMS_BankAccountID, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function


    ''' <summary>
    ''' Get FMS_BankAccount data object for search condition
    ''' </summary>
    ''' <param name="sSearchClause">Search condition</param>
    ''' <returns>FMS_BankAccount data object for search condition</returns>
    Public Shared Function GetFMS_BankAccount(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_BankAccount
        Dim typResult As New cls_FMS_BankAccount
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_BankAccount(typConnection, sSearchClause)
            ' Only the first row is read, so a clause matching several accounts returns whichever
            ' row comes first. No match returns a blank object, which still passes through
            ' Populate_CreditCardType.
            typResult = Populate_FMS_BankAccount(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            Populate_CreditCardType(typResult, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Returns True whenever it cannot show that the code is free: when rows are found, on a
    ''' database error and on an exception. Only an empty result gives False.
    ''' </summary>
    Public Shared Function IsExist_FMS_BankAccount(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try

            Dim sSQL As String = ""
            Dim sSearch As String = ""

            ' lExceptID leaves out the record being edited. For example, code "CHQ" with lExceptID
            ' 12 ignores account 12, so saving account 12 with its own code is not a duplicate.
            ' [Code] here is the derived table's column, so the comparison is against the code as
            ' resolved for the current language.
            sSearch = " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND ID <> " & lExceptID
            sSQL = GetSQL_FMS_BankAccount(typConnection, sSearch)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    ' records
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after an exception, or after a DatasetIsEmpty result that none of the cases
        ' above handle.
        Return True
    End Function

    ''' <summary>
    ''' Returns True when another account, one whose ID differs from lCreditCardID, points at
    ''' lCreditorID. An empty result, an error or an exception leaves the function without a Return,
    ''' so it yields False, the Boolean default.
    ''' </summary>
    Public Shared Function IsCreditorUsed(ByVal lCreditorID As Long, ByVal lCreditCardID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = "SELECT ID FROM FMS_BankAccount "
            sSQL &= " WHERE CreditorID = " & lCreditorID
            sSQL &= " AND ID <> " & lCreditCardID

            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case DBConnector.TrueFalseErrorType.False
                    Return True

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Answers AdvancedTextBox lookups. Given an ID, a code or a description, it fills in the other
    ''' two through the ByRef parameters, and returns True only when exactly one account matches.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' Code and description searches wrap the query as a derived table, so the WHERE
                ' can use the names of the columns resolved for the language. TOP 2 is enough to
                ' tell one match from several.
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [B].[ID] "
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "B", "B_ML", "Code")
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Description", "B", "B_ML", "Description")
            sSQL &= " FROM "
            sSQL &= "   [FMS_BankAccount] AS [B] "
            sSQL &= "   LEFT JOIN "
            sSQL &= "   [FMS_BankAccount_ML] AS [B_ML] "
            sSQL &= "   ON "
            sSQL &= "   ( "
            sSQL &= "      [B].ID = [B_ML].BankAccountID "
            sSQL &= "      AND [B_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSQL &= "   ) "

            Dim dtsDataSet As DataSet

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search filters the base table directly, without the wrapper or TOP 2.
                sSQL &= " WHERE [B].[ID] = " & lID
            Else
                sSQL &= " ) As [Bank] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            dtsDataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataSet.Tables(0)
                        ' Two rows mean the code or description is ambiguous, so nothing is
                        ' written back and False is returned. An example is two accounts sharing
                        ' the description "Main" in the current language.
                        If .Rows.Count > 1 Then
                            Return False
                        Else
                            ' The row values are assigned to the ByRef parameters by implicit
                            ' conversion, and this is the only path that changes them.
                            sCode = .Rows(0).Item("Code")
                            sDescription = .Rows(0).Item("Description")
                            lID = .Rows(0).Item("ID")
                            Return True
                        End If
                    End With
            End Select

        Catch Ex As Exception
            ' Exceptions here are reported with Exclamation, while the database error above uses
            ' Critical.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Fills the text box when exactly one active account exists, so the user does not have to pick
    ''' it. TOP 2 is enough: one row populates the box, while two rows (two or more active accounts)
    ''' or none leave it unchanged.
    ''' </summary>
    Public Shared Sub AutoPopulateRecordIfOnlyOneRecord(ByRef txtBankAccount As AdvancedTextBox.AdvancedTextBox, ByVal typConnection As clsConnectionVars)
        Dim sSQL As String
        Dim dtbTable As DataTable
        Try

            sSQL = "SELECT TOP 2 ID FROM FMS_BankAccount WHERE Active = " & DBConnector.YesNoType.Yes
            With typConnection.dbcConnector
                ' Using disposes the dataset when the block ends, on every path through the
                ' Select.
                Using dtsDataSet As DataSet = .GetDataSet(sSQL)
                    Select Case .DatasetIsEmpty(dtsDataSet)
                        Case DBConnector.TrueFalseErrorType.False
                            dtbTable = dtsDataSet.Tables(0)
                            If dtbTable.Rows.Count = 1 Then
                                ' Only one record, then populate it
                                txtBankAccount.ID = CLng(Val(dtbTable.Rows(0)("ID").ToString))
                                txtBankAccount.PopulateDetails(0)
                            End If
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    End Select
                End Using
            End With
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
