''' <summary>
''' Maps depot rows between the [TMS_Depot] table (plus its per-language [TMS_Depot_ML] table) and
''' cls_TMS_Depot objects, and serves as the lookup source for AdvancedTextBox through iGetDetails.
''' Reads build a SELECT with GetSQL_TMS_Depot, run it, copy the first row with Populate_TMS_Depot
''' and, unless only the header is asked for, load branch, address, telephones and emails. Writes
''' open a transaction, save the address first, then run one batch of SQL text built by the GetSQL_*
''' and Save* methods, and commit or roll back on the combined result. The SQL builders return an
''' empty string when validation fails and an "EXEC LogCriticalError" batch when they throw, and the
''' callers rely on both conventions.
''' </summary>
Public Class clsTMS_Depot
    Implements AdvancedTextBox.iGetDetails


#Region " Populate "

    ''' <summary>
    ''' Copies row lRow of the first table into a new object and returns it; on an empty dataset, or
    ''' when the check reports an error, the freshly constructed object comes back with its default
    ''' values, so callers test its ID rather than expect Nothing.
    ''' </summary>
    Public Shared Function Populate_TMS_Depot(ByVal dstDataset As Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Depot

        Dim typTMS_Depot As New cls_TMS_Depot

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case DBConnector.TrueFalseErrorType.False

                    With dstDataset.Tables(0).Rows(lRow)

                        ' ID, AddressID, Active, BranchID, RMWarehouseID, TimeZoneID and
                        ' VirtualDepot are assigned straight from the column, while the text
                        ' columns go through ToString so a DBNull in them becomes an empty string.
                        typTMS_Depot.ID = .Item("ID")
                        typTMS_Depot.Code = .Item("Code").ToString
                        typTMS_Depot.Name = .Item("Name").ToString
                        typTMS_Depot.ContactPerson = .Item("ContactPerson").ToString
                        typTMS_Depot.AddressID = .Item("AddressID")
                        typTMS_Depot.Active = .Item("Active")
                        typTMS_Depot.BranchID = .Item("BranchID")
                        typTMS_Depot.Notes = .Item("Notes").ToString
                        ' LastUpdated is the only non-text column that is tested for DBNull, so a
                        ' null date leaves the object's default value in place.
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_Depot.LastUpdated = .Item("LastUpdated")
                        typTMS_Depot.UserDef1 = .Item("UserDef1").ToString
                        typTMS_Depot.UserDef2 = .Item("UserDef2").ToString
                        typTMS_Depot.UserDef3 = .Item("UserDef3").ToString
                        typTMS_Depot.UserDef4 = .Item("UserDef4").ToString
                        typTMS_Depot.RMWarehouseID = .Item("RMWarehouseID")
                        typTMS_Depot.TimeZoneID = .Item("TimeZoneID")
                        typTMS_Depot.VirtualDepot = .Item("VirtualDepot")

                    End With

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End Select


        Catch ex As Exception
            ' An exception part-way through the row is reported and the object is still returned,
            ' holding whatever fields were copied before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typTMS_Depot

    End Function

#End Region

#Region " Update "

    ''' <summary>
    ''' Builds the full UPDATE that writes every column, text columns included, keyed on ID;
    ''' UpdateTMS_Depot uses it when editing in the default language or when the system is in
    ''' multilingual display-only mode.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Depot(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typTMS_Depot

                ' An empty Code is reported and an empty string returned; UpdateTMS_Depot treats
                ' an empty result as failure and rolls the transaction back.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Code] cannot be empty.")
                    GetSQL_Update_TMS_Depot = sSQL
                Exit Function
                End If

                sSQL = " UPDATE [TMS_Depot] "
                sSQL += " SET "
                ' Text values go through Str2SQL and the date through Date2SQL, while the numeric
                ' and flag fields are concatenated as their default string form.
                sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL += ", [AddressID] = " & .AddressID
                sSQL += ", [Active] = " & .Active
                sSQL += ", [BranchID] = " & .BranchID
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL += ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL += ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL += ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL += ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL += ", [RMWarehouseID] = " & .RMWarehouseID
                sSQL += ", [TimeZoneID] = " & .TimeZoneID
                sSQL += ", [VirtualDepot] = " & .VirtualDepot
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With

        Catch ex As Exception
            ' On an exception the method returns a batch that calls LogCriticalError with this
            ' method's name instead of an empty string, so a caller that only checks for "" still
            ' runs the batch and the failure gets logged there.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        GetSQL_Update_TMS_Depot = sSQL

    End Function

    ''' <summary>
    ''' Same UPDATE as GetSQL_Update_TMS_Depot but limited to the non-text columns, so the
    ''' default-language Code, Name, ContactPerson, Notes and UserDef values in the base row are
    ''' left as they are; UpdateTMS_Depot pairs it with clsDepot_ML.Update_TMS_Depot_ML, which
    ''' writes the text for the current language.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Depot_NonML(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typTMS_Depot

                ' Code is still required here even though this statement never writes it, which
                ' keeps validation identical on both update paths.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Code] cannot be empty.")
                    GetSQL_Update_TMS_Depot_NonML = sSQL
                Exit Function
                End If

                sSQL = " UPDATE [TMS_Depot] "
                sSQL += " SET "
                sSQL += " [AddressID] = " & .AddressID
                sSQL += ", [Active] = " & .Active
                sSQL += ", [BranchID] = " & .BranchID
                sSQL += ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL += ", [RMWarehouseID] = " & .RMWarehouseID
                sSQL += ", [TimeZoneID] = " & .TimeZoneID
                sSQL += ", [VirtualDepot] = " & .VirtualDepot
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        GetSQL_Update_TMS_Depot_NonML = sSQL

    End Function

#End Region

#Region " Insert "

    Public Shared Function GetSQL_Insert_TMS_Depot(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typTMS_Depot

                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Code] cannot be empty.")
                    GetSQL_Insert_TMS_Depot = sSQL
                Exit Function
                End If

                ' The column list and the VALUES list must stay in the same order, with one entry
                ' each; adding a field means adding it at the same position in both.
                sSQL = " INSERT INTO [TMS_Depot] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Name] "
                sSQL += ", [ContactPerson] "
                sSQL += ", [AddressID] "
                sSQL += ", [Active] "
                sSQL += ", [BranchID] "
                sSQL += ", [Notes] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [UserDef1] "
                sSQL += ", [UserDef2] "
                sSQL += ", [UserDef3] "
                sSQL += ", [UserDef4] "
                sSQL += ", [RMWarehouseID] "
                sSQL += ", [TimeZoneID] "
                sSQL += ", [VirtualDepot] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL += ", " & .AddressID
                sSQL += ", " & .Active
                sSQL += ", " & .BranchID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL += ", " & .RMWarehouseID
                sSQL += ", " & .TimeZoneID
                sSQL += ", " & .VirtualDepot
                sSQL += " ) "

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        GetSQL_Insert_TMS_Depot = sSQL

    End Function

#End Region

#Region " Delete "

    ''' <summary>
    ''' Builds a DELETE for the row whose ID matches; unlike the insert and update builders it does
    ''' no Code check, and it removes no related address, email or telephone rows.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_Depot(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [TMS_Depot] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTMS_Depot.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        GetSQL_Delete_TMS_Depot = sSQL

    End Function

#End Region

#Region " Get SQL "

    ''' <summary>
    ''' Returns a SELECT over depots with the translatable columns resolved for the current
    ''' language, then appends sCondition as given; an empty condition returns every depot.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Depot(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            ' The inner query is wrapped in a derived table aliased [TMS_Depot] so that a
            ' condition such as " WHERE [Code] = 'X'" is applied to the language-resolved output
            ' columns rather than to the raw base columns.
            sSQL = " SELECT * FROM ("
            sSQL += " SELECT "
            sSQL += "  [TMS_Depot].[ID] "
            ' Each GetSQL_MLField call yields the expression for one output column named after its
            ' first argument, taken from [TMS_Depot] or [TMS_Depot_ML]; the names produced here
            ' are the ones Populate_TMS_Depot reads.
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TMS_Depot", "TMS_Depot_ML", "Code")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "TMS_Depot", "TMS_Depot_ML", "Name")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "ContactPerson", "TMS_Depot", "TMS_Depot_ML", "ContactPerson")
            sSQL += ", [AddressID] "
            sSQL += ", [Active] "
            sSQL += ", [BranchID] "
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "TMS_Depot", "TMS_Depot_ML", "Notes")
            sSQL += ", [LastUpdated] "
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef1", "TMS_Depot", "TMS_Depot_ML", "UserDef1")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef2", "TMS_Depot", "TMS_Depot_ML", "UserDef2")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef3", "TMS_Depot", "TMS_Depot_ML", "UserDef3")
            sSQL += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef4", "TMS_Depot", "TMS_Depot_ML", "UserDef4")
            sSQL += ", [RMWarehouseID] "
            sSQL += ", [TimeZoneID] "
            sSQL += ", [VirtualDepot] "
            sSQL += " FROM [TMS_Depot] "
            sSQL += " LEFT JOIN [TMS_Depot_ML]"
            sSQL += " ON [TMS_Depot_ML].[DepotID] = [TMS_Depot].[ID]"
            ' On SQL Server the language test sits in the ON clause, so a depot with no
            ' translation for the current language is still returned with its ML side null; other
            ' database types apply the test in a WHERE that also keeps depots with no ML row at
            ' all.
            If typConnection.dbcConnector.GetDatabaseType = "SQL Server" Then
                sSQL += " AND [TMS_Depot_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            Else
                sSQL += " WHERE [TMS_Depot_ML].[ID] IS NULL OR [TMS_Depot_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            End If
            ' A trailing space after the alias lets sCondition begin directly with WHERE or ORDER
            ' BY.
            sSQL += ") AS [TMS_Depot] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        GetSQL_TMS_Depot = sSQL

    End Function

