' Reads, writes and allocates rows of the WMS_PackageNumber table by building SQL text through
' string concatenation and running it through the connector held in clsConnectionVars. The
' GetSQL_* builders only produce text. The Insert, Update and status methods execute that text in
' one of three ways: directly, inside a transaction the caller already opened, or inside a
' transaction they open and close themselves. Every query method maps the first returned row
' through Populate_WMS_PackageNumber. The allocation methods pick available rows whose PackageID
' is 0, and GetPackageNumbers first works out which prefixes qualify. Failures go to
' chlHandler.Err_Handler instead of being thrown, so callers get False, 0, an empty list or an
' unfilled object.
Imports ManPar = ManageParameters

''' <summary>
''' Every member except GetDetails is Shared and takes its connection as an argument, so the class
''' keeps no state of its own. GetDetails is an instance method because it implements the text-box
''' lookup interface.
''' </summary>
Public Class clsPackageNumber
    Implements AdvancedTextBox.iGetDetails

#Region "WMS_PackageNumber"

    ''' <summary>
    ''' Copies one DataRow into a new cls_WMS_PackageNumber. If the dataset is empty or errored, the
    ''' new object comes back with no fields set, so callers cannot tell "not found" from "failed"
    ''' by the return value alone. Apart from CreatedDate, the non-string columns are assigned
    ''' without a null check. A DBNull in ID, PackageTypeID, StatusID, ReservedUserID, CreatedBy,
    ''' PackageID or PrefixID therefore raises a cast error, which the Catch reports, and the object
    ''' keeps only the fields set before that point.
    ''' </summary>
    Public Shared Function Populate_WMS_PackageNumber(ByVal dtsDataset As DataSet _
                                            , ByVal typConnection As DBStructure.clsConnectionVars _
                                            , Optional ByVal lRow As Long = 0 _
                                            ) As DBStructure.cls_WMS_PackageNumber

        '********************************************************************************
        'Summary:  Populates a class of cls_WMS_PackageNumber and returns it
        '
        'Returns:   * cls_WMS_PackageNumber
        '
        'Params:    * dtsDataset : all data for the cls_WMS_PackageNumber
        '           * typConnection : connection variables for the business
        '           * lRow : which row of the dataset must be used ?
        '
        'Notes:     * Created on 2020/Apr/16 at 02:22:52 PM
        '
        'History:   
        '********************************************************************************

        Dim wmspackagenumberobjResult As New DBStructure.cls_WMS_PackageNumber

        Try
            'objects 
            Dim connector As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim truefaTrueFalseErrorType As DBConnector.TrueFalseErrorType
            Dim handler As CentralHandlerLibrary.Handler = typConnection.chlHandler

            ' DatasetIsEmpty is tri-state: False means rows exist, True means no rows (the object
            ' stays unfilled), and Error means the query itself failed.
            truefaTrueFalseErrorType = connector.DatasetIsEmpty(dtsDataset)
            Select Case truefaTrueFalseErrorType
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow must be a valid index into table 0; an out-of-range value throws and
                    ' lands in the Catch. The default of 0 takes the first row.
                    With dtsDataset.Tables(0).Rows(lRow)
                        wmspackagenumberobjResult.ID = .Item("ID")
                        ' Calling ToString on a DBNull gives an empty string, so the two string
                        ' columns tolerate nulls where the numeric columns do not.
                        wmspackagenumberobjResult.PackageNumber = .Item("PackageNumber").ToString
                        wmspackagenumberobjResult.BarCode = .Item("BarCode").ToString
                        wmspackagenumberobjResult.PackageTypeID = .Item("PackageTypeID")
                        wmspackagenumberobjResult.StatusID = .Item("StatusID")
                        wmspackagenumberobjResult.ReservedUserID = .Item("ReservedUserID")
                        wmspackagenumberobjResult.CreatedBy = .Item("CreatedBy")
                        ' CreatedDate is the only column guarded against null; for a null date the
                        ' property keeps its default value.
                        If Not IsDBNull(.Item("CreatedDate")) Then
                            wmspackagenumberobjResult.CreatedDate = .Item("CreatedDate")
                        End If
                        wmspackagenumberobjResult.PackageID = .Item("PackageID")
                        wmspackagenumberobjResult.PrefixID = .Item("PrefixID")
                    End With
                Case DBConnector.TrueFalseErrorType.Error
                    ' The error is reported, but the empty object is still returned below, so
                    ' execution continues in the caller.
                    handler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, connector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch Exc As Exception
            ' An exception partway through the With block leaves a partially filled object, which
            ' is still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

        ' The object is returned on every path: success, empty, error or exception.
        Return wmspackagenumberobjResult

    End Function

    ''' <summary>
    ''' Writes only PackageTypeID, StatusID and PackageID for the row whose ID matches, using the
    ''' statement from GetSQL_Update_WMS_PackageNumber. Changes to the other properties of the
    ''' object are not saved. The statement runs through ExecSQL, outside any transaction, and the
    ''' method returns that call's Boolean.
    ''' </summary>
    Public Shared Function UpdateWMS_PackageNumber(ByVal typWMS_PackageNumber As cls_WMS_PackageNumber _
                                    , ByVal typConnection As clsConnectionVars _
                                    ) As Boolean

        '********************************************************************************
        'Summary:  Update an existing Record
        '
        'Returns:   * Boolean
        '
        'Params:    * typWMS_PackageNumber : the object to be updated
        '           * typConnection : connection variables for the business
        '
        'Notes:     * This method generates the SQL syntax and executes the SQL 
        '           * Created on 2020/Apr/16 
        '
        'History:   
        '********************************************************************************

        UpdateWMS_PackageNumber = False

        Try
            'objects 
            Dim connector As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim strSQL As String = ""
            Dim handler As CentralHandlerLibrary.Handler = typConnection.chlHandler

            'Update the WMS_PackageNumber
            strSQL = clsPackageNumber.GetSQL_Update_WMS_PackageNumber(typWMS_PackageNumber, typConnection)
            ' The function-name variable holds the result. If anything throws before this line, it
            ' keeps the False assigned above.
            UpdateWMS_PackageNumber = connector.ExecSQL(strSQL)
            If Not UpdateWMS_PackageNumber Then
                ' A failed ExecSQL is reported using the connector's stored exception, and False
                ' is still returned.
                handler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, connector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Inserts one row and, on success, writes the new identity back into the caller's object. The
    ''' same object can then go straight to the update or delete builders, which key on ID.
    ''' CreatedBy and CreatedDate are set by the SQL builder, not taken from the object.
    ''' </summary>
    Public Shared Function InsertWMS_PackageNumber(ByVal typWMS_PackageNumber As cls_WMS_PackageNumber _
                                    , ByVal typConnection As clsConnectionVars _
                                    ) As Boolean

        '********************************************************************************
        'Summary:  Inserts a new record
        '
        'Returns:   * Boolean
        '
        'Params:    * typWMS_PackageNumber : the NEW object to be inserted
        '           * typConnection : connection variables for the business
        '
        'Notes:     * This method generates the SQL syntax and executes the SQL 
        '           * Created on 2020/Apr/16 
        '
        'History:   
        '********************************************************************************

        InsertWMS_PackageNumber = False

        Try
            'objects 
            Dim connector As DBConnector.iDatabaseInterface = typConnection.dbcConnector
            Dim strSQL As String = ""
            Dim handler As CentralHandlerLibrary.Handler = typConnection.chlHandler

            'Insert the WMS_PackageNumber
            strSQL = clsPackageNumber.GetSQL_Insert_WMS_PackageNumber(typWMS_PackageNumber, typConnection)
            ' ExecSQL runs outside a transaction. For batches that must succeed or fail together,
            ' use InsertPackageNumbers.
            InsertWMS_PackageNumber = connector.ExecSQL(strSQL)

            'Set the ID
            If InsertWMS_PackageNumber = True Then
                ' ID is only overwritten after a successful insert. On failure the object keeps
                ' whatever ID it had.
                typWMS_PackageNumber.ID = connector.Identity()
            End If

            If Not InsertWMS_PackageNumber Then
                ' Reported with the connector's error, and the method returns False.
                handler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, connector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a list all-or-nothing. It opens a transaction, runs one INSERT per item with
    ''' ExecTransaction, stops at the first failure, and commits only if every insert worked;
    ''' otherwise it rolls back and reports the error. Unlike InsertWMS_PackageNumber, the items' ID
    ''' properties are not filled in afterwards. An empty list skips the loop, so the result is
    ''' whatever CommitTransaction returns for an empty transaction.
    ''' </summary>
    Public Shared Function InsertPackageNumbers(ByVal lstPackageNumbers As List(Of cls_WMS_PackageNumber) _
                                    , ByVal typConnection As clsConnectionVars
                                    ) As Boolean

        '********************************************************************************
        'Summary:  Inserts new records
        '
        'Returns:   * Boolean
        '
        'Params:    * lstPackageNumbers : the NEW objects to be inserted
        '           * typConnection : connection variables for the business
        '
        'Notes:     * This method generates the SQL syntax and executes the SQL 
        '           * Created on 2019/Dec/19 
        '
        'History:   
        '********************************************************************************

        Try
            'objects 
            Dim strSQL As String = ""

            'Begin the transaction
            InsertPackageNumbers = typConnection.dbcConnector.BeginTransaction

            ' The loop only runs once BeginTransaction has succeeded, so every ExecTransaction
            ' call belongs to this transaction.
            If InsertPackageNumbers Then
                For i As Integer = 0 To lstPackageNumbers.Count - 1
                    'Insert the package number
                    strSQL = clsPackageNumber.GetSQL_Insert_WMS_PackageNumber(lstPackageNumbers(i), typConnection)
                    ' The result is overwritten on each item, so after the loop it reflects the
                    ' last statement run.
                    InsertPackageNumbers = typConnection.dbcConnector.ExecTransaction(strSQL)

                    ' Exit For at the first failed item means the remaining items are never
                    ' attempted; the rollback below then discards the ones already inserted.
                    If Not InsertPackageNumbers Then Exit For
                Next
            End If

            'Commit the transaction
            If InsertPackageNumbers Then InsertPackageNumbers = typConnection.dbcConnector.CommitTransaction
            ' This one branch handles a failed BeginTransaction, a failed insert and a failed
            ' commit alike. All three lead to RollbackTransaction and an error report.
            If Not InsertPackageNumbers Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the INSERT text. String fields are quoted through Str2SQL; numeric fields are
    ''' concatenated as they are. ID is left out because the database assigns it. CreatedBy comes
    ''' from the handler's UserID and CreatedDate from the server clock, so those two properties of
    ''' the object are ignored. Example: PackageTypeID 3, StatusID 1, UserID 7, PackageID 0,
    ''' PrefixID 2 and ReservedUserID 0 give a VALUES tail of ", 3, 1, 7, GetDate(), 0, 2, 0 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_PackageNumber(ByVal typWMS_PackageNumber As cls_WMS_PackageNumber _
                                    , ByVal typConnection As clsConnectionVars _
                                    ) As String

        '********************************************************************************
        'Summary:  Creates the SQL string to insert the Data
        '
        'Returns:   * String : The SQL String
        '
        'Params:    * typWMS_PackageNumber : the NEW object to be inserted
        '           * typConnection : connection variables for the business
        '
        'Notes:     * Created on 2020/Apr/16 
        '
        'History:   
        '********************************************************************************

        GetSQL_Insert_WMS_PackageNumber = ""

        Try

            With typWMS_PackageNumber

                ' The column list and the VALUES list are built separately and match by position,
                ' so a column added here needs a value at the same place below.
                GetSQL_Insert_WMS_PackageNumber = " INSERT INTO [WMS_PackageNumber] "
                GetSQL_Insert_WMS_PackageNumber &= " ( "
                GetSQL_Insert_WMS_PackageNumber &= "  [PackageNumber] "
                GetSQL_Insert_WMS_PackageNumber &= ", [BarCode] "
                GetSQL_Insert_WMS_PackageNumber &= ", [PackageTypeID] "
                GetSQL_Insert_WMS_PackageNumber &= ", [StatusID] "
                GetSQL_Insert_WMS_PackageNumber &= ", [CreatedBy] "
                GetSQL_Insert_WMS_PackageNumber &= ", [CreatedDate] "
                GetSQL_Insert_WMS_PackageNumber &= ", [PackageID] "
                GetSQL_Insert_WMS_PackageNumber &= ", [PrefixID] "
                GetSQL_Insert_WMS_PackageNumber &= ", [ReservedUserID] "
                GetSQL_Insert_WMS_PackageNumber &= " ) "
                GetSQL_Insert_WMS_PackageNumber &= " VALUES "
                GetSQL_Insert_WMS_PackageNumber &= " ( "
                GetSQL_Insert_WMS_PackageNumber &= "  " & typConnection.dbcConnector.Str2SQL(.PackageNumber)
                GetSQL_Insert_WMS_PackageNumber &= ", " & typConnection.dbcConnector.Str2SQL(.BarCode)
                GetSQL_Insert_WMS_PackageNumber &= ", " & .PackageTypeID
                GetSQL_Insert_WMS_PackageNumber &= ", " & .StatusID
                ' The creator is whoever holds the handler session at insert time, not the
                ' CreatedBy value on the object.
                GetSQL_Insert_WMS_PackageNumber &= ", " & typConnection.chlHandler.UserID
                ' GetDate() is appended unquoted, so the database evaluates it and the timestamp
                ' comes from the server, not the client.
                GetSQL_Insert_WMS_PackageNumber &= ", " & "GetDate()"
                GetSQL_Insert_WMS_PackageNumber &= ", " & .PackageID
                GetSQL_Insert_WMS_PackageNumber &= ", " & .PrefixID
                GetSQL_Insert_WMS_PackageNumber &= ", " & .ReservedUserID
                GetSQL_Insert_WMS_PackageNumber &= " ) "

            End With

        Catch Exc As Exception
            ' If building the text fails, the caller receives an EXEC LogCriticalError statement
            ' instead of an INSERT. The caller's execute step then logs the failure, and no row is
            ' added.
            GetSQL_Insert_WMS_PackageNumber = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE for the three mutable columns, keyed on ID. Example: ID 15, PackageTypeID
    ''' 3, StatusID 2 and PackageID 40 produce "UPDATE [WMS_PackageNumber] SET [PackageTypeID] = 3,
    ''' [StatusID] = 2, [PackageID] = 40 WHERE [ID] = 15" (spacing aside).
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PackageNumber(ByVal typWMS_PackageNumber As cls_WMS_PackageNumber _
                                    , ByVal typConnection As clsConnectionVars _
                                    ) As String

        '********************************************************************************
        'Summary:  returns a string of the sql statement to update the Data
        '
        'Returns:   * String : the SQL String
        '
        'Params:    * typWMS_PackageNumber : the object to be updated
        '           * typConnection : connection variables for the business
        '
        'Notes:     * Created on 2020/Apr/16 
        '
        'History:   
        '********************************************************************************

        GetSQL_Update_WMS_PackageNumber = ""

        Try

            With typWMS_PackageNumber

                ' The values are numeric and concatenated without quoting. The statement always
                ' has the same shape, whatever the object holds.
                GetSQL_Update_WMS_PackageNumber = " UPDATE [WMS_PackageNumber] "
                GetSQL_Update_WMS_PackageNumber &= " SET "
                GetSQL_Update_WMS_PackageNumber &= "  [PackageTypeID] = " & .PackageTypeID
                GetSQL_Update_WMS_PackageNumber &= ", [StatusID] = " & .StatusID
                GetSQL_Update_WMS_PackageNumber &= ", [PackageID] = " & .PackageID
                GetSQL_Update_WMS_PackageNumber &= " WHERE "
                GetSQL_Update_WMS_PackageNumber &= " [ID] "
                GetSQL_Update_WMS_PackageNumber &= " = " & .ID

            End With

        Catch Exc As Exception
            ' On failure the caller gets the logging statement instead, and
            ' UpdateWMS_PackageNumber will execute that.
            GetSQL_Update_WMS_PackageNumber = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a DELETE that uses only the object's ID. No other property affects which row is
    ''' removed.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PackageNumber(ByVal typWMS_PackageNumber As cls_WMS_PackageNumber _
                                    , ByVal typConnection As clsConnectionVars _
                                    ) As String

        '********************************************************************************
        'Summary:  returns a string of the sql statement to DELETE a row of Data
        '
        'Returns:   * String : the SQL String
        '
        'Params:    * typWMS_PackageNumber : the object to be DELETED
        '           * typConnection : connection variables for the business
        '
        'Notes:     * Created on 2020/Apr/16 
        '
        'History:   
        '********************************************************************************

        GetSQL_Delete_WMS_PackageNumber = ""

        Try

            GetSQL_Delete_WMS_PackageNumber = " DELETE [WMS_PackageNumber] "
            GetSQL_Delete_WMS_PackageNumber &= " WHERE "
            ' Example: an object with ID 15 yields "DELETE [WMS_PackageNumber] WHERE [ID] = 15".
            GetSQL_Delete_WMS_PackageNumber &= " [ID] = " & typWMS_PackageNumber.ID

        Catch Exc As Exception
            ' As with the other builders, a failure returns the logging statement rather than an
            ' empty string.
            GetSQL_Delete_WMS_PackageNumber = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Method to get SQL string for WMS Package number dataset
    ''' </summary>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <param name="sCondition">String = optional</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_WMS_PackageNumber(ByVal typConnection As clsConnectionVars _
                                                    , Optional ByVal sCondition As String = "" _
                                                    ) As String

        GetSQL_WMS_PackageNumber = ""

        Try
            'Package information 
            GetSQL_WMS_PackageNumber = " SELECT "
            ' The selected columns must cover every column Populate_WMS_PackageNumber reads by
            ' name. Dropping one here makes Populate throw on that Item lookup.
            GetSQL_WMS_PackageNumber &= "  [ID] "
            GetSQL_WMS_PackageNumber &= ", [PackageNumber] "
            GetSQL_WMS_PackageNumber &= ", [BarCode] "
            GetSQL_WMS_PackageNumber &= ", [PackageTypeID] "
            GetSQL_WMS_PackageNumber &= ", [StatusID] "
            GetSQL_WMS_PackageNumber &= ", [CreatedBy] "
            GetSQL_WMS_PackageNumber &= ", [CreatedDate] "
            GetSQL_WMS_PackageNumber &= ", [PackageID] "
            GetSQL_WMS_PackageNumber &= ", [PrefixID] "
            GetSQL_WMS_PackageNumber &= ", [ReservedUserID] "
            GetSQL_WMS_PackageNumber &= " FROM [WMS_PackageNumber] "
            ' sCondition is appended directly after the FROM clause with no separator or keyword
            ' added. The caller must supply the leading space and the WHERE or ORDER BY keyword
            ' itself, for example " WHERE [ID] = 5". An empty condition selects every row.
            GetSQL_WMS_PackageNumber &= sCondition

        Catch Exc As Exception
            GetSQL_WMS_PackageNumber = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Method to get sql string to update the status of a package number record
    ''' </summary>
    ''' <param name="lPackageNumberID">Long</param>
    ''' <param name="eStatus">ePackageNumberStatus</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_UpdatePackageNumberStatus(ByVal lPackageNumberID As Long _
                                                           , ByVal eStatus As ePackageNumberStatus _
                                                           , ByVal typConnection As clsConnectionVars) As String

        ' Returns an empty string until the Try builds the statement, and the logging statement if
        ' building fails.
        GetSQL_UpdatePackageNumberStatus = ""

        Try

            ' The status written is the ID of the status row for the given enum member.
            GetSQL_UpdatePackageNumberStatus = " UPDATE WMS_PackageNumber SET StatusID = " _
                & clsPackageNumberStatusVar.GetValue(eStatus, _
                                                     typConnection,
                                                     ManageParameters.ReturnTypes.ID)

            ' Only the Reserved status also stamps ReservedUserID with the current user. Any other
            ' status leaves ReservedUserID unchanged, so moving a row back to Available does not
            ' clear it. Example: ID 15, Reserved, user 7 gives "UPDATE WMS_PackageNumber SET
            ' StatusID = <reserved status ID>, ReservedUserID = 7 WHERE ID = 15".
            If eStatus = ePackageNumberStatus.Reserved Then
                GetSQL_UpdatePackageNumberStatus &= ", ReservedUserID = " & typConnection.chlHandler.UserID
            End If

            ' The key is appended last, after the optional ReservedUserID clause, so the SET list
            ' stays valid in both cases.
            GetSQL_UpdatePackageNumberStatus &= " WHERE ID = " & lPackageNumberID

        Catch Exc As Exception
            GetSQL_UpdatePackageNumberStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Function to get a WMS_PackageNumber object
    ''' </summary>
    ''' <param name="lWMS_PackageNumberID">Long</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <param name="bPopulateUOMID">Boolean = optional</param>
    ''' <returns>cls_WMS_PackageNumber</returns>
    ''' <remarks></remarks>
    Public Shared Function GetWMS_PackageNumber(ByVal lWMS_PackageNumberID As Long _
            , ByVal typConnection As clsConnectionVars _
            , Optional ByVal bPopulateUOMID As Boolean = False _
            ) As cls_WMS_PackageNumber

        ' Overload resolution picks between the two GetWMS_PackageNumber functions by the type of
        ' the first argument: Long here, String in the other.
        GetWMS_PackageNumber = New cls_WMS_PackageNumber

        Try
            ' Delegates with a ready-made WHERE clause. The third argument, named bPopulateUOMID
            ' here, lands on the other overload's bPopulatePackageType. That flag fills package
            ' type code, description and UOMID together.
            GetWMS_PackageNumber = GetWMS_PackageNumber(" WHERE [ID] = " & lWMS_PackageNumberID, typConnection, bPopulateUOMID)

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' WMS_PackageNumber object populated using the passed SearchClause
    ''' </summary>
    ''' <param name="sSearchClause">String</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>cls_WMS_PackageNumber</returns>
    ''' <remarks></remarks>
    Public Shared Function GetWMS_PackageNumber(ByVal sSearchClause As String _
            , ByVal typConnection As clsConnectionVars _
            , Optional ByVal bPopulatePackageType As Boolean = False _
            ) As cls_WMS_PackageNumber

        ' Returns a fresh, unfilled object if the query finds nothing or fails.
        GetWMS_PackageNumber = New cls_WMS_PackageNumber

        Try
            Dim strSQL As String = ""
            ' The search clause passes through untouched to GetSQL_WMS_PackageNumber, so it must
            ' carry its own leading space and keyword.
            strSQL = GetSQL_WMS_PackageNumber(typConnection, sSearchClause)
            ' Only row 0 is used. If the clause matches several rows, the rest are ignored, and
            ' which row comes first depends on any ORDER BY in the clause.
            GetWMS_PackageNumber = Populate_WMS_PackageNumber(typConnection.dbcConnector.GetDataSet(strSQL), _
                                                typConnection, 0)

            ' PackageTypeID > 0 stops the parameter lookup when nothing was loaded or no type is
            ' set. VB's And evaluates both sides, which is harmless here because both are plain
            ' comparisons.
            If bPopulatePackageType And GetWMS_PackageNumber.PackageTypeID > 0 Then
                ' The package type is a parameter record under "PACKAGE_TYPE" keyed by the row's
                ' PackageTypeID.
                Dim typPack As ManPar.cls_Param = typConnection.prmParameters.GetParamClass("PACKAGE_TYPE", GetWMS_PackageNumber.PackageTypeID)

                GetWMS_PackageNumber._PackageTypeCode = typPack.Code
                GetWMS_PackageNumber._PackageTypeDesc = typPack.Description
                ' The package type's NumField1 becomes _UOMID, so the type's unit of measure is
                ' carried on the package-number object.
                GetWMS_PackageNumber._UOMID = typPack.NumField1
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' DataView for tables populated with PackageNumber information
    ''' </summary>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>DataView</returns>
    ''' <remarks></remarks>
    Public Shared Function InitialisePackageNumberDataView(ByVal typConnection As clsConnectionVars _
            ) As DataView

        ' Returns an empty view, with no table and no columns, if building the schema throws.
        InitialisePackageNumberDataView = New DataView

        Try
            Dim dtsInfo As New DataSet
            Dim dttTable As New DataTable("Table")

            ' This builds only a schema; no rows are loaded. ID and StatusID are Long, but
            ' PackageTypeID is String, so code that fills rows must supply values convertible to
            ' those types.
            dttTable.Columns.Add(New DataColumn("ID", GetType(Long)))
            dttTable.Columns.Add(New DataColumn("PackageNumber", GetType(String)))
            dttTable.Columns.Add(New DataColumn("BarCode", GetType(String)))
            dttTable.Columns.Add(New DataColumn("PackageTypeID", GetType(String)))
            dttTable.Columns.Add(New DataColumn("PackageTypeCode", GetType(String)))
            dttTable.Columns.Add(New DataColumn("PackageTypeDesc", GetType(String)))
            dttTable.Columns.Add(New DataColumn("StatusID", GetType(Long)))
            dttTable.Columns.Add(New DataColumn("StatusDesc", GetType(String)))

            ' The table is placed in a DataSet before the view is created over it.
            dtsInfo.Tables.Add(dttTable)

            ' The view wraps the table directly, so rows added through the view or the table
            ' appear in both.
            InitialisePackageNumberDataView = New DataView(dttTable)
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the available, unassigned row with the lowest PackageNumber, or an unfilled object
    ''' if none exists. The row is only read, not reserved. The caller must change its status or
    ''' PackageID (for example through UpdatePackageNumberStatus or UpdatePackageIDField) before
    ''' later calls will skip it.
    ''' </summary>
    Public Shared Function GetNextAvailablePackageNumber(ByVal lPrefixID As Long,
                                                         ByVal typConnection As clsConnectionVars,
                                                         Optional ByVal lPackageTypeID As Long = 0) As cls_WMS_PackageNumber

        GetNextAvailablePackageNumber = New cls_WMS_PackageNumber

        Try
            Dim strSQL As String = ""

            'get the next available by number (order by ascending order) given Prefix and statusid must be 1 (available)
            strSQL = "SELECT TOP 1 * FROM WMS_PackageNumber WHERE "
            ' The available status ID is looked up as the PACKAGE_NUMBER_STATUS parameter whose
            ' NumField1 is 1.
            strSQL &= " StatusID = " & clsParamVar.GetID(typConnection, "PACKAGE_NUMBER_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
            ' PackageID = 0 restricts the search to numbers not yet attached to a package.
            ' UpdatePackageIDField is what removes a row from this pool.
            strSQL &= " AND PackageID = 0 "
            ' A package type takes priority: when lPackageTypeID is greater than 0, lPrefixID is
            ' ignored entirely and only the type filters the rows.
            If lPackageTypeID > 0 Then
                strSQL &= " AND PackageTypeID = " & lPackageTypeID
            Else
                strSQL &= " AND PrefixID = " & lPrefixID
            End If
            ' TOP 1 combined with this ORDER BY hands out the lowest PackageNumber first, in the
            ' column's sort order.
            strSQL &= " ORDER BY PackageNumber "

            Dim dtsPackageNumber As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim checkPackageNumberDS As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsPackageNumber)
            Select Case checkPackageNumberDS
                Case DBConnector.TrueFalseErrorType.False
                    'Process the results

                    GetNextAvailablePackageNumber = Populate_WMS_PackageNumber(dtsPackageNumber, typConnection)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Picks the next available, unassigned number of one package type. When bFlagAsUsed is False
    ''' it only reads, as GetNextAvailablePackageNumber does. When it is True, it first switches the
    ''' chosen row to the reserved status and then reads that row back. The reserved path does not
    ''' set ReservedUserID, unlike GetSQL_UpdatePackageNumberStatus.
    ''' </summary>
    Public Shared Function GetNextAvailablePackageNumberByPackType(ByVal lPackageTypeID As Long,
                                                         ByVal typConnection As clsConnectionVars,
                                                         Optional ByVal bFlagAsUsed As Boolean = False) As cls_WMS_PackageNumber

        GetNextAvailablePackageNumberByPackType = New cls_WMS_PackageNumber

        Try
            Dim strSQL As String = ""
            Dim dtsPackageNumber As DataSet

            ' Both status IDs come from PACKAGE_NUMBER_STATUS parameters matched on NumField1: 1
            ' for available and 2 for reserved.
            Dim lStatusAvailableID As Long = clsParamVar.GetID(typConnection, "PACKAGE_NUMBER_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
            Dim lStatusReservedID As Long = clsParamVar.GetID(typConnection, "PACKAGE_NUMBER_STATUS", 2, ManageParameters.ReturnTypes.NumField1, False)
            Dim lPackNumID As Long = 0

            'get the next available by number (order by ascending order) given Prefix and statusid must be 1 (available)
            strSQL = " SELECT TOP 1 * FROM WMS_PackageNumber WHERE "
            strSQL &= " StatusID = " & lStatusAvailableID
            strSQL &= " AND PackageID = 0 "
            strSQL &= " AND PackageTypeID = " & lPackageTypeID
            strSQL &= " ORDER BY PackageNumber "

            ' Here the row is chosen and its status changed by a single UPDATE statement with a
            ' subquery, instead of a SELECT followed by a separate UPDATE.
            If bFlagAsUsed Then
                'can only flag as used in SQL side
                strSQL = " declare @mytable as TABLE"
                strSQL &= "  (Id int)"
                strSQL &= "   UPDATE WMS_PackageNumber SET StatusID = " & lStatusReservedID
                ' The OUTPUT clause captures the ID of the row actually updated into the table
                ' variable, and the final SELECT returns it. This is how the client learns which
                ' row was taken.
                strSQL &= "   OUTPUT INSERTED.Id into @myTable"
                strSQL &= "  where ID = (Select top 1 ID FROM WMS_PackageNumber WHERE "
                strSQL &= " StatusID = " & lStatusAvailableID
                strSQL &= " AND PackageID = 0 "
                strSQL &= " AND PackageTypeID = " & lPackageTypeID
                strSQL &= " ORDER BY PackageNumber "
                strSQL &= " ) "
                strSQL &= " Select Id from @mytable"
                dtsPackageNumber = typConnection.dbcConnector.GetDataSet(strSQL)
                ' lPackNumID is read only when the batch returned a row. With nothing available it
                ' stays 0, and the follow-up query below looks for ID = 0.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsPackageNumber) = DBConnector.TrueFalseErrorType.False Then
                    lPackNumID = CType(dtsPackageNumber.Tables(0).Rows(0).Item(0), Long)
                End If

                ' The earlier SELECT text is replaced, so the shared query below reloads the row
                ' just reserved, now showing its new status.
                strSQL = " SELECT TOP 1 * FROM WMS_PackageNumber WHERE "
                strSQL &= " ID = " & lPackNumID
            End If

            ' Both modes finish here: the read-only mode runs the original SELECT, and the
            ' reserving mode runs the reload by ID.
            dtsPackageNumber = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim checkPackageNumberDS As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsPackageNumber)
            Select Case checkPackageNumberDS
                Case DBConnector.TrueFalseErrorType.False
                    'Process the results
                    GetNextAvailablePackageNumberByPackType = Populate_WMS_PackageNumber(dtsPackageNumber, typConnection)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This method updates the Status of the passed PackageNumber record
    ''' </summary>
    ''' <param name="lPackageNumberID">Long : PackageNumber ID</param>
    ''' <param name="eStatus">ePackageNumberStatus : Status for update</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdatePackageNumberStatus(ByVal lPackageNumberID As Long,
                                               ByVal eStatus As ePackageNumberStatus,
                                               ByVal typConnection As clsConnectionVars,
                                               Optional bWithinTxn As Boolean = False) As Boolean

        ' Changes the status of one row. With bWithinTxn True, the statement joins a transaction
        ' the caller has already begun, and the caller must commit or roll it back. With False,
        ' clsCommonFunctions.CompleteTransaction runs it instead. A False result from the execute
        ' step is returned without being reported here.
        UpdatePackageNumberStatus = False

        Try
            Dim sSQL As String = ""

            ' If the builder fails, sSQL holds the LogCriticalError statement, and that is what
            ' gets executed below.
            sSQL = GetSQL_UpdatePackageNumberStatus(lPackageNumberID, eStatus, typConnection)

            With typConnection.dbcConnector
                If bWithinTxn Then
                    UpdatePackageNumberStatus = .ExecTransaction(sSQL)
                Else
                    UpdatePackageNumberStatus = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Attaches the number to a package by setting PackageID. A non-zero PackageID removes the row
    ''' from the allocation queries, which require PackageID = 0. With bWithinTxn True, the caller
    ''' owns the transaction. Otherwise the method begins, executes and commits on its own, rolling
    ''' back if execution fails.
    ''' </summary>
    Public Shared Function UpdatePackageIDField(ByVal lPackageNumberID As Long,
                                                ByVal lPackageID As Long,
                                                ByVal typConnection As clsConnectionVars,
                                                Optional bWithinTxn As Boolean = False) As Boolean

        UpdatePackageIDField = False

        Try
            Dim sSQL As String = ""

            ' Both IDs are Long, so the statement is plain numeric text. Example: number 15 and
            ' package 40 give "UPDATE WMS_PackageNumber SET PackageID = 40 WHERE ID = 15".
            sSQL = "UPDATE WMS_PackageNumber SET PackageID = " & lPackageID & " WHERE ID = " & lPackageNumberID

            With typConnection.dbcConnector
                If bWithinTxn Then
                    UpdatePackageIDField = .ExecTransaction(sSQL)
                Else
                    ' If BeginTransaction fails, nothing runs and nothing is reported; the result
                    ' stays False.
                    If .BeginTransaction Then
                        If .ExecTransaction(sSQL) Then
                            ' The result is the commit's outcome, so a successful execute followed
                            ' by a failed commit still returns False.
                            UpdatePackageIDField = .CommitTransaction
                        Else
                            .RollbackTransaction()
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Works out how many pallet numbers a quantity needs and checks that enough are available.
    ''' Example: 250 units with a pallet conversion of 100 gives 2.5, rounded up to 3, and True only
    ''' if at least 3 IDs come back. A quantity of 0 needs 0 numbers and returns True. Without a
    ''' conversion, one pallet is assumed. Any exception returns False.
    ''' </summary>
    Public Shared Function CheckEnoughPalletNumbers(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal decQty As Decimal, ByVal lUOMID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim lstPalletNumbers As List(Of Long)
            Dim typProdAltUOM As New cls_ProdAltUOM
            ' Finds the UOM type whose NumField1 is 1, then the UNIT_OF_MEASURE parameter whose
            ' NumField1 equals that type. That unit is the alternative UOM used for pallets.
            Dim lAltUOMType As Long = typConnection.prmParameters.GetParamID("UOM_TYPE", ManPar.SearchParam_Types.NumField1,
                                                                        1, ManPar.SearchParam_SortByTypes.ID)
            Dim lAlternativeUOM As Long = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", ManPar.SearchParam_Types.NumField1, lAltUOMType, ManPar.SearchParam_SortByTypes.ID)
            Dim decPalletQty As Decimal
            ' The product's alternative-UOM record is only fetched when such a unit exists.
            ' Otherwise the new cls_ProdAltUOM is kept, and its ConversionQty decides the branch
            ' below.
            If lAlternativeUOM > 0 Then typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lPrincipalID, lProductID, lAlternativeUOM)
            If typProdAltUOM.ConversionQty > 0 Then
                ' The quantity is first converted from lUOMID into the product's stock-on-hand
                ' unit, so it is divided by a conversion factor expressed in the same unit. decQty
                ' is ByVal, so the caller's value is untouched.
                decQty = clsUnitOfMeasure.GetStockOnHandUOMQty(lProductID, lUOMID, decQty, typConnection)
                decPalletQty = decQty / typProdAltUOM.ConversionQty
            Else
                decPalletQty = 1
            End If
            ' The customer comes from the product record and drives the customer-specific prefix
            ' choice inside GetPackageNumbers.
            Dim lCustomerID As Long = clsProduct.GetProduct(typConnection, lProductID, False, True).CustomerID
            ' Math.Ceiling rounds a part-filled pallet up to a whole one, and the result becomes
            ' the TOP count of the query.
            lstPalletNumbers = GetPackageNumbers(lProductID, lPrincipalID, lCustomerID, CInt(Math.Ceiling(decPalletQty)), typConnection)

            ' Rounding up again on this side keeps the comparison consistent with the count
            ' requested. A list shorter than the need, or Nothing, means False.
            If lstPalletNumbers Is Nothing OrElse lstPalletNumbers.Count < Math.Ceiling(decPalletQty) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns up to iNumPallets available package-number IDs, restricted to one resolved prefix.
    ''' The product's own prefix wins. Failing that, the customer's prefix is used, then the generic
    ''' prefix, and finally a default prefix together with prefix 0. The rows are only read, not
    ''' reserved. The query has no ORDER BY, so which rows are returned is not fixed by this code.
    ''' On an exception the list is returned empty.
    ''' </summary>
    Public Shared Function GetPackageNumbers(ByVal lProductID As Long, ByVal lPrincipalID As Long, ByVal lCustomerID As Long, ByVal iNumPallets As Integer, ByVal typConnection As clsConnectionVars) As List(Of Long)
        Dim lstPalletNumbers As New List(Of Long)
        Try
            Dim strSQL As String = ""
            Dim dtsResults As DataSet
            Dim lstPrefix As New List(Of Long)
            Dim lPackageNumberPrefix As Long = 0
            ' A product ID of 0 skips the product lookup and goes straight to the customer and
            ' default rules.
            If lProductID > 0 Then
                Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lProductID, False, True)
                If typProduct.PackagePrefixID > 0 Then
                    lPackageNumberPrefix = typProduct.PackagePrefixID
                    If lPackageNumberPrefix > 0 Then
                        lstPrefix.Add(lPackageNumberPrefix)
                    End If
                End If
            End If
            ' The customer is consulted only when the product supplied no prefix.
            If lCustomerID > 0 AndAlso lPackageNumberPrefix < 1 Then
                'Customer Prefix
                Dim dtsPackNumPrefix As DataSet = typConnection.prmParameters.GetParamDataset("PACKAGE_NUM_PREFIX", True, False, "NumField2 = " & lCustomerID)
                If dtsPackNumPrefix IsNot Nothing Then
                    ' A single match is used as is. With several matches, the first one whose
                    ' FlagField2 is Yes is taken. If none is flagged, the prefix stays 0 and the
                    ' default rule below applies.
                    If dtsPackNumPrefix.Tables(0).Rows.Count = 1 Then
                        lPackageNumberPrefix = dtsPackNumPrefix.Tables(0).Rows(0)("ID")
                    ElseIf dtsPackNumPrefix.Tables(0).Rows.Count > 1 Then
                        For Each dtrRow As DataRow In dtsPackNumPrefix.Tables(0).Rows
                            If dtrRow("FlagField2") = DBConnector.YesNoType.Yes Then
                                lPackageNumberPrefix = dtrRow("ID")
                                Exit For
                            End If
                        Next
                    Else
                        ' Generic prefixes (NumField2 = 0) are tried only when the customer has no
                        ' prefix rows at all, not when several exist and none is flagged. The same
                        ' one-row and flagged-row rules apply to them.
                        dtsPackNumPrefix = typConnection.prmParameters.GetParamDataset("PACKAGE_NUM_PREFIX", True, False, "NumField2 = 0")
                        If dtsPackNumPrefix IsNot Nothing Then
                            If dtsPackNumPrefix.Tables(0).Rows.Count = 1 Then
                                lPackageNumberPrefix = dtsPackNumPrefix.Tables(0).Rows(0)("ID")
                            ElseIf dtsPackNumPrefix.Tables(0).Rows.Count > 1 Then
                                For Each dtrRow As DataRow In dtsPackNumPrefix.Tables(0).Rows
                                    If dtrRow("FlagField2") = DBConnector.YesNoType.Yes Then
                                        lPackageNumberPrefix = dtrRow("ID")
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Only a prefix actually found is added; a 0 is left for the default branch
                    ' below.
                    If lPackageNumberPrefix > 0 Then
                        lstPrefix.Add(lPackageNumberPrefix)
                    End If
                End If
            End If
            ' As a last resort, the default prefix parameter is looked up by code. Adding 0 as
            ' well means rows with no prefix also qualify, for example "PrefixID IN (<default>,
            ' 0)".
            If lPackageNumberPrefix = 0 Then
                lPackageNumberPrefix = typConnection.prmParameters.GetParamID("PACKAGE_NUM_PREFIX", ManPar.SearchParam_Types.Code, 0, ManPar.SearchParam_SortByTypes.ID)
                lstPrefix.Add(lPackageNumberPrefix)
                lstPrefix.Add(0)
            End If
            ' iNumPallets becomes the TOP count. With a count of 0 the query returns no rows, and
            ' the caller compares against 0.
            strSQL = "SELECT TOP " & iNumPallets & " ID "
            strSQL &= " FROM WMS_PackageNumber "
            strSQL &= " WHERE StatusID = " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection, ManPar.ReturnTypes.ID)
            ' Example: a single product prefix of 5 produces " AND PrefixID IN (5)". The loop puts
            ' a comma only between entries.
            If lstPrefix.Count > 0 Then
                strSQL &= " AND PrefixID IN ("
                For i As Integer = 0 To lstPrefix.Count - 1
                    If i > 0 Then strSQL &= ", "
                    strSQL &= lstPrefix(i)
                Next
                strSQL &= ")"
            End If
            dtsResults = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                Case DBConnector.TrueFalseErrorType.False
                    'Process results
                    For i As Integer = 0 To dtsResults.Tables(0).Rows.Count - 1
                        ' Each ID is added in the order the query returned it. Fewer rows than
                        ' requested simply give a shorter list.
                        lstPalletNumbers.Add(dtsResults.Tables(0).Rows(i)("ID"))
                    Next
                Case DBConnector.TrueFalseErrorType.Error
                    'Error in data set
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Any partial results are cleared so that a failure always reaches the caller as an
            ' empty list.
            lstPalletNumbers.Clear()
        End Try

        Return lstPalletNumbers
    End Function


    ''' <summary>
    ''' Counts available rows of one package type, whether or not they already carry a PackageID.
    ''' Returns 0 on a query error or an exception, which the caller cannot tell apart from a real
    ''' count of zero.
    ''' </summary>
    Public Shared Function GetAvailablePackageNumbers(ByVal lPackageType As Long, ByVal typConnection As clsConnectionVars) As Integer
        Try
            Dim strSQL As String = ""
            Dim dtsResults As DataSet

            'Count total records
            strSQL = "SELECT COUNT(*) AS Available "
            strSQL &= " FROM WMS_PackageNumber "
            strSQL &= " WHERE PackageTypeID = " & lPackageType
            strSQL &= " AND StatusID = " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection, ManPar.ReturnTypes.ID)

            'Get the DataSet
            dtsResults = typConnection.dbcConnector.GetDataSet(strSQL)
            ' COUNT(*) always returns one row, so the False case is the normal path and True falls
            ' through to return 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                Case DBConnector.TrueFalseErrorType.False
                    'Process results
                    Return dtsResults.Tables(0).Rows(0)("Available")
                Case DBConnector.TrueFalseErrorType.Error
                    'Error in data set
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Resolves a text-box entry to one package number. An ID search fetches that exact row. A code
    ''' or description search compares the text against PackageNumber and asks for at most two rows.
    ''' The method returns True and fills lID, sCode and sDescription only when exactly one row
    ''' matches. Two rows mean the entry is ambiguous, and the method returns False. The query runs
    ''' through chlHandler.DatabaseObject, not a clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String _
           , ByRef sDescription As String _
           , ByVal sSearch1 As String _
           , ByVal sSearch2 As String _
           , ByVal eSearch As AdvancedTextBox.eSearchField _
           , ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            'objects 
            Dim strSQL As String = ""
            Dim dtsData As DataSet

            'create the sql
            'Load a dataset with the search choice or list of matching options
            'If SearchField = ID then limit to return 1 for verification
            'If more then 2 and searchfield not ID then get a list
            'If searchfield = Desc then return list

            'Limit to Top 2 For Limiting Result when Duplicate Record Returned
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' The parenthesis opened here is closed only in the non-ID branch below. Both
                ' branches must change together, or the SQL will not parse.
                strSQL &= " SELECT TOP 2 * FROM ("
            End If

            'build the SQL 
            strSQL &= " SELECT "
            strSQL &= "  [WMS_PackageNumber].[ID] "
            strSQL &= ", [WMS_PackageNumber].[PackageNumber] " & vbCrLf
            strSQL &= " FROM [WMS_PackageNumber] "
            ' No columns are taken from the LEFT JOIN to WMS_Package. Being a left join, it keeps
            ' package numbers that have no package.
            strSQL &= " LEFT JOIN [WMS_Package] ON [WMS_Package].[ID] = [WMS_PackageNumber].[PackageID]"

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' The ID search has no TOP wrapper, since an exact key returns at most one row.
                strSQL &= " WHERE [WMS_PackageNumber].[ID] = " & lID
            Else
                ' The alias lets the outer WHERE name PackageNumber unqualified. Example for code
                ' "P1": "SELECT TOP 2 * FROM ( SELECT ... ) As [WMS_PackageNumber] WHERE
                ' [PackageNumber] = <quoted P1>".
                strSQL &= " ) As [WMS_PackageNumber] "
                strSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        strSQL &= " [PackageNumber] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case Else
                        ' Case Else covers the description search and any other search field. All
                        ' of them compare sDescription against PackageNumber, because package
                        ' numbers have no separate description column.
                        strSQL &= " [PackageNumber] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            'get the dataset
            dtsData = chlHandler.DatabaseObject.GetDataSet(strSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    ' No match returns False and leaves the ByRef arguments unchanged.
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    ' A second row, which only TOP 2 lets through, means the entry matches more
                    ' than one package number. The method returns False without filling anything.
                    If dtsData.Tables(0).Rows.Count > 1 Then Return False

                    'Update Parameters
                    sCode = dtsData.Tables(0).Rows(0).Item("PackageNumber")
                    ' The package number itself serves as both code and description for the text
                    ' box.
                    sDescription = sCode
                    lID = dtsData.Tables(0).Rows(0).Item("ID")
                    Return True

            End Select

        Catch Exc As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

        ' Reached after an exception, or when the Select Case matches none of its cases.
        Return False

    End Function

#End Region

End Class
