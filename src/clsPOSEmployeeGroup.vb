' Maps rows of the POSEmployeeGroup table to cls_POSEmployeeGroup objects and builds that table's
' SELECT, INSERT, UPDATE and DELETE statements as plain strings. Reads go from GetPOSEmployeeGroup
' or GetPOSEmployeeGroups to GetSQL_POSEmployeeGroup, then dbcConnector.GetDataSet, then the
' matching Populate method. Inserts and updates build their statement and run it inside a
' transaction on the same connector. All shared state lives in the passed clsConnectionVars:
' dbcConnector runs SQL and holds the last error, and chlHandler reports failures. Every method
' catches its exceptions, reports them and returns a default such as a new entity, a list, False
' or a fallback SQL string.
Option Explicit On
Option Infer Off
Imports DBConnector

Public Class clsPOSEmployeeGroup
    ''' <summary>
    ''' Reads only the row at iRow of the first table. On an error or an empty dataset it returns a
    ''' new entity with default field values. If iRow is past the last row, the exception is
    ''' reported before any field is set.
    ''' </summary>
    Public Shared Function Populate_POSEmployeeGroup(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSEmployeeGroup

        Dim typEntity As New cls_POSEmployeeGroup
        Try
            ' The Error case reports the exception stored on the connector rather than throwing.
            ' The True case leaves the entity at its defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)        ' Check if Dataset is Empty
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
                    ' empty dataset
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' ID, Active and NotLoggedInGroup are converted implicitly from Object
                        ' because Option Strict is not on, so a DBNull in these columns throws.
                        ' The exception is reported and the partly filled entity is returned. Name
                        ' and Description use ToString, so a DBNull there becomes an empty string.
                        typEntity.ID = .Item("ID")
                        typEntity.Name = .Item("Name").ToString()
                        typEntity.Description = .Item("Description").ToString()
                        typEntity.Active = .Item("Active")
                        typEntity.NotLoggedInGroup = .Item("NotLoggedInGroup")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typEntity

    End Function

    ''' <summary>
    ''' Applies the same column mapping as Populate_POSEmployeeGroup to every row. If a row fails,
    ''' the loop stops and the rows added so far are returned.
    ''' </summary>
    Public Shared Function Populate_POSEmployeeGroups(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_POSEmployeeGroup)
        Dim cCollection As New List(Of cls_POSEmployeeGroup)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)        ' Check if Dataset is Empty
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
                    ' empty dataset
                Case TrueFalseErrorType.False
                    For Each oRow As DataRow In dtsDataset.Tables(0).Rows
                        With oRow
                            Dim typEntity As New cls_POSEmployeeGroup
                            typEntity.ID = .Item("ID")
                            typEntity.Name = .Item("Name").ToString()
                            typEntity.Description = .Item("Description").ToString()
                            typEntity.Active = .Item("Active")
                            typEntity.NotLoggedInGroup = .Item("NotLoggedInGroup")
                            cCollection.Add(typEntity)
                        End With
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return cCollection
    End Function

    ''' <summary>
    ''' Returns True only when both the statement and the commit succeed. The commit result
    ''' overwrites the flag, so a failed commit also leads to the rollback and error report below.
    ''' </summary>
    Public Shared Function UpdatePOSEmployeeGroup(ByVal typPOSEmployeeGroup As cls_POSEmployeeGroup, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsUpdated As Boolean = False
        Try
            Dim sSQL As String
            sSQL = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_POSEmployeeGroup(typPOSEmployeeGroup, typConnection)
            bIsUpdated = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bIsUpdated Then
                bIsUpdated = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bIsUpdated Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            ' Rolls back on any exception, including one thrown by BeginTransaction or by building
            ' the SQL.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bIsUpdated
    End Function

    ''' <summary>
    ''' Follows the same begin, execute, commit order as UpdatePOSEmployeeGroup.
    ''' </summary>
    Public Shared Function InsertPOSEmployeeGroup(ByVal typPOSEmployeeGroup As cls_POSEmployeeGroup, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsInserted As Boolean = False
        Try
            Dim sSQL As String
            sSQL = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_POSEmployeeGroup(typPOSEmployeeGroup, typConnection)
            bIsInserted = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bIsInserted Then ' Commit inner transaction
                bIsInserted = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bIsInserted Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' Runs after the stored error has been passed to the handler, so it is reported
                ' before it is cleared.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bIsInserted
    End Function

    ''' <summary>
    ''' ID is not written; the statement lists only Name, Description, Active and NotLoggedInGroup.
    ''' The two text values go through Str2SQL. The booleans are concatenated as their VB string
    ''' form, so Active = True adds ", True".
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSEmployeeGroup(ByVal typPOSEmployeeGroup As cls_POSEmployeeGroup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSEmployeeGroup
                sSQL = " INSERT INTO [POSEmployeeGroup] "
                sSQL &= " ( "
                sSQL &= "  [Name] "
                sSQL &= ", [Description] "
                sSQL &= ", [Active] "
                sSQL &= ", [NotLoggedInGroup] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .Active
                sSQL &= ", " & .NotLoggedInGroup
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' If building fails, the caller still gets a runnable string. Here that string is EXEC
            ' LogCriticalError 'GetSQL_Insert_POSEmployeeGroup', taken from the current method's
            ' name.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Targets one row by ID. For an entity with ID 12, the statement ends with " WHERE  [ID]  =
    ''' 12", and the four other columns are set the same way as in the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSEmployeeGroup(ByVal typPOSEmployeeGroup As cls_POSEmployeeGroup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSEmployeeGroup
                sSQL = " UPDATE [POSEmployeeGroup] "
                sSQL &= " SET "
                sSQL &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [NotLoggedInGroup] = " & .NotLoggedInGroup
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= "" & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the statement; no method in this class runs it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSEmployeeGroup(ByVal typPOSEmployeeGroup As cls_POSEmployeeGroup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
        Try
            sSQL = " DELETE [POSEmployeeGroup] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPOSEmployeeGroup.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended as given right after FROM, so it needs its own leading space and
    ''' keyword, for example " WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_POSEmployeeGroup(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String
        sSQL = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Name] "
            sSQL &= ", [Description] "
            sSQL &= ", [Active] "
            sSQL &= ", [NotLoggedInGroup] "
            sSQL &= " FROM [POSEmployeeGroup] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' This overload takes a Long ID and turns it into a condition for the String overload. For ID
    ''' 7, it passes " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetPOSEmployeeGroup(ByVal lPOSEmployeeGroupID As Long, ByVal typConnection As clsConnectionVars) As cls_POSEmployeeGroup
        Dim typPOSEmployeeGroup As New cls_POSEmployeeGroup
        Try
            typPOSEmployeeGroup = GetPOSEmployeeGroup(" WHERE [ID] = " & lPOSEmployeeGroupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typPOSEmployeeGroup
    End Function

    ''' <summary>
    ''' When the condition matches several rows, only the first row is used, because
    ''' Populate_POSEmployeeGroup is called with the default iRow of 0.
    ''' </summary>
    Public Shared Function GetPOSEmployeeGroup(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSEmployeeGroup
        Dim typPOSEmployeeGroup As New cls_POSEmployeeGroup
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSEmployeeGroup(typConnection, sSearchClause)
            typPOSEmployeeGroup = Populate_POSEmployeeGroup(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typPOSEmployeeGroup
    End Function

    ''' <summary>
    ''' Same query path as GetPOSEmployeeGroup, but it returns one entity per matching row.
    ''' </summary>
    Public Shared Function GetPOSEmployeeGroups(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSEmployeeGroup)
        Dim lsPOSEmployeeGroups As New List(Of cls_POSEmployeeGroup)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSEmployeeGroup(typConnection, sSearchClause)
            lsPOSEmployeeGroups = Populate_POSEmployeeGroups(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lsPOSEmployeeGroups
    End Function

    ''' <summary>
    ''' Checks whether a row other than lExceptID already has this Name. When renaming group 4 to a
    ''' new name, pass 4 as lExceptID so the group's own row is not counted.
    ''' </summary>
    Public Shared Function IsExist_POSEmployeeGroup(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bIsExist As Boolean = False
        Try
            Dim sSQL As String = ""
            ' sCode goes through Str2SQL, but lExceptID is concatenated directly as a number.
            sSQL = GetSQL_POSEmployeeGroup(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)

            Dim dsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    ' A lookup error is reported and treated as "does not exist".
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' Reached only when an exception was caught, since every Select Case branch returns
        ' directly.
        Return bIsExist
    End Function

End Class
