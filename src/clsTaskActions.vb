' Maps rows of the TaskActions table to cls_TaskActions objects and writes them back as SQL text.
' GetTaskActions by ID builds a WHERE clause for the search overload. That overload gets the
' SELECT from GetSQL_TaskActions, runs it with GetDataSet and turns the first row into an object
' with Populate_TaskActions. InsertTaskActions and UpdateTaskActions each run one statement with
' ExecSQL, without a transaction. When a SQL builder throws, it returns an EXEC of the
' LogCriticalError procedure naming the method instead of an empty string, so running that text
' executes the procedure in place of the intended statement.
Imports CentralHandlerLibrary
Imports System.Data
Imports DBConnector
Imports System.Reflection

Public Class clsTaskActions

#Region "TaskActions Object Populate Methods"

    ''' <summary>
    ''' Fills an action from row lRow of the first table; an empty dataset or an error gives a
    ''' default object with ID 0. lRow is a Long but is used as a row index, so it must fit in an
    ''' Integer.
    ''' </summary>
    Public Shared Function Populate_TaskActions(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TaskActions
        Dim typTaskActions As New cls_TaskActions
        Try
            'make sure the dataset is not empty
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                ' Do nothing, just return an empty typTaskActions object

                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTaskActions.ID = .Item("ID")
                        typTaskActions.ActionType = .Item("ActionType")
                        typTaskActions.ReferenceType = .Item("ReferenceType")
                        typTaskActions.ReferenceID = .Item("ReferenceID")
                        typTaskActions.Status = .Item("Status")
                        ' Only the two dates are guarded against DBNull, and they then keep the
                        ' default Date. Notes turns DBNull into an empty string. A DBNull in any
                        ' other column raises an exception that the Catch reports.
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typTaskActions.EnteredDate = .Item("EnteredDate")
                        End If
                        If Not IsDBNull(.Item("ProcessedDate")) Then
                            typTaskActions.ProcessedDate = .Item("ProcessedDate")
                        End If
                        typTaskActions.Notes = .Item("Notes").ToString
                    End With

                Case TrueFalseErrorType.Error
                    'the function encountered an error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskActions
    End Function

#End Region

#Region "TaskActions Insert Update Delete Methods"

    ''' <summary>
    ''' Runs a single UPDATE with ExecSQL. On False the connector's stored error is reported; an
    ''' exception is reported and leaves the result False.
    ''' </summary>
    Public Shared Function UpdateTaskActions(ByVal typTaskActions As cls_TaskActions, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_TaskActions(typTaskActions, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Follows the same pattern for the INSERT. The new row's ID is not read back, so the object's
    ''' ID stays as it was.
    ''' </summary>
    Public Shared Function InsertTaskActions(ByVal typTaskActions As cls_TaskActions, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_TaskActions(typTaskActions, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not bSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' ID is omitted, so the database assigns it. EnteredDate is always the local clock's Now at
    ''' build time, whatever the object holds. ProcessedDate is taken from the object and is the
    ''' default Date if never set.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskActions(ByVal typTaskActions As cls_TaskActions, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTaskActions
                ' CREATE THE SQL INSERT STRING FOR THE TASKACTIONS PARAMETER 
                sSQL = " INSERT INTO [TaskActions] "
                sSQL &= " ( "
                sSQL &= "  [ActionType] "
                sSQL &= ", [ReferenceType] "
                sSQL &= ", [ReferenceID] "
                sSQL &= ", [Status] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [ProcessedDate] "
                sSQL &= ", [Notes] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ActionType
                sSQL &= ", " & .ReferenceType
                sSQL &= ", " & .ReferenceID
                sSQL &= ", " & .Status
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(Now)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ProcessedDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' Because an executable statement is returned instead of an empty string, the insert
            ' or update method runs LogCriticalError, and its success flag reflects that call.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Unlike the insert, EnteredDate is written from the object, so an action loaded with
    ''' Populate_TaskActions keeps its entered date. If that column was DBNull when read, the
    ''' default Date is written instead.
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskActions(ByVal typTaskActions As cls_TaskActions, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTaskActions
                ' CREATE THE SQL UPDATE STRING FOR THE TASKACTIONS PARAMETER 
                sSQL = " UPDATE [TaskActions] "
                sSQL &= " SET "
                sSQL &= "  [ActionType] = " & .ActionType
                sSQL &= ", [ReferenceType] = " & .ReferenceType
                sSQL &= ", [ReferenceID] = " & .ReferenceID
                sSQL &= ", [Status] = " & .Status
                sSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", [ProcessedDate] = " & typConnection.dbcConnector.Date2SQL(.ProcessedDate)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes by ID only.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskActions(ByVal typTaskActions As cls_TaskActions, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' CREATE THE SQL DELETE STRING FOR THE TASKACTIONS PARAMETER 
            sSQL = " DELETE [TaskActions] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTaskActions.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "TaskActions Select Methods"

    ''' <summary>
    ''' sCondition is appended as is after FROM, so it must start with its own keyword, e.g. " WHERE
    ''' [Status] = 1". The columns listed are the ones Populate_TaskActions reads.
    ''' </summary>
    Public Shared Function GetSQL_TaskActions(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ActionType] "
            sSQL &= ", [ReferenceType] "
            sSQL &= ", [ReferenceID] "
            sSQL &= ", [Status] "
            sSQL &= ", [EnteredDate] "
            sSQL &= ", [ProcessedDate] "
            sSQL &= ", [Notes] "
            sSQL &= " FROM [TaskActions] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' For example, ID 15 becomes " WHERE [ID] = 15"; an unknown ID gives the default object.
    ''' </summary>
    Public Shared Function GetTaskActions(ByVal lTaskActionsID As Long, ByVal typConnection As clsConnectionVars) As cls_TaskActions
        Dim typTaskActions As New cls_TaskActions

        Try
            typTaskActions = GetTaskActions( _
                    " WHERE [ID] = " & lTaskActionsID _
            , typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskActions
    End Function

    ''' <summary>
    ''' Only the first matching row is turned into the returned object.
    ''' </summary>
    Public Shared Function GetTaskActions(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TaskActions
        Dim typTaskActions As New cls_TaskActions

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_TaskActions(typConnection, sSearchClause)
            typTaskActions = Populate_TaskActions(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskActions
    End Function

#End Region

End Class
