' Reads and writes rows of the WMS_Department table through the connector held in a
' clsConnectionVars, and maps each row to a cls_WMS_Department. Every query starts from
' GetSQL_WMS_Department, whose column list is fixed and whose caller-supplied clause is appended
' verbatim; the resulting rows pass one at a time through Populate_WMS_Department. Inserts and
' updates build their statement with the GetSQL_ helpers and run it inside a transaction begun on
' the shared connector, then commit or roll back before returning. Errors are reported through the
' connection's handler rather than thrown, so callers receive a fallback value instead of an
' exception.
Option Strict On
Imports System.Text
Imports CommonLibrary
Imports ICS_Security
Imports EventLogs
Imports DBConnector.DBConnector
Imports DBConnector
Imports AdvancedTextBox
Imports VALROLIX_Library
Imports ICSGrid.ICSGrid
Imports CentralHandlerLibrary
Imports icsSync

''' <summary>
''' Implements iGetDetails only through the instance method GetDetails; every other member is Shared
''' and needs no instance.
''' </summary>
Public Class clsDepartment
    Implements iGetDetails

    ''' <summary>
    ''' Copies one result row into a new cls_WMS_Department. The row must contain every column that
    ''' GetSQL_WMS_Department selects. A missing column, or a DBNull in a numeric column, throws
    ''' inside the Try and is reported, and the partly filled object is still returned.
    ''' </summary>
    Public Shared Function Populate_WMS_Department(ByVal rowDepartment As DataRow, ByVal typConnection As clsConnectionVars) As cls_WMS_Department
        Dim typWMS_Department As New cls_WMS_Department
        Try
            With rowDepartment
                typWMS_Department.ID = CLng(.Item("ID"))
                typWMS_Department.Code = .Item("Code").ToString()
                typWMS_Department.Description = .Item("Description").ToString()
                typWMS_Department.ParentDepartmentID = CLng(.Item("ParentDepartmentID"))
                typWMS_Department.CanContainProductFlag = CInt(.Item("CanContainProductFlag"))
                ' The two dates may be DBNull in the row; in that case they keep the field's
                ' default Date value instead of failing the CDate conversion.
                If IsDBNull(.Item("DateCreated")) = False Then
                    typWMS_Department.DateCreated = CDate(.Item("DateCreated"))
                End If
                If IsDBNull(.Item("LastUpdated")) = False Then
                    typWMS_Department.LastUpdated = CDate(.Item("LastUpdated"))
                End If
                typWMS_Department.EnteredByID = CLng(.Item("EnteredByID"))
                typWMS_Department.LastUserID = CLng(.Item("LastUserID"))
                ' Active is stored as an integer and cast to the YesNoType enum; the cast does not
                ' check that the value is a defined member.
                typWMS_Department.Active = CType(CInt(.Item("Active")), DBConnector.YesNoType)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_Department
    End Function

    ''' <summary>
    ''' Saves changes to an existing department by running the UPDATE from
    ''' GetSQL_Update_WMS_Department inside its own transaction on the shared connector. Returns
    ''' True only when both the statement and the commit succeed; any other outcome rolls back and
    ''' reports the connector's stored exception.
    ''' </summary>
    Public Shared Function UpdateWMS_Department(ByVal typWMS_Department As cls_WMS_Department, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The transaction must be open before ExecTransaction, which runs the statement within
            ' it.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_WMS_Department(typWMS_Department, typConnection)
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commit is attempted only after a successful execution, and its own result replaces
            ' the flag, so a failed commit also leads into the rollback below.
            If bSuccessful = True Then bSuccessful = typConnection.dbcConnector.CommitTransaction()
            If bSuccessful = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Without this rollback, an exception thrown after BeginTransaction would leave the
            ' transaction open on the shared connector.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccessful
    End Function

    ''' <summary>
    ''' Adds a new department the same way UpdateWMS_Department saves one, using the INSERT from
    ''' GetSQL_Insert_WMS_Department. The object's ID field is neither sent nor read back after the
    ''' insert.
    ''' </summary>
    Public Shared Function InsertWMS_Department(ByVal typWMS_Department As cls_WMS_Department, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_WMS_Department(typWMS_Department, typConnection)
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccessful = True Then bSuccessful = typConnection.dbcConnector.CommitTransaction()
            If bSuccessful = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored exception once it has been reported;
                ' UpdateWMS_Department does not do this step.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccessful
    End Function

    ''' <summary>
    ''' Builds the INSERT text for one department. Code and Description pass through Str2SQL before
    ''' being placed in the statement, while the numeric fields and Active are concatenated
    ''' directly. ID is left out of the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_Department(ByVal typWMS_Department As cls_WMS_Department, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typWMS_Department
                strSQL = " INSERT INTO [WMS_Department] "
                strSQL += " ( "
                strSQL += "  [Code] "
                strSQL += ", [Description] "
                strSQL += ", [ParentDepartmentID] "
                strSQL += ", [CanContainProductFlag] "
                strSQL += ", [DateCreated] "
                strSQL += ", [LastUpdated] "
                strSQL += ", [EnteredByID] "
                strSQL += ", [LastUserID] "
                strSQL += ", [Active] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                strSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL += ", " & .ParentDepartmentID
                strSQL += ", " & .CanContainProductFlag
                ' Both timestamps come from the database server's getdate(), so the object's
                ' DateCreated and LastUpdated values are ignored here.
                strSQL += ", getdate() "
                strSQL += ", getdate() "
                strSQL += ", " & .EnteredByID
                strSQL += ", " & .LastUserID
                strSQL += ", " & .Active
                strSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a statement that runs the LogCriticalError procedure with
            ' this method's name, e.g. EXEC LogCriticalError 'GetSQL_Insert_WMS_Department',
            ' rather than a partial INSERT.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE for the row whose ID equals the object's ID. DateCreated and EnteredByID
    ''' are not in the SET list, so the creation details stay as inserted, while LastUpdated is
    ''' reset to server time. For ID 12 the statement ends in WHERE [ID] = 12. An object never
    ''' loaded from the table keeps ID 0 and targets only a row whose ID is 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_Department(ByVal typWMS_Department As cls_WMS_Department, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typWMS_Department
                strSQL = " UPDATE [WMS_Department] "
                strSQL += " SET "
                strSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL += ", [ParentDepartmentID] = " & .ParentDepartmentID
                strSQL += ", [CanContainProductFlag] = " & .CanContainProductFlag
                strSQL += ", [LastUpdated] = getdate() "
                strSQL += ", [LastUserID] = " & .LastUserID
                strSQL += ", [Active] = " & .Active
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL += CStr(.ID)
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the object's ID; no method in this class executes it, so the
    ''' caller decides how and within which transaction it runs.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_Department(ByVal typWMS_Department As cls_WMS_Department, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [WMS_Department] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typWMS_Department.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Produces the base SELECT that every reader in this class uses. sCondition is appended
    ''' unchanged right after the FROM clause, so it must be a complete clause such as WHERE or
    ''' ORDER BY. The trailing space after [WMS_Department] keeps a condition without a leading
    ''' space valid. With the default empty condition every row is selected, in no specified order.
    ''' </summary>
    Public Shared Function GetSQL_WMS_Department(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [Code] "
            strSQL += ", [Description] "
            strSQL += ", [ParentDepartmentID] "
            strSQL += ", [CanContainProductFlag] "
            strSQL += ", [DateCreated] "
            strSQL += ", [LastUpdated] "
            strSQL += ", [EnteredByID] "
            strSQL += ", [LastUserID] "
            strSQL += ", [Active] "
            strSQL += " FROM [WMS_Department] "
            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Looks up a department by ID by turning the ID into a WHERE clause for the string overload;
    ''' for ID 7 that clause is " WHERE [ID] = 7". If no row matches, the result is a new object
    ''' with default fields and ID 0.
    ''' </summary>
    Public Shared Function GetWMS_Department(ByVal lWMS_DepartmentID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_Department
        Dim typWMS_Department As New cls_WMS_Department
        Try
            typWMS_Department = GetWMS_Department(" WHERE [ID] = " & lWMS_DepartmentID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_Department
    End Function

    ''' <summary>
    ''' Runs the base SELECT with the given clause and maps only the first row. A clause that
    ''' matches several rows therefore returns whichever row the database lists first.
    ''' </summary>
    Public Shared Function GetWMS_Department(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_Department
        Dim typWMS_Department As New cls_WMS_Department
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_WMS_Department(typConnection, sSearchClause)
            Dim dataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' No rows: the freshly constructed object is returned unchanged.
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    typWMS_Department = Populate_WMS_Department(dataSet.Tables(0).Rows(0), typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_Department
    End Function

    ''' <summary>
    ''' Loads every department, or only those with Active = 1, ordered by ID. For bActiveOnly = True
    ''' the appended clause is "WHERE Active = 1 ORDER BY WMS_Department.ID ". An empty table or a
    ''' query error gives an empty list. An exception part way through the loop returns the rows
    ''' mapped so far.
    ''' </summary>
    Public Shared Function GetAllDepartments(bActiveOnly As Boolean, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_Department)
        Dim lstDepartments As New List(Of cls_WMS_Department)
        Try
            Dim strSQL As String = ""
            Dim sCondition As String = ""

            If bActiveOnly = True Then
                sCondition = "WHERE Active = 1"
            End If
            sCondition += " ORDER BY WMS_Department.ID "
            strSQL = GetSQL_WMS_Department(typConnection, sCondition)

            Dim dataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim Department As cls_WMS_Department
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    For Each rowDepartment As DataRow In dataSet.Tables(0).Rows
                        Department = Populate_WMS_Department(rowDepartment, typConnection)
                        lstDepartments.Add(Department)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstDepartments
    End Function

    ''' <summary>
    ''' Reports whether a department other than lExceptID already uses the given Code. Passing the
    ''' edited record's ID as lExceptID keeps that record from matching itself; the default 0
    ''' excludes only a row with ID 0. A query error also yields False, the same result as "not
    ''' found".
    ''' </summary>
    Public Shared Function IsExist_WMS_Department(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_WMS_Department(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only when an exception skips the returns inside the Select Case.
        Return bReturn
    End Function

    ''' <summary>
    ''' Implements iGetDetails by handing the WMS_Department table, with its Code and Description
    ''' columns, to the shared clsCommonFunctions.GetDetail. It passes the ByRef lID, sCode and
    ''' sDescription and the eSearch choice straight through and returns that call's result.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "WMS_Department", "Code", "Description", False, "", chlHandler, "")
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the given department together with every department below it at any depth, using a
    ''' recursive common table expression. The anchor selects the parent row itself, and each
    ''' recursive step adds rows whose ParentDepartmentID matches an ID already found. With 1 as
    ''' parent of 4 and 5, and 4 as parent of 9, passing 1 returns 1, 4, 5 and 9. An unknown ID
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function FindAllChildDepartments(lParentDepartmentID As Long, typConnection As clsConnectionVars) As List(Of cls_WMS_Department)
        Dim lstDepts As New List(Of cls_WMS_Department)
        Try
            Dim sdb As New StringBuilder
            sdb.AppendLine("DECLARE @ParentID AS Bigint ")
            sdb.AppendLine("SET @ParentID = " & lParentDepartmentID)
            ' The leading semicolon ends the SET statement, because WITH must begin a new
            ' statement in T-SQL.
            sdb.AppendLine(";WITH Children")
            sdb.AppendLine("AS (SELECT ParentDepartment.ID, ParentDepartment.Code, ParentDepartment.Description")
            sdb.AppendLine(" FROM WMS_Department AS ParentDepartment ")
            sdb.AppendLine(" WHERE ParentDepartment.ID = " & lParentDepartmentID)
            sdb.AppendLine("UNION ALL")
            sdb.AppendLine("SELECT ChildDepartment.ID, ChildDepartment.Code, ChildDepartment.Description")
            sdb.AppendLine(" FROM WMS_Department AS ChildDepartment ")
            ' If ParentDepartmentID links form a cycle, this join keeps producing rows until SQL
            ' Server stops the query at its recursion limit, and the query fails.
            sdb.AppendLine(" INNER JOIN Children ON ChildDepartment.ParentDepartmentID = Children.ID)")
            sdb.AppendLine("SELECT * FROM Children")
            Dim dataSet As DataSet = typConnection.dbcConnector.GetDataSet(sdb.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    ' Only ID, Code and Description are selected, so the other fields of each
                    ' object keep their defaults. Active is not filtered, so inactive departments
                    ' are included.
                    Dim typDepartment As cls_WMS_Department
                    For Each rowDepartment As DataRow In dataSet.Tables(0).Rows
                        typDepartment = New cls_WMS_Department
                        typDepartment.ID = CLng(rowDepartment.Item("ID"))
                        typDepartment.Code = rowDepartment.Item("Code").ToString
                        typDepartment.Description = rowDepartment.Item("Description").ToString
                        lstDepts.Add(typDepartment)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstDepts
    End Function
    ''' <summary>
    ''' Runs the same hierarchy walk as FindAllChildDepartments but selects IDs only. The parent's
    ''' own ID is included, so the list has at least one entry whenever that ID exists.
    ''' </summary>
    Public Shared Function FindAllChildDepartmentIDs(lParentDepartmentID As Long, typConnection As clsConnectionVars) As List(Of Long)
        Dim lstDeptIDs As New List(Of Long)
        Try
            Dim sdb As New StringBuilder
            sdb.AppendLine("DECLARE @ParentID AS Bigint ")
            sdb.AppendLine("SET @ParentID = " & lParentDepartmentID)
            sdb.AppendLine(";WITH Children")
            sdb.AppendLine("AS (SELECT ParentDepartment.ID")
            sdb.AppendLine(" FROM WMS_Department AS ParentDepartment ")
            sdb.AppendLine(" WHERE ParentDepartment.ID = " & lParentDepartmentID)
            sdb.AppendLine("UNION ALL")
            sdb.AppendLine("SELECT ChildDepartment.ID")
            sdb.AppendLine(" FROM WMS_Department AS ChildDepartment ")
            sdb.AppendLine(" INNER JOIN Children ON ChildDepartment.ParentDepartmentID = Children.ID)")
            sdb.AppendLine("SELECT * FROM Children")
            Dim dataSet As DataSet = typConnection.dbcConnector.GetDataSet(sdb.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    For Each rowDepartment As DataRow In dataSet.Tables(0).Rows
                        lstDeptIDs.Add(CLng(rowDepartment.Item("ID")))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstDeptIDs
    End Function
End Class
