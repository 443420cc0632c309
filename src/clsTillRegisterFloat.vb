Imports DBStructure.clsGeneral
Imports DBConnector
Imports System.Reflection

''' <summary>
''' Shared helpers that move cls_TillRegisterFloat values to and from the TillRegisterFloat table
''' through the connector and handler held in clsConnectionVars. Reads build a SELECT with
''' GetSQL_TillRegisterFloat, fetch it with GetDataSet and turn the rows into objects with
''' Populate_TillRegisterFloatList. Writes build an INSERT or UPDATE string and run it inside one
''' transaction. Errors are passed to chlHandler.Err_Handler and not rethrown.
''' </summary>
Public Class clsTillRegisterFloat

    ''' <summary>
    ''' PURPOSE: Populate the passed typTillRegisterFloat from the specified row in dtsDataset
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="iRow">- 0 based row number</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_TillRegisterFloatList(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As List(Of cls_TillRegisterFloat)

        ' Starts empty and is returned as it stands when the dataset is empty or reading fails, so
        ' callers get an empty list rather than Nothing.
        Dim cltTillRegisterFloat As New List(Of cls_TillRegisterFloat)
        Dim typTillRegisterFloat As cls_TillRegisterFloat
        Dim trsTillRegisterFloat As DBConnector.TrueFalseErrorType


        Try
            ' A result of -1 from DatasetIsEmpty is treated as an error and sends the connector's
            ' stored exception to the handler. Of the other results, only False (rows present)
            ' goes on to read rows.
            trsTillRegisterFloat = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If trsTillRegisterFloat <> -1 Then
                If trsTillRegisterFloat <> -1 And trsTillRegisterFloat = False Then
                    With dtsDataset.Tables(0)

                        ' Every row of the first table becomes one item, in the dataset's row
                        ' order. Columns are read by name, so the SELECT's column order does not
                        ' matter here.
                        For Each drwTmp As DataRow In .Rows
                            typTillRegisterFloat = New cls_TillRegisterFloat

                            typTillRegisterFloat.ID = drwTmp("ID")
                            typTillRegisterFloat.TillRegisterID = drwTmp("TillRegisterID")
                            typTillRegisterFloat.PaymentMethodID = drwTmp("PaymentMethodID")
                            typTillRegisterFloat.DenominationID = drwTmp("DenominationID")
                            typTillRegisterFloat.IsClosingBalance = drwTmp("IsClosingBalance")
                            typTillRegisterFloat.Quantity = drwTmp("Quantity")
                            ' LastUpdated is the only column checked for DBNull, and when it is
                            ' null the object keeps its default. A null in any other column raises
                            ' an exception, which is caught below, so the returned list holds only
                            ' the rows read before that one.
                            If Not IsDBNull(drwTmp("LastUpdated")) Then
                                typTillRegisterFloat.LastUpdated = drwTmp("LastUpdated")
                            End If
                            typTillRegisterFloat.UpdatedBy = drwTmp("UpdatedBy")
                            typTillRegisterFloat.ApprovedBy = drwTmp("ApprovedBy")
                            typTillRegisterFloat.Amount = drwTmp("Amount")
                            typTillRegisterFloat.Reference = drwTmp("Reference")

                            cltTillRegisterFloat.Add(typTillRegisterFloat)
                        Next
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return cltTillRegisterFloat

    End Function

    ''' <summary>
    ''' Update a row in TillRegisterFloat using the current criteria
    ''' </summary>
    ''' <param name="typTillRegisterFloat"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateTillRegisterFloat(typTillRegisterFloat As cls_TillRegisterFloat, typConnection As clsConnectionVars) As Boolean

        ' Stays False unless both the statement and the commit succeed, and this is the value
        ' returned.
        Dim blnRtn As Boolean = False
        Dim sSQL As String = ""

        Try

            ' The single statement runs inside its own transaction, so a failed execute or commit
            ' can be rolled back before the error is reported.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_TillRegisterFloat(typTillRegisterFloat, typConnection)
            blnRtn = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commits only after a successful execute. A failed commit also leaves blnRtn False
            ' and falls into the rollback below.
            If blnRtn Then
                blnRtn = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnRtn Then
                ' Rolls back first, then reports the connector's stored exception.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            ' An exception from any step, including BeginTransaction or CommitTransaction, lands
            ' here; the transaction is rolled back and the exception is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRtn

    End Function

    ''' <summary>
    ''' Insert a row into TillRegisterFloat using the current criteria
    ''' </summary>
    ''' <param name="typTillRegisterFloat"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertTillRegisterFloat(typTillRegisterFloat As cls_TillRegisterFloat, typConnection As clsConnectionVars) As Boolean

        Dim blnRtn As Boolean = False
        Dim sSQL As String = ""

        Try

            ' Follows the same begin, execute, commit or rollback flow as UpdateTillRegisterFloat.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_TillRegisterFloat(typTillRegisterFloat, typConnection)
            blnRtn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnRtn Then
                blnRtn = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnRtn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' The connector's stored exception is cleared after it is reported, so a later
                ' GetErrorException call does not return this one again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRtn

    End Function

    ''' <summary>
    ''' Builds an INSERT for one row from the object's values. ID is not in the column list, so the
    ''' object's ID is never written. LastUpdated comes from the server's getdate() and not from the
    ''' object. Values are joined in the same order as the column list above, and the two lists must
    ''' stay aligned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TillRegisterFloat(typTillRegisterFloat As cls_TillRegisterFloat, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTillRegisterFloat
                sSQL = " INSERT INTO [TillRegisterFloat] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [TillRegisterID] "
                sSQL = sSQL & ", [PaymentMethodID] "
                sSQL = sSQL & ", [DenominationID] "
                sSQL = sSQL & ", [IsClosingBalance] "
                sSQL = sSQL & ", [Quantity] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [UpdatedBy] "
                sSQL = sSQL & ", [ApprovedBy] "
                sSQL = sSQL & ", [Amount] "
                sSQL = sSQL & ", [Reference] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Numeric and Boolean values are appended in their default string form. Reference
                ' is the only text value and the only one passed through the connector's Str2SQL.
                sSQL = sSQL & "  " & .TillRegisterID
                sSQL = sSQL & ", " & .PaymentMethodID
                sSQL = sSQL & ", " & .DenominationID
                sSQL = sSQL & ", " & .IsClosingBalance
                sSQL = sSQL & ", " & .Quantity
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .UpdatedBy
                sSQL = sSQL & ", " & .ApprovedBy
                sSQL = sSQL & ", " & .Amount
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            ' On failure the string becomes a call to the LogCriticalError procedure, named with
            ' this method, so a caller that executes the result runs that call instead of a
            ' partial statement.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every column except ID for the row whose ID matches the
    ''' object's, and always stamps LastUpdated with getdate(). For example, an ID of 42 ends the
    ''' statement with "WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_TillRegisterFloat(typTillRegisterFloat As cls_TillRegisterFloat, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTillRegisterFloat
                sSQL = " UPDATE [TillRegisterFloat] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [TillRegisterID] = " & .TillRegisterID
                sSQL = sSQL & ", [PaymentMethodID] = " & .PaymentMethodID
                sSQL = sSQL & ", [DenominationID] = " & .DenominationID
                sSQL = sSQL & ", [IsClosingBalance] = " & .IsClosingBalance
                sSQL = sSQL & ", [Quantity] = " & .Quantity
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [UpdatedBy] = " & .UpdatedBy
                sSQL = sSQL & ", [ApprovedBy] = " & .ApprovedBy
                sSQL = sSQL & ", [Amount] = " & .Amount
                sSQL = sSQL & ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With


        Catch ex As Exception
            ' Uses the same LogCriticalError fallback string as the insert builder.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Builds a DELETE for the row whose ID matches the object's. It only returns the text, so the
    ''' caller must run it, inside a transaction if one is wanted.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TillRegisterFloat(typTillRegisterFloat As cls_TillRegisterFloat, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [TillRegisterFloat] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typTillRegisterFloat.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the SELECT for all eleven columns that Populate_TillRegisterFloatList reads.
    ''' sCondition is appended straight after the FROM clause with no added space or keyword, so it
    ''' must bring its own leading space and its WHERE or ORDER BY. When it is empty, every row is
    ''' selected.
    ''' </summary>
    Public Shared Function GetSQL_TillRegisterFloat(typConnection As clsConnectionVars, Optional sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [TillRegisterID] "
            sSQL = sSQL & ", [PaymentMethodID] "
            sSQL = sSQL & ", [DenominationID] "
            sSQL = sSQL & ", [IsClosingBalance] "
            sSQL = sSQL & ", [Quantity] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [UpdatedBy] "
            sSQL = sSQL & ", [ApprovedBy] "
            sSQL = sSQL & ", [Amount] "
            sSQL = sSQL & ", [Reference] "
            sSQL = sSQL & " FROM [TillRegisterFloat] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Get a new cls_TillRegisterFloat object according to the ID
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTillRegisterFloat(lTillRegisterFloatID As Long, typConnection As clsConnectionVars) As cls_TillRegisterFloat

        Dim typTillRegisterFloat As New cls_TillRegisterFloat

        Try
            ' Turns the ID into a search clause for the string overload; for example, 42 gives "
            ' WHERE [ID] = 42", which GetSQL_TillRegisterFloat appends after FROM
            ' [TillRegisterFloat].
            typTillRegisterFloat = GetTillRegisterFloat(" WHERE [ID] = " & lTillRegisterFloatID, typConnection)


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTillRegisterFloat

    End Function

    ''' <summary>
    ''' Get the SPECIFIED cls_TillRegisterFloat
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Function GetTillRegisterFloat(sSearchClause As String, typConnection As clsConnectionVars) As cls_TillRegisterFloat
        Dim cltTillRegisterFloats As New List(Of cls_TillRegisterFloat)
        Try

            Dim sSQL As String = ""
            ' The clause is passed through unchanged, so it must start with a space and its own
            ' WHERE.
            sSQL = GetSQL_TillRegisterFloat(typConnection, sSearchClause)
            cltTillRegisterFloats = Populate_TillRegisterFloatList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            ' With several matches, only the first row in the order the dataset returns is used.
            ' With none, a new empty cls_TillRegisterFloat is returned in its place.
            If cltTillRegisterFloats.Count > 0 Then
                Return cltTillRegisterFloats(0)
            Else
                Return New cls_TillRegisterFloat
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Get the SPECIFIED list of cls_TillRegisterFloat
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Function GetTillRegisterFloatList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_TillRegisterFloat)
        ' Takes the same query path as GetTillRegisterFloat but keeps every row. The list stays
        ' empty when nothing matches or the query fails.
        Dim cltTillRegisterFloats As New List(Of cls_TillRegisterFloat)
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_TillRegisterFloat(typConnection, sSearchClause)
            cltTillRegisterFloats = Populate_TillRegisterFloatList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return cltTillRegisterFloats

    End Function

End Class
