' Reads and writes the rows that record problems found while importing stock orders: one row per
' bad data line, with its file name, message, type and a cleared flag. The GetSQL functions only
' build SQL text. The Insert, Update and Save functions run it, and Populate maps a fetched
' DataSet row back onto a cls_StockOrderImportException. The two GetStockOrderImportException
' overloads chain select-building, fetching and populating. Every routine catches its own
' exceptions and reports them through the connection's handler, so callers receive a default
' object, False, or a LogCriticalError statement instead of an exception.
Option Strict Off
Option Explicit On


Imports DBConnector
Imports CentralHandlerLibrary
Imports CommonLibrary


Public Class clsStockOrderImportException

    ' Routine to populate the cls_StockOrderImportException object from the database
    Public Shared Function Populate_StockOrderImportException(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_StockOrderImportException
        ' The object is created before Try, so a default object is returned when the DataSet is
        ' empty, when the lookup reports an error, or when a column read throws.
        Dim typStockOrderImportException As New cls_StockOrderImportException

        Try
            With typConnection.dbcConnector
                ' DatasetIsEmpty gives a three-way result, and only False means there is a row to
                ' read.
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.True
                        ' No records found
                        '       DO NOTHING

                    Case TrueFalseErrorType.False
                        ' iRow defaults to 0, so a caller that passes a DataSet with several rows
                        ' gets the first one unless it asks for another index.
                        Dim dtrDataRow As DataRow = dtsDataset.Tables(0).Rows(iRow)

                        ' These columns are converted from Object to the property types at run
                        ' time, which Option Strict Off allows. They have no DBNull check, so a
                        ' null here raises an exception that the Catch reports, and the object
                        ' comes back with only the fields read before that point.
                        typStockOrderImportException.ID = dtrDataRow("ID")
                        typStockOrderImportException.StockOrderID = dtrDataRow("StockOrderID")
                        ' ToString turns a DBNull in the three text columns into an empty string,
                        ' so these reads do not fail on null.
                        typStockOrderImportException.RawDataLine = dtrDataRow("RawDataLine").ToString
                        typStockOrderImportException.ErrorMessage = dtrDataRow("ErrorMessage").ToString
                        typStockOrderImportException.FileName = dtrDataRow("FileName").ToString
                        ' A null LogWhen is not assigned, so the property keeps its default value.
                        If Not IsDBNull(dtrDataRow("LogWhen")) Then
                            typStockOrderImportException.LogWhen = dtrDataRow("LogWhen")
                        End If
                        typStockOrderImportException.ExceptionTypeID = dtrDataRow("ExceptionTypeID")
                        typStockOrderImportException.IsExceptionCleared = dtrDataRow("IsExceptionCleared")
                        dtrDataRow = Nothing

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)

                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typStockOrderImportException
    End Function

    ' Updates the table with the values from the cls_StockOrderImportException Object
    Public Shared Function UpdateStockOrderImportException(ByVal typStockOrderImportException As cls_StockOrderImportException, ByVal typConnection As clsConnectionVars) As Boolean
        ' The result starts as False, so an exception before ExecTransaction returns False.
        UpdateStockOrderImportException = False

        Try

            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            ' Get the update SQL
            sSQL = GetSQL_Update_StockOrderImportException(typStockOrderImportException, typConnection)

            ' Run the SQL
            UpdateStockOrderImportException = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit is attempted only after a successful execute. A failed commit then takes
            ' the same rollback-and-report path as a failed execute.
            If UpdateStockOrderImportException Then
                UpdateStockOrderImportException = typConnection.dbcConnector.CommitTransaction
            End If

            ' The connector's stored error is reported here but not cleared, unlike in
            ' InsertStockOrderImportException.
            If Not UpdateStockOrderImportException Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Rolls back what the connector has open, then reports the exception.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Inserts the values in the cls_StockOrderImportException object into the table
    Public Shared Function InsertStockOrderImportException(ByVal typStockOrderImportException As cls_StockOrderImportException, ByVal typConnection As clsConnectionVars) As Boolean

        ' Follows the same begin, execute, commit and rollback sequence as the update, applied to
        ' a single INSERT.
        InsertStockOrderImportException = False

        Try

            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            ' Get the insert SQL
            sSQL = GetSQL_Insert_StockOrderImportException(typStockOrderImportException, typConnection)

            ' Run the SQL
            InsertStockOrderImportException = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertStockOrderImportException Then
                InsertStockOrderImportException = typConnection.dbcConnector.CommitTransaction
            End If

            If Not InsertStockOrderImportException Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' The connector's stored error is cleared after it is reported, so a later
                ' GetErrorException call does not return this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Routine to generate the SQL to insert the update into the database StockOrderImportException
    Public Shared Function GetSQL_Insert_StockOrderImportException(ByVal typStockOrderImportException As cls_StockOrderImportException, ByVal typConnection As clsConnectionVars) As String

        ' A Nothing argument throws inside the With block, so the caller gets the LogCriticalError
        ' statement rather than an empty string.
        GetSQL_Insert_StockOrderImportException = ""

        Try
            With typStockOrderImportException
                ' ID is not in the column list, so the new row's ID comes from the database, not
                ' from the object.
                GetSQL_Insert_StockOrderImportException = " INSERT INTO [StockOrderImportException] "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & " ( "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & "  [StockOrderID] "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", [RawDataLine] "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", [ErrorMessage] "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", [FileName] "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", [LogWhen] "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", [ExceptionTypeID] "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", [IsExceptionCleared] "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & " ) "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & " VALUES "
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & " ( "
                ' Numeric and flag values are appended as their string form. Only the three text
                ' fields go through Str2SQL, and LogWhen goes through Date2SQL. The value order
                ' here must match the column list above.
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & "  " & .StockOrderID
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", " & typConnection.dbcConnector.Str2SQL(.FileName)
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", " & .ExceptionTypeID
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & ", " & .IsExceptionCleared
                GetSQL_Insert_StockOrderImportException = GetSQL_Insert_StockOrderImportException & " ) "
            End With

        Catch ex As Exception
            ' On failure the caller receives a statement that runs LogCriticalError with this
            ' method's name. Executing the returned text therefore records the failure instead of
            ' running a partial INSERT.
            GetSQL_Insert_StockOrderImportException = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ' Routine to generate the SQL to update the table StockOrderImportException
    Public Shared Function GetSQL_Update_StockOrderImportException(ByVal typStockOrderImportException As cls_StockOrderImportException, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_StockOrderImportException = ""

        Try
            With typStockOrderImportException
                ' Every column except ID is overwritten from the object, so any field the caller
                ' did not load is written back with its default value.
                GetSQL_Update_StockOrderImportException = " UPDATE [StockOrderImportException] "
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & " SET "
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & "  [StockOrderID] = " & .StockOrderID
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & ", [RawDataLine] = " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & ", [ErrorMessage] = " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & ", [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & ", [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & ", [ExceptionTypeID] = " & .ExceptionTypeID
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & ", [IsExceptionCleared] = " & .IsExceptionCleared
                ' The update is keyed on the object's ID alone. For example, ID 42 produces "
                ' WHERE  [ID]  = 42", which targets that one row.
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & " WHERE "
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & " [ID] "
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & " = "
                GetSQL_Update_StockOrderImportException = GetSQL_Update_StockOrderImportException & .ID
            End With

        Catch ex As Exception
            GetSQL_Update_StockOrderImportException = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Routine to generate the SQL to delete from the table StockOrderImportException
    Public Shared Function GetSQL_Delete_StockOrderImportException(ByVal typStockOrderImportException As cls_StockOrderImportException, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_StockOrderImportException = ""

        Try

            ' Only the ID is read from the object; its other fields do not affect the DELETE.
            GetSQL_Delete_StockOrderImportException = " DELETE [StockOrderImportException] "
            GetSQL_Delete_StockOrderImportException = GetSQL_Delete_StockOrderImportException & " WHERE "
            GetSQL_Delete_StockOrderImportException = GetSQL_Delete_StockOrderImportException & " [ID] = " & typStockOrderImportException.ID

        Catch ex As Exception
            GetSQL_Delete_StockOrderImportException = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' Generates the SQL to select the stock order import exceptions
    Public Shared Function GetSQL_StockOrderImportException(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' The result starts as an empty string and is replaced by the LogCriticalError statement
        ' if building the text throws.
        GetSQL_StockOrderImportException = ""

        Try
            GetSQL_StockOrderImportException = " SELECT "
            GetSQL_StockOrderImportException = GetSQL_StockOrderImportException & "  [ID] "
            GetSQL_StockOrderImportException = GetSQL_StockOrderImportException & ", [StockOrderID] "
            GetSQL_StockOrderImportException = GetSQL_StockOrderImportException & ", [RawDataLine] "
            GetSQL_StockOrderImportException = GetSQL_StockOrderImportException & ", [ErrorMessage] "
            GetSQL_StockOrderImportException = GetSQL_StockOrderImportException & ", [FileName] "
            GetSQL_StockOrderImportException = GetSQL_StockOrderImportException & ", [LogWhen] "
            GetSQL_StockOrderImportException = GetSQL_StockOrderImportException & ", [ExceptionTypeID] "
            GetSQL_StockOrderImportException = GetSQL_StockOrderImportException & ", [IsExceptionCleared] "
            GetSQL_StockOrderImportException = GetSQL_StockOrderImportException & " FROM [StockOrderImportException] "
            ' sCondition is appended as-is after the FROM clause, so it must begin with its own
            ' keyword, for example " WHERE [ID] = 42" as built by the ID overload. With the
            ' default empty string, every row is selected.
            GetSQL_StockOrderImportException = GetSQL_StockOrderImportException & sCondition

        Catch ex As Exception
            GetSQL_StockOrderImportException = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    Public Shared Function GetSQL_ClearAllExceptions(ByVal lStockOrderID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_ClearAllExceptions = ""

        Try
            ' Marks every exception of the given stock order as cleared, whether or not it already
            ' was. For order 7 the text ends in "SET [IsExceptionCleared] = 1 WHERE StockOrderID =
            ' 7". This function only returns the text; the caller must execute it.
            GetSQL_ClearAllExceptions = " UPDATE StockOrderImportException SET [IsExceptionCleared] = " & 1 & " WHERE StockOrderID = " & lStockOrderID

        Catch ex As Exception
            GetSQL_ClearAllExceptions = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetStockOrderImportException(ByVal lStockOrderImportExceptionID As Long, ByVal typConnection As clsConnectionVars) As cls_StockOrderImportException
        Dim typStockOrderImportException As New cls_StockOrderImportException

        Try
            ' Builds the ID filter and delegates to the string overload. ID 42 becomes " WHERE
            ' [ID] = 42".
            typStockOrderImportException = GetStockOrderImportException(" WHERE [ID] = " & lStockOrderImportExceptionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typStockOrderImportException
    End Function

    Public Shared Function GetStockOrderImportException(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_StockOrderImportException
        Dim typStockOrderImportException As New cls_StockOrderImportException

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_StockOrderImportException(typConnection, sSearchClause)
            ' Populate reads row 0, so when the search clause matches several rows only the first
            ' row returned is used. With no match, a default object comes back.
            typStockOrderImportException = Populate_StockOrderImportException(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typStockOrderImportException
    End Function

    Public Shared Function SaveStockOrderExceptions(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String

        Try
            ' ExecTransaction is called below without beginning, committing or rolling back a
            ' transaction here, unlike InsertStockOrderImportException. Transaction control
            ' therefore stays with the caller.
            sSQL = ""
            SaveStockOrderExceptions = True
            For Each typStockOrderImportException As cls_StockOrderImportException In typStockOrder.StockOrderImportExceptions
                ' The order's ID is copied onto each exception before its INSERT is built, so the
                ' order must already have its ID assigned when this runs.
                typStockOrderImportException.StockOrderID = typStockOrder.ID
                sSQL = GetSQL_Insert_StockOrderImportException(typStockOrderImportException, typConnection)
                ' Stops at the first failed insert. Rows inserted before it are not undone here.
                ' With an empty collection nothing is inserted and the function returns True.
                SaveStockOrderExceptions = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not SaveStockOrderExceptions Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Any exception, including one thrown while walking the collection, makes the result
            ' False.
            SaveStockOrderExceptions = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function IsExistExceptions(ByVal lStockOrderID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            ' TOP 1 is enough because only existence matters. The IsExceptionCleared = 0 filter
            ' below skips rows that are already marked cleared.
            sSQL = "SELECT TOP 1 ID FROM StockOrderImportException "
            sSQL = sSQL & " WHERE StockOrderID = " & lStockOrderID
            sSQL = sSQL & " AND IsExceptionCleared = " & 0
            Dim oDS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(oDS)
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.Error
                    ' After the error is reported, control falls through to the final Return True.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after an error result or a caught exception, so a failed check is reported to
        ' the caller as exceptions still present.
        Return True
    End Function

End Class
