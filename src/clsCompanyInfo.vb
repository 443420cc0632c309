' Reads, inserts and updates the single company record in the CompanyInfo table, and derives the
' company's GST payment method from it. The SQL builders produce the statement text;
' SaveCompanyInfo saves both addresses first and then runs a server-side insert-or-update batch
' inside one transaction. GetCompanyInfo builds the select, fills an object through
' Populate_CompanyInfo, loads the addresses and caches the result per database name. The shared
' GST fields are filled lazily by GetCompanyGstPaymentMethod and UpdateCompanyInfo, and
' SaveCompanyInfo clears both the company cache and the cached payment method. Failures are
' reported through the connection's error handler instead of being thrown, so callers must check
' the return values.
Imports CommonLibrary
Imports ManageParameters

''' <summary>
''' Holds no instance state; every member is Shared. The company cache is kept per database name,
''' but the cash type ID and the payment method are single values shared by every connection.
''' </summary>
Public Class clsCompanyInfo

    'Shared variables for caching the Cash type ID and the GST payment method
    'These are cached the first time they are needed
    Private Shared _lCashTypeID As Long
    ''' <summary>
    ''' Nothing on an enum is its zero value, and GetCompanyGstPaymentMethod treats any other value
    ''' as already cached. UpdateCompanyInfo sets it, SaveCompanyInfo resets it, and
    ''' GetCompanyGstPaymentMethod stores it only for a Cash result.
    ''' </summary>
    Private Shared _ePaymentMethod As eGSTPaymentMethod = Nothing

    'For caching company info
    Private Shared _dicCompanyInfo As New Dictionary(Of String, cls_CompanyInfo)


    '---------------------------------------------------------------
    'UPDATES the data associated with clsCompanyInfo in the database
    '---------------------------------------------------------------
    Public Shared Function UpdateCompanyInfo(ByVal typCompanyInfo As cls_CompanyInfo,
                                            ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns True only when ExecSQL succeeds. Before running the statement it refreshes the
        ' cached GST payment method from the object's GSTTypeID, so later calls to
        ' GetCompanyGstPaymentMethod return it without a query. The company cache is left as it
        ' is.
        UpdateCompanyInfo = False

        Try

            Dim sSQL As String = ""

            'Checking GST method
            'Caching the Cash Payment method ID - the ID is assigned when the DBs are updated.
            If _lCashTypeID = Nothing Then
                ' A Long equals Nothing when it is 0, so zero means the ID has not been looked up
                ' yet, and the lookup is repeated for as long as it returns 0.
                _lCashTypeID = typConnection.prmParameters.GetParamID("GST_PAYMENT_METHOD", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.ID)
            End If

            'If the paid Payment Method is NOT cash, we will use Accrual payment method
            'This is required because the GST Pay Method is a combo box and can only be one of two values.
            If typCompanyInfo.GSTTypeID <> _lCashTypeID Then _ePaymentMethod = eGSTPaymentMethod.Accrual Else _ePaymentMethod = eGSTPaymentMethod.Cash

            'Getting the SQL to update the record
            sSQL = GetSQL_Update_CompanyInfo(typCompanyInfo, typConnection)

            'Executing the SQL code
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                'Updating complete
                UpdateCompanyInfo = True

            Else
                'There was an error
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                                                        typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            'Handle the error
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    '-----------------------------------------------------------
    'INSERTS the data for clsCompanyInfo into the database
    '-----------------------------------------------------------
    Public Shared Function InsertCompanyInfo(ByVal typCompanyInfo As cls_CompanyInfo,
                                              ByVal typConnection As clsConnectionVars) As Boolean

        ' Unlike SaveCompanyInfo, this runs without a transaction and saves no addresses, so
        ' PostalAddressID and OperationAddressID must already hold the IDs to store. It changes no
        ' cache.
        InsertCompanyInfo = False

        Try
            Dim sSQL As String = ""


            'Getting the SQL to insert the record
            sSQL = GetSQL_Insert_CompanyInfo(typCompanyInfo, typConnection)

            'Executing the SQL code
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                'Inserting complete
                InsertCompanyInfo = True

            Else
                'There was an error
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                                                        typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            'Handle the error
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try


    End Function

    '-----------------------------------------------------------
    'Saving CompanyInfo
    'This saves the information for company info
    '-----------------------------------------------------------
    Public Shared Function SaveCompanyInfo(ByVal typCompanyInfo As cls_CompanyInfo,
                                             ByVal typConnection As clsConnectionVars) As Boolean
        ' bResult starts as True and each later step runs only while it is still True. The first
        ' failure therefore skips the remaining steps and goes straight to the rollback.
        Dim bResult As Boolean = True

        Try
            'Declaring and instantiating local variables
            Dim sSQL As String = ""

            'Opening a transaction
            typConnection.dbcConnector.BeginTransaction()

            ' The ID returned by SaveAddress is written back into the object, so the insert or
            ' update SQL built below stores the address's new or existing ID. A value of -1 marks
            ' a failed save.
            typCompanyInfo.PostalAddressID = clsAddress.SaveAddress(typCompanyInfo.PostalAddress, typConnection)
            If typCompanyInfo.PostalAddressID = -1 Then bResult = False

            If bResult Then
                ' The operation address is saved only after the postal address succeeded, inside
                ' the same open transaction.
                typCompanyInfo.OperationAddressID = clsAddress.SaveAddress(typCompanyInfo.OperationAddress, typConnection)
                If typCompanyInfo.OperationAddressID = -1 Then bResult = False
            End If

            ' The batch lets the server decide between insert and update. With an empty table it
            ' inserts; otherwise it updates. For example, an object with ID 0 and one row already
            ' in the table takes the ELSE branch, and the update's TOP 1 fallback targets that
            ' row.
            If bResult Then
                'Getting the SQL code to add the record
                sSQL = "  IF NOT EXISTS(SELECT TOP 1 ID FROM CompanyInfo) "
                sSQL &= "   BEGIN " & vbNewLine
                sSQL &= GetSQL_Insert_CompanyInfo(typCompanyInfo, typConnection)
                sSQL &= "   END " & vbNewLine
                sSQL &= " ELSE " & vbNewLine
                sSQL &= "   BEGIN " & vbNewLine
                sSQL &= GetSQL_Update_CompanyInfo(typCompanyInfo, typConnection)
                sSQL &= "   END " & vbNewLine

                ' The batch runs inside the transaction opened above, and its result decides
                ' whether the commit is attempted.
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bResult Then
                'Committing the transaction
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A failed address save, batch or commit all land here. The whole transaction,
            ' including any address that was already saved, is rolled back, and the connector's
            ' last error is reported.
            If Not bResult Then
                'Error during the process. Rolling back the transaction
                typConnection.dbcConnector.RollbackTransaction()

                'Displaying the error message
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

            ' The cache is cleared after success or failure alike, and for every database name,
            ' not just this one. It is skipped if an exception is thrown first. The GST payment
            ' method cache is reset here too.
            _dicCompanyInfo.Clear()
            _ePaymentMethod = Nothing

        Catch ex As Exception
            ' On an exception the method reports it and returns False.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

    '----------------------------------------------------------------------------
    ' Populates an object of type cls_CompanyInfo with values from a dataset row
    '----------------------------------------------------------------------------
    Public Shared Function Populate_CompanyInfo(ByVal dtsDataset As DataSet,
                                                ByVal typConnection As clsConnectionVars,
                                                Optional ByVal lRow As Long = 0) As cls_CompanyInfo
        ' Returns a blank object when the dataset has no rows or the connector reports an error,
        ' so callers cannot tell those cases from an empty record by the result alone. lRow
        ' selects the row and defaults to the first. The bank account is loaded here with a
        ' further call, but the addresses are not.
        Populate_CompanyInfo = New cls_CompanyInfo

        Try
            Dim datRow As DataRow

            ' DatasetIsEmpty gives three outcomes: True for no rows, False for rows present, and
            ' any other value for a failure.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False

                    'Getting the reference to the dataset table
                    datRow = dtsDataset.Tables(0).Rows(lRow)

                    ' Numeric columns are assigned straight from the row, while text columns go
                    ' through ToString, which turns a DBNull value into an empty string.
                    Populate_CompanyInfo.ID = datRow("ID")
                    Populate_CompanyInfo.Name = datRow("Name").ToString
                    Populate_CompanyInfo.TradingName = datRow("TradingName").ToString
                    Populate_CompanyInfo.PostalAddressID = datRow("PostalAddressID")
                    Populate_CompanyInfo.PostalContact = datRow("PostalContact").ToString
                    Populate_CompanyInfo.OperationAddressID = datRow("OperationAddressID")
                    Populate_CompanyInfo.OperationContact = datRow("OperationContact").ToString
                    Populate_CompanyInfo.TelephoneNo = datRow("TelephoneNo").ToString
                    Populate_CompanyInfo.FaxNo = datRow("FaxNo").ToString
                    Populate_CompanyInfo.WebAddress = datRow("WebAddress").ToString
                    Populate_CompanyInfo.EmailAddress = datRow("EmailAddress").ToString
                    Populate_CompanyInfo.ABN = datRow("ABN").ToString

                    ' LastUpdated is the only column checked for DBNull; when it is null the
                    ' property keeps the value it had in the new object.
                    If Not IsDBNull(datRow("LastUpdated")) Then Populate_CompanyInfo.LastUpdated = datRow("LastUpdated")
                    Populate_CompanyInfo.UpdatedByID = datRow("UpdatedByID")
                    Populate_CompanyInfo.GSTTypeID = datRow("GSTTypeID")
                    Populate_CompanyInfo.BankAccountID = datRow("BankAccountID")
                    Populate_CompanyInfo.WebAddress = datRow("WebAddress").ToString
                    Populate_CompanyInfo.OperCurrencyID = datRow("OperCurrencyID")
                    Populate_CompanyInfo.CompBranch = datRow("CompBranch").ToString

                    'Populating the bank account
                    Populate_CompanyInfo._BankAccount = clsBankAccount.GetFMS_BankAccount(Populate_CompanyInfo.BankAccountID, typConnection)

                    'Clearing the data row object
                    datRow = Nothing

                ' An empty result is not treated as an error: nothing is reported and the blank
                ' object is returned.
                Case DBConnector.TrueFalseErrorType.True
                    'No records found

                Case Else
                    'Error during the process. Log error and display error message
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            ' An exception part way through returns the object with only the fields set before the
            ' failure.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '-------------------------------------------------
    'Creates the sql needed to insert CompanyInfo
    '-------------------------------------------------
    Public Shared Function GetSQL_Insert_CompanyInfo(ByVal typCompanyInfo As cls_CompanyInfo,
                                               ByVal typConnection As clsConnectionVars) As String
        ' Builds an INSERT for 17 columns. The column list and the VALUES list must stay in the
        ' same order. ID is not listed, so its value comes from the table definition.
        GetSQL_Insert_CompanyInfo = ""

        Try

            With typCompanyInfo

                GetSQL_Insert_CompanyInfo = " INSERT INTO [CompanyInfo] "
                GetSQL_Insert_CompanyInfo &= " ( "
                GetSQL_Insert_CompanyInfo &= "  [Name] "
                GetSQL_Insert_CompanyInfo &= ", [TradingName] "
                GetSQL_Insert_CompanyInfo &= ", [PostalAddressID] "
                GetSQL_Insert_CompanyInfo &= ", [PostalContact] "
                GetSQL_Insert_CompanyInfo &= ", [OperationAddressID] "
                GetSQL_Insert_CompanyInfo &= ", [OperationContact] "
                GetSQL_Insert_CompanyInfo &= ", [TelephoneNo] "
                GetSQL_Insert_CompanyInfo &= ", [FaxNo] "
                GetSQL_Insert_CompanyInfo &= ", [EmailAddress] "
                GetSQL_Insert_CompanyInfo &= ", [ABN] "
                GetSQL_Insert_CompanyInfo &= ", [LastUpdated] "
                GetSQL_Insert_CompanyInfo &= ", [UpdatedByID] "
                GetSQL_Insert_CompanyInfo &= ", [GSTTypeID] "
                GetSQL_Insert_CompanyInfo &= ", [BankAccountID] "
                GetSQL_Insert_CompanyInfo &= ", [WebAddress] "
                GetSQL_Insert_CompanyInfo &= ", [OperCurrencyID] "
                GetSQL_Insert_CompanyInfo &= ", [CompBranch] "
                GetSQL_Insert_CompanyInfo &= " ) "
                GetSQL_Insert_CompanyInfo &= " VALUES "
                GetSQL_Insert_CompanyInfo &= " ( "
                ' Text values pass through Str2SQL, while ID values are concatenated as their
                ' plain number text.
                GetSQL_Insert_CompanyInfo &= "  " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Insert_CompanyInfo &= ", " & typConnection.dbcConnector.Str2SQL(.TradingName)
                GetSQL_Insert_CompanyInfo &= ", " & .PostalAddressID
                GetSQL_Insert_CompanyInfo &= ", " & typConnection.dbcConnector.Str2SQL(.PostalContact)
                GetSQL_Insert_CompanyInfo &= ", " & .OperationAddressID
                GetSQL_Insert_CompanyInfo &= ", " & typConnection.dbcConnector.Str2SQL(.OperationContact)
                GetSQL_Insert_CompanyInfo &= ", " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                GetSQL_Insert_CompanyInfo &= ", " & typConnection.dbcConnector.Str2SQL(.FaxNo)
                GetSQL_Insert_CompanyInfo &= ", " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                GetSQL_Insert_CompanyInfo &= ", " & typConnection.dbcConnector.Str2SQL(.ABN)
                ' LastUpdated is taken from the server's getdate(), not from the object's
                ' LastUpdated property; the update does the same.
                GetSQL_Insert_CompanyInfo &= ", getdate() "
                GetSQL_Insert_CompanyInfo &= ", " & .UpdatedByID
                GetSQL_Insert_CompanyInfo &= ", " & .GSTTypeID
                GetSQL_Insert_CompanyInfo &= ", " & .BankAccountID
                GetSQL_Insert_CompanyInfo &= ", " & typConnection.dbcConnector.Str2SQL(.WebAddress)
                GetSQL_Insert_CompanyInfo &= ", " & .OperCurrencyID
                GetSQL_Insert_CompanyInfo &= ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                GetSQL_Insert_CompanyInfo &= " ) "
            End With

        Catch ex As Exception
            ' On failure the method returns a call to the LogCriticalError procedure instead of an
            ' empty string. A caller that executes the result, including the IF/ELSE batch in
            ' SaveCompanyInfo, runs that procedure.
            GetSQL_Insert_CompanyInfo = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '-------------------------------------------------
    'Creates the sql needed to update CompanyInfo
    '-------------------------------------------------
    Public Shared Function GetSQL_Update_CompanyInfo(ByVal typCompanyInfo As cls_CompanyInfo,
                                               ByVal typConnection As clsConnectionVars) As String
        ' Sets the same 17 columns as the insert builder. The WHERE clause below chooses the row.
        GetSQL_Update_CompanyInfo = ""

        Try

            With typCompanyInfo

                GetSQL_Update_CompanyInfo = " UPDATE [CompanyInfo] "
                GetSQL_Update_CompanyInfo &= " SET "
                GetSQL_Update_CompanyInfo &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Update_CompanyInfo &= ", [TradingName] = " & typConnection.dbcConnector.Str2SQL(.TradingName)
                GetSQL_Update_CompanyInfo &= ", [PostalAddressID] = " & .PostalAddressID
                GetSQL_Update_CompanyInfo &= ", [PostalContact] = " & typConnection.dbcConnector.Str2SQL(.PostalContact)
                GetSQL_Update_CompanyInfo &= ", [OperationAddressID] = " & .OperationAddressID
                GetSQL_Update_CompanyInfo &= ", [OperationContact] = " & typConnection.dbcConnector.Str2SQL(.OperationContact)
                GetSQL_Update_CompanyInfo &= ", [TelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                GetSQL_Update_CompanyInfo &= ", [FaxNo] = " & typConnection.dbcConnector.Str2SQL(.FaxNo)
                GetSQL_Update_CompanyInfo &= ", [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                GetSQL_Update_CompanyInfo &= ", [ABN] = " & typConnection.dbcConnector.Str2SQL(.ABN)
                GetSQL_Update_CompanyInfo &= ", [LastUpdated] = getdate() "
                GetSQL_Update_CompanyInfo &= ", [UpdatedByID] = " & .UpdatedByID
                GetSQL_Update_CompanyInfo &= ", [GSTTypeID] = " & .GSTTypeID
                GetSQL_Update_CompanyInfo &= ", [BankAccountID] = " & .BankAccountID
                GetSQL_Update_CompanyInfo &= ", [WebAddress] = " & typConnection.dbcConnector.Str2SQL(.WebAddress)
                GetSQL_Update_CompanyInfo &= ", [OperCurrencyID] = " & .OperCurrencyID
                GetSQL_Update_CompanyInfo &= ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                GetSQL_Update_CompanyInfo &= " WHERE "

                ' A positive ID targets that row; for example, ID 5 gives "[ID] = 5". Zero or a
                ' negative ID falls back to TOP 1 with no ORDER BY, which is whichever row the
                ' server returns first.
                If .ID > 0 Then
                    GetSQL_Update_CompanyInfo &= " [ID] = " & .ID
                Else
                    GetSQL_Update_CompanyInfo &= " [ID] = (SELECT TOP 1 ID FROM CompanyInfo) "
                End If
            End With

        Catch ex As Exception
            GetSQL_Update_CompanyInfo = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '------------------------------------------------------------------------------------------
    'Builds a sql string for retrieving details for clsCompanyInfo from the database
    '------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_CompanyInfo(ByVal typConnection As clsConnectionVars,
                                          Optional ByVal sCondition As String = "") As String

        ' The selected column names are the ones Populate_CompanyInfo reads by name, so a new
        ' column has to be added in both places.
        GetSQL_CompanyInfo = ""

        Try
            GetSQL_CompanyInfo = " SELECT "
            GetSQL_CompanyInfo &= "  [ID] "
            GetSQL_CompanyInfo &= ", [Name] "
            GetSQL_CompanyInfo &= ", [TradingName] "
            GetSQL_CompanyInfo &= ", [PostalAddressID] "
            GetSQL_CompanyInfo &= ", [PostalContact] "
            GetSQL_CompanyInfo &= ", [OperationAddressID] "
            GetSQL_CompanyInfo &= ", [OperationContact] "
            GetSQL_CompanyInfo &= ", [TelephoneNo] "
            GetSQL_CompanyInfo &= ", [FaxNo] "
            GetSQL_CompanyInfo &= ", [EmailAddress] "
            GetSQL_CompanyInfo &= ", [ABN] "
            GetSQL_CompanyInfo &= ", [LastUpdated] "
            GetSQL_CompanyInfo &= ", [UpdatedByID] "
            GetSQL_CompanyInfo &= ", [GSTTypeID] "
            GetSQL_CompanyInfo &= ", [BankAccountID] "
            GetSQL_CompanyInfo &= ", [WebAddress] "
            GetSQL_CompanyInfo &= ", [OperCurrencyID] "
            GetSQL_CompanyInfo &= ", [CompBranch] "
            GetSQL_CompanyInfo &= " FROM [CompanyInfo] "
            ' The condition is appended exactly as given, with no separator added, so it must
            ' begin with a space followed by its own WHERE or ORDER BY clause.
            GetSQL_CompanyInfo &= sCondition

        Catch ex As Exception
            ' The same LogCriticalError call is returned here, as in the other builders.
            GetSQL_CompanyInfo = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    'It gets the company info from its table
    Public Shared Function GetCompanyInfo(ByVal typConnection As clsConnectionVars) As cls_CompanyInfo
        ' On the first call for a database name, it selects the row with the highest ID, fills it,
        ' loads both addresses and caches the result. Later calls return the cached object until
        ' SaveCompanyInfo clears the dictionary.
        GetCompanyInfo = New cls_CompanyInfo

        Try
            'If we already have the company info, return it and exit the function
            If _dicCompanyInfo.ContainsKey(typConnection.dbcConnector.DatabaseName) Then
                ' A cache hit returns here without touching the database.
                Return _dicCompanyInfo(typConnection.dbcConnector.DatabaseName)
            End If

            Dim sSQL As String = "" 'Going to hold our SQL statement
            ' The condition selects MAX(ID), while the update fallback and the GST query use TOP 1
            ' with no ordering.
            Dim sCondition As String = "" 'Going to hold our condition in the query

            'Creating the condition
            sCondition = " WHERE ID = ( SELECT MAX(ID) FROM CompanyInfo ) "

            'Creating query
            sSQL = GetSQL_CompanyInfo(typConnection, sCondition)

            'Getting first record
            GetCompanyInfo = Populate_CompanyInfo(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            'Populate the postal and operation addresses
            clsAddress.GetAddress(typConnection, GetCompanyInfo.PostalAddressID, GetCompanyInfo.PostalAddress)
            clsAddress.GetAddress(typConnection, GetCompanyInfo.OperationAddressID, GetCompanyInfo.OperationAddress)

            ' The result is cached even when the query found no row, so a blank object is served
            ' until the next save. The ContainsKey check avoids the exception Dictionary.Add
            ' throws for a key that is already present.
            If Not _dicCompanyInfo.ContainsKey(typConnection.dbcConnector.DatabaseName) Then _dicCompanyInfo.Add(typConnection.dbcConnector.DatabaseName, GetCompanyInfo)

        Catch ex As Exception
            ' If an exception occurs before the Add above, whatever was built so far is returned
            ' and nothing is cached.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'Gets the GST Payment method
    Public Shared Function GetCompanyGstPaymentMethod(typConnection As clsConnectionVars) As eGSTPaymentMethod
        ' Accrual is the default result. It is returned when no row exists, when the query fails,
        ' when an exception is caught, or when GSTTypeID differs from the cash type ID.
        GetCompanyGstPaymentMethod = eGSTPaymentMethod.Accrual

        Try
            Dim dtsData As DataSet 'Going to hold our data
            Dim sSQL As String = ""

            'If we already have the payment method, return it and exit the function
            If _ePaymentMethod <> Nothing Then
                ' The cached value comes from an earlier Cash result or from UpdateCompanyInfo. It
                ' is shared by all databases.
                Return _ePaymentMethod
            End If

            'Checking GST method
            'Caching the Cash Payment method ID - the ID is assigned when the DBs are updated.
            If _lCashTypeID = Nothing Then
                _lCashTypeID = typConnection.prmParameters.GetParamID("GST_PAYMENT_METHOD", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.ID)
            End If

            ' GSTTypeID is read straight from the table, not through the GetCompanyInfo cache.
            sSQL = "SELECT TOP 1 GSTTypeID FROM CompanyInfo"

            'Getting the data
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case DBConnector.TrueFalseErrorType.True
                    'No records found

                Case DBConnector.TrueFalseErrorType.False
                    'There are some records

                    'Getting the first record, assuming this is the only record
                    'Assigning it to our variable

                    If dtsData.Tables(0).Rows(0).Item("GSTTypeID") = _lCashTypeID Then
                        ' Only a Cash result is stored in the cache. For example, with a cash type
                        ' ID of 7 and a stored GSTTypeID of 7, Cash is returned and cached; any
                        ' other ID returns Accrual and leaves the cache as it was, so the next
                        ' call queries again.
                        GetCompanyGstPaymentMethod = eGSTPaymentMethod.Cash
                        _ePaymentMethod = GetCompanyGstPaymentMethod
                    End If
                Case Else
                    ' A failed query is reported, and the default Accrual is still returned.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The catch block returns here too, so the caller always receives a value, Accrual unless
        ' Cash was matched.
        Return GetCompanyGstPaymentMethod
    End Function

End Class