#End Region

#Region " User Functions "

    ''' <summary>
    ''' Tells whether another depot already uses sCode; pass the ID of the depot being edited as
    ''' lExceptID so that its own row does not count, while the default 0 excludes nothing.
    ''' </summary>
    Public Shared Function IsExist_TMS_Depot(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        Dim blnReturn As Boolean = False

        Try

            ' For example, editing depot 7 with Code "D1" sends " WHERE [Code] = 'D1' AND [ID] <>
            ' 7"; a match is any row whose ID is above zero, and an empty result returns the
            ' default object, which fails that test.
            If GetTMS_Depot(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection).ID > 0 Then blnReturn = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        IsExist_TMS_Depot = blnReturn

    End Function

#End Region

#Region " Save/Insert "

    ''' <summary>
    ''' Saves an existing depot inside one transaction: address first, then a single batch of email,
    ''' telephone and depot SQL, then the language row when needed, and commits only if every step
    ''' succeeded.
    ''' </summary>
    Public Shared Function UpdateTMS_Depot(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            ' The transaction is opened before the address is saved so that a later failure rolls
            ' back the address together with the depot.
            typConnection.dbcConnector.BeginTransaction()

            'Save Address first
            typTMS_Depot.AddressID = clsAddress.SaveAddress(typTMS_Depot.Address, typConnection)
            ' SaveAddress returns the address ID, and any value above -1 counts as success; that
            ' ID is written into the depot before its UPDATE is built so the new address link is
            ' saved.
            If typTMS_Depot.AddressID > -1 Then bReturn = True

            If bReturn = True Then
                ' Emails and telephones are placed ahead of the depot UPDATE in the same batch;
                ' because the depot already has an ID, their ReferenceID is that real ID.
                sSQL &= SaveEmails(typTMS_Depot, typConnection) & vbNewLine
                sSQL &= SaveTelephoneNumbers(typTMS_Depot, typConnection) & vbNewLine
                Dim sDepotSQL As String = ""
                ' This condition and the one before the ML update are exact complements, so each
                ' save writes the text columns through exactly one path. With default language 1,
                ' current language 2 and display-only off, the non-ML update runs followed by the
                ' ML update; with current language 1, or display-only on, the full update runs and
                ' the ML step is skipped.
                If Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                    sDepotSQL = GetSQL_Update_TMS_Depot(typTMS_Depot, typConnection)
                Else
                    sDepotSQL = GetSQL_Update_TMS_Depot_NonML(typTMS_Depot, typConnection)
                End If
                sSQL &= sDepotSQL
                ' An empty depot statement means validation failed, so the batch is not run and
                ' the transaction is rolled back below.
                If sDepotSQL = "" Then bReturn = False Else bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bReturn = True Then
                If Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = False And typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                    bReturn = clsDepot_ML.Update_TMS_Depot_ML(typTMS_Depot, typConnection)
                End If
            End If

            If bReturn = True Then

                ' The result is set on both branches and Exit Function follows, so the assignment
                ' after the Catch is reached only when an exception is thrown.
                typConnection.dbcConnector.CommitTransaction()

                UpdateTMS_Depot = True

            Else

                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                UpdateTMS_Depot = False

            End If

            Exit Function

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        UpdateTMS_Depot = bReturn

    End Function

    ''' <summary>
    ''' Adds a new depot and its address, emails and telephones in one transaction; no
    ''' [TMS_Depot_ML] row is written here, so the text is stored only in the base table.
    ''' </summary>
    Public Shared Function InsertTMS_Depot(ByVal typTMS_Depot As cls_TMS_Depot, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            ' Forcing ID to 0 makes SaveEmails and SaveTelephoneNumbers reset each child's ID too,
            ' so every related row is inserted new even if the object was copied from an existing
            ' depot.
            typTMS_Depot.ID = 0 'Always add record

            typConnection.dbcConnector.BeginTransaction()

            'Save Address first
            typTMS_Depot.AddressID = clsAddress.SaveAddress(typTMS_Depot.Address, typConnection)
            If typTMS_Depot.AddressID > -1 Then bReturn = True

            If bReturn = True Then
                ' The batch declares @DepotID, runs the INSERT, stores @@IDENTITY into @DepotID,
                ' then appends the child SQL, whose _SQL_ReferenceID names that same variable; the
                ' SET has to come after the INSERT and before any child statement.
                sSQL &= "DECLARE @DepotID as BigInt " & vbNewLine

                'Insert Table
                Dim sInsertSQL As String = GetSQL_Insert_TMS_Depot(typTMS_Depot, typConnection)
                sSQL &= sInsertSQL
                sSQL &= "SET @DepotID = @@IDENTITY " & vbNewLine


                'Insert Related Tables (side)
                sSQL &= SaveEmails(typTMS_Depot, typConnection) & vbNewLine
                sSQL &= SaveTelephoneNumbers(typTMS_Depot, typConnection) & vbNewLine

                ' Only the depot INSERT is tested for an empty result; the DECLARE and SET lines
                ' are always present, so sSQL itself is never empty.
                If sInsertSQL = "" Then bReturn = False Else bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If

            If bReturn = True Then

                typConnection.dbcConnector.CommitTransaction()

                InsertTMS_Depot = True

            Else

                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                InsertTMS_Depot = False

            End If

            Exit Function

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        InsertTMS_Depot = bReturn

    End Function

#End Region

#Region " Save Variables functions"

    ''' <summary>
    ''' Returns the concatenated save SQL for every email of the depot, first tagging each email as
    ''' belonging to a depot with this depot's ID; an empty array yields an empty string.
    ''' </summary>
    Public Shared Function SaveEmails(ByVal typDepot As cls_TMS_Depot, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            Dim i As Integer

            For i = 0 To typDepot.Email.Length - 1
                With typDepot.Email(i)
                    .ReferenceType = ReferenceType.DEPOT
                    .ReferenceID = typDepot.ID
                    ' The "@DepotID" name lets the generated SQL point at the batch variable set
                    ' in InsertTMS_Depot, where the depot's ID does not exist yet while the SQL is
                    ' being built.
                    ._SQL_ReferenceID = "@DepotID"
                    ' When the depot is new, each email ID is cleared so that it is saved as a new
                    ' row instead of updating a row that belongs to another depot.
                    If typDepot.ID = 0 Then .ID = 0
                End With

                sSQL &= clsEmail.GetSQL_SaveEmail(typDepot.Email(i), typConnection)

            Next

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        SaveEmails = sSQL

    End Function

    Public Shared Function SaveTelephoneNumbers(ByVal typDepot As cls_TMS_Depot, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            Dim i As Integer

            For i = 0 To typDepot.Telephone.Length - 1
                With typDepot.Telephone(i)
                    .ReferenceType = ReferenceType.DEPOT
                    .ReferenceID = typDepot.ID
                    ._SQL_ReferenceID = "@DepotID"
                    If typDepot.ID = 0 Then .ID = 0
                End With

                sSQL &= clsTelephone.GetSQL_SaveTelephone(typDepot.Telephone(i), typConnection)

            Next

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        SaveTelephoneNumbers = sSQL

    End Function

#End Region

#Region " Get Function "

    ''' <summary>
    ''' Convenience overload that turns the ID into a WHERE clause and delegates to the string
    ''' overload, keeping the same bHeaderOnly behaviour.
    ''' </summary>
    Public Shared Function GetTMS_Depot(ByVal lDepotID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_TMS_Depot

        'Return a filled TMS_Depot object

        Dim typTMS_Depot As New cls_TMS_Depot

        Try

            typTMS_Depot = GetTMS_Depot(" WHERE [ID] = " & lDepotID, typConnection, bHeaderOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        GetTMS_Depot = typTMS_Depot

    End Function

    ''' <summary>
    ''' Runs GetSQL_TMS_Depot with sSearchClause and fills an object from the first row only, so a
    ''' clause that matches several depots returns just one of them; no match returns a default
    ''' object.
    ''' </summary>
    Public Shared Function GetTMS_Depot(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_TMS_Depot

        'Return a filled TMS_Depot object

        Dim typTMS_Depot As New cls_TMS_Depot

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_Depot(sSearchClause, typConnection)

            Dim dstDataset As Data.DataSet

            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                Case DBConnector.TrueFalseErrorType.False

                    typTMS_Depot = Populate_TMS_Depot(dstDataset, typConnection, 0)

                    With typTMS_Depot

                        ' A full load makes four more round trips, for branch, address, telephones
                        ' and emails; pass bHeaderOnly = True when only the depot's own columns
                        ' are needed.
                        If bHeaderOnly = False Then
                            Dim typBranch As cls_Branch
                            typBranch = clsBranch.GetBranch(typTMS_Depot.BranchID, typConnection)
                            ._BranchCode = typBranch.Code
                            ._BranchName = typBranch.Name
                            ' The address is loaded into the object's existing Address instance
                            ' and looked up by AddressID, whereas telephones and emails are looked
                            ' up by the depot ID under ReferenceType.DEPOT.
                            clsAddress.GetAddress(typConnection, .AddressID, .Address)
                            .Telephone = clsTelephone.Populate_Telephone(typConnection, ReferenceType.DEPOT, .ID)
                            .Email = clsEmail.Populate_Email(typConnection, ReferenceType.DEPOT, .ID)
                        End If

                    End With

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        GetTMS_Depot = typTMS_Depot

    End Function

    ''' <summary>
    ''' Returns SQL that finds the depot for a pickup/delivery area by both links at once, combined
    ''' with UNION ALL, so up to two rows can come back.
    ''' </summary>
    Public Shared Function GetSQL_DepotFromPickupDeliveryArea(ByVal lPickupDeliveryAreaID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            'NOTE: PDA could be linked to the depot through two way :
            'Case 1: PickupDeliveryArea.DepotID -  PickupDeliveryAreaID is provided
            'Case 2: PickupDeliveryAreaDepot.DepotID - PickupDeliveryAreaDepot.PickupDeliveryAreaID is provided
            'So first try to get the Depot from Case 1. If not exist try case 2.

            'Case 1:
            sSQL = " SELECT TOP 1 D.* "
            ' Columns come from [D].* without language resolution, so the row carries the raw
            ' base-table values that Populate_TMS_Depot reads by column name.
            sSQL += " FROM "
            sSQL += "   [PickupDeliveryArea] AS [A] "
            sSQL += "   INNER JOIN [TMS_Depot] AS [D] ON [A].[DepotID] = [D].[ID] "
            sSQL += " WHERE "
            sSQL += "   [A].[ID] = " & lPickupDeliveryAreaID
            sSQL += " UNION ALL "

            'Case 2:
            sSQL += " SELECT TOP 1 D.* "
            sSQL += " FROM "
            sSQL += "   [PickupDeliveryAreaDepot] AS [A] "
            sSQL += "   INNER JOIN [TMS_Depot] AS [D] ON [A].[DepotID] = [D].[ID] "
            sSQL += " WHERE "
            ' The second link only considers the mapping row marked IsDefault = 1, so an area
            ' mapped to several depots gives at most one here.
            sSQL += "   [A].[PickupDeliveryAreaID] = " & lPickupDeliveryAreaID & " AND [A].[IsDefault] = 1"

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        GetSQL_DepotFromPickupDeliveryArea = sSQL

    End Function

    ''' <summary>
    ''' Returns the ID from the first row of GetSQL_DepotFromPickupDeliveryArea, or 0 when neither
    ''' link finds a depot or the query fails.
    ''' </summary>
    Public Shared Function GetDepotIDFromPickupDeliveryArea(ByVal lPickupDeliveryAreaID As Long, ByVal typConnection As clsConnectionVars) As Long

        Dim lReturn As Long = 0

        Try

            Dim typTMS_Depot As New cls_TMS_Depot

            Dim sSQL As String = ""

            sSQL = GetSQL_DepotFromPickupDeliveryArea(lPickupDeliveryAreaID, typConnection)

            Dim dstDataset As Data.DataSet

            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                Case DBConnector.TrueFalseErrorType.False

                    lReturn = Populate_TMS_Depot(dstDataset, typConnection, 0).ID

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        GetDepotIDFromPickupDeliveryArea = lReturn

    End Function

#End Region

#Region " Interface Functions "

    ''' <summary>
    ''' Resolves a depot for AdvancedTextBox by ID, Code or Name and writes ID, Code and Name back
    ''' through the ByRef arguments; it returns True only when exactly one depot matches.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try

            Dim sSQL As String = ""

            Dim dstData As Data.DataSet
            Dim typConnection As clsConnectionVars

            Dim typManageParameters As New ManageParameters.clsManageParameters
            typManageParameters.CentralHandler = chlHandler
            ' This instance method receives only the central handler, so it builds its own
            ' connection variables from it rather than taking a clsConnectionVars like the shared
            ' methods.
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, typManageParameters)

            ' For Code and Name searches the query is wrapped so the filter applies to the
            ' language-resolved columns, and TOP 2 is enough to tell one match from several
            ' without reading them all.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL += " SELECT TOP 2 * FROM ("
            End If

            sSQL += " SELECT "
            sSQL += "  [TMS_Depot].[ID] "
            sSQL += ", " & typConnection.dbcConnector.GetSQL_MLField("Code", "TMS_Depot", "TMS_Depot_ML", "Code")
            sSQL += ", " & typConnection.dbcConnector.GetSQL_MLField("Name", "TMS_Depot", "TMS_Depot_ML", "Name")
            sSQL += " FROM [TMS_Depot] "
            sSQL += " LEFT JOIN [TMS_Depot_ML] "
            sSQL += " ON [TMS_Depot_ML].[DepotID] = [TMS_Depot].[ID]"
            ' Here the language test always sits in the ON clause, whatever the database type,
            ' unlike GetSQL_TMS_Depot.
            sSQL += " AND [TMS_Depot_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL += " WHERE [TMS_Depot].[ID] = " & lID

            Else
                sSQL += " ) As [TMS_Depot] "
                sSQL += " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL += " Code = " & typConnection.dbcConnector.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL += " Name = " & typConnection.dbcConnector.Str2SQL(sDescription)
                End Select

            End If

            dstData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    GetDetails = False
                Exit Function
                Case DBConnector.TrueFalseErrorType.True
                    GetDetails = False
                Exit Function
                Case DBConnector.TrueFalseErrorType.False

                    ' Two rows mean the Code or Name is ambiguous, for example two depots both
                    ' named "North", so no depot is chosen and False is returned.
                    If dstData.Tables(0).Rows.Count > 1 Then
                        GetDetails = False
                    Exit Function
                    End If

                    ' The values written back come from the resolved query, so a search by Code
                    ' also returns the matching Name and ID, and a search by ID returns both text
                    ' fields.
                    sCode = dstData.Tables(0).Rows(0).Item("Code")
                    sDescription = dstData.Tables(0).Rows(0).Item("Name")
                    lID = dstData.Tables(0).Rows(0).Item("ID")

                    GetDetails = True
                Exit Function

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try

        ' Reached after an exception, or if the empty check returns a value none of the cases
        ' handle, so the caller sees no match.
        GetDetails = False

    End Function

#End Region

End Class
