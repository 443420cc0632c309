''' <summary>
''' Reads and writes depreciation rows of the AMS_Depreciation table, and totals them per asset. The
''' GetSQL_ functions build SQL text by string concatenation. The Insert and Update wrappers pass
''' that text to the connection's dbcConnector. The Get functions instead send it to GetDataSet and
''' turn the result into cls_AMS_Depreciation or cls_SumDepreciation objects through the Populate_
''' functions. Every member is Shared and takes a clsConnectionVars, which supplies the connector,
''' the parameter lookup, the user and the error handler, so the class keeps no state of its own.
''' Errors go to chlHandler.Err_Handler instead of being thrown, so callers get a default object,
''' False, or an EXEC LogCriticalError statement. A row with GLYearID = 0 is the asset's initial
''' depreciation record, and the sum and existence queries leave such rows out.
''' </summary>
Public Class clsAssetDepreciation
#Region "AMS_DEPRECIATION"

    'PURPOSE: Populate the AMS_Depreciation with the contents of the Dataset at row lRow (assume 0 if not supplied)
    ' Returns an AMS_Depreciation structure
    Public Shared Function Populate_AMS_Depreciation(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, _
                                                     Optional ByVal lRow As Long = 0) As cls_AMS_Depreciation
        ' The result object is created first, so every exit (no data, connector error, exception)
        ' returns a non-Nothing object whose fields hold their defaults.
        Populate_AMS_Depreciation = New cls_AMS_Depreciation
        Try
            Dim drwRow As DataRow
            ' DatasetIsEmpty gives a three-way answer, and only the False case (data present)
            ' reads a row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True ' No Errors, but no Data
                    Exit Function
                Case DBConnector.TrueFalseErrorType.False ' No Errors, and data found
                    ' lRow is narrowed with CInt for the Rows indexer. A value outside Int32
                    ' range, or beyond the row count, throws into the Catch below, so the caller
                    ' receives the still-empty object.
                    drwRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With Populate_AMS_Depreciation
                        ' These columns are read without a DBNull check, so the query must return
                        ' values for them. A null throws here, and the fields after the failing
                        ' one keep their defaults.
                        .ID = drwRow("ID")
                        .AssetID = drwRow("AssetID")
                        ' TranDate and DeprDate may be null in the table; when they are, the
                        ' object keeps the default Date value for that field.
                        If IsDBNull(drwRow("TranDate")) = False Then
                            .TranDate = drwRow("TranDate")
                        End If
                        If IsDBNull(drwRow("DeprDate")) = False Then
                            .DeprDate = drwRow("DeprDate")
                        End If
                        .GLYearID = drwRow("GLYearID")
                        .GLPeriodID = drwRow("GLPeriodID")
                        .BookDepr = drwRow("BookDepr")
                        ' The flag columns go through CInt, so the object holds them as whole
                        ' numbers, in the same form the insert and update SQL write back.
                        .BookOverride = CInt(drwRow("BookOverride"))
                        .TaxDepr = drwRow("TaxDepr")
                        .TaxOverride = CInt(drwRow("TaxOverride"))
                        .IsDistributed = CInt(drwRow("IsDistributed"))
                        .UserID = drwRow("UserID")
                    End With
                    drwRow = Nothing
                Case DBConnector.TrueFalseErrorType.Error ' Errors
                    ' The connector's stored exception is reported, and the object is returned
                    ' with default fields, the same as in the no-data case.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Update AMS_Depreciation
    Public Shared Function UpdateAMS_Depreciation(ByVal typAMS_Depreciation As cls_AMS_Depreciation, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean
        ' Starts as False and becomes True only when ExecSQL reports success; the statement runs
        ' outside any transaction.
        UpdateAMS_Depreciation = False
        Try
            Dim sSQL As String = ""
            ' If building the SQL fails, GetSQL_Update_AMS_Depreciation returns an EXEC
            ' LogCriticalError statement, and that is what ExecSQL runs.
            sSQL = GetSQL_Update_AMS_Depreciation(typAMS_Depreciation, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                UpdateAMS_Depreciation = True
            Else
                ' A failed execution reports the connector's last exception, and the function
                ' returns False.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Insert into AMS_Depreciation
    Public Shared Function InsertAMS_Depreciation(ByVal typAMS_Depreciation As cls_AMS_Depreciation, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean
        ' Same flow as UpdateAMS_Depreciation, but with the insert SQL. Only this one record is
        ' written, with no transaction around it.
        InsertAMS_Depreciation = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_AMS_Depreciation(typAMS_Depreciation, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                InsertAMS_Depreciation = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Insert into AMS_Depreciation
    Public Shared Function InsertAMS_Depreciation(ByVal typAMS_Asset As cls_AMS_Asset, _
                                                  ByVal typAMS_Depreciation As cls_AMS_Depreciation, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean
        ' Runs two inserts in one connector transaction: the depreciation row, then an asset
        ' transaction row. The single return variable carries each step's result, so a False at
        ' any step skips the later steps and leads to rollback.
        InsertAMS_Depreciation = False
        Try
            Dim lTranTypeID As Long
            Dim sSQL As String = ""

            'Start Transaction
            typConnection.dbcConnector.BeginTransaction()

            'Insert Depreciation Record
            sSQL = GetSQL_Insert_AMS_Depreciation(typAMS_Depreciation, typConnection)
            ' ExecTransaction runs inside the transaction opened above, so nothing is final until
            ' CommitTransaction succeeds.
            InsertAMS_Depreciation = typConnection.dbcConnector.ExecTransaction(sSQL)

            'Insert Depreciation Transaction
            If InsertAMS_Depreciation = True Then
                ' The transaction type ID is looked up in the ASSET_TRANSACTION_TYPE parameters by
                ' code "4", sorted by ID, and converted to Long.
                lTranTypeID = CLng(typConnection.prmParameters.GetParamID("ASSET_TRANSACTION_TYPE", ManageParameters.SearchParam_Types.Code, _
                                                                     CStr(4), ManageParameters.SearchParam_SortByTypes.ID))
                ' This second statement is built from the asset object, not from the depreciation
                ' record, so the caller must pass both objects for the same asset.
                sSQL = clsAssetTransaction.GetSQL_Insert_AMS_Transaction_by_Asset(typAMS_Asset, lTranTypeID, typConnection)
                InsertAMS_Depreciation = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'Commit Transaction
            If InsertAMS_Depreciation = True Then InsertAMS_Depreciation = typConnection.dbcConnector.CommitTransaction
            ' A commit that fails also reaches this branch, because its result has replaced the
            ' return value. The work is rolled back before the error is reported.
            If InsertAMS_Depreciation = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch myException As Exception
            ' An exception anywhere in the Try forces the result to False and rolls back whatever
            ' ran inside the transaction.
            InsertAMS_Depreciation = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Create the SQL String to Insert into AMS_Depreciation
    Public Shared Function GetSQL_Insert_AMS_Depreciation(ByVal typAMS_Depreciation As cls_AMS_Depreciation, _
                                                          ByVal typConnection As clsConnectionVars) As String
        ' Builds an INSERT of eleven columns from a depreciation object. ID is left out of the
        ' column list, so the object's ID is not written.
        GetSQL_Insert_AMS_Depreciation = ""
        Try
            With typAMS_Depreciation
                GetSQL_Insert_AMS_Depreciation = " INSERT INTO [AMS_Depreciation] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & " ( "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & "  [AssetID] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [TranDate] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [DeprDate] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [GLYearID] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [GLPeriodID] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [BookDepr] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [BookOverride] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [TaxDepr] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [TaxOverride] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [IsDistributed] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [UserID] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & " ) "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & " VALUES "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & " ( "
                ' The value list must follow the column order above, so a new column has to be
                ' added in both lists at the same position.
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & "  " & .AssetID
                ' Dates are turned into SQL text by the connector's Date2SQL, so their literal
                ' format is set there, not here.
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & typConnection.dbcConnector.Date2SQL(.TranDate)
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & typConnection.dbcConnector.Date2SQL(.DeprDate)
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & .GLYearID
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & .GLPeriodID
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & .BookDepr
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & .BookOverride
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & .TaxDepr
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & .TaxOverride
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & .IsDistributed
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & .UserID
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & " ) "
            End With
        Catch myException As Exception
            ' On failure, the result is a call to LogCriticalError naming this method, so any
            ' caller that executes the result runs that procedure instead of a partial INSERT.
            GetSQL_Insert_AMS_Depreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Create the SQL String to Insert Initial AMS_Depreciation
    Public Shared Function GetSQL_Insert_AMS_Depreciation(ByVal typAMS_Asset As cls_AMS_Asset, _
                                                          ByVal typConnection As clsConnectionVars) As String
        ' Builds the initial depreciation row for an asset, with the same column list as the other
        ' overload, from asset fields and fixed values.
        GetSQL_Insert_AMS_Depreciation = ""
        Try
            With typAMS_Asset
                GetSQL_Insert_AMS_Depreciation = " INSERT INTO [AMS_Depreciation] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & " ( "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & "  [AssetID] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [TranDate] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [DeprDate] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [GLYearID] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [GLPeriodID] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [BookDepr] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [BookOverride] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [TaxDepr] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [TaxOverride] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [IsDistributed] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", [UserID] "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & " ) "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & " VALUES "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & " ( "
                ' AssetID takes the asset's ID; TranDate comes from LastUpdated and DeprDate from
                ' _LastDeprDate.
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & "  " & .ID
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & typConnection.dbcConnector.Date2SQL(._LastDeprDate)
                ' GLYearID and GLPeriodID are written as 0. That is the marker
                ' CheckAMS_HasInitialDepreciation searches for, and the sum and existence queries
                ' exclude it.
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", 0 "
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", 0 "
                ' The book and tax amounts come from the asset's initial figures, and both
                ' override flags are written as 0.
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & .BookDeprInitial
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & 0
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & .TaxDeprInitial
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & 0
                ' IsDistributed is written as 1 for the initial row, and UserID comes from the
                ' error handler's UserID instead of the asset.
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & 1
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_AMS_Depreciation = GetSQL_Insert_AMS_Depreciation & " ) "
            End With
        Catch myException As Exception
            GetSQL_Insert_AMS_Depreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Create the SQL String to Update AMS_Depreciation table
    Public Shared Function GetSQL_Update_AMS_Depreciation(ByVal typAMS_Depreciation As cls_AMS_Depreciation, _
                                                          ByVal typConnection As clsConnectionVars) As String
        ' Overwrites every column of one row, AssetID included, with the object's values, chosen
        ' by the object's ID. An object that was never loaded keeps its default ID, and the WHERE
        ' clause then uses that value.
        GetSQL_Update_AMS_Depreciation = ""
        Try
            With typAMS_Depreciation
                GetSQL_Update_AMS_Depreciation = " UPDATE [AMS_Depreciation] "
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & " SET "
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & "  [AssetID] = " & .AssetID
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & ", [TranDate] = " & typConnection.dbcConnector.Date2SQL(.TranDate)
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & ", [DeprDate] = " & typConnection.dbcConnector.Date2SQL(.DeprDate)
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & ", [GLYearID] = " & .GLYearID
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & ", [GLPeriodID] = " & .GLPeriodID
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & ", [BookDepr] = " & .BookDepr
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & ", [BookOverride] = " & .BookOverride
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & ", [TaxDepr] = " & .TaxDepr
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & ", [TaxOverride] = " & .TaxOverride
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & ", [IsDistributed] = " & .IsDistributed
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & ", [UserID] = " & .UserID
                ' The WHERE clause is the only thing limiting the update to one row, so ID must be
                ' the key of the intended record.
                GetSQL_Update_AMS_Depreciation = GetSQL_Update_AMS_Depreciation & " WHERE [ID] = " & .ID
            End With
        Catch myException As Exception
            GetSQL_Update_AMS_Depreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Create the SQL String to Delete AMS_Depreciation
    Public Shared Function GetSQL_Delete_AMS_Depreciation(ByVal lAssetDeprID As Long, _
                                                          ByVal typConnection As clsConnectionVars) As String
        ' Only builds the statement; the caller must run it, for example through ExecSQL or inside
        ' a transaction.
        GetSQL_Delete_AMS_Depreciation = ""
        Try
            GetSQL_Delete_AMS_Depreciation = " DELETE [AMS_Depreciation] "
            GetSQL_Delete_AMS_Depreciation = GetSQL_Delete_AMS_Depreciation & " WHERE "
            GetSQL_Delete_AMS_Depreciation = GetSQL_Delete_AMS_Depreciation & " [ID] = " & lAssetDeprID
        Catch myException As Exception
            GetSQL_Delete_AMS_Depreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Get SQL to populate the AMS_Depreciation Depreciation data
    Public Shared Function GetSQL_AMS_Depreciation(ByVal typConnection As clsConnectionVars, _
                                                   Optional ByVal sCondition As String = "") As String
        ' Returns the same columns that Populate_AMS_Depreciation reads, so a column added to one
        ' must be added to the other.
        GetSQL_AMS_Depreciation = ""
        Try
            GetSQL_AMS_Depreciation = " SELECT "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & "  [ID] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [AssetID] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [TranDate] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [DeprDate] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [GLYearID] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [GLPeriodID] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [BookDepr] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [BookOverride] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [TaxDepr] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [TaxOverride] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [IsDistributed] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & ", [UserID] "
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & " FROM [AMS_Depreciation] "
            ' sCondition is appended verbatim after FROM, so it must start with a space and its
            ' own keyword, such as " WHERE [ID] = 5". The empty default selects every row.
            GetSQL_AMS_Depreciation = GetSQL_AMS_Depreciation & sCondition
        Catch myException As Exception
            GetSQL_AMS_Depreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Get SQL that returns the sum of all Depreciation of an asset
    Public Shared Function GetSQL_SumDepreciation(ByVal lAssetID As Long, _
                                                  ByVal typConnection As clsConnectionVars, _
                                                  Optional ByVal lGLYearID As Long = 0, _
                                                  Optional ByVal bIsDistributed As Boolean = False) As String
        ' Totals book and tax depreciation for one asset and takes its latest DeprDate. When no
        ' row matches, SQL returns one row of nulls, which Populate_SumDepreciation treats as
        ' zero.
        GetSQL_SumDepreciation = ""
        Try
            GetSQL_SumDepreciation = " SELECT "
            GetSQL_SumDepreciation = GetSQL_SumDepreciation & "  Sum(BookDepr) as BookDeprTotal "
            GetSQL_SumDepreciation = GetSQL_SumDepreciation & ", Sum(TaxDepr) as TaxDeprTotal "
            GetSQL_SumDepreciation = GetSQL_SumDepreciation & ", Max(DeprDate) as LastDeprDate "
            GetSQL_SumDepreciation = GetSQL_SumDepreciation & " FROM [AMS_Depreciation] "
            GetSQL_SumDepreciation = GetSQL_SumDepreciation & " WHERE [AssetID] = " & lAssetID
            ' With the default 0, all years are totalled except initial rows, giving " AND
            ' [GLYearID] > 0". With 7, the clause is " AND [GLYearID] = 7". Either way, rows with
            ' GLYearID 0 are excluded.
            If lGLYearID = 0 Then
                GetSQL_SumDepreciation = GetSQL_SumDepreciation & " AND [GLYearID] > 0 "
            Else
                GetSQL_SumDepreciation = GetSQL_SumDepreciation & " AND [GLYearID] = " & lGLYearID
            End If
            ' With False, no filter is added, so distributed and undistributed rows are both
            ' counted; True limits the sum to rows flagged 1.
            If bIsDistributed = True Then
                GetSQL_SumDepreciation = GetSQL_SumDepreciation & " AND [IsDistributed] = " & 1
            End If

        Catch myException As Exception
            GetSQL_SumDepreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: This procedure updates the IsDistributed Flag on AMS_Depreciation
    Public Shared Function GetSQL_UpdateDepreciationDistributedFlag(ByVal lAMS_DepreciationID As Long, _
                                                                    ByVal ynValue As DBConnector.YesNoType, _
                                                                    ByVal typConnection As clsConnectionVars) As String
        ' Builds a one-row update of the IsDistributed flag, chosen by the record's ID.
        GetSQL_UpdateDepreciationDistributedFlag = ""
        Try

            GetSQL_UpdateDepreciationDistributedFlag = " UPDATE [AMS_Depreciation] "
            GetSQL_UpdateDepreciationDistributedFlag = GetSQL_UpdateDepreciationDistributedFlag & " SET "
            ' The YesNoType value is concatenated as its underlying number.
            GetSQL_UpdateDepreciationDistributedFlag = GetSQL_UpdateDepreciationDistributedFlag & "   [IsDistributed] = " & ynValue
            ' The statement ends with a line break, so several of them appended one after another
            ' stay on separate lines.
            GetSQL_UpdateDepreciationDistributedFlag = GetSQL_UpdateDepreciationDistributedFlag & " WHERE [ID] = " & lAMS_DepreciationID & vbNewLine

        Catch myException As Exception
            GetSQL_UpdateDepreciationDistributedFlag = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: This function gets a AMS_Depreciation object from AMS_Depreciation
    Public Shared Function GetAMS_Depreciation(ByVal lAMS_DepreciationID As Long, ByVal typConnection As clsConnectionVars) As cls_AMS_Depreciation
        ' Delegates to the String overload by passing a WHERE clause as a String, and returns a
        ' default object if nothing matches.
        GetAMS_Depreciation = New cls_AMS_Depreciation
        Try
            GetAMS_Depreciation = GetAMS_Depreciation(" WHERE [ID] = " & lAMS_DepreciationID, typConnection)
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: This function gets a AMS_Depreciation object from AMS_Depreciation based on the provided search clause
    Public Shared Function GetAMS_Depreciation(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_AMS_Depreciation
        ' Builds the SELECT with the caller's clause, fetches it, and fills the object from row 0
        ' only. Extra matching rows are ignored, and no match returns a default object.
        GetAMS_Depreciation = New cls_AMS_Depreciation
        Try
            Dim sSQL As String = ""

            'Get Search clause
            sSQL = GetSQL_AMS_Depreciation(typConnection, sSearchClause)
            GetAMS_Depreciation = Populate_AMS_Depreciation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Check whether AMS_Depreciation exists on or after the given depreciation date
    Public Shared Function CheckAMS_HasDepreciation(ByVal lAssetID As Long, _
                                                    ByVal dteDeprDate As Date, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns True only when the query finds at least one row. An empty result and a connector
        ' error both return False; the error is reported only through the handler.
        Dim sSQL As String = ""
        CheckAMS_HasDepreciation = False
        Try

            'Get AMS_Depreciation Info
            sSQL = "  SELECT TOP 1 ID FROM AMS_Depreciation "
            ' TOP 1 is enough because only existence matters. GLYearID > 0 keeps the initial
            ' record out of the check.
            sSQL = sSQL & " WHERE AssetID = " & lAssetID
            sSQL = sSQL & " AND DeprDate >= " & typConnection.dbcConnector.Date2SQL(dteDeprDate)
            sSQL = sSQL & " AND GLYearID > 0 "

            Select Case typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(sSQL))
                Case DBConnector.TrueFalseErrorType.True ' No Errors, but no Data
                    'do nothing
                Case DBConnector.TrueFalseErrorType.False ' No Errors, and data found
                    CheckAMS_HasDepreciation = True
                Case DBConnector.TrueFalseErrorType.Error ' Errors
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Checks whether AMS_Depreciation has Initial Depreciation record
    Public Shared Function CheckAMS_HasInitialDepreciation(ByVal lAssetID As Long, ByVal typConnection As clsConnectionVars) As cls_AMS_Depreciation
        ' Finds the asset's initial depreciation record through the GLYearID = 0 marker. The
        ' caller tests the returned ID, as Get_AMS_SumDepreciation does with _InitialDepr.ID > 0.
        Dim sSQL As String = ""
        Try
            sSQL = ""
            sSQL = sSQL & " WHERE AssetID = " & lAssetID
            sSQL = sSQL & " AND GLYearID = 0 "
            CheckAMS_HasInitialDepreciation = GetAMS_Depreciation(sSQL, typConnection)
        Catch myException As Exception
            ' The return variable is assigned only inside the Try, so the Catch sets a default
            ' object to keep the result from being Nothing.
            CheckAMS_HasInitialDepreciation = New cls_AMS_Depreciation
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Populate and Return a Depreciation Calculation Object
    Public Shared Function Get_AMS_SumDepreciation(ByVal typAsset As cls_AMS_Asset, _
                                                   ByVal typConnection As clsConnectionVars, _
                                                   Optional ByVal lGLYearID As Long = 0) As cls_SumDepreciation

        Dim sSQL As String = ""
        ' GetGLPeriodID fills this object; its YearID is then compared with the requested year.
        Dim typFMS_GL_Calendar As New cls_FMS_GL_Calendar

        ' A default result means all-zero totals whenever the query or the population fails.
        Get_AMS_SumDepreciation = New cls_SumDepreciation
        Try

            ' bIsDistributed is not passed, so the query counts distributed and undistributed rows
            ' alike.
            sSQL = GetSQL_SumDepreciation(typAsset.ID, typConnection, lGLYearID)
            Get_AMS_SumDepreciation = Populate_SumDepreciation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            'This function should include Initial YTD amount if the supplied Year matches the GLYearID of the GLPeriodStartDate of the Asset's Initial Depreciation criteria
            If lGLYearID > 0 AndAlso typAsset._InitialDepr.ID > 0 Then
                'Get Period Start Date (LastDeprDate) for GLYear ID
                Call clsGL_CalendarFunction.GetGLPeriodID(typAsset._InitialDepr.DeprDate.AddDays(1), typFMS_GL_Calendar, False, typConnection, eGLPeriodStatusField.PeriodStatus)
                ' The calendar period looked up is the one for the day after the initial DeprDate.
                ' If it falls in the requested year, the asset's YTD initial amounts are added.
                ' For example, a query total of 1200 plus a BookDeprYTDInitial of 300 gives a
                ' BookDeprAccum of 1500.
                If typFMS_GL_Calendar.YearID = lGLYearID Then
                    'Add Initial Depreciation amount based on the InitialDepr settings of the Asset;  Test on current year
                    Get_AMS_SumDepreciation.BookDeprAccum += typAsset.BookDeprYTDInitial
                    ' The tax total is adjusted under the same condition as the book total, so the
                    ' two always move together.
                    Get_AMS_SumDepreciation.TaxDeprAccum += typAsset.TaxDeprYTDInitial
                End If
            End If

        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    'PURPOSE: Updates structure's fields from the Dataset at row lRow (with zero as default)
    Public Shared Function Populate_SumDepreciation(ByVal dtsDataset As DataSet, _
                                                    ByVal typConnection As clsConnectionVars, _
                                                    Optional ByVal lRow As Long = 0) As cls_SumDepreciation
        ' Fills a sum object from the aggregate row of GetSQL_SumDepreciation, or leaves it at
        ' zero when there is no usable data.
        Populate_SumDepreciation = New cls_SumDepreciation
        Try
            Dim drwRow As DataRow
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True ' No Errors, but no Data
                    Exit Function
                Case DBConnector.TrueFalseErrorType.False ' No Errors, and data found
                    ' CInt narrows lRow for the indexer. A row past the end throws into the Catch,
                    ' which leaves the totals at zero.
                    drwRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With Populate_SumDepreciation
                        ' Only LastDeprDate is tested, so the totals are copied only when at least
                        ' one matching row has a DeprDate. When no row matched, all three fields
                        ' stay at their defaults.
                        If IsDBNull(drwRow("LastDeprDate")) = False Then
                            .BookDeprAccum = drwRow("BookDeprTotal")
                            .TaxDeprAccum = drwRow("TaxDeprTotal")
                            .LastDeprDate = drwRow("LastDeprDate")
                        End If
                    End With
                    drwRow = Nothing
                Case DBConnector.TrueFalseErrorType.Error ' Errors
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
