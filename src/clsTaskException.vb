' Maps rows of the TaskException table to cls_TaskException objects and builds the SQL that reads,
' inserts, updates and deletes them. Lookups go from GetTaskException through GetSQL_TaskException
' and the connector's GetDataSet into Populate_TaskException, which copies one row into a new
' object. Writes build their SQL with the GetSQL_ functions and run it with ExecSQL on the
' connector carried by clsConnectionVars. SaveTaskExceptions sends all the inserts for one header
' in a single call. Each method other than the constructor reports exceptions to the connection's
' handler and returns its current result instead of throwing.
Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Reflection


Public Class clsTaskException

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies row lRow of the first table into a new object. An empty dataset returns the blank
    ''' object, and a failed emptiness check is reported. If lRow is past the last row, or a field
    ''' cannot convert (such as a null ID), the exception is caught and the object keeps whatever
    ''' fields were set before it.
    ''' </summary>
    Public Shared Function Populate_TaskException(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TaskException
        Dim typReturn As New cls_TaskException
        Dim dr As DataRow 'row object 
        Dim eResult As TrueFalseErrorType  'enum return from empty test

        Try
            eResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' DatasetIsEmpty gives a three-way result: False means rows exist, True means the
            ' dataset is empty, and Error means the check itself failed.
            If eResult <> TrueFalseErrorType.Error Then
                If eResult = TrueFalseErrorType.False Then
                    dr = dtsDataset.Tables(0).Rows(lRow)

                    ' Values are converted implicitly to the property types. Exception uses
                    ' ToString, so a null column becomes an empty string.
                    typReturn.ID = dr.Item("ID")
                    typReturn.TaskHeaderID = dr.Item("TaskHeaderID")
                    typReturn.FileLineNo = dr.Item("FileLineNo")
                    typReturn.Exception = dr.Item("Exception").ToString

                    dr = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Update a TaskException Record in Database.
    ''' </summary>
    ''' <param name="typTaskException"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Revisions:
    ''' Developed    07-Aug-2024
    ''' </remarks>
    Public Shared Function UpdateTaskException(ByVal typTaskException As cls_TaskException, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim sSQL As String = ""
            ' If building the SQL fails, the builder returns an EXEC LogCriticalError statement,
            ' and that statement is run here in place of the update.
            sSQL = GetSQL_Update_TaskException(typTaskException, typConnection)
            bRet = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A False result is reported using the connector's last error and is also returned to
            ' the caller.
            If bRet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Insert a TaskException Record in Database.
    ''' </summary>
    ''' <param name="typTaskException"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Revisions:
    ''' Developed    07-Aug-2024
    ''' </remarks>
    Public Shared Function InsertTaskException(ByVal typTaskException As cls_TaskException, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TaskException(typTaskException, typConnection)
            ' The same builder fallback applies as in UpdateTaskException, and the result stays
            ' False unless ExecSQL reports success.
            bRet = typConnection.dbcConnector.ExecSQL(sSQL)
            If bRet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Inserts every exception of a task header in one database call. Each exception is first given
    ''' the header's ID, so the header must already have its ID set. The objects in the collection
    ''' are changed by this.
    ''' </summary>
    Public Shared Function SaveTaskExceptions(typTaskHeader As cls_TaskHeader, typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim sSQL As String = String.Empty
            With typTaskHeader
                For Each taskException As cls_TaskException In .TaskExceptions
                    taskException.TaskHeaderID = .ID
                    ' Statements are joined with line breaks into one batch, so three exceptions
                    ' send three INSERT statements in a single ExecSQL call.
                    sSQL = sSQL & clsTaskException.GetSQL_Insert_TaskException(taskException, typConnection) & vbNewLine
                Next
            End With

            ' An empty collection builds no SQL and counts as success without touching the
            ' database. A collection that is Nothing throws in the loop instead, and the method
            ' returns False.
            If sSQL = String.Empty Then
                bRet = True
            Else
                bRet = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If bRet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRet
    End Function

#Region "SQL"

    ''' <summary>
    ''' Builds the insert from the object's properties. ID is not in the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskException(ByVal typTaskException As cls_TaskException, ByVal typConnection As clsConnectionVars) As String
        'Purpose    : Return a string Sql Insert for TaskException
        'Accepts    :
        'Returns    : Sql insert statement
        'Revisions  : Developed     07-Aug-2024

        Dim sReturnString As String = "" 'string return values

        Try
            With typTaskException
                sReturnString = " INSERT INTO [TaskException] "
                sReturnString = sReturnString & " ( "
                sReturnString = sReturnString & "  [TaskHeaderID] "
                sReturnString = sReturnString & ", [FileLineNo] "
                sReturnString = sReturnString & ", [Exception] "
                sReturnString = sReturnString & " ) "
                sReturnString = sReturnString & " VALUES "
                sReturnString = sReturnString & " ( "
                ' Numeric values are appended as their text, so TaskHeaderID 12 and FileLineNo 40
                ' give "VALUES (  12, 40, ...".
                sReturnString = sReturnString & "  " & .TaskHeaderID
                sReturnString = sReturnString & ", " & .FileLineNo
                ' The exception text goes through the connector's Str2SQL before it is embedded.
                sReturnString = sReturnString & ", " & typConnection.dbcConnector.Str2SQL(.Exception)
                sReturnString = sReturnString & " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a call to LogCriticalError naming this method in place of
            ' the insert, so executing the result still runs a statement.
            sReturnString = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnString
    End Function
    ''' <summary>
    ''' Rewrites all three data columns of the row whose ID matches the object's ID, for example
    ''' ending in "WHERE [ID] = 57". The same failure fallback as the insert builder applies.
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskException(ByVal typTaskException As cls_TaskException, ByVal typConnection As clsConnectionVars) As String
        'Purpose    : Return a string Sql Update for TaskException
        'Accepts    :
        'Returns    : Sql update statement
        'Revisions  : Developed     07-Aug-2024

        Dim sReturnString As String = ""

        Try
            With typTaskException
                sReturnString = " UPDATE [TaskException] "
                sReturnString = sReturnString & " SET "
                sReturnString = sReturnString & "  [TaskHeaderID] = " & .TaskHeaderID
                sReturnString = sReturnString & ", [FileLineNo] = " & .FileLineNo
                sReturnString = sReturnString & ", [Exception] = " & typConnection.dbcConnector.Str2SQL(.Exception)
                sReturnString = sReturnString & " WHERE "
                sReturnString = sReturnString & " [ID] "
                sReturnString = sReturnString & " = "
                sReturnString = sReturnString & .ID
            End With
        Catch ex As Exception
            sReturnString = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnString
    End Function

    Public Shared Function GetSQL_Delete_TaskException(ByVal typTaskException As cls_TaskException, ByVal typConnection As clsConnectionVars) As String
        'Purpose    : Return a string Sql delete statement for TaskException
        'Accepts    :
        'Returns    : Sql delete statement
        'Revisions  : Developed     07-Aug-2024

        Dim sReturnString As String = ""

        Try
            ' Only the ID is used; the object's other properties are ignored.
            sReturnString = " DELETE [TaskException] "
            sReturnString = sReturnString & " WHERE "
            sReturnString = sReturnString & " [ID] = " & typTaskException.ID
        Catch ex As Exception
            sReturnString = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnString
    End Function

    ''' <summary>
    ''' sCondition is appended as given directly after the FROM clause, so it must carry its own
    ''' keyword, for example "WHERE [TaskHeaderID] = 12". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TaskException(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        'Purpose    : Returns a string Sql Select for TaskException
        'Accepts    : sCondition = clause appended to the select
        'Returns    : Sql select statement
        'Revisions  : Developed     07-Aug-2024

        Dim sReturnString As String = "" 'string return values

        Try
            sReturnString = " SELECT "
            sReturnString = sReturnString & "  [ID] "
            sReturnString = sReturnString & ", [TaskHeaderID] "
            sReturnString = sReturnString & ", [FileLineNo] "
            sReturnString = sReturnString & ", [Exception] "
            sReturnString = sReturnString & " FROM [TaskException] "
            sReturnString = sReturnString & sCondition
        Catch ex As Exception
            sReturnString = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnString
    End Function

#End Region

#Region "Functions"
    ''' <summary>
    ''' Wraps the ID into a WHERE clause and passes it to the string overload, so ID 57 becomes "
    ''' WHERE [ID] = 57".
    ''' </summary>
    Public Shared Function GetTaskException(ByVal lTaskExceptionID As Long, ByVal typConnection As clsConnectionVars) As cls_TaskException
        'Purpose    : Gets the Single Task Exception record for the ID passed to the function.
        '             Populates and returns a Task Exception Object.
        'Accepts    : lTaskExceptionID as long
        'Returns    : typTaskException as cls_TaskException
        'Revisions  : Developed     07-Aug-2024
        Dim typTaskException As New cls_TaskException

        Try
            typTaskException = GetTaskException(" WHERE [ID] = " & lTaskExceptionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskException
    End Function

    ''' <summary>
    ''' Only row 0 of the result is read. A clause matching several rows returns the first row in
    ''' the order the database gives, and no match returns a blank object.
    ''' </summary>
    Public Shared Function GetTaskException(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TaskException
        'Purpose    : Gets the Single Task Exception record for the search clause passed to the function.
        '             Populates and returns a Task Exception Object.
        'Accepts    : sSearchClause as string
        'Returns    : typTaskException as cls_TaskException
        'Revisions  : Developed     07-Aug-2024
        Dim typTaskException As New cls_TaskException

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TaskException(typConnection, sSearchClause)
            ' If GetDataSet fails, Populate_TaskException's emptiness check reports the connector
            ' error and the blank object comes back.
            typTaskException = Populate_TaskException(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskException
    End Function

#End Region

End Class
