''' <summary>
''' Loads, saves and looks up general-ledger cost centres in FMS_GL_CostCentre by building SQL text
''' and running it through the connector held in clsConnectionVars. Reads go through
''' GetSQL_FMS_GL_CostCentre, which resolves Code and Description for the current language inside a
''' derived table so callers can append their own WHERE clause, and Populate_FMS_GL_CostCentre then
''' turns the first row into an object. Updates run the base-table update, then the multilingual
''' update when the user is editing in a non-default language, then a rebuild of the linked GL
''' account numbers, all in one local transaction. Inserts add the row, read back its new ID, and
''' then write a mapping into the parent company's database, which has its own connection and
''' transaction. Errors are reported through chlHandler.Err_Handler rather than thrown, and the
''' GetSQL_ builders return an EXEC LogCriticalError call in place of their statement when they
''' fail.
''' </summary>
Public Class clsGLCostCentre
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Caches the GL account-number separator fetched by GetSQL_UpdateGLAccounts; once it holds a
    ''' non-empty value, later calls reuse it without a new parameter lookup.
    ''' </summary>
    Private Shared _sSeparator As String

#Region "Populate"

    ''' <summary>
    ''' Maps row lRow (default 0, narrowed with CInt) of the first table into a new object. When the
    ''' dataset is empty no Case matches, so the object comes back as its constructor left it; on an
    ''' error the fault is reported and the same object is still returned, never Nothing.
    ''' </summary>
    Public Shared Function Populate_FMS_GL_CostCentre(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_GL_CostCentre
        Dim typFMS_GL_CostCentre As New cls_FMS_GL_CostCentre

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False

                    ' A row index past the end throws here and ends in the Catch, so the caller
                    ' gets an unfilled object.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        ' A DBNull in ID, Active, ParentCompanyID, RequiresApproval or
                        ' CostCentreGroupID makes its conversion throw, leaving the fields after
                        ' it at their defaults; LastUpdated is the only column checked for DBNull.
                        typFMS_GL_CostCentre.ID = CLng(.Item("ID"))
                        ' ToString turns a DBNull Code or Description into an empty string instead
                        ' of throwing.
                        typFMS_GL_CostCentre.Code = CStr(.Item("Code").ToString)
                        typFMS_GL_CostCentre.Description = CStr(.Item("Description").ToString)
                        typFMS_GL_CostCentre.Active = CType(.Item("Active"), DBConnector.YesNoType)
                        typFMS_GL_CostCentre.ParentCompanyID = CLng(.Item("ParentCompanyID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typFMS_GL_CostCentre.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typFMS_GL_CostCentre.RequiresApproval = CType(.Item("RequiresApproval"), DBConnector.YesNoType)
                        ' Keeps the value as loaded so UpdateMappings can tell whether approval
                        ' has just been switched to Yes.
                        typFMS_GL_CostCentre._OrigRequiresApproval = CType(.Item("RequiresApproval"), DBConnector.YesNoType)
                        typFMS_GL_CostCentre.CostCentreGroupID = CLng(.Item("CostCentreGroupID"))

                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_CostCentre

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Runs every statement inside one local transaction and returns True only if all of them and
    ''' the commit succeed; any failure rolls the whole update back.
    ''' </summary>
    Public Shared Function UpdateFMS_GL_CostCentre(ByVal typFMS_GL_CostCentre As cls_FMS_GL_CostCentre, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSucceeded As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            ' When display-only multilingual mode is on, or the current language is the default,
            ' Code and Description are written to the base table; otherwise the NonML statement
            ' leaves them alone so the default-language text is kept.
            If Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSQL = GetSQL_Update_FMS_GL_CostCentre(typFMS_GL_CostCentre, typConnection)
            Else
                sSQL = GetSQL_Update_FMS_GL_CostCentre_NonML(typFMS_GL_CostCentre, typConnection)
            End If

            bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' This test is the exact negation of the one above, so the _ML update runs only when
            ' the NonML statement was used, and only after it succeeded.
            If bSucceeded AndAlso (Not Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                bSucceeded = clsGLCostCentre_ML.Update_FMS_GL_CostCentre_ML(typFMS_GL_CostCentre, typConnection)
            End If

            If bSucceeded = True Then
                ' GL account numbers embed the cost-centre Code, so they are rebuilt in the same
                ' transaction. An empty string means the separator parameter was not found, which
                ' is treated as a failure.
                sSQL = GetSQL_UpdateGLAccounts(typFMS_GL_CostCentre, typConnection)

                If sSQL = "" Then
                    bSucceeded = False
                Else
                    bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If
            If bSucceeded = True Then
                ' The commit result is kept, so a failed commit also leads to rollback and an
                ' error report.
                bSucceeded = typConnection.dbcConnector.CommitTransaction()
            End If

            If bSucceeded = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' The error is reported before the rollback, and False is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typConnection.dbcConnector.RollbackTransaction()
            bSucceeded = False
        End Try

        Return bSucceeded

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts the row, then writes the parent mapping while the local transaction is still open,
    ''' so a mapping failure undoes the local insert. The parent transaction commits inside
    ''' UpdateMappings, before the local commit here, so a failure of the local commit does not undo
    ''' the parent mapping.
    ''' </summary>
    Public Shared Function InsertFMS_GL_CostCentre(ByVal typFMS_GL_CostCentre As cls_FMS_GL_CostCentre, ByVal typParent As cls_CompanyParent, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSucceeded As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Insert_FMS_GL_CostCentre(typFMS_GL_CostCentre, typConnection)
            ' If no transaction can be started, False is returned without an error report.
            If Not typConnection.dbcConnector.BeginTransaction Then Return False
            bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSucceeded Then
                ' The new identity is copied onto the caller's object so the mapping can refer to
                ' it; the object keeps this ID even if a later step rolls back.
                typFMS_GL_CostCentre.ID = typConnection.dbcConnector.Identity
            End If
            If bSucceeded Then
                bSucceeded = UpdateMappings(typFMS_GL_CostCentre, typParent, typConnection)
            End If
            If bSucceeded Then
                bSucceeded = typConnection.dbcConnector.CommitTransaction
            End If
            If bSucceeded = False Then
                typConnection.dbcConnector.RollbackTransaction()
                ' An error is reported only when the connector holds an exception; UpdateMappings
                ' reports its own failures through the handler.
                If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSucceeded
    End Function

    ''' <summary>
    ''' Copies the new cost centre into the parent company's mapping table over a separate SQL
    ''' Server connection. Returns True at once when there is no parent (ID 0). Otherwise it
    ''' decrypts the parent password, opens the connection, finds this company's child record by
    ''' code, saves the mapping, may mail the parent, and commits or rolls back the parent
    ''' transaction.
    ''' </summary>
    Private Shared Function UpdateMappings(ByVal typCostCentre As cls_FMS_GL_CostCentre, ByVal typParent As cls_CompanyParent, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSucceeded As Boolean
        Try

            If typParent.ID = 0 Then Return True
            Dim dbParentConnection As New DBConnector.SQLServer
            Dim sPassword As String = ""
            Dim typMapping As New cls_ChildCostCentreMapping
            Dim sMessage As String = ""
            Dim sSubject As String = ""

            'Open database connection to parent
            With typParent
                sPassword = .Password

                ' Only the local copy is passed to Decrypt; typParent.Password itself is not
                ' changed, since strings are immutable.
                gEncryption.Decrypt(sPassword)
                ' The port number is passed as text. On failure the user gets a multilingual
                ' message that includes the connector's error text.
                If dbParentConnection.OpenConnection(.IPAddress, CStr(.PortNumber), .DatabaseName, .UserName, sPassword) = False Then
                    typConnection.chlHandler.MLMsg_Handler("ParentUpdateConnectError", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, dbParentConnection.GetErrorException.Message)
                    Return False
                End If

            End With

            typMapping.ChildCostCentreID = typCostCentre.ID
            typMapping.ChildCostCentreCode = typCostCentre.Code
            typMapping.ChildCostCentreDesc = typCostCentre.Description
            ' The lookup runs against the parent database, using this company's code as the parent
            ' knows it; a result below 1 means the parent has no matching child.
            typMapping.CompanyChildID = clsCompanyChild.GetCompanyChildIDFromCode(typParent.CompanyCode, dbParentConnection, typConnection)

            If typMapping.CompanyChildID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("ParentChildNotFound", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                dbParentConnection.CloseDatabase()
                Return False
            End If

            ' The transaction is on the parent connection only; the caller's local transaction is
            ' separate.
            If Not dbParentConnection.BeginTransaction Then
                dbParentConnection.CloseDatabase()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbParentConnection.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            bSucceeded = clsChildCostCentreMapping.SaveChildCostCentreMappingFromChild(typMapping, dbParentConnection, typConnection)

            ' Mail goes out only when approval changes to Yes, e.g. loaded No, now Yes sends mail,
            ' while loaded Yes, still Yes sends none. A mail failure rolls back the parent
            ' mapping. Mail sent here is not recalled if the commit below then fails.
            If bSucceeded = True AndAlso (typCostCentre.RequiresApproval = DBConnector.YesNoType.Yes And typCostCentre._OrigRequiresApproval <> DBConnector.YesNoType.Yes) Then
                sMessage = typConnection.chlHandler.GetMLMessage("CostCentreMappingEmailMessage", typParent.CompanyCode, typCostCentre.Code, typCostCentre.Description)
                sSubject = typConnection.chlHandler.GetMLMessage("CostCentreMappingEmailSubject", typParent.CompanyCode)
                bSucceeded = clsCompanyParent.SendParentMail(typParent, sSubject, sMessage, typConnection)
            End If

            If bSucceeded = True Then
                bSucceeded = dbParentConnection.CommitTransaction
            End If

            If bSucceeded = False Then
                dbParentConnection.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbParentConnection.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' The parent connection is closed after both commit and rollback.
            dbParentConnection.CloseDatabase()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSucceeded = False
        End Try

        Return bSucceeded
    End Function

#End Region

#Region "Columns"

    ''' <summary>
    ''' Builds the INSERT without ID, which the database assigns and InsertFMS_GL_CostCentre reads
    ''' back through Identity. Code and Description go through Str2SQL. CStr of the enum fields
    ''' gives their numeric values. LastUpdated is taken from the server's GetDate().
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_GL_CostCentre(ByVal typFMS_GL_CostCentre As cls_FMS_GL_CostCentre, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typFMS_GL_CostCentre
                sSQL = " INSERT INTO [FMS_GL_CostCentre] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [Active] "
                sSQL &= ", [ParentCompanyID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [RequiresApproval] "
                sSQL &= ", [CostCentreGroupID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & CStr(.Active)
                sSQL &= ", " & .ParentCompanyID
                sSQL &= ", GetDate() "
                sSQL &= ", " & CStr(.RequiresApproval)
                sSQL &= ", " & .CostCentreGroupID
                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' On an exception the caller gets a LogCriticalError call naming this method, so it
            ' runs that call rather than a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Writes every editable column, including Code and Description, but not ParentCompanyID. For
    ''' example, ID 12 with group 3 ends "[CostCentreGroupID] = 3 WHERE [ID] = 12".
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_GL_CostCentre(ByVal typFMS_GL_CostCentre As cls_FMS_GL_CostCentre, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_GL_CostCentre
                sSQL = " UPDATE [FMS_GL_CostCentre] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Active] = " & CStr(.Active)
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [RequiresApproval] = " & CStr(.RequiresApproval)
                sSQL &= ", [CostCentreGroupID] = " & .CostCentreGroupID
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
    ''' Same as the full update but without Code and Description, which the _ML update writes for
    ''' the non-default language.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_GL_CostCentre_NonML(ByVal typFMS_GL_CostCentre As cls_FMS_GL_CostCentre, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typFMS_GL_CostCentre
                sSQL = " UPDATE [FMS_GL_CostCentre] "
                sSQL &= " SET "
                sSQL &= "  [Active] = " & CStr(.Active)
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [RequiresApproval] = " & CStr(.RequiresApproval)
                sSQL &= ", [CostCentreGroupID] = " & .CostCentreGroupID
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
    ''' Builds a DELETE keyed only on ID. It only returns the text; the caller must execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_GL_CostCentre(ByVal typFMS_GL_CostCentre As cls_FMS_GL_CostCentre, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_GL_CostCentre] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_GL_CostCentre.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Selects cost centres with Code and Description chosen by GetSQL_MLField from the base or _ML
    ''' table, where the LEFT JOIN matches only sysInfo.CurrentLanguageID. The query is wrapped in a
    ''' derived table aliased FMS_GL_CostCentre so that sCondition, appended verbatim, can filter on
    ''' the resolved Code and Description by plain column name. It must therefore start with WHERE
    ''' or ORDER BY, and an empty condition returns every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_GL_CostCentre(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [FMS_GL_CostCentre].[ID] "
            sSQL &= ", [Active] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_CostCentre", "FMS_GL_CostCentre_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "FMS_GL_CostCentre", "FMS_GL_CostCentre_ML", "Description")
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [RequiresApproval] "
            sSQL &= ", [ParentCompanyID] "
            sSQL &= ", [CostCentreGroupID] "
            sSQL &= " FROM [FMS_GL_CostCentre] "
            sSQL &= " LEFT JOIN [FMS_GL_CostCentre_ML] ON [FMS_GL_CostCentre_ML].[GL_CostCentreID] = [FMS_GL_CostCentre].[ID] "
            sSQL &= " AND [FMS_GL_CostCentre_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL &= " ) AS [FMS_GL_CostCentre] "

            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Sets GL_AccountNo to Code + separator + AccountNo for every GL account of this cost centre;
    ''' e.g. Code "100", separator "-" and AccountNo "4000" give "100-4000". With the LEFT JOIN, an
    ''' account with no FMS_Account row gets a NULL AccountNo, and under SQL Server's default null
    ''' concatenation the whole number becomes NULL.
    ''' </summary>
    Public Shared Function GetSQL_UpdateGLAccounts(ByVal typFMS_GL_CostCentre As cls_FMS_GL_CostCentre, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""


        Try
            If _sSeparator = "" Then
                ' The separator comes from the parameter store through GetParamID; if it is still
                ' empty, "" is returned and the caller treats the update as failed.
                _sSeparator = typConnection.prmParameters.GetParamID("GL_FORMATS", ManageParameters.SearchParam_Types.Code, "GL_Format", ManageParameters.SearchParam_SortByTypes.Description)
                If _sSeparator = "" Then Return ""
            End If
            sSQL = "UPDATE FMS_GL_Account SET GL_AccountNo = " & typConnection.dbcConnector.Str2SQL(typFMS_GL_CostCentre.Code)
            sSQL &= " + " & typConnection.dbcConnector.Str2SQL(_sSeparator) & " + FMS_Account.AccountNo" & vbNewLine
            sSQL &= " FROM FMS_GL_Account " & vbNewLine
            sSQL &= " LEFT JOIN FMS_Account ON FMS_Account.ID = FMS_GL_Account.AccountID " & vbNewLine
            sSQL &= " WHERE FMS_GL_Account.CostCentreID = " & typFMS_GL_CostCentre.ID & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "Exists"

    ''' <summary>
    ''' Returns True when another row (ID other than lExceptID) already has sCode. Pass the record's
    ''' own ID when editing so it is not counted against itself. The condition is applied outside
    ''' the derived table, so it compares the language-resolved Code. Any error also returns True,
    ''' so a failed check blocks the save as if the code were a duplicate.
    ''' </summary>
    Public Shared Function IsExistGL_CostCentre(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            sCondition = "WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND ID <> " & lExceptID

            sSQL = GetSQL_FMS_GL_CostCentre(typConnection, sCondition)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return True

    End Function

#End Region

#Region "Interfaces"

    ''' <summary>
    ''' Resolves one cost centre by ID, Code or Description for the lookup text box, filling all
    ''' three ByRef outputs only on a unique match. Searching by ID filters the base table directly;
    ''' the other searches wrap the query in a derived table so the resolved Code or Description can
    ''' be matched.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""

            ' The same test later adds the closing alias, so the parentheses stay balanced. TOP 2
            ' is enough to tell a unique match from an ambiguous one.
            If Not eSearch = AdvancedTextBox.eSearchField.ID Then sSQL &= " SELECT TOP 2 * FROM ("

            sSQL &= " SELECT "
            sSQL &= "  [FMS_GL_CostCentre].[ID], "
            sSQL &= chlHandler.GenerateMLFieldStatement("Code", "FMS_GL_CostCentre", "FMS_GL_CostCentre_ML", "")
            sSQL &= chlHandler.GenerateMLFieldStatement("Description", "FMS_GL_CostCentre", "FMS_GL_CostCentre_ML", "")
            ' Drops the last four characters of the select list before FROM is appended; this
            ' depends on the exact text GenerateMLFieldStatement ends with.
            sSQL = sSQL.Substring(0, sSQL.Length - 4)
            sSQL &= " FROM [FMS_GL_CostCentre] "
            sSQL &= " LEFT JOIN [FMS_GL_CostCentre_ML] ON [FMS_GL_CostCentre_ML].[GL_CostCentreID] = [FMS_GL_CostCentre].[ID] "
            sSQL &= " AND [FMS_GL_CostCentre_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [FMS_GL_CostCentre].[ID] = " & lID
            Else
                sSQL &= " ) As [FMS_GL_CostCentre] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If
            Dim dtsData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    ' More than one match, e.g. two cost centres with the same Description,
                    ' returns False, as no single record can be chosen.
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' A DBNull Code or Description makes CStr throw, which ends in the Catch and
                    ' returns False.
                    sCode = CStr(dtsData.Tables(0).Rows(0).Item("Code"))
                    sDescription = CStr(dtsData.Tables(0).Rows(0).Item("Description"))
                    lID = CLng(dtsData.Tables(0).Rows(0).Item("ID"))

                    Return True

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#Region "Get Structure"

    ''' <summary>
    ''' Delegates to the clause overload; an unknown ID yields the unfilled object from
    ''' Populate_FMS_GL_CostCentre, not Nothing.
    ''' </summary>
    Public Shared Function GetFMS_GL_CostCentre(ByVal lFMS_GL_CostCentreID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_CostCentre
        Dim typFMS_GL_CostCentre As New cls_FMS_GL_CostCentre

        Try

            typFMS_GL_CostCentre = GetFMS_GL_CostCentre(" WHERE [ID] = " & lFMS_GL_CostCentreID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_CostCentre

    End Function

    ''' <summary>
    ''' The clause is appended to the derived-table query, and only row 0 of the result is used, so
    ''' a clause that matches several rows returns whichever row the server lists first.
    ''' </summary>
    Public Shared Function GetFMS_GL_CostCentre(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_CostCentre
        Dim typFMS_GL_CostCentre As New cls_FMS_GL_CostCentre

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_GL_CostCentre(typConnection, sSearchClause)
            typFMS_GL_CostCentre = Populate_FMS_GL_CostCentre(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_CostCentre

    End Function

    ''' <summary>
    ''' Returns the raw DataSet for list use; it is Nothing only if an exception is thrown before
    ''' GetDataSet returns.
    ''' </summary>
    Public Shared Function GetFMS_GL_CostCentre_Dataset(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsData As DataSet = Nothing

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_GL_CostCentre(typConnection, sCondition)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsData

    End Function

#End Region

End Class
