' Data access for CRM categories: builds SQL text for the CRM_Category table, runs it through the
' connector held in clsConnectionVars, and maps result rows onto cls_CRM_Category objects. Lookups
' build a SELECT, fetch a dataset and hand it to Populate_CRM_Category. Insert and Update wrap the
' master statement and the function-group child statements from clsCRM_Category_FunctionGroup in
' one connector transaction, which must be begun, executed, then committed or rolled back, in that
' order. Errors go to the handler in the connection object instead of being thrown, so methods
' signal failure by returning a default object, False or an empty string.
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports DBConnector
Imports CommonLibrary
Imports AdvancedTextBox

''' <summary>
''' Holds no state of its own; every member except GetDetails is Shared, and GetDetails is an
''' instance method because iGetDetails requires one.
''' </summary>
Public Class clsCRM_Category
#Region " Implements "
    Implements iGetDetails
#End Region

#Region " Data Population "
    ''' <summary>
    ''' Maps one dataset row onto a new cls_CRM_Category; lRow selects the row in the first table,
    ''' so the default of 0 takes the first match when a query returns several.
    ''' </summary>
    Public Shared Function Populate_CRM_Category(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_CRM_Category
        Dim typCRM_Category As New cls_CRM_Category

        Try
            'Check that the row exists in the dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Try
                Case TrueFalseErrorType.True
                    'no rows, exit silently
                    Exit Try
                Case TrueFalseErrorType.False
                    'Populate the object details
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typCRM_Category.ID = CLng(.Item("ID"))
                        typCRM_Category.Code = .Item("Code").ToString
                        typCRM_Category.Description = .Item("Description").ToString
                        typCRM_Category.Active = CType(.Item("Active"), YesNoType)
                        ' LastUpdated is the only column checked for DBNull; when it is null the
                        ' object keeps its default date.
                        If Not IsDBNull(.Item("LastUpdated")) Then typCRM_Category.LastUpdated = CDate(.Item("LastUpdated"))
                        ' CLng throws on DBNull, so a null LastUpdatedBy lands in the Catch and
                        ' the caller gets an object filled only up to this field.
                        typCRM_Category.LastUpdatedBy = CLng(.Item("LastUpdatedBy"))
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Callers cannot tell a failed or empty read from a real row except by the fields still
        ' holding their defaults.
        Return typCRM_Category

    End Function

#End Region

#Region " UPDATE "
    ''' <summary>
    ''' Saves an existing category and replaces all its function-group links, sending the master
    ''' UPDATE, a delete of every child row, and one INSERT per child as a single newline-separated
    ''' batch in one ExecTransaction call. For example, a category with two function groups sends
    ''' four statements, and either all of them commit or the transaction is rolled back.
    ''' </summary>
    Public Shared Function UpdateCRM_Category(ByVal typCRM_Category As cls_CRM_Category, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bTransaction As Boolean = False
        Try
            'init vars
            Dim sSQL_Update As String = ""
            'start the transaction
            bTransaction = typConnection.dbcConnector.BeginTransaction
            'if the transaction did not start then leave
            If Not bTransaction Then Return False

            'update the master record
            sSQL_Update = GetSQL_Update_CRM_Category(typCRM_Category, typConnection)
            'if the master record did not validate then leave
            If sSQL_Update = "" Then
                ' An empty string means GetSQL_Update_CRM_Category rejected the data and already
                ' reported it, so only the open transaction needs undoing.
                typConnection.dbcConnector.RollbackTransaction()
                Return False
            End If
            ' The newline keeps the next statement separate from the master UPDATE within the
            ' batch.
            sSQL_Update &= vbNewLine

            'update the child records
            With typCRM_Category
                'remove all child records
                sSQL_Update &= clsCRM_Category_FunctionGroup.GetSQL_Delete_CRM_Category_FunctionGroup(.ID, typConnection) & vbNewLine

                'add the child records
                For i As Integer = 0 To .FunctionGroup.Count - 1
                    ' Children may carry a stale or zero key, so each is stamped with the parent
                    ' ID before its INSERT text is built.
                    .FunctionGroup(i).CRM_CategoryID = .ID 'set the child key
                    sSQL_Update &= clsCRM_Category_FunctionGroup.GetSQL_Insert_CRM_Category_FunctionGroup(typCRM_Category.FunctionGroup(i), typConnection) & vbNewLine
                Next

            End With
            'if the transaction passed successfully then update
            bTransaction = typConnection.dbcConnector.ExecTransaction(sSQL_Update)
            'if the transaction did not occur or was not successful then rollback
            If bTransaction Then
                'commit the transaction
                bTransaction = typConnection.dbcConnector.CommitTransaction
            End If
            ' Reached when either the batch or the commit failed; the connector's last error is
            ' reported after the rollback.
            If Not bTransaction Then
                'failure
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
            ' If an exception is caught instead, the function ends without a Return and so yields
            ' False.
            Return bTransaction
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region " INSERT "

    ''' <summary>
    ''' Creates a category and its function-group links in one transaction, in two steps: the master
    ''' INSERT runs alone first because the children need the identity value it generates.
    ''' </summary>
    Public Shared Function InsertCRM_Category(ByVal typCRM_Category As cls_CRM_Category, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bTransaction As Boolean = False
        Try
            'init vars
            Dim sSQL_Insert As String = ""
            'start the transaction
            bTransaction = typConnection.dbcConnector.BeginTransaction
            'if the transaction did not start then leave
            If Not bTransaction Then Return False

            'insert the master record
            sSQL_Insert = GetSQL_Insert_CRM_Category(typCRM_Category, typConnection)
            'if the transaction passed successfully then insert children
            bTransaction = typConnection.dbcConnector.ExecTransaction(sSQL_Insert)
            ' Identity is read right after the master insert, before any other statement runs on
            ' the connector, so it refers to the new CRM_Category row.
            If bTransaction Then
                'store the identity value
                typCRM_Category.ID = typConnection.dbcConnector.Identity
                'insert the child records
                sSQL_Insert = ""
                With typCRM_Category
                    For i As Integer = 0 To .FunctionGroup.Count - 1
                        ' The new identity becomes each child's foreign key before the child
                        ' INSERT text is built.
                        .FunctionGroup(i).CRM_CategoryID = .ID 'set the child key
                        sSQL_Insert &= clsCRM_Category_FunctionGroup.GetSQL_Insert_CRM_Category_FunctionGroup(typCRM_Category.FunctionGroup(i), typConnection)
                    Next
                End With
                ' With no children the second execution is skipped and bTransaction keeps the True
                ' from the master insert, so the commit below still runs.
                If sSQL_Insert <> "" Then bTransaction = typConnection.dbcConnector.ExecTransaction(sSQL_Insert)
            End If
            'if the transaction did not occur or was not successful then rollback
            If bTransaction Then
                'commit the transaction
                bTransaction = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bTransaction Then
                'failure
                typConnection.dbcConnector.RollbackTransaction()
                ' A failure in the master insert, the child inserts or the commit all end here,
                ' undoing the master row as well.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
            Return bTransaction
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region " SQL - INSERT "
    ''' <summary>
    ''' Returns an INSERT statement, or an empty string after reporting a validation failure; the
    ''' caller executes it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CRM_Category(ByVal typCRM_Category As cls_CRM_Category, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL_Insert As String = ""
        Try
            With typCRM_Category
                'validate
                If .Code = "" Then
                    ' Code and Description are the only fields validated; an empty value returns
                    ' the empty sSQL_Insert.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL_Insert
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL_Insert
                End If
                'prepare the sql
                sSQL_Insert = " INSERT INTO [CRM_Category] "
                sSQL_Insert &= " ( "
                sSQL_Insert &= "  [Code] "
                sSQL_Insert &= ", [Description] "
                sSQL_Insert &= ", [Active] "
                sSQL_Insert &= ", [LastUpdated] "
                sSQL_Insert &= ", [LastUpdatedBy] "
                sSQL_Insert &= " ) "
                sSQL_Insert &= " VALUES "
                sSQL_Insert &= " ( "
                ' Str2SQL prepares the text values for embedding in the statement, while numeric
                ' fields are concatenated directly.
                sSQL_Insert &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL_Insert &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' Active is a YesNoType enum, so its underlying numeric value is what is written
                ' into the statement.
                sSQL_Insert &= ", " & .Active
                ' The timestamp comes from the database server's getdate(), not from the object's
                ' LastUpdated, and no ID column is listed so the database assigns it.
                sSQL_Insert &= ", getdate() "
                sSQL_Insert &= ", " & .LastUpdatedBy
                sSQL_Insert &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the returned text becomes a call to LogCriticalError named after
            ' this method, so a caller that executes it anyway runs that procedure instead of a
            ' partial INSERT.
            sSQL_Insert = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL_Insert
    End Function
#End Region

#Region " SQL - UPDATE "
    ''' <summary>
    ''' Same validation and error text as the insert builder, producing an UPDATE keyed on the
    ''' object's ID; an ID matching no row yields a statement that changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_CRM_Category(ByVal typCRM_Category As cls_CRM_Category, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL_Update As String = ""
        Try
            With typCRM_Category
                'validate
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL_Update
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL_Update
                End If
                'prepare the sql
                sSQL_Update = " UPDATE [CRM_Category] "
                sSQL_Update &= " SET "
                sSQL_Update &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL_Update &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL_Update &= ", [Active] = " & .Active
                ' LastUpdated is reset to the server time on every update, whatever the object
                ' holds.
                sSQL_Update &= ", [LastUpdated] = getdate() "
                sSQL_Update &= ", [LastUpdatedBy] = " & .LastUpdatedBy
                sSQL_Update &= " WHERE "
                sSQL_Update &= " [ID] "
                sSQL_Update &= " = "
                ' The Long ID is appended as a number, e.g. ID 42 ends the statement with "[ID] =
                ' 42".
                sSQL_Update &= .ID
            End With
        Catch ex As Exception
            sSQL_Update = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL_Update
    End Function
#End Region

#Region " SQL - DELETE "
    ''' <summary>
    ''' Builds a DELETE for the master row by ID only; the string is returned, not executed, and no
    ''' function-group rows are included.
    ''' </summary>
    Public Shared Function GetSQL_Delete_CRM_Category(ByVal typCRM_Category As cls_CRM_Category, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL_Delete As String = ""
        Try
            sSQL_Delete = " DELETE [CRM_Category] "
            sSQL_Delete &= " WHERE "
            sSQL_Delete &= " [ID] = " & typCRM_Category.ID
        Catch ex As Exception
            sSQL_Delete = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL_Delete
    End Function
#End Region

#Region " SQL - SELECT "
    ''' <summary>
    ''' Builds the standard column list for CRM_Category; Populate_CRM_Category reads these same
    ''' column names.
    ''' </summary>
    Public Shared Function GetSQL_CRM_Category(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL_Select As String = ""
        Try
            sSQL_Select = " SELECT "
                sSQL_Select &= "  [ID] "
                sSQL_Select &= ", [Code] "
                sSQL_Select &= ", [Description] "
                sSQL_Select &= ", [Active] "
                sSQL_Select &= ", [LastUpdated] "
                sSQL_Select &= ", [LastUpdatedBy] "
                sSQL_Select &= " FROM [CRM_Category] "
            ' sCondition is appended verbatim right after the table name, so it must start with a
            ' space and its own WHERE, e.g. " WHERE [ID] = 5"; an empty condition selects every
            ' row.
            sSQL_Select &= sCondition
        Catch ex As Exception
            sSQL_Select = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL_Select
    End Function
#End Region

#Region " METHODS "
    Public Shared Function GetCRM_Category(ByVal lCRM_CategoryID As Long, ByVal typConnection As clsConnectionVars) As cls_CRM_Category
        Dim typCRM_Category As New cls_CRM_Category
        Try
            ' Turns the ID into a WHERE clause and delegates to the String overload, chosen here
            ' because the argument is a String.
            typCRM_Category = clsCRM_Category.GetCRM_Category(" WHERE [ID] = " & lCRM_CategoryID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCRM_Category
    End Function

    ''' <summary>
    ''' Runs the built SELECT and maps its first row; with no match the caller gets a new, unfilled
    ''' cls_CRM_Category.
    ''' </summary>
    Public Shared Function GetCRM_Category(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CRM_Category
        Dim typCRM_Category As New cls_CRM_Category
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CRM_Category(sSearchClause, typConnection)
            typCRM_Category = clsCRM_Category.Populate_CRM_Category(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCRM_Category
    End Function

    ''' <summary>
    ''' Returns True when another row already uses sCode, excluding the row whose ID is lExceptID so
    ''' a record being edited does not clash with itself; an lExceptID matching no row checks
    ''' against all rows.
    ''' </summary>
    Public Shared Function IsExist_CRM_Category(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim dtsCRM_Category As DataSet
            Dim sSQL As String = ""
            ' For sCode "ABC" and lExceptID 7, the condition becomes a match on Code 'ABC' with
            ' [ID] <> 7 (quoting as produced by Str2SQL).
            sSQL = GetSQL_CRM_Category(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection)
            dtsCRM_Category = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCRM_Category)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Try
                ' A database error also reaches here with bResult still False, so an error reads
                ' the same as no duplicate.
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.False
                    bResult = True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

#End Region

#Region " iGetDetails Methods "
    ''' <summary>
    ''' Resolves one category for a lookup box from an ID, code or description, limited to
    ''' categories visible to the handler's user, and on success writes the ID, code and description
    ''' back through the ByRef parameters.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, _
                                ByRef sCode As String, _
                                ByRef sDescription As String, _
                                ByVal sSearch1 As String, _
                                ByVal sSearch2 As String, _
                                ByVal eSearch As AdvancedTextBox.eSearchField, _
                                ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""

            sSQL &= " DECLARE @UserID AS BIGINT " & vbNewLine
            ' The user ID is declared once as @UserID so every branch of the union can reuse it.
            sSQL &= " SET @UserID = " & chlHandler.UserID & vbNewLine
            sSQL &= " SELECT " & vbNewLine
            sSQL &= " 	* " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= " ( " & vbNewLine
            sSQL &= " 	SELECT    " & vbNewLine
            sSQL &= " 		 Category.ID " & vbNewLine
            sSQL &= " 		,Category.Code " & vbNewLine
            sSQL &= " 		,Category.Description " & vbNewLine
            sSQL &= " 	FROM CRM_Category Category " & vbNewLine
            ' First branch: categories linked to a function group that one of the user's user
            ' groups holds, via the three inner joins; GROUP BY removes repeats when several
            ' groups grant the same category.
            sSQL &= " 	INNER JOIN CRM_Category_FunctionGroup Category_FunctionGroup ON Category.ID = Category_FunctionGroup.CRM_CategoryID " & vbNewLine
            sSQL &= " 	INNER JOIN UserGroup_FunctionGroup ON Category_FunctionGroup.FunctionGroupID = UserGroup_FunctionGroup.FunctionGroupID  " & vbNewLine
            sSQL &= " 	INNER JOIN User_UserGroup ON (UserGroup_FunctionGroup.UserGroupID = User_UserGroup.UserGroupID AND User_UserGroup.UserID = @UserID) " & vbNewLine
            sSQL &= " 	GROUP BY Category.ID, Category.Code, Category.Description" & vbNewLine
            sSQL &= " 	UNION  " & vbNewLine
            sSQL &= " 	SELECT    " & vbNewLine
            sSQL &= " 		 Category.ID " & vbNewLine
            sSQL &= " 		,Category.Code " & vbNewLine
            sSQL &= " 		,Category.Description " & vbNewLine
            sSQL &= " 	FROM CRM_Category Category " & vbNewLine
            ' Second branch: categories with no function-group links at all, found by the LEFT
            ' JOIN producing a null child ID, are visible to every user.
            sSQL &= " 	LEFT JOIN CRM_Category_FunctionGroup Category_FunctionGroup ON Category.ID = Category_FunctionGroup.CRM_CategoryID " & vbNewLine
            sSQL &= " 	WHERE Category_FunctionGroup.ID IS NULL " & vbNewLine
            sSQL &= " 	GROUP BY Category.ID, Category.Code, Category.Description " & vbNewLine
            ' Super users get a third branch listing every category, but it returns rows only when
            ' their User row has CountryID = -1.
            If chlHandler.SecurityObject.IsSuperUser Then
                sSQL &= " 	UNION  " & vbNewLine
                sSQL &= " 	SELECT    " & vbNewLine
                sSQL &= " 		 Category.ID " & vbNewLine
                sSQL &= " 		,Category.Code " & vbNewLine
                sSQL &= " 		,Category.Description " & vbNewLine
                sSQL &= " 	FROM CRM_Category Category " & vbNewLine
                sSQL &= " 	WHERE EXISTS (SELECT TOP 1 ID FROM [User] WHERE ID = @UserID AND CountryID = -1) " & vbNewLine
            End If
            ' Wrapping the union as a derived table lets the search filter below apply to the
            ' combined, de-duplicated rows.
            sSQL &= " ) AS CRM_Category " & vbNewLine

            Dim dsList As DataSet
            ' eSearch picks the one field to match; an ID search uses lID and ignores sCode and
            ' sDescription.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [ID] = " & lID
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If
            dsList = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsList)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' More than one match counts as a failure, e.g. two visible categories sharing
                    ' a description, so the ByRef values are left untouched.
                    If dsList.Tables(0).Rows.Count() > 1 Then Return False
                    ' Only an exact single match overwrites the caller's values, so a lookup by
                    ' code also fills in the stored description and ID.
                    sCode = dsList.Tables(0).Rows(0)("Code").ToString
                    sDescription = dsList.Tables(0).Rows(0)("Description").ToString
                    lID = CLng(dsList.Tables(0).Rows(0)("ID"))
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, since every DatasetIsEmpty outcome returns above.
        Return False
    End Function
#End Region

End Class
