' Loads, saves and looks up AMS_Product records by building SQL text through string concatenation
' and running it through the connection's dbcConnector. Reads go from a search clause into
' GetSQL_AMS_Product, then GetDataSet, then Populate_AMS_Product, which maps one row into a
' cls_AMS_Product. Updates run inside a transaction and pick the full or the reduced base-table
' statement from the language settings; when the current language is not the default (and
' display-only mode is off), they also write the clsAMS_Product_ML row before committing. Failures
' are reported through chlHandler.Err_Handler instead of being thrown, so callers see a default
' object, False, an empty prefix or a LogCriticalError command string.
Imports DBStructure.Mod_GlobalVariables
Imports DBConnector
Imports DBConnector.clsDBConnector
Imports AdvancedTextBox
''' <summary>
''' Every member except GetDetails is Shared; GetDetails is the instance method that AdvancedTextBox
''' calls through iGetDetails to resolve a typed ID, code or description into a single product.
''' </summary>
Public Class clsAMS_Product
    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Maps row lRow of the first table into a new cls_AMS_Product. When the dataset is empty, the
    ''' object comes back with its default field values. IsExist_AMS_Product reads an ID that is not
    ''' above zero as "not found".
    ''' </summary>
    Public Shared Function Populate_AMS_Product(ByVal dtsDataset As DataSet, _
                         ByVal typConnection As clsConnectionVars, _
                         Optional ByVal lRow As Long = 0) As cls_AMS_Product
        Dim typAMS_Product As New cls_AMS_Product
        Try
            Dim dtrDataRow As DataRow

            ' DatasetIsEmpty returns one of three states. The True (empty) case has no branch, so
            ' it simply falls through and returns the unfilled object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' The Rows indexer takes an Integer, so the Long index is narrowed here. An
                    ' lRow at or past the row count throws, and the Catch below handles it.
                    dtrDataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With typAMS_Product
                        ' Non-string columns are assigned straight from the row. A DBNull in any
                        ' of them throws, and the fields already set stay on the object that is
                        ' returned after the Catch.
                        .ID = dtrDataRow("ID")
                        ' ToString turns a DBNull text column into an empty string instead of
                        ' throwing.
                        .Code = dtrDataRow("Code").ToString
                        .Description = dtrDataRow("Description").ToString
                        .CategoryID = dtrDataRow("CategoryID")
                        .GLAccountID = dtrDataRow("GLAccountID")
                        .BookDeprMethodID = dtrDataRow("BookDeprMethodID")
                        .BookDeprRate = dtrDataRow("BookDeprRate")
                        .BookDeprYears = dtrDataRow("BookDeprYears")
                        .TaxDeprMethodID = dtrDataRow("TaxDeprMethodID")
                        .TaxDeprRate = dtrDataRow("TaxDeprRate")
                        .TaxDeprYears = dtrDataRow("TaxDeprYears")
                        .TaxSameAsBook = dtrDataRow("TaxSameAsBook")
                        .SupplierID = dtrDataRow("SupplierID")
                        .Manufacturer = dtrDataRow("Manufacturer").ToString
                        .Brand = dtrDataRow("Brand").ToString
                        .Model = dtrDataRow("Model").ToString
                        ' Both date columns are checked for DBNull first. A null date leaves that
                        ' property at its default instead of aborting the whole mapping.
                        If Not IsDBNull(dtrDataRow("CreatedDate")) Then _
                            .CreatedDate = dtrDataRow("CreatedDate")
                        If Not IsDBNull(dtrDataRow("LastUpdated")) Then _
                            .LastUpdated = dtrDataRow("LastUpdated")
                        .LastUserID = dtrDataRow("LastUserID")
                        .Active = dtrDataRow("Active")
                    End With
                    dtrDataRow = Nothing
                Case TrueFalseErrorType.Error
                    ' The Error state means the query itself failed. The connector's stored
                    ' exception is reported, and the empty object is still returned.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                        typConnection.dbcConnector.GetErrorException, _
                                                        MsgBoxStyle.Critical)
            End Select
        Catch objException As Exception
            ' Any exception here still returns typAMS_Product as far as it was filled, not
            ' Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                objException, _
                                                MsgBoxStyle.Critical)
        End Try
        Return typAMS_Product
    End Function

    ''' <summary>
    ''' Saves an existing product and returns True only if every statement and the commit succeed.
    ''' Either both the base-table write and the ML write take effect, or neither does.
    ''' </summary>
    Public Shared Function UpdateAMS_Product(ByVal typAMS_Product As cls_AMS_Product, _
                                                         ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The transaction opens before either statement runs, so a failure in the ML update
            ' can undo the base-table update below.
            typConnection.dbcConnector.BeginTransaction()
            ' Example: current language 2 with default 1 and display-only mode off takes the NonML
            ' path. That path leaves Code, Description, Manufacturer, Brand and Model in
            ' AMS_Product untouched, so the default-language text is not overwritten by a
            ' translation.
            If sysInfo.MultiLingualDisplayOnly Or (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                strSQL = GetSQL_Update_AMS_Product(typAMS_Product, typConnection)
            Else
                strSQL = GetSQL_Update_AMS_Product_NonML(typAMS_Product, typConnection)
            End If
            blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' This test is the exact negation of the one that chose the NonML statement. The
            ' translated text columns therefore reach the ML table only when the base update
            ' skipped them.
            If blnResult AndAlso ((Not sysInfo.MultiLingualDisplayOnly) And Not (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID)) Then
                blnResult = clsAMS_Product_ML.Update_AMS_Product_ML(typAMS_Product, typConnection)
            End If
            If blnResult Then
                ' The commit's own result becomes the return value, so a failed commit is rolled
                ' back and reported as well.
                blnResult = typConnection.dbcConnector.CommitTransaction
            End If
            ' Any failure so far (base update, ML update or commit) rolls back the whole
            ' transaction and reports the connector's last error.
            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                    typConnection.dbcConnector.GetErrorException, _
                                                    MsgBoxStyle.Critical)
            End If
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                objException, _
                                                MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Inserts one row with a single ExecSQL and no transaction. Only the success flag is returned,
    ''' and no ML row is written. The INSERT names no [ID] column, so the row's ID is not taken from
    ''' typAMS_Product.
    ''' </summary>
    Public Shared Function InsertAMS_Product(ByVal typAMS_Product As cls_AMS_Product, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_AMS_Product(typAMS_Product, typConnection)
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                blnResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                    typConnection.dbcConnector.GetErrorException, _
                                                    MsgBoxStyle.Critical)
            End If
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                    objException, _
                                                    MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Text values pass through Str2SQL. Numeric and flag values are concatenated as VB formats
    ''' them, so each must render as a valid SQL literal. The VALUES list must follow the column
    ''' list order exactly: GLAccountID comes after TaxSameAsBook in both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AMS_Product(ByVal typAMS_Product As cls_AMS_Product, _
                                                                    ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typAMS_Product
                strSQL = " INSERT INTO [AMS_Product] "
                strSQL &= " ( "
                strSQL &= "  [Code] "
                strSQL &= ", [Description] "
                strSQL &= ", [CategoryID] "
                strSQL &= ", [BookDeprMethodID] "
                strSQL &= ", [BookDeprRate] "
                strSQL &= ", [BookDeprYears] "
                strSQL &= ", [TaxDeprMethodID] "
                strSQL &= ", [TaxDeprRate] "
                strSQL &= ", [TaxDeprYears] "
                strSQL &= ", [TaxSameAsBook] "
                strSQL &= ", [GLAccountID] "
                strSQL &= ", [SupplierID] "
                strSQL &= ", [Manufacturer] "
                strSQL &= ", [Brand] "
                strSQL &= ", [Model] "
                strSQL &= ", [CreatedDate] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [LastUserID] "
                strSQL &= ", [Active] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= ", " & .CategoryID
                strSQL &= ", " & .BookDeprMethodID
                strSQL &= ", " & .BookDeprRate
                strSQL &= ", " & .BookDeprYears
                strSQL &= ", " & .TaxDeprMethodID
                strSQL &= ", " & .TaxDeprRate
                strSQL &= ", " & .TaxDeprYears
                strSQL &= ", " & .TaxSameAsBook
                strSQL &= ", " & .GLAccountID
                strSQL &= ", " & .SupplierID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Manufacturer)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Brand)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Model)
                ' Both timestamps come from the server's getdate(), and LastUserID comes from the
                ' handler's UserID. The object's own CreatedDate, LastUpdated and LastUserID are
                ' ignored on insert.
                strSQL &= ", getdate() "
                strSQL &= ", getdate() "
                strSQL &= ", " & typConnection.chlHandler.UserID
                strSQL &= ", " & .Active
                strSQL &= " ) "
            End With
        Catch objException As Exception
            ' On failure the caller gets a LogCriticalError command instead of a half-built
            ' statement. Running the returned string therefore logs the method name rather than
            ' executing partial SQL.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                objException, _
                                                MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Writes every editable column, including the text columns, to the base row matched by ID.
    ''' CreatedDate is never touched. Example: an ID of 42 ends the statement with "WHERE  [ID]  =
    ''' 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_AMS_Product(ByVal typAMS_Product As cls_AMS_Product, _
                                                                    ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typAMS_Product
                strSQL = " UPDATE [AMS_Product] "
                strSQL &= " SET "
                strSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= ", [CategoryID] = " & .CategoryID
                strSQL &= ", [BookDeprMethodID] = " & .BookDeprMethodID
                strSQL &= ", [BookDeprRate] = " & .BookDeprRate
                strSQL &= ", [BookDeprYears] = " & .BookDeprYears
                strSQL &= ", [TaxDeprMethodID] = " & .TaxDeprMethodID
                strSQL &= ", [TaxDeprRate] = " & .TaxDeprRate
                strSQL &= ", [TaxDeprYears] = " & .TaxDeprYears
                strSQL &= ", [TaxSameAsBook] = " & .TaxSameAsBook
                strSQL &= ", [GLAccountID] = " & .GLAccountID
                strSQL &= ", [SupplierID] = " & .SupplierID
                strSQL &= ", [Manufacturer] = " & typConnection.dbcConnector.Str2SQL(.Manufacturer)
                strSQL &= ", [Brand] = " & typConnection.dbcConnector.Str2SQL(.Brand)
                strSQL &= ", [Model] = " & typConnection.dbcConnector.Str2SQL(.Model)
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                strSQL &= ", [Active] = " & .Active
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch objException As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                objException, _
                                                MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Same as the full update except that Code, Description, Manufacturer, Brand and Model are
    ''' left out. UpdateAMS_Product uses it when those values belong to a non-default language.
    ''' </summary>
    Public Shared Function GetSQL_Update_AMS_Product_NonML(ByVal typAMS_Product As cls_AMS_Product, _
                                                                    ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typAMS_Product
                strSQL = " UPDATE [AMS_Product] "
                strSQL &= " SET "
                strSQL &= "  [CategoryID] = " & .CategoryID
                strSQL &= ", [BookDeprMethodID] = " & .BookDeprMethodID
                strSQL &= ", [BookDeprRate] = " & .BookDeprRate
                strSQL &= ", [BookDeprYears] = " & .BookDeprYears
                strSQL &= ", [TaxDeprMethodID] = " & .TaxDeprMethodID
                strSQL &= ", [TaxDeprRate] = " & .TaxDeprRate
                strSQL &= ", [TaxDeprYears] = " & .TaxDeprYears
                strSQL &= ", [TaxSameAsBook] = " & .TaxSameAsBook
                strSQL &= ", [GLAccountID] = " & .GLAccountID
                strSQL &= ", [SupplierID] = " & .SupplierID
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                strSQL &= ", [Active] = " & .Active
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch objException As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                objException, _
                                                MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Builds a delete by ID only. Nothing in this class executes it, so a caller must run the
    ''' returned text itself.
    ''' </summary>
    Public Shared Function GetSQL_Delete_AMS_Product(ByVal typAMS_Product As cls_AMS_Product, _
                                                                    ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [AMS_Product] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typAMS_Product.ID
        Catch objException As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                objException, _
                                                MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Selects every product column into a derived table that is also aliased AMS_Product. The text
    ''' columns come from GetSQL_MLField, so a caller's sCondition can filter on the resolved [Code]
    ''' or [Description] by name. sCondition is appended verbatim and must carry its own WHERE. An
    ''' empty condition returns all rows.
    ''' </summary>
    Public Shared Function GetSQL_AMS_Product(ByVal typConnection As clsConnectionVars, _
                                                         Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= " * "
            strSQL &= " FROM "
            strSQL &= " ( "
            strSQL &= " SELECT "
            strSQL &= "  AMS_Product.[ID] "
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "AMS_Product", "AMS_Product_ML", "Code")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "AMS_Product", "AMS_Product_ML", "Description")
            strSQL &= ", AMS_Product.[CategoryID] "
            strSQL &= ", AMS_Product.[BookDeprMethodID] "
            strSQL &= ", AMS_Product.[BookDeprRate] "
            strSQL &= ", AMS_Product.[BookDeprYears] "
            strSQL &= ", AMS_Product.[TaxDeprMethodID] "
            strSQL &= ", AMS_Product.[TaxDeprRate] "
            strSQL &= ", AMS_Product.[TaxDeprYears] "
            strSQL &= ", AMS_Product.[TaxSameAsBook] "
            strSQL &= ", AMS_Product.[GLAccountID] "
            strSQL &= ", AMS_Product.[SupplierID] "
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Manufacturer", "AMS_Product", "AMS_Product_ML", "Manufacturer")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Brand", "AMS_Product", "AMS_Product_ML", "Brand")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Model", "AMS_Product", "AMS_Product_ML", "Model")
            strSQL &= ", AMS_Product.[CreatedDate] "
            strSQL &= ", AMS_Product.[LastUpdated] "
            strSQL &= ", AMS_Product.[LastUserID] "
            strSQL &= ", AMS_Product.[Active] "
            strSQL &= " FROM [AMS_Product] "
            ' LEFT JOIN keeps products that have no ML row for the language. The language comes
            ' from sysInfo.CurrentLanguageID, not from typConnection.
            strSQL &= "      LEFT JOIN [AMS_Product_ML] ON ( [AMS_Product].ID = [AMS_Product_ML].AMS_ProductID AND [AMS_Product_ML].LanguageID = " & sysInfo.CurrentLanguageID & " )"
            strSQL &= " ) AS [AMS_Product] "
            strSQL &= sCondition
        Catch objException As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                objException, _
                                                MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Wraps the ID into a WHERE clause and defers to the string overload. An unknown ID yields the
    ''' default object.
    ''' </summary>
    Public Shared Function GetAMS_Product(ByVal lAMS_ProductID As Long, _
                                                     ByVal typConnection As clsConnectionVars) As cls_AMS_Product
        Dim typAMS_Product As New cls_AMS_Product
        Try
            typAMS_Product = GetAMS_Product(" WHERE [ID] = " & lAMS_ProductID, typConnection)
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                objException, _
                                                MsgBoxStyle.Critical)
        End Try
        Return typAMS_Product
    End Function

    ''' <summary>
    ''' Only row 0 is mapped. If the clause matches several products, the first one the server
    ''' returns wins, and the rest are ignored.
    ''' </summary>
    Public Shared Function GetAMS_Product(ByVal sSearchClause As String, _
                                                     ByVal typConnection As clsConnectionVars) As cls_AMS_Product
        Dim typAMS_Product As New cls_AMS_Product
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_AMS_Product(typConnection, sSearchClause)
            typAMS_Product = Populate_AMS_Product(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 objException, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return typAMS_Product
    End Function

    ''' <summary>
    ''' Reports whether another product already uses sCode, skipping the row whose ID is lExceptID.
    ''' Example: when editing product 7 with code "A1", passing 7 means the check is True only if
    ''' some other product has "A1". The default 0 excludes no positive ID. [Code] is the derived
    ''' table's language-resolved column.
    ''' </summary>
    Public Shared Function IsExist_AMS_Product(ByVal sCode As String, _
                                                          ByVal typConnection As clsConnectionVars, _
                                                          Optional ByVal lExceptID As Long = 0) As Boolean
        Dim blnResult As Boolean = False
        Try
            If GetAMS_Product(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [AMS_Product].[ID] <> " & lExceptID, typConnection).ID > 0 Then blnResult = True
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 objException, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Resolves one product from an ID, code or description and writes all three back through the
    ''' ByRef arguments. It returns True only when exactly one row matches. sSearch1 and sSearch2
    ''' are not used.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, _
                                          ByRef sCode As String, _
                                          ByRef sDescription As String, _
                                          ByVal sSearch1 As String, _
                                          ByVal sSearch2 As String, _
                                          ByVal eSearch As AdvancedTextBox.eSearchField, _
                                          ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim strSQL As String = ""
            ' For non-ID lookups the query is wrapped in SELECT TOP 2 so that an ambiguous match
            ' can be detected without fetching every row. The parenthesis opened here is closed in
            ' the Else branch below.
            If Not eSearch = 1 Then strSQL &= " SELECT TOP 2 * FROM ("
            strSQL &= " SELECT "
            strSQL &= "  [AMS_Product].[ID] "
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "AMS_Product", "AMS_Product_ML", "Code")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Description", "AMS_Product", "AMS_Product_ML", "Description")
            strSQL &= " FROM [AMS_Product] "
            strSQL &= " LEFT JOIN [AMS_Product_ML] "
            strSQL &= " ON [AMS_Product_ML].[AMS_ProductID] = [AMS_Product].[ID]"
            strSQL &= " AND [AMS_Product_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            Dim dstDataset As DataSet
            ' An ID lookup filters the inner query directly on the base table's ID.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                strSQL &= " WHERE [AMS_Product].[ID] = " & lID
            Else
                ' Closing the derived table lets the WHERE compare against the language-resolved
                ' Code or Description columns rather than the raw base-table text.
                strSQL &= " ) As [AMS_Product] "
                strSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        strSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        strSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If
            dstDataset = chlHandler.DatabaseObject.GetDataSet(strSQL)
            ' Both a query error and an empty result return False and leave the ByRef arguments as
            ' they were passed in.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the code or description is not unique, so nothing is written
                    ' back. The text box can then treat the entry as unresolved.
                    If dstDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    ' The ID is reassigned too, so a code or description lookup also hands the
                    ' caller the matching product ID.
                    sCode = dstDataset.Tables(0).Rows(0).Item("Code")
                    sDescription = dstDataset.Tables(0).Rows(0).Item("Description")
                    lID = dstDataset.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select
        Catch objException As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, objException, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the TextField1 value of the Param row whose ID equals the product's CategoryID. The
    ''' result is an empty string when the product does not exist, the query fails or an exception
    ''' is caught.
    ''' </summary>
    Public Shared Function GetAssetNoPrefix(ByVal lAMS_ProductID As Long, _
                                             ByVal typConnection As clsConnectionVars) As String
        Dim strPrefix As String = ""
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_AssetNoPrefix(lAMS_ProductID, typConnection)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                        typConnection.dbcConnector.GetErrorException, _
                                                        MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' LEFT JOIN still returns the product row when no Param matches, giving a null
                    ' Prefix. ToString turns that null into an empty string.
                    strPrefix = dtsDataset.Tables(0).Rows(0)("Prefix").ToString
            End Select
        Catch objException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                objException, _
                                                MsgBoxStyle.Critical)
        End Try
        Return strPrefix
    End Function
    ''' <summary>
    ''' Joins Param on the product's CategoryID and aliases TextField1 as Prefix, the column name
    ''' GetAssetNoPrefix reads.
    ''' </summary>
    Public Shared Function GetSQL_AssetNoPrefix(ByVal lAMS_ProductID As Long, _
                                                         ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL &= " SELECT Param.TextField1 AS Prefix "
            strSQL &= " FROM AMS_Product "
            strSQL &= " LEFT JOIN Param ON Param.ID = AMS_Product.CategoryID "
            strSQL &= " WHERE AMS_Product.ID = " & lAMS_ProductID
        Catch objException As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                objException, _
                                                MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
End Class
