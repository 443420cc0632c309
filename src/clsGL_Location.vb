' Reads and writes GL location records by building SQL text and running it through the connector
' and handler held in a clsConnectionVars. Every read goes through GetSQL_FMS_GL_Location: it
' left-joins each base row to its text row for the current language, inside a derived table, so
' callers' WHERE clauses can filter on the translated Code and Description.
' Populate_FMS_GL_Location maps the first result row onto a cls_FMS_GL_Location. Updates run in
' one transaction that may span the base table and the language table, depending on which language
' is current. Errors go to chlHandler.Err_Handler and come back as default objects, False, or
' logging SQL, never as exceptions.
Imports DBConnector
Imports CentralHandlerLibrary

''' <summary>
''' Gets/Sets GL Location data
''' </summary>
Public Class clsGL_Location
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Populates [cls_FMS_GL_Location]
    ''' </summary>
    Public Shared Function Populate_FMS_GL_Location(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_GL_Location

        ' Created before the query is checked, so an empty result, a failed query or an exception
        ' all return this default object instead of Nothing.
        Dim typFMS_GL_Location As New cls_FMS_GL_Location

        Try
            ' DatasetIsEmpty has three outcomes: True means no rows (the default object is kept),
            ' False means at least one row, and Error means the query itself failed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.True
                    ' Do nothing

                Case TrueFalseErrorType.False
                    ' lRow picks the row and defaults to 0. An index past the row count throws,
                    ' and the Catch below handles it.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typFMS_GL_Location.ID = .Item("ID")
                        typFMS_GL_Location.Code = .Item("Code").ToString
                        typFMS_GL_Location.Description = .Item("Description").ToString
                        typFMS_GL_Location.Active = .Item("Active")
                        ' Only LastUpdated is checked for DBNull. A null in any directly converted
                        ' column throws, and the Catch leaves the object partly filled.
                        If Not IsDBNull(.Item("LastUpdated")) Then typFMS_GL_Location.LastUpdated = .Item("LastUpdated")
                        ' The raw column value is converted to the YesNoType enum, so the stored
                        ' number must match one of its members.
                        typFMS_GL_Location.IsChildLocation = CType(.Item("IsChildLocation"), YesNoType)
                        typFMS_GL_Location.LocationGroupID = .Item("LocationGroupID")
                    End With

                Case TrueFalseErrorType.Error
                    ' The connector's last stored exception is reported, and the default object is
                    ' still returned.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End Select
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        ' Callers cannot tell "not found" from "failed" by the return value alone, because both
        ' give an object with default fields.
        Populate_FMS_GL_Location = typFMS_GL_Location

    End Function

    ''' <summary>
    ''' This subroutine stores the GL Location values in the database
    ''' </summary>
    ''' <param name="typFMS_GL_Location">[cls_FMS_GL_Location] object containing GL Location data</param>
    ''' <returns>[True] if update was succesfull or [False] if not</returns>
    Public Shared Function UpdateFMS_GL_Location(ByVal typFMS_GL_Location As cls_FMS_GL_Location, ByVal typConnection As clsConnectionVars) As Boolean

        ' Starts at False so any exit before the commit reports failure.
        UpdateFMS_GL_Location = False

        Try

            Dim sSQL As String = ""

            ' The transaction is opened first so the base-table update and any language-row write
            ' commit or roll back together.
            typConnection.dbcConnector.BeginTransaction()

            ' With default language 1, current language 2 and MultiLingualDisplayOnly False, the
            ' NonML branch runs. That keeps the base row's Code, Description and LocationGroupID
            ' untouched, and the texts go to the language table below. In every other case the
            ' full update writes them into the base table.
            If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSQL = GetSQL_Update_FMS_GL_Location(typFMS_GL_Location, typConnection)
            Else
                sSQL = GetSQL_Update_FMS_GL_Location_NonML(typFMS_GL_Location, typConnection)
            End If

            UpdateFMS_GL_Location = typConnection.dbcConnector.ExecTransaction(sSQL)

            If UpdateFMS_GL_Location Then
                ' This is exactly the opposite of the branch test above, so the language row is
                ' written only when the NonML statement was used.
                If Not sysInfo.MultiLingualDisplayOnly And typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                    ' The language step either updates the existing row for the current language
                    ' or inserts a new one, inside the same open transaction.
                    UpdateFMS_GL_Location = clsGL_Location_ML.Update_FMS_GL_Location_ML(typFMS_GL_Location, typConnection)
                End If
            End If

            ' The commit runs only after every step succeeded, and its own result becomes the
            ' return value.
            If UpdateFMS_GL_Location Then UpdateFMS_GL_Location = typConnection.dbcConnector.CommitTransaction()

            ' Any failure (the update, the language write or the commit) rolls back and reports
            ' the connector's last error.
            If Not UpdateFMS_GL_Location Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
            ' The error is reported before the rollback. The rollback runs even if the exception
            ' came from opening the transaction.
            typConnection.dbcConnector.RollbackTransaction()
            UpdateFMS_GL_Location = False
        End Try

    End Function
    ''' <summary>
    ''' Insert a new cls_FMS_GL_Location
    ''' </summary>
    ''' <param name="typFMS_GL_Location">[cls_FMS_GL_Location] object containing the GL Location data</param>
    ''' <returns>Returns [True] if succesfull or [False] if not</returns>
    Public Shared Function InsertFMS_GL_Location(ByVal typFMS_GL_Location As cls_FMS_GL_Location, ByVal typConnection As clsConnectionVars) As Boolean

        ' Starts at False. It becomes True only when the connector reports the statement ran.
        InsertFMS_GL_Location = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_FMS_GL_Location(typFMS_GL_Location, typConnection)

            ' Runs with ExecSQL outside any transaction, unlike the update. Only the base row is
            ' written; no language-table row is created here.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertFMS_GL_Location = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function generates the SQL to insert a new cls_FMS_GL_Location
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_GL_Location(ByVal typFMS_GL_Location As cls_FMS_GL_Location, ByVal typConnection As clsConnectionVars) As String

        ' Empty until the statement is fully built. The Catch replaces it with the logging call.
        GetSQL_Insert_FMS_GL_Location = ""

        Try

            ' ID is not in the column list, so the statement leaves its value to the database.
            With typFMS_GL_Location
                GetSQL_Insert_FMS_GL_Location = " INSERT INTO [FMS_GL_Location] "
                GetSQL_Insert_FMS_GL_Location &= " ( "
                GetSQL_Insert_FMS_GL_Location &= "  [Code] "
                GetSQL_Insert_FMS_GL_Location &= ", [Description] "
                GetSQL_Insert_FMS_GL_Location &= ", [Active] "
                GetSQL_Insert_FMS_GL_Location &= ", [LastUpdated] "
                GetSQL_Insert_FMS_GL_Location &= ", [IsChildLocation] "
                GetSQL_Insert_FMS_GL_Location &= ", [LocationGroupID] "
                GetSQL_Insert_FMS_GL_Location &= " ) "
                GetSQL_Insert_FMS_GL_Location &= " VALUES "
                GetSQL_Insert_FMS_GL_Location &= " ( "
                ' Text goes through Str2SQL and dates through Date2SQL. Active, IsChildLocation
                ' and LocationGroupID are appended unquoted, so their string form must already be
                ' a valid SQL literal.
                GetSQL_Insert_FMS_GL_Location &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_FMS_GL_Location &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_FMS_GL_Location &= ", " & typFMS_GL_Location.Active
                GetSQL_Insert_FMS_GL_Location &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                GetSQL_Insert_FMS_GL_Location &= ", " & typFMS_GL_Location.IsChildLocation
                GetSQL_Insert_FMS_GL_Location &= ", " & .LocationGroupID
                GetSQL_Insert_FMS_GL_Location &= " ) "
            End With

        Catch e As Exception
            ' On failure the result is an EXEC of LogCriticalError carrying this method's name, so
            ' a caller that executes the string runs that call instead of a partial INSERT.
            GetSQL_Insert_FMS_GL_Location = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' This function generates the SQL to update the GL Location data
    ''' </summary>
    ''' <param name="typFMS_GL_Location">[cls_FMS_GL_Location] object containing the GL Location data</param>
    ''' <returns>SQL query to update the GL Location data in the database</returns>
    Public Shared Function GetSQL_Update_FMS_GL_Location(ByVal typFMS_GL_Location As cls_FMS_GL_Location, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_FMS_GL_Location = ""

        Try

            With typFMS_GL_Location
                ' Overwrites every editable column, including Code and Description, in the base
                ' table. It is used when the texts belong in the base row.
                GetSQL_Update_FMS_GL_Location = " UPDATE [FMS_GL_Location] "
                GetSQL_Update_FMS_GL_Location &= " SET "
                GetSQL_Update_FMS_GL_Location &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Update_FMS_GL_Location &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_FMS_GL_Location &= ", [Active] = " & typFMS_GL_Location.Active
                GetSQL_Update_FMS_GL_Location &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                GetSQL_Update_FMS_GL_Location &= ", [IsChildLocation] = " & typFMS_GL_Location.IsChildLocation
                GetSQL_Update_FMS_GL_Location &= ", [LocationGroupID] = " & .LocationGroupID
                GetSQL_Update_FMS_GL_Location &= " WHERE "
                GetSQL_Update_FMS_GL_Location &= " [ID] "
                GetSQL_Update_FMS_GL_Location &= " = "
                ' The key is appended as a bare number. For ID 42 the statement ends "WHERE [ID] =
                ' 42", and a default object with ID 0 matches only a row whose ID is 0.
                GetSQL_Update_FMS_GL_Location &= .ID
            End With

        Catch e As Exception
            GetSQL_Update_FMS_GL_Location = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function generates the SQL to update the GL Location data for non ML
    ''' </summary>
    ''' <param name="typFMS_GL_Location">[cls_FMS_GL_Location] object containing the GL Location data</param>
    ''' <returns>SQL query to update the GL Location data in the database</returns>
    Public Shared Function GetSQL_Update_FMS_GL_Location_NonML(ByVal typFMS_GL_Location As cls_FMS_GL_Location, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_FMS_GL_Location_NonML = ""

        Try

            With typFMS_GL_Location
                ' Sets only Active, LastUpdated and IsChildLocation. Code, Description and
                ' LocationGroupID keep their stored values, while the texts for the current
                ' language are saved separately.
                GetSQL_Update_FMS_GL_Location_NonML = " UPDATE [FMS_GL_Location] "
                GetSQL_Update_FMS_GL_Location_NonML &= " SET "
                GetSQL_Update_FMS_GL_Location_NonML &= "  [Active] = " & typFMS_GL_Location.Active
                GetSQL_Update_FMS_GL_Location_NonML &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                GetSQL_Update_FMS_GL_Location_NonML &= ", [IsChildLocation] = " & typFMS_GL_Location.IsChildLocation
                GetSQL_Update_FMS_GL_Location_NonML &= " WHERE "
                GetSQL_Update_FMS_GL_Location_NonML &= " [ID] "
                GetSQL_Update_FMS_GL_Location_NonML &= " = "
                GetSQL_Update_FMS_GL_Location_NonML &= .ID
            End With

        Catch e As Exception
            GetSQL_Update_FMS_GL_Location_NonML = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function generates the SQL to delete the GL Location
    ''' </summary>
    ''' <param name="typFMS_GL_Location">[cls_FMS_GL_Location] object containing the GL Location data</param>
    ''' <returns>SQL query to delete the GL Location from the database</returns>
    Public Shared Function GetSQL_Delete_FMS_GL_Location(ByVal typFMS_GL_Location As cls_FMS_GL_Location, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_FMS_GL_Location = ""

        Try

            ' Removes only the base row with this ID; language-table rows are not touched by this
            ' statement.
            GetSQL_Delete_FMS_GL_Location = " DELETE [FMS_GL_Location] "
            GetSQL_Delete_FMS_GL_Location &= " WHERE "
            GetSQL_Delete_FMS_GL_Location &= " [ID] = " & typFMS_GL_Location.ID

        Catch e As Exception
            GetSQL_Delete_FMS_GL_Location = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function generates the SQL to get the GL Location data
    ''' </summary>
    ''' <param name="sCondition">Optional parameter, where condition to be added to the SQL</param>
    ''' <returns>SQL query to get the GL Location data</returns>
    Public Shared Function GetSQL_FMS_GL_Location(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_FMS_GL_Location = ""

        Try

            ' The select is wrapped in a derived table aliased back to [FMS_GL_Location]. This
            ' lets sCondition refer to the translated Code and Description columns by name.
            GetSQL_FMS_GL_Location = " SELECT * FROM ("
            GetSQL_FMS_GL_Location &= " SELECT "
            GetSQL_FMS_GL_Location &= "  [FMS_GL_Location].[ID] "
            GetSQL_FMS_GL_Location &= ", [Active] "
            GetSQL_FMS_GL_Location &= ", [LastUpdated] "
            GetSQL_FMS_GL_Location &= ", [IsChildLocation] "
            GetSQL_FMS_GL_Location &= ", [LocationGroupID] "
            ' Both text columns come from GenerateMLFieldStatement, which chooses between the base
            ' and language-table values for each field.
            GetSQL_FMS_GL_Location &= ", " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "FMS_GL_Location", "FMS_GL_Location_ML", "")
            ' No comma is added before this fragment, so the Code fragment must end with its own
            ' separator.
            GetSQL_FMS_GL_Location &= typConnection.chlHandler.GenerateMLFieldStatement("Description", "FMS_GL_Location", "FMS_GL_Location_ML", "")
            ' The last four characters are cut to remove the trailer left by the Description
            ' fragment before FROM. If that fragment ended differently, the column list would be
            ' truncated.
            GetSQL_FMS_GL_Location = GetSQL_FMS_GL_Location.Substring(0, GetSQL_FMS_GL_Location.Length - 4)
            GetSQL_FMS_GL_Location &= " FROM [FMS_GL_Location] "
            ' A LEFT JOIN keeps locations that have no text row in the current language, so they
            ' still appear in results.
            GetSQL_FMS_GL_Location &= " LEFT JOIN [FMS_GL_Location_ML] ON [FMS_GL_Location_ML].[GL_LocationID] = [FMS_GL_Location].[ID] "
            GetSQL_FMS_GL_Location &= " AND [FMS_GL_Location_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_FMS_GL_Location &= " ) as [FMS_GL_Location] "

            ' Appended as given, so it must be empty or start with WHERE (or another clause valid
            ' after the derived table).
            GetSQL_FMS_GL_Location &= sCondition

        Catch e As Exception
            GetSQL_FMS_GL_Location = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' This function checks if a Location exists
    ''' </summary>
    ''' <param name="sCode">Code to check for existance</param>
    ''' <param name="lExceptID">ID to ignore from the check</param>
    ''' <returns>[True] if exists or [False] if not</returns>
    Public Shared Function IsExistGL_Location(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        ' Starts at True, and every error path also returns True, so a failed check never reports
        ' a code as free.
        IsExistGL_Location = True

        Try

            Dim sSQL As String = ""
            Dim sCondition As String = ""

            ' lExceptID excludes the record being edited. If ID 7 is saved with Code "A" while ID
            ' 3 already has "A", a row is found and the result is True. The comparison uses the
            ' Code shown for the current language.
            sCondition = "WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND ID <> " & lExceptID
            sSQL = GetSQL_FMS_GL_Location(typConnection, sCondition)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error counts as "exists".
                    Return True

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False
                    Return True

            End Select

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Populates a cls_FMS_GL_Location
    ''' </summary>
    ''' <param name="lFMS_GL_LocationID">GL Location ID</param>
    ''' <returns>[cls_FMS_GL_Location] object containing GL Location data</returns>
    Public Shared Function GetFMS_GL_Location(ByVal lFMS_GL_LocationID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Location

        GetFMS_GL_Location = New cls_FMS_GL_Location

        Try
            ' Builds the WHERE clause from the numeric ID and delegates to the string overload,
            ' which also maps the first row.
            GetFMS_GL_Location = GetFMS_GL_Location(" WHERE [ID] = " & lFMS_GL_LocationID, typConnection)
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the raw DataSet for a condition built the same way as the other reads. It stays
    ''' Nothing only when an exception occurs; a query error returns whatever GetDataSet gives back.
    ''' </summary>
    Public Shared Function GetFMS_GL_Location_Dataset(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As DataSet

        GetFMS_GL_Location_Dataset = Nothing

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_GL_Location(typConnection, sCondition)
            GetFMS_GL_Location_Dataset = typConnection.dbcConnector.GetDataSet(sSQL)
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Populates a [cls_FMS_GL_Location]
    ''' </summary>
    ''' <param name="sSearchClause">Search condition </param>
    ''' <returns>[cls_FMS_GL_Location] object containing cls_FMS_GL_Location data</returns>
    Public Shared Function GetFMS_GL_Location(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Location

        GetFMS_GL_Location = New cls_FMS_GL_Location

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_GL_Location(typConnection, sSearchClause)
            ' Populate_FMS_GL_Location is called without a row index, so when the clause matches
            ' several rows only the first is mapped.
            GetFMS_GL_Location = Populate_FMS_GL_Location(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Lookup for AdvancedTextBox by ID, code or description. On a single match it fills the ByRef
    ''' ID, code and description and returns True. It uses chlHandler's database object rather than
    ''' a clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""

            ' Code and description searches wrap the query in a derived table limited to two rows,
            ' which is enough to tell a single match from an ambiguous one.
            If Not eSearch = AdvancedTextBox.eSearchField.ID Then sSQL = " SELECT TOP 2 * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [GLL].[ID] "
            ' GetSQL_MLField aliases the resolved texts as Code and Description. The outer WHERE
            ' filters on those names, so it matches the text in the current language.
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "GLL", "GLL_ML", "Code")
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Description", "GLL", "GLL_ML", "Description")
            sSQL &= "  , GLL.IsChildLocation "
            sSQL &= " FROM "
            sSQL &= "   [FMS_GL_Location] AS [GLL] "
            sSQL &= "   LEFT JOIN "
            sSQL &= "   [FMS_GL_Location_ML] AS [GLL_ML] "
            sSQL &= "   ON "
            sSQL &= "   ( "
            sSQL &= "      [GLL].ID = [GLL_ML].GL_LocationID "
            sSQL &= "      AND [GLL_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSQL &= "   ) "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search filters the base table's ID directly, without the derived table.
                sSQL &= " WHERE [GLL].[ID] = " & lID
            Else
                sSQL &= " ) As [GL_Location] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                ' Val returns 0 for an empty or non-numeric string, so the child-location filter
                ' applies only when sSearch1 starts with a positive number, e.g. "1".
                If (Val(sSearch1) > 0) Then ' Wenn Location die Hauptkategorie oder Übersicht ist
                    sSQL &= " AND IsChildLocation = " & 0
                End If
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False

                    ' Two matching rows count as ambiguous. Nothing converts to False, and the
                    ' ByRef arguments are left unchanged.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return Nothing

                    ' A DBNull in Code or Description makes CType throw. The Catch reports it and
                    ' the method returns False, possibly after some outputs were already set.
                    sCode = CType(dtsDataset.Tables(0).Rows(0)("Code"), String)
                    sDescription = CType(dtsDataset.Tables(0).Rows(0)("Description"), String)
                    lID = CType(dtsDataset.Tables(0).Rows(0)("ID"), Long)

                    Return True

            End Select

        Catch e As Exception
            ' Exceptions here are reported at Exclamation level rather than Critical, and the
            ' method falls through to return False.
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Exclamation)
        End Try

        Return False

    End Function

End Class
