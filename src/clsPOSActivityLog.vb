' Maps rows of the POSActivityLog table to cls_POSActivityLog objects and builds and runs the SQL
' text that reads, inserts, updates and deletes them. Reads go through GetSQL_POSActivityLog and
' the connector's GetDataSet, and Populate_POSActivityLogList turns the first table of the result
' into objects. GetPOSActivityLog and GetPOSActivityLogList are thin wrappers over that path.
' Writes build a literal SQL string from the object's fields and hand it to the connector carried
' in clsConnectionVars, whose handler reports every caught exception. No method here rethrows: the
' SQL builders return a LogCriticalError call naming the method, and the others return an empty
' list, False or a default object.
Option Explicit On

Imports System.Data.OleDb
Imports ICS_Enums
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsPOSActivityLog
    ''' <summary>
    ''' Converts every row of the first table into an object, in row order. An empty dataset returns
    ''' an empty list silently, and an error state from the connector is reported and also gives an
    ''' empty list. A failed cast, such as CLng on a DBNull, jumps to the Catch, so rows read before
    ''' the bad one stay in the returned list and later rows are dropped.
    ''' </summary>
    Public Shared Function Populate_POSActivityLogList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_POSActivityLog)
        Dim typPOSActivityLogList As New List(Of cls_POSActivityLog)
        Try
            ' DatasetIsEmpty gives a three-way result; Exit Try skips the loop but still reaches
            ' the Return below.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select

            For Each dtrDataRow As DataRow In dtsDataset.Tables(0).Rows
                Dim typPOSActivityLog As New cls_POSActivityLog
                With dtrDataRow
                    typPOSActivityLog.ID = CLng(.Item("ID"))
                    typPOSActivityLog.EmployeeID = CLng(.Item("EmployeeID"))
                    typPOSActivityLog.POSActivityID = CInt(.Item("POSActivityID"))
                    typPOSActivityLog.TillRegisterID = CLng(.Item("TillRegisterID"))
                    typPOSActivityLog.ActivityTime = CDate(.Item("ActivityTime"))
                    typPOSActivityLog.SalesOrderID = CLng(.Item("SalesOrderID"))
                    typPOSActivityLog.ReferenceTypeID = CLng(.Item("ReferenceTypeID"))
                    typPOSActivityLog.ReferenceID = CLng(.Item("ReferenceID"))
                    ' ToString turns a DBNull into an empty string, so a null Notes never throws,
                    ' unlike the numeric and date columns above.
                    typPOSActivityLog.Notes = .Item("Notes").ToString
                End With
                typPOSActivityLogList.Add(typPOSActivityLog)

            Next

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return typPOSActivityLogList
    End Function

    ''' <summary>
    ''' Wraps the single UPDATE in a connector transaction: begin, execute, and commit only if the
    ''' execute succeeded. A failed execute or commit leaves bReturn False, which rolls back and
    ''' reports the connector's stored exception. An exception also rolls back. True is returned
    ''' only when the commit reported success.
    ''' </summary>
    Public Shared Function UpdatePOSActivityLog(ByVal typPOSActivityLog As cls_POSActivityLog, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            'Start transaction
            typConnection.dbcConnector.BeginTransaction()
            ' When Notes is empty the builder reports its own error and returns an empty string,
            ' which is still passed on here; the outcome then depends on how ExecTransaction
            ' treats empty text.
            sSQL = GetSQL_Update_POSActivityLog(typPOSActivityLog, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturn Then
                'Rollback transaction
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch except As Exception
            'Rollback transaction
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Runs the INSERT through ExecSQL with no transaction. An empty SQL string counts as failure
    ''' without touching the database. On failure the connector's stored exception is reported and
    ''' then cleared with ClearErrorException, which the update path does not do.
    ''' </summary>
    Public Shared Function InsertPOSActivityLog(ByVal typPOSActivityLog As cls_POSActivityLog, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_POSActivityLog(typPOSActivityLog, typConnection)

            If sSQL = "" Then
                bReturn = False
            Else
                ' When the builder fails it returns a LogCriticalError call rather than an empty
                ' string, so that text is what gets executed here.
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the stored ID is never taken from the object. Numbers
    ''' are joined by VB's implicit string conversion; dates and text go through Date2SQL and
    ''' Str2SQL. For example, EmployeeID 12 and POSActivityID 3 start the values as "(  12, 3, ...".
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSActivityLog(ByVal typPOSActivityLog As cls_POSActivityLog, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSActivityLog
                sSQL = " INSERT INTO [POSActivityLog] "
                sSQL += " ( "
                sSQL += "  [EmployeeID] "
                sSQL += ", [POSActivityID] "
                sSQL += ", [TillRegisterID] "
                sSQL += ", [ActivityTime] "
                sSQL += ", [SalesOrderID] "
                sSQL += ", [ReferenceTypeID] "
                sSQL += ", [ReferenceID] "
                sSQL += ", [Notes] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .EmployeeID
                ' If POSActivityID is an enum, CInt writes its numeric value rather than its
                ' member name.
                sSQL += ", " & CInt(.POSActivityID)
                sSQL += ", " & .TillRegisterID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.ActivityTime)
                sSQL += ", " & .SalesOrderID
                sSQL += ", " & .ReferenceTypeID
                sSQL += ", " & .ReferenceID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += " ) "
            End With

        Catch except As Exception
            ' The caller gets a LogCriticalError call naming this method instead of a partial
            ' INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every column except ID and POSActivityID on the row whose ID matches. Empty Notes
    ''' is reported and gives an empty string. For example, ID 45 ends the text with "WHERE  [ID]  =
    ''' 45".
    ''' </summary>
    Public Shared Function GetSQL_Update_POSActivityLog(ByVal typPOSActivityLog As cls_POSActivityLog, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSActivityLog
                If .Notes = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Notes] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [POSActivityLog] "
                sSQL += " SET "
                sSQL += "  [EmployeeID] = " & .EmployeeID
                sSQL += ", [TillRegisterID] = " & .TillRegisterID
                sSQL += ", [ActivityTime] = " & typConnection.dbcConnector.Date2SQL(.ActivityTime)
                sSQL += ", [SalesOrderID] = " & .SalesOrderID
                sSQL += ", [ReferenceTypeID] = " & .ReferenceTypeID
                sSQL += ", [ReferenceID] = " & .ReferenceID
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With

        Catch except As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes by the object's ID alone; an ID of 0 produces "[ID] = 0".
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSActivityLog(ByVal typPOSActivityLog As cls_POSActivityLog, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSActivityLog] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typPOSActivityLog.ID

        Catch except As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must start with a space and a clause such
    ''' as WHERE or ORDER BY. The default empty condition selects all rows. Populate reads columns
    ''' by name, so their order here does not matter.
    ''' </summary>
    Public Shared Function GetSQL_POSActivityLog(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [EmployeeID] "
            sSQL += ", [POSActivityID] "
            sSQL += ", [TillRegisterID] "
            sSQL += ", [ActivityTime] "
            sSQL += ", [SalesOrderID] "
            sSQL += ", [ReferenceID] "
            sSQL += ", [ReferenceTypeID] "
            sSQL += ", [Notes] "
            sSQL += " FROM [POSActivityLog] "
            sSQL += sCondition

        Catch except As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause and delegates to the string overload; when no row matches,
    ''' a new empty object is returned.
    ''' </summary>
    Public Shared Function GetPOSActivityLog(ByVal lPOSActivityLogID As Long, ByVal typConnection As clsConnectionVars) As cls_POSActivityLog
        Dim typReturn As New cls_POSActivityLog
        Try
            typReturn = GetPOSActivityLog(" WHERE [ID] = " & lPOSActivityLogID, typConnection)

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Returns the first object in whatever order the database supplies, unless the clause adds an
    ''' ORDER BY. When nothing matches, a fresh cls_POSActivityLog is returned. If an exception is
    ''' caught before typReturn is set, Nothing is returned.
    ''' </summary>
    Public Shared Function GetPOSActivityLog(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSActivityLog
        Dim typReturn As cls_POSActivityLog
        Dim typPOSActivityLogList As New List(Of cls_POSActivityLog)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSActivityLog(typConnection, sSearchClause)
            typPOSActivityLogList = Populate_POSActivityLogList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typPOSActivityLogList.Count > 0 Then
                typReturn = typPOSActivityLogList.Item(0)
                Return typReturn
            End If
            typReturn = New cls_POSActivityLog

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function
    ''' <summary>
    ''' Returns all matching rows; no rows or any error gives an empty list.
    ''' </summary>
    Public Shared Function GetPOSActivityLogList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSActivityLog)
        Dim typReturnList As New List(Of cls_POSActivityLog)
        Try
            Dim sSQL As String
            sSQL = GetSQL_POSActivityLog(typConnection, sSearchClause)
            typReturnList = Populate_POSActivityLogList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch except As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, except, MsgBoxStyle.Critical)
        End Try

        Return typReturnList
    End Function

End Class
