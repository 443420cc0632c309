' Reads and writes StocktakeDepartment rows, each of which links a StocktakeID to a DepartmentID.
' The SQL functions build statement text, Populate_StocktakeDepartmentList turns a dataset into
' objects, and the retrieve functions join the two through dbcConnector.GetDataSet.
' SaveStocktakeDepartment looks the row up by ID to choose between insert and update, and
' SaveStocktakeDepartments inserts one row for each department of a stocktake. An update runs
' inside its own transaction, while an insert is a single ExecSQL call with no transaction. If
' building the SQL fails, the builders return an EXEC LogCriticalError statement instead of an
' empty string, so executing the result calls that procedure with the method name.
Option Strict On
Imports DBConnector

Public Class clsStocktakeDepartment

#Region "Populate Methods"

    ''' <summary>
    ''' An empty dataset or an error yields an empty list. If a row fails to convert, for example
    ''' because of a DBNull or a value outside the Integer range, the catch returns the rows added
    ''' before it, and that row is left out because Add comes after the three assignments.
    ''' </summary>
    Public Shared Function Populate_StocktakeDepartmentList(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_StocktakeDepartment)
        Dim typStocktakeDepartment As cls_StocktakeDepartment
        Dim typStocktakeDepartmentList As New List(Of cls_StocktakeDepartment)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.[False]
                    For Each drRow As DataRow In dtsDataset.Tables(0).Rows
                        typStocktakeDepartment = New cls_StocktakeDepartment
                        With drRow
                            typStocktakeDepartment.ID = CInt(.Item("ID"))
                            typStocktakeDepartment.StocktakeID = CInt(.Item("StocktakeID"))
                            typStocktakeDepartment.DepartmentID = CInt(.Item("DepartmentID"))
                            typStocktakeDepartmentList.Add(typStocktakeDepartment)
                        End With
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktakeDepartmentList
    End Function

#End Region

#Region "Save Methods"

    ''' <summary>
    ''' The update is committed only if ExecTransaction succeeded; otherwise the transaction is
    ''' rolled back and the connector's stored error is reported. The catch also rolls back, for
    ''' exceptions raised after the transaction was started.
    ''' </summary>
    Public Shared Function UpdateStocktakeDepartment(typStocktakeDepartment As cls_StocktakeDepartment, typConnection As clsConnectionVars) As Boolean
        Dim boSuccess As Boolean = False
        Try
            Dim sSQL As String
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_StocktakeDepartment(typStocktakeDepartment, typConnection)
            boSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If boSuccess = True Then
                boSuccess = typConnection.dbcConnector.CommitTransaction
            End If
            If boSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try
        Return boSuccess
    End Function


    ''' <summary>
    ''' Runs as a standalone ExecSQL with no transaction. The new row's identity is not read back,
    ''' so the object's ID is left unchanged. After a failure is reported, the connector's error is
    ''' cleared so the next check starts fresh.
    ''' </summary>
    Public Shared Function InsertStocktakeDepartment(typStocktakeDepartment As cls_StocktakeDepartment, typConnection As clsConnectionVars) As Boolean
        Dim boSuccess As Boolean = False
        Try

            Dim sSQL As String
            sSQL = GetSQL_Insert_StocktakeDepartment(typStocktakeDepartment, typConnection)
            boSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

            If boSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return boSuccess
    End Function

    ''' <summary>
    ''' When no row matches, the lookup returns a new object whose ID is 0. For example, an object
    ''' with ID 12 whose row exists is updated; if no row with ID 12 comes back, the object is
    ''' inserted. If the lookup itself fails it returns Nothing, reading .ID then throws, and the
    ''' catch leaves the result False.
    ''' </summary>
    Public Shared Function SaveStocktakeDepartment(typStocktakeDepartment As cls_StocktakeDepartment, typConnection As clsConnectionVars) As Boolean
        Dim boSuccess As Boolean = False
        Try
            ' A record that does not exist yet is inserted, otherwise it is updated.
            If GetStocktakeDepartment(typStocktakeDepartment.ID, typConnection).ID = 0 Then
                boSuccess = InsertStocktakeDepartment(typStocktakeDepartment, typConnection)
            Else
                boSuccess = UpdateStocktakeDepartment(typStocktakeDepartment, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return boSuccess
    End Function

    ''' <summary>
    ''' For stocktake 5 with DepartmentIDs {3, 7}, two rows are inserted: (5, 3) and (5, 7). The
    ''' returned value is the result of the last insert only, and an empty DepartmentIDs list
    ''' returns the Boolean default, False. There is no Try block, so an ID outside the Integer
    ''' range makes CInt throw an OverflowException to the caller.
    ''' </summary>
    Public Shared Function SaveStocktakeDepartments(typStocktake As cls_Stocktake, typConnection As clsConnectionVars) As Boolean
        Dim lDepartment As Long
        Dim boSuccess As Boolean
        For Each lDepartment In typStocktake.DepartmentIDs
            boSuccess = InsertStocktakeDepartment(New cls_StocktakeDepartment With {.StocktakeID = CInt(typStocktake.ID), .DepartmentID = CInt(lDepartment)}, _
                                     typConnection)
        Next
        Return boSuccess
    End Function
#End Region

#Region "SQL Functions"

    ''' <summary>
    ''' The ID column is not written; only the two foreign keys are inserted.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StocktakeDepartment(typStocktakeDepartment As cls_StocktakeDepartment, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStocktakeDepartment

                sSQL = " INSERT INTO [StocktakeDepartment] "
                sSQL &= " ( "
                sSQL &= "  [StocktakeID] "
                sSQL &= ", [DepartmentID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .StocktakeID
                sSQL &= ", " & .DepartmentID
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' The returned text becomes a call to the LogCriticalError procedure, so whatever
            ' executes it runs that procedure instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Both link columns are rewritten for the row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_StocktakeDepartment(typStocktakeDepartment As cls_StocktakeDepartment, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStocktakeDepartment

                sSQL = " UPDATE [StocktakeDepartment] "
                sSQL &= " SET "
                sSQL &= " [StocktakeID] = " & .StocktakeID
                sSQL &= ", [DepartmentID] = " & .DepartmentID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Deletes the single row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StocktakeDepartment(typStocktakeDepartment As cls_StocktakeDepartment, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Try
            sSQL = " DELETE [StocktakeDepartment] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typStocktakeDepartment.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, for example " WHERE [StocktakeID] =
    ''' 5"; it must start with a space and contain its own WHERE keyword.
    ''' </summary>
    Public Shared Function GetSQL_StocktakeDepartment(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [StocktakeID] "
            sSQL &= ", [DepartmentID] "
            sSQL &= " FROM [StocktakeDepartment] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Retrieve Functions"

    ''' <summary>
    ''' Builds the clause " WHERE [ID] = 12" for ID 12 and passes it to the string overload, which
    ''' returns an empty object when nothing matches.
    ''' </summary>
    Public Shared Function GetStocktakeDepartment(lStocktakeDepartmentID As Long, typConnection As clsConnectionVars) As cls_StocktakeDepartment
        Dim typStocktakeDepartment As New cls_StocktakeDepartment
        Try
            typStocktakeDepartment = GetStocktakeDepartment(" WHERE [ID] = " & lStocktakeDepartmentID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktakeDepartment
    End Function

    Public Shared Function GetStocktakeDepartment(sSearchClause As String, typConnection As clsConnectionVars) As cls_StocktakeDepartment
        ' Stays Nothing only when an exception is caught before an assignment; that is how
        ' SaveStocktakeDepartment can receive Nothing.
        Dim typStocktakeDepartment As cls_StocktakeDepartment = Nothing
        Dim typStocktakeDepartmentList As List(Of cls_StocktakeDepartment)
        Try
            Dim sSQL As String = GetSQL_StocktakeDepartment(typConnection, sSearchClause)
            typStocktakeDepartmentList = clsStocktakeDepartment.Populate_StocktakeDepartmentList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            ' When several rows match, only the first one, in the order the database returns them,
            ' is kept.
            If typStocktakeDepartmentList.Count > 0 Then
                typStocktakeDepartment = typStocktakeDepartmentList(0)
            Else
                typStocktakeDepartment = New cls_StocktakeDepartment
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktakeDepartment
    End Function

    ''' <summary>
    ''' Returns every matching row; when nothing matches or the query fails, the list is empty
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function GetStocktakeDepartmentList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_StocktakeDepartment)
        Dim typStocktakeDepartmentList As List(Of cls_StocktakeDepartment)
        typStocktakeDepartmentList = New List(Of cls_StocktakeDepartment)
        Try
            Dim sSQL As String = GetSQL_StocktakeDepartment(typConnection, sSearchClause)
            typStocktakeDepartmentList = clsStocktakeDepartment.Populate_StocktakeDepartmentList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStocktakeDepartmentList
    End Function

#End Region


End Class
