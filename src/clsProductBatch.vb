' Converts rows of the WMS_ProductBatch table to and from cls_WMS_ProductBatch objects, and builds
' the SQL text for reading, inserting, updating and deleting them. Reads go through
' GetSQL_WMS_ProductBatch, which wraps the table, its grade code and its user name in a derived
' table so a caller's clause can filter the outer alias. Populate_WMS_ProductBatch then copies one
' row of the result into an object. Writes build a statement with a GetSQL_ function and run it
' through the connector's transaction calls. The insert functions either open and close their own
' transaction or, when bWithinTxn is set, only execute and leave commit and rollback to the
' caller. Caught exceptions are passed to the connection's handler, so callers get a default
' object, False, Nothing or a LogCriticalError statement back instead of an exception.
Option Strict On

Imports CentralHandlerLibrary

Public Class clsProductBatch

    ''' <summary>
    ''' Copies row iRow of the first table into a new object. If the dataset has no rows, the object
    ''' keeps its field defaults (ID 0, SerialBatch ""). A DBNull in any column other than
    ''' TransactionDate, or an iRow past the last row, makes a conversion or index fail. That
    ''' failure is caught, so the returned object keeps only the fields set before it.
    ''' </summary>
    Public Shared Function Populate_WMS_ProductBatch(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_WMS_ProductBatch
        Dim typWMS_ProductBatch As New cls_WMS_ProductBatch
        Try
            ' DatasetIsEmpty gives three results: Error when the check itself failed, True when
            ' there are no rows, and False when rows are present, which is the only case that
            ' reads the row.
            Dim dbtTrueFalse As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If dbtTrueFalse <> DBConnector.TrueFalseErrorType.Error Then
                If dbtTrueFalse = DBConnector.TrueFalseErrorType.False Then
                    Dim drwTableRow As DataRow = dtsDataset.Tables(0).Rows(iRow)
                    typWMS_ProductBatch.ID = CLng(drwTableRow.Item("ID"))
                    typWMS_ProductBatch.DocumentType = CInt(drwTableRow.Item("DocumentType"))
                    typWMS_ProductBatch.DocumentID = CLng(drwTableRow.Item("DocumentID"))
                    typWMS_ProductBatch.ProductID = CLng(drwTableRow.Item("ProductID"))
                    typWMS_ProductBatch.SerialBatch = drwTableRow.Item("SerialBatch").ToString
                    ' TransactionDate is the only column guarded against DBNull. A null leaves the
                    ' field at the Date default of midnight on 1 January of year 1.
                    If Not IsDBNull(drwTableRow.Item("TransactionDate")) Then _
                                typWMS_ProductBatch.TransactionDate = CDate(drwTableRow.Item("TransactionDate"))
                    typWMS_ProductBatch.InStockFlag = CInt(drwTableRow.Item("InStockFlag"))
                    typWMS_ProductBatch.DocumentLineID = CLng(drwTableRow.Item("DocumentLineID"))
                    typWMS_ProductBatch.Quantity = CDbl(drwTableRow.Item("Quantity"))
                    typWMS_ProductBatch.GradeID = CLng(drwTableRow.Item("GradeID"))
                    typWMS_ProductBatch.BinLocationID = CLng(drwTableRow.Item("BinLocationID"))
                    typWMS_ProductBatch.AuthorisedUserID = CLng(drwTableRow.Item("AuthorisedUserID"))

                    drwTableRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The object is returned on every path, including after an error, so a caller cannot tell
        ' a failed read from a missing row except by checking fields such as ID.
        Return typWMS_ProductBatch
    End Function

    ''' <summary>
    ''' Always opens its own transaction, because it has no bWithinTxn switch like the insert
    ''' functions.
    ''' </summary>
    Public Shared Function UpdateWMS_ProductBatch(ByVal typWMS_ProductBatch As cls_WMS_ProductBatch, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateWMS_ProductBatch = False
        Try
            Dim sSQL As String = ""
            'Start the transaction
            typConnection.dbcConnector.BeginTransaction()
            'Update the WMS_ProductBatchtable
            sSQL = GetSQL_Update_WMS_ProductBatch(typWMS_ProductBatch, typConnection)
            ' The execute result becomes the return value. Commit is only tried when the execute
            ' succeeded, and a failed commit also turns the result False.
            UpdateWMS_ProductBatch = typConnection.dbcConnector.ExecTransaction(sSQL)
            If UpdateWMS_ProductBatch = True Then
                UpdateWMS_ProductBatch = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This reached on either an execute failure or a commit failure. In both cases the
            ' transaction is rolled back before the connector's stored exception is reported.
            If UpdateWMS_ProductBatch = False Then
                'If anything fails then stop the update
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return UpdateWMS_ProductBatch
    End Function

    ''' <summary>
    ''' With bWithinTxn True, the caller owns the transaction. A False result from the execute is
    ''' then neither committed, rolled back nor reported here; the False return value is the only
    ''' signal, and the caller must decide whether to roll back.
    ''' </summary>
    Public Shared Function InsertWMS_ProductBatch(ByVal typWMS_ProductBatch As cls_WMS_ProductBatch, ByVal typConnection As clsConnectionVars, ByVal bWithinTxn As Boolean) As Boolean
        InsertWMS_ProductBatch = False
        Try
            Dim sSQL As String = ""
            If bWithinTxn = False Then
                'Start the transaction
                typConnection.dbcConnector.BeginTransaction()
            End If

            'Insert the WMS_ProductBatchtable
            sSQL = GetSQL_Insert_WMS_ProductBatch(typWMS_ProductBatch, typConnection)

            ' If SerialBatch is empty, sSQL is the LogCriticalError statement rather than an
            ' insert, and that statement is what gets executed here.
            InsertWMS_ProductBatch = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bWithinTxn = False Then
                'Only commit if the caller wasn't already in a txn
                If InsertWMS_ProductBatch = True Then
                    InsertWMS_ProductBatch = typConnection.dbcConnector.CommitTransaction()
                End If

                If InsertWMS_ProductBatch = False Then
                    'If anything fails then stop the update
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    'Clear the error buffer as exception is handled here
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            ' An exception inside a caller's transaction is still reported, but the transaction is
            ' left open for the caller to end.
            If bWithinTxn = False Then
                'Only roll back if the caller wasn't already in a txn
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return InsertWMS_ProductBatch
    End Function

    ''' <summary>
    ''' Starts True so the result of the last statement run carries through the loop. With an empty
    ''' list and bWithinTxn True, it returns True without touching the database. With an empty list
    ''' in its own transaction, it returns whatever the commit of an empty transaction gives.
    ''' </summary>
    Public Shared Function InsertProductBatches(ByVal lstProductBatch As List(Of cls_WMS_ProductBatch), ByVal typConnection As clsConnectionVars, ByVal bWithinTxn As Boolean) As Boolean
        InsertProductBatches = True
        Try
            Dim sSQL As String = ""
            If bWithinTxn = False Then
                'Start the transaction
                typConnection.dbcConnector.BeginTransaction()
            End If

            'Insert the WMS_ProductBatchtable
            For Each typProductBatch As cls_WMS_ProductBatch In lstProductBatch
                sSQL = GetSQL_Insert_WMS_ProductBatch(typProductBatch, typConnection)

                ' Each batch is sent as a separate statement. With five batches where the third
                ' fails, three statements run and the loop stops. In own-transaction mode, the
                ' rollback below then undoes the first two as well.
                InsertProductBatches = typConnection.dbcConnector.ExecTransaction(sSQL)
                If InsertProductBatches = False Then
                    Exit For
                End If
            Next

            If bWithinTxn = False Then
                'Only commit if the caller wasn't already in a txn
                If InsertProductBatches = True Then
                    InsertProductBatches = typConnection.dbcConnector.CommitTransaction()
                End If

                If InsertProductBatches = False Then
                    'If anything fails then stop the update
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    'Clear the error buffer as exception is handled here
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            If bWithinTxn = False Then
                'Only roll back if the caller wasn't already in a txn
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Set explicitly because the variable may still hold True from the start or from
            ' earlier successful inserts.
            InsertProductBatches = False
        End Try
        Return InsertProductBatches
    End Function

    ''' <summary>
    ''' Lists every column except ID, so the database must supply ID itself. TransactionDate is
    ''' always the server time from GetDate(), and the object's own TransactionDate is ignored. Only
    ''' SerialBatch passes through Str2SQL; the numeric fields are concatenated directly.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ProductBatch(ByVal typWMS_ProductBatch As cls_WMS_ProductBatch, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_WMS_ProductBatch = ""

        Dim sSQL As String = ""
        Try
            With typWMS_ProductBatch
                ' Comparing a VB string to "" with = is also true when the string is Nothing, so a
                ' missing SerialBatch is rejected the same way as an empty one.
                If .SerialBatch = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[SerialBatch] cannot be empty.", MsgBoxStyle.Critical)
                    ' Instead of an insert, returns an EXEC of LogCriticalError carrying this
                    ' method's name. The same text is returned when an exception is caught below.
                    Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
                End If
                sSQL = " INSERT INTO [WMS_ProductBatch] "
                sSQL += " ( "
                sSQL += "  [DocumentType] "
                sSQL += ", [DocumentID] "
                sSQL += ", [ProductID] "
                sSQL += ", [SerialBatch] "
                sSQL += ", [TransactionDate] "
                sSQL += ", [InStockFlag] "
                sSQL += ", [DocumentLineID] "
                sSQL += ", [Quantity] "
                sSQL += ", [GradeID] "
                sSQL += ", [BinLocationID] "
                sSQL += ", [AuthorisedUserID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "

                sSQL += "  " & .DocumentType
                sSQL += ", " & .DocumentID
                sSQL += ", " & .ProductID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sSQL += ", " & "GetDate() "
                sSQL += ", " & .InStockFlag
                sSQL += ", " & .DocumentLineID
                ' InvariantCulture keeps the decimal point whatever the machine's culture. For
                ' example, 2.5 is written as "2.5" and not "2,5", which would split into two
                ' values in the VALUES list.
                sSQL += ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .GradeID
                sSQL += ", " & .BinLocationID
                sSQL += ", " & .AuthorisedUserID
                sSQL += " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_WMS_ProductBatch = sSQL
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose ID matches, including TransactionDate through
    ''' Date2SQL. An empty SerialBatch returns "" rather than the LogCriticalError text used by the
    ''' insert. An object with the default ID 0 produces WHERE [ID] = 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ProductBatch(ByVal typWMS_ProductBatch As cls_WMS_ProductBatch, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_WMS_ProductBatch = ""

        Dim sSQL As String = ""
        Try
            With typWMS_ProductBatch
                If .SerialBatch = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[SerialBatch] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [WMS_ProductBatch] "
                sSQL += " SET "

                sSQL += "  [DocumentType] = " & .DocumentType
                sSQL += ", [DocumentID] = " & .DocumentID
                sSQL += ", [ProductID] = " & .ProductID
                sSQL += ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                sSQL += ", [TransactionDate] = " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                sSQL += ", [InStockFlag] = " & .InStockFlag
                sSQL += ", [DocumentLineID] = " & .DocumentLineID
                sSQL += ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [GradeID] = " & .GradeID
                sSQL += ", [BinLocationID] = " & .BinLocationID
                sSQL += ", [AuthorisedUserID] = " & .AuthorisedUserID

                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' For ID 42, the statement ends in " WHERE  [ID]  = 42".
                sSQL += CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_WMS_ProductBatch = sSQL
    End Function

    ''' <summary>
    ''' Reads only the ID of the object. Every other field is ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ProductBatch(ByVal typWMS_ProductBatch As cls_WMS_ProductBatch, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_WMS_ProductBatch = ""

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [WMS_ProductBatch] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typWMS_ProductBatch.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_WMS_ProductBatch = sSQL
    End Function

    ''' <summary>
    ''' The inner SELECT is aliased WMS_ProductBatch, so sCondition can refer to GradeCode and
    ''' AuthorisedUserName as well as the base columns. sCondition is appended as given, so it must
    ''' start with its own keyword such as WHERE. Left empty, it returns every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProductBatch(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_WMS_ProductBatch = ""

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += " * FROM ("
            sSQL += " SELECT "
            sSQL += "  [WMS_ProductBatch].[ID] "
            sSQL += ", [WMS_ProductBatch].[DocumentType] "
            sSQL += ", [WMS_ProductBatch].[DocumentID] "
            sSQL += ", [WMS_ProductBatch].[ProductID] "
            sSQL += ", [WMS_ProductBatch].[SerialBatch] "
            sSQL += ", [WMS_ProductBatch].[TransactionDate] "
            sSQL += ", [WMS_ProductBatch].[InStockFlag] "
            sSQL += ", [WMS_ProductBatch].[DocumentLineID] "
            sSQL += ", [WMS_ProductBatch].[Quantity] "
            sSQL += ", [WMS_ProductBatch].[GradeID] "
            sSQL += ", [WMS_ProductBatch].[BinLocationID] "
            sSQL += ", [WMS_ProductBatch].[AuthorisedUserID] "
            ' Prefers the grade code for the handler's current language. It falls back to the
            ' Param code when no Param_ML row exists for that language.
            sSQL += ", ISNULL(P_Grade_ML.Code, P_Grade.Code) AS GradeCode "
            sSQL += ", AuthorisedUser.UserName AS AuthorisedUserName "
            sSQL += " FROM [WMS_ProductBatch] "
            ' The LEFT JOINs keep batches whose grade or user has no matching row. GradeCode or
            ' AuthorisedUserName then comes back NULL for those batches.
            sSQL += " LEFT JOIN Param AS P_Grade ON P_Grade.ID = WMS_ProductBatch.GradeID "
            sSQL += " LEFT JOIN Param_ML AS P_Grade_ML ON P_Grade_ML.ParamID = P_Grade.ID AND P_Grade_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL += " LEFT JOIN [User] AS AuthorisedUser ON AuthorisedUser.ID = WMS_ProductBatch.AuthorisedUserID "
            sSQL += " ) AS WMS_ProductBatch "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_WMS_ProductBatch = sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload. An ID with no row gives
    ''' a default object whose ID is 0.
    ''' </summary>
    Public Shared Function GetWMS_ProductBatch(ByVal lWMS_ProductBatchID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_ProductBatch
        Dim typWMS_ProductBatch As New cls_WMS_ProductBatch
        Try
            typWMS_ProductBatch = GetWMS_ProductBatch(" WHERE [ID] = " & lWMS_ProductBatchID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ProductBatch
    End Function

    ''' <summary>
    ''' Only row 0 of the result is used. When the clause matches several rows, the rest are
    ''' ignored, and which row comes first depends on any ORDER BY in sSearchClause.
    ''' </summary>
    Public Shared Function GetWMS_ProductBatch(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_ProductBatch
        Dim typWMS_ProductBatch As New cls_WMS_ProductBatch
        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_ProductBatch(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Passing row 0 explicitly means an empty result returns a default object instead of
            ' failing on the row index.
            typWMS_ProductBatch = Populate_WMS_ProductBatch(dtsDataset, typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ProductBatch
    End Function

    ''' <summary>
    ''' Returns the raw DataSet of all batches for one document. eDocType is concatenated as its
    ''' numeric enum value. If an exception occurs before GetDataSet returns, the result stays
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetDocumentBatches(ByVal eDocType As ReferenceType, ByVal lDocumentID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        GetDocumentBatches = Nothing

        Try
            Dim sSQL = ""
            Dim sSearchClause = ""
            sSearchClause = " WHERE DocumentType = " & eDocType & " AND DocumentID = " & lDocumentID
            sSQL = GetSQL_WMS_ProductBatch(typConnection, sSearchClause)
            GetDocumentBatches = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(GetDocumentBatches) <> DBConnector.TrueFalseErrorType.Error Then
                ' gcmlFunction.SetDefault is only applied when the emptiness check did not report
                ' an error.
                gcmlFunction.SetDefault(GetDocumentBatches, "")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return GetDocumentBatches
    End Function

    ''' <summary>
    ''' Loads every batch of the order and appends each one to the ProductBatches list of the order
    ''' line whose ID equals the batch's DocumentLineID. Returns False on a query error or
    ''' exception, and True otherwise, including when the order has no batches.
    ''' </summary>
    Public Shared Function PopulateCustomerOrderBatches(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL = ""
            Dim sSearchClause = ""
            Dim dataDocBatches As DataSet = Nothing

            Dim typCurrentLine As cls_CustomerOrderLine
            Dim typNewBatch As cls_WMS_ProductBatch

            'load batches
            typCurrentLine = New cls_CustomerOrderLine
            ' Same clause as GetDocumentBatches with the type fixed to CUSTOMERORDER. The dataset
            ' is kept here because each row is converted with Populate_WMS_ProductBatch below.
            sSearchClause = " WHERE DocumentType = " & ReferenceType.CUSTOMERORDER & " AND DocumentID = " & typCustomerOrder.ID
            sSQL = GetSQL_WMS_ProductBatch(typConnection, sSearchClause)
            dataDocBatches = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dataDocBatches) <> DBConnector.TrueFalseErrorType.Error Then
                gcmlFunction.SetDefault(dataDocBatches, "")
            End If

            ' The emptiness check runs again after SetDefault. A True result (no rows) falls
            ' through the Select and still returns True with nothing added.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dataDocBatches)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    For i As Integer = 0 To dataDocBatches.Tables(0).Rows.Count - 1
                        typNewBatch = Populate_WMS_ProductBatch(dataDocBatches, typConnection, i)
                        ' The matched line is reused while consecutive rows share a
                        ' DocumentLineID. Rows with line IDs 7, 7, 9 scan the lines twice. Rows
                        ' ordered 7, 9, 7 scan them three times, because the query does not sort
                        ' by line.
                        If typCurrentLine Is Nothing OrElse typCurrentLine.ID <> typNewBatch.DocumentLineID Then
                            typCurrentLine = Nothing
                            For Each line As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                                If line.ID = typNewBatch.DocumentLineID Then
                                    typCurrentLine = line
                                    Exit For
                                End If
                            Next
                            'default to firstline
                            If typCurrentLine Is Nothing Then
                                ' A batch whose DocumentLineID matches no line of the order is
                                ' added to the first line instead of being dropped.
                                typCurrentLine = typCustomerOrder.CustomerOrderLines(0)
                            End If
                        End If
                        typCurrentLine.ProductBatches.Add(typNewBatch)
                    Next

            End Select
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class

#Region "clsProductBatch Class"

''' <summary>
''' Holds one WMS_ProductBatch row as public fields. ID is filled only when reading, because the
''' insert SQL never writes it. _QuantityAllocated has no column in any SQL built above, so these
''' methods neither load nor save it.
''' </summary>
Public Class cls_WMS_ProductBatch
    Public ID As Long
    Public DocumentType As Integer
    Public DocumentID As Long
    Public ProductID As Long
    ''' <summary>
    ''' Starts as "" rather than Nothing, so a new object reaches the SerialBatch check in the SQL
    ''' builders as empty.
    ''' </summary>
    Public SerialBatch As String = ""
    Public TransactionDate As Date
    Public InStockFlag As Integer
    Public DocumentLineID As Long
    Public Quantity As Double
    Public GradeID As Long
    Public BinLocationID As Long
    Public AuthorisedUserID As Long

    Public _QuantityAllocated As Decimal
End Class

#End Region
