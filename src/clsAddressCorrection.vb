''' <summary>
''' Stores, looks up and applies address-correction rules in the AddressCorrection table, where each
''' rule pairs input name, address, suburb, postcode, state and country values with replacement
''' ("Fix") values. The GetSQL_ functions only build SQL text; the other functions run that text
''' through the connector held in typConnection, which also holds the transaction state, the last
''' error and the error handler. Reads flow from GetSQL_AddressCorrection with an appended clause,
''' through GetDataSet, to Populate_AddressCorrection, which copies one row into a
''' cls_AddressCorrection. Writes call BeginTransaction, ExecTransaction and then either
''' CommitTransaction or RollbackTransaction, in that order. Apply_AddressCorrection merges the
''' fixes of every rule that matches a record, with blank rule fields acting as wildcards.
''' </summary>
Public Class clsAddressCorrection

    ''' <summary>
    ''' Copies row iRow (default 0, the first row) of the first table into a new object. For an
    ''' empty dataset the caller gets an unfilled object with no error reported. On a connector
    ''' error or an exception the caller still gets the object, holding only the fields set before
    ''' the failure.
    ''' </summary>
    Public Shared Function Populate_AddressCorrection( _
            ByVal dtsDataset As DataSet, _
            ByVal typConnection As clsConnectionVars, _
            Optional ByVal iRow As Integer = 0 _
        ) As cls_AddressCorrection

        Dim typAddressCorrection = New cls_AddressCorrection()

        Try

            ' DatasetIsEmpty answers in three ways: Error, True (no rows) or False (has rows).
            ' Only False leads to reading the row.
            Dim lRetval = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If lRetval <> DBConnector.TrueFalseErrorType.Error Then
                If lRetval = DBConnector.TrueFalseErrorType.False Then

                    With dtsDataset.Tables(0).Rows(iRow)
                        ' ID, StateIDFix, CountryIDFix and Active are assigned without ToString,
                        ' so a DBNull there raises an exception that the Catch below reports. The
                        ' text columns use ToString, which turns DBNull into an empty string.
                        typAddressCorrection.ID = .Item("ID")
                        typAddressCorrection.Name = .Item("Name").ToString
                        typAddressCorrection.Address = .Item("Address").ToString
                        typAddressCorrection.Suburb = .Item("Suburb").ToString
                        typAddressCorrection.PostCode = .Item("PostCode").ToString
                        typAddressCorrection.StateCode = .Item("StateCode").ToString
                        typAddressCorrection.CountryCode = .Item("CountryCode").ToString
                        typAddressCorrection.NameFix = .Item("NameFix").ToString
                        typAddressCorrection.AddressFix = .Item("AddressFix").ToString
                        typAddressCorrection.SuburbFix = .Item("SuburbFix").ToString
                        typAddressCorrection.PostCodeFix = .Item("PostCodeFix").ToString
                        typAddressCorrection.StateIDFix = .Item("StateIDFix")
                        typAddressCorrection.CountryIDFix = .Item("CountryIDFix")
                        ' When LastUpdated is null in the row, the object keeps its own default
                        ' value for it.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typAddressCorrection.LastUpdated = .Item("LastUpdated")
                        End If
                        typAddressCorrection.Active = .Item("Active")

                        ' These underscore columns are aliases produced by the left joins in
                        ' GetSQL_AddressCorrection. They are wrapped in isnull there, so rows from
                        ' that query deliver '' rather than DBNull.
                        typAddressCorrection._StateFixCode = .Item("_StateFixCode")
                        typAddressCorrection._StateFixDescription = .Item("_StateFixDescription")
                        typAddressCorrection._CountryFixCode = .Item("_CountryFixCode")
                        typAddressCorrection._CountryFixDescription = .Item("_CountryFixDescription")

                    End With
                End If

            Else
                ' On a connector error, the report uses the exception the connector stored,
                ' because no .NET exception was thrown here.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typAddressCorrection
    End Function

    ''' <summary>
    ''' Runs the UPDATE for the object's ID inside a transaction. Returns True only when both the
    ''' execution and the commit succeed. A False from either step, or any exception, rolls back and
    ''' reports the error.
    ''' </summary>
    Public Shared Function UpdateAddressCorrection( _
            ByVal typAddressCorrection As cls_AddressCorrection, _
            ByVal typConnection As clsConnectionVars _
        ) As Boolean

        Dim bRetval As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_AddressCorrection(typAddressCorrection, typConnection)
            bRetval = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit is attempted only after a successful execution. A commit that returns False
            ' also falls through to the rollback below.
            If bRetval = True Then
                bRetval = typConnection.dbcConnector.CommitTransaction()
            End If
            If bRetval = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetval
    End Function

    ''' <summary>
    ''' Same transaction sequence as the update path, but this one inserts a new row and has one
    ''' extra step on failure, shown below.
    ''' </summary>
    Public Shared Function InsertAddressCorrection( _
            ByVal typAddressCorrection As cls_AddressCorrection, _
            ByVal typConnection As clsConnectionVars _
        ) As Boolean

        Dim bRetval As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_AddressCorrection(typAddressCorrection, typConnection)
            bRetval = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bRetval = True Then
                bRetval = typConnection.dbcConnector.CommitTransaction()
            End If
            If bRetval = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the connector's stored error after it has been reported, so a later
                ' GetErrorException does not return this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return bRetval
    End Function

    ''' <summary>
    ''' Starts at True, and each failed check only sets False, so the checks can run in any order. A
    ''' rule needs a Name and at least one of Address, Suburb or PostCode. It also needs at least
    ''' one of AddressFix, SuburbFix, PostCodeFix or a non-zero CountryIDFix; NameFix and StateIDFix
    ''' alone do not count. It fails if name, address, suburb and postcode all equal their fixes.
    ''' Example: Name "A" with NameFix "A", Address "1 X St" with AddressFix "1 X St", and the rest
    ''' blank fails only that last check.
    ''' </summary>
    Public Shared Function ValidateQuickSaveAddressCorrectionRule(ByVal typAddressCorrection As cls_AddressCorrection, _
        ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRetval As Boolean = True
        Try
            With typAddressCorrection

                If .Name = "" Then bRetval = False
                If (.Address = "" And .Suburb = "" And .PostCode = "") Then bRetval = False

                If (.AddressFix = "" And .SuburbFix = "" And .PostCodeFix = "" And _
                    .CountryIDFix = 0) Then bRetval = False
                If ( _
                    .Name = .NameFix And _
                    .Address = .AddressFix And _
                    .Suburb = .SuburbFix And _
                    .PostCode = .PostCodeFix) Then bRetval = False

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bRetval = False
        End Try

        Return bRetval
    End Function

    ''' <summary>
    ''' Validates the rule, then looks for another rule with the same six input fields. If one
    ''' exists, that rule is updated with these values; otherwise a new row is inserted. Validation
    ''' failure returns False without reporting anything.
    ''' </summary>
    Public Shared Function QuickSaveAddressCorrectionRule(ByVal typAddressCorrection As cls_AddressCorrection, _
        ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRetval As Boolean = False
        Dim lID As Long = 0

        Try
            Dim sSQL As String = ""

            If ValidateQuickSaveAddressCorrectionRule(typAddressCorrection, typConnection) = False Then Return False

            ' isExist_AddressCorrection skips rows with the object's own ID. For a new object with
            ' ID 0, any row with the same inputs is found. When editing rule 5 while rule 9 has
            ' identical inputs, the next line sets ID to 9, so the caller's object now points at
            ' rule 9 and rule 9 is the row updated.
            lID = isExist_AddressCorrection(typAddressCorrection, typConnection)

            ' The lookup above runs before BeginTransaction, so it is not part of the transaction.
            typConnection.dbcConnector.BeginTransaction()
            If lID > 0 Then
                typAddressCorrection.ID = lID
                sSQL = GetSQL_Update_AddressCorrection(typAddressCorrection, typConnection)
            Else
                sSQL = GetSQL_Insert_AddressCorrection(typAddressCorrection, typConnection)
            End If

            ' Either statement goes through the same execute, commit and rollback sequence used by
            ' InsertAddressCorrection.
            bRetval = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bRetval = True Then
                bRetval = typConnection.dbcConnector.CommitTransaction()
            End If
            If bRetval = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return bRetval
    End Function

    ''' <summary>
    ''' Builds a single INSERT statement. Text values go through Str2SQL, while StateIDFix,
    ''' CountryIDFix and Active are concatenated as they are. ID is not in the column list, so its
    ''' value comes from the database side. LastUpdated comes from the server's getdate(), not from
    ''' the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AddressCorrection( _
            ByVal typAddressCorrection As cls_AddressCorrection, _
            ByVal typConnection As clsConnectionVars _
        ) As String

        Dim sRetval As String = ""
        With typAddressCorrection
            Try
                sRetval = " INSERT INTO [AddressCorrection] "
                sRetval &= " ( "
                sRetval &= "  [Name] "
                sRetval &= ", [Address] "
                sRetval &= ", [Suburb] "
                sRetval &= ", [PostCode] "
                sRetval &= ", [StateCode] "
                sRetval &= ", [CountryCode] "
                sRetval &= ", [NameFix] "
                sRetval &= ", [AddressFix] "
                sRetval &= ", [SuburbFix] "
                sRetval &= ", [PostCodeFix] "
                sRetval &= ", [StateIDFix] "
                sRetval &= ", [CountryIDFix] "
                sRetval &= ", [LastUpdated] "
                sRetval &= ", [Active] "
                sRetval &= " ) "

                sRetval &= " VALUES "
                sRetval &= " ( "


                ' The values must stay in the same order as the column list above. Adding or
                ' moving a column means changing both lists together.
                sRetval &= "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sRetval &= ", " & typConnection.dbcConnector.Str2SQL(.Address)
                sRetval &= ", " & typConnection.dbcConnector.Str2SQL(.Suburb)
                sRetval &= ", " & typConnection.dbcConnector.Str2SQL(.PostCode)
                sRetval &= ", " & typConnection.dbcConnector.Str2SQL(.StateCode)
                sRetval &= ", " & typConnection.dbcConnector.Str2SQL(.CountryCode)
                sRetval &= ", " & typConnection.dbcConnector.Str2SQL(.NameFix)
                sRetval &= ", " & typConnection.dbcConnector.Str2SQL(.AddressFix)
                sRetval &= ", " & typConnection.dbcConnector.Str2SQL(.SuburbFix)
                sRetval &= ", " & typConnection.dbcConnector.Str2SQL(.PostCodeFix)
                sRetval &= ", " & .StateIDFix
                sRetval &= ", " & .CountryIDFix
                sRetval &= ", getdate() "
                sRetval &= ", " & .Active

                sRetval &= " ) "

            Catch ex As Exception
                ' On an exception, the method returns a call to LogCriticalError with this
                ' method's name. A caller that executes the result therefore runs that call
                ' instead of an insert.
                sRetval = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End With
        Return sRetval
    End Function

    ''' <summary>
    ''' Rewrites every column from the object, keyed on ID. Blank fields in the object overwrite the
    ''' stored values, since there is no partial update. LastUpdated is again set by getdate().
    ''' </summary>
    Public Shared Function GetSQL_Update_AddressCorrection( _
            ByVal typAddressCorrection As cls_AddressCorrection, _
            ByVal typConnection As clsConnectionVars _
        ) As String

        Dim sRetval As String = ""
        With typAddressCorrection

            Try
                sRetval = " UPDATE [AddressCorrection] "
                sRetval &= " SET "
                sRetval &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sRetval &= ", [Address] = " & typConnection.dbcConnector.Str2SQL(.Address)
                sRetval &= ", [Suburb] = " & typConnection.dbcConnector.Str2SQL(.Suburb)
                sRetval &= ", [PostCode] = " & typConnection.dbcConnector.Str2SQL(.PostCode)
                sRetval &= ", [StateCode] = " & typConnection.dbcConnector.Str2SQL(.StateCode)
                sRetval &= ", [CountryCode] = " & typConnection.dbcConnector.Str2SQL(.CountryCode)
                sRetval &= ", [NameFix] = " & typConnection.dbcConnector.Str2SQL(.NameFix)
                sRetval &= ", [AddressFix] = " & typConnection.dbcConnector.Str2SQL(.AddressFix)
                sRetval &= ", [SuburbFix] = " & typConnection.dbcConnector.Str2SQL(.SuburbFix)
                sRetval &= ", [PostCodeFix] = " & typConnection.dbcConnector.Str2SQL(.PostCodeFix)
                sRetval &= ", [StateIDFix] = " & .StateIDFix
                sRetval &= ", [CountryIDFix] = " & .CountryIDFix
                sRetval &= ", [LastUpdated] = getdate() "
                sRetval &= ", [Active] = " & .Active

                sRetval &= " WHERE "
                sRetval &= " [ID] "
                sRetval &= " = "
                sRetval &= typAddressCorrection.ID
            Catch ex As Exception
                ' On failure, the same LogCriticalError text is returned in place of the UPDATE,
                ' as in the insert builder.
                sRetval = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End With

        Return sRetval
    End Function

    ''' <summary>
    ''' Only builds the text. Delete_AddressCorrection writes and runs its own DELETE instead of
    ''' using this.
    ''' </summary>
    Public Shared Function GetSQL_Delete_AddressCorrection( _
            ByVal typAddressCorrection As cls_AddressCorrection, _
            ByVal typConnection As clsConnectionVars _
        ) As String

        Dim sRetval As String = ""

        Try
            sRetval = " DELETE [AddressCorrection] "
            sRetval &= " WHERE "
            sRetval &= " [ID] = " & typAddressCorrection.ID

        Catch ex As Exception
            sRetval = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRetval
    End Function

    ''' <summary>
    ''' Selects every rule column plus the state and country code and description of the fix IDs.
    ''' sCondition is appended verbatim after the joins, so it must start with a space and its own
    ''' WHERE or ORDER BY, and it may refer to the ADR alias.
    ''' </summary>
    Public Shared Function GetSQL_AddressCorrection( _
            ByVal typConnection As clsConnectionVars, _
            Optional ByVal sCondition As String = "" _
        ) As String
        Dim sRetval As String = ""

        Try
            sRetval = " SELECT "
            sRetval &= "  ADR.ID "
            sRetval &= ", ADR.Name "
            sRetval &= ", ADR.[Address] "
            sRetval &= ", ADR.[Suburb] "
            sRetval &= ", ADR.[PostCode] "
            sRetval &= ", ADR.[StateCode] "
            sRetval &= ", ADR.[CountryCode] "
            sRetval &= ", ADR.[NameFix] "
            sRetval &= ", ADR.[AddressFix] "
            sRetval &= ", ADR.[SuburbFix] "
            sRetval &= ", ADR.[PostCodeFix] "
            sRetval &= ", ADR.[StateIDFix] "
            sRetval &= ", ADR.[CountryIDFix] "
            sRetval &= ", ADR.[LastUpdated] "
            sRetval &= ", ADR.[Active] "

            ' isnull turns a missing Param match into '' instead of NULL. For example, StateIDFix
            ' 0 with no Param row still yields a row with empty state text.
            sRetval &= ", isnull(StateFix.Code, '') as _StateFixCode"
            sRetval &= ", isnull(StateFix.Description, '') as _StateFixDescription"
            sRetval &= ", isnull(CountryFix.Code, '') as _CountryFixCode"
            sRetval &= ", isnull(CountryFix.Description, '') as _CountryFixDescription"

            sRetval &= " FROM [AddressCorrection] as ADR "
            ' Param is joined twice under separate aliases because state and country fixes are
            ' both resolved from it. Left joins keep rules whose fix IDs have no Param row.
            sRetval &= " left join Param as StateFix on StateFix.ID = ADR.StateIDFix "
            sRetval &= " left join Param as CountryFix on CountryFix.ID = ADR.CountryIDFix"


            sRetval &= sCondition

        Catch ex As Exception
            sRetval = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRetval
    End Function

    ''' <summary>
    ''' Wraps the string overload with a condition on ADR.ID. When no row has that ID, the result is
    ''' an unfilled object.
    ''' </summary>
    Public Shared Function GetAddressCorrection( _
            ByVal lAddressCorrectionID As Long, _
            ByVal typConnection As clsConnectionVars _
        ) As cls_AddressCorrection
        Dim typAddressCorrection = New cls_AddressCorrection

        Try
            typAddressCorrection = GetAddressCorrection(" WHERE ADR.ID = " & lAddressCorrectionID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAddressCorrection
    End Function

    ''' <summary>
    ''' Only the first returned row is copied, through Populate_AddressCorrection's default iRow of
    ''' 0. If the clause matches several rules, which one comes first depends on the database unless
    ''' the clause includes ORDER BY.
    ''' </summary>
    Public Shared Function GetAddressCorrection( _
            ByVal sSearchClause As String, _
            ByVal typConnection As clsConnectionVars _
        ) As cls_AddressCorrection
        Dim typAddressCorrection = New cls_AddressCorrection
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_AddressCorrection(typConnection, sSearchClause)
            typAddressCorrection = Populate_AddressCorrection(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAddressCorrection
    End Function

    ''' <summary>
    ''' Builds an exact-match condition over all six input fields, skipping the object's own ID.
    ''' Returns the ID of the first matching row, or 0 when there is none, on a connector error, or
    ''' on an exception. Example: ID 0 and Name "Smith" with other fields blank gives "ADR.ID
    ''' &lt;&gt; 0 AND Name = " + Str2SQL("Smith") + " AND (Address = '') AND ...".
    ''' </summary>
    Public Shared Function isExist_AddressCorrection( _
            ByVal typAddressCorrection As cls_AddressCorrection, _
            ByVal typConnection As clsConnectionVars _
        ) As Long
        Dim lRetval As Long = 0
        Dim sWhere As String = ""

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            With typAddressCorrection
                sWhere = ""
                ' After this line sWhere is never empty, so each check below always prefixes AND.
                sWhere &= " ADR.ID <> " & .ID
                'check for Name
                If sWhere <> "" Then sWhere &= " AND "
                ' `> ""` is true for any non-empty string. A Nothing string compares like "" in
                ' VB, so it takes the Else branch and matches only blank stored values.
                If .Name > "" Then
                    sWhere &= " Name = " & typConnection.dbcConnector.Str2SQL(.Name)
                Else
                    sWhere &= " (Name = '') "
                End If

                'check for Address
                If sWhere <> "" Then sWhere &= " AND "
                If .Address > "" Then
                    sWhere &= " Address = " & typConnection.dbcConnector.Str2SQL(.Address)
                Else
                    sWhere &= " (Address = '') "
                End If

                'check for Suburb
                If sWhere <> "" Then sWhere &= " AND "
                If .Suburb.ToString > "" Then
                    sWhere &= " Suburb = " & typConnection.dbcConnector.Str2SQL(.Suburb)
                Else
                    sWhere &= " (Suburb = '')"
                End If

                'check for PostCode
                If sWhere <> "" Then sWhere &= " AND "
                If .PostCode.ToString > "" Then
                    sWhere &= " PostCode = " & typConnection.dbcConnector.Str2SQL(.PostCode)
                Else
                    sWhere &= " (PostCode = '')"
                End If

                'check for StateCode
                If sWhere <> "" Then sWhere &= " AND "
                If .StateCode.ToString > "" Then
                    sWhere &= " StateCode = " & typConnection.dbcConnector.Str2SQL(.StateCode)
                Else
                    sWhere &= " (StateCode = '') "
                End If

                'check for CountryCode
                If sWhere <> "" Then sWhere &= " AND "
                If .CountryCode.ToString > "" Then
                    sWhere &= " CountryCode = " & typConnection.dbcConnector.Str2SQL(.CountryCode)
                Else
                    sWhere &= " (CountryCode = '') "
                End If

            End With

            sSQL = clsAddressCorrection.GetSQL_AddressCorrection(typConnection, " WHERE " & sWhere)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    lRetval = 0

                Case DBConnector.TrueFalseErrorType.False
                    ' When several rules match, the ID comes from whichever row the database
                    ' returned first, since this query has no ORDER BY.
                    lRetval = dtsDataset.Tables(0).Rows(0).Item("ID")

                Case DBConnector.TrueFalseErrorType.True
                    lRetval = 0

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lRetval
    End Function

    ''' <summary>
    ''' Runs the DELETE directly through ExecSQL, without a transaction, and returns ExecSQL's
    ''' result. An error is reported here only when an exception is thrown.
    ''' </summary>
    Public Shared Function Delete_AddressCorrection( _
                ByVal lID As Long, _
                ByVal typConnection As clsConnectionVars _
        ) As Boolean
        Dim bRetVal As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = "DELETE from AddressCorrection WHERE ID = " & lID
            bRetVal = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Clears the passed object's fixes, then fills them from every rule whose input fields each
    ''' either equal the record's value or are blank. A blank field in the record matches only rules
    ''' that are also blank in that field. The same object, changed in place, is returned.
    ''' </summary>
    Public Shared Function Apply_AddressCorrection(ByVal typAddressCorrection As cls_AddressCorrection, _
                ByVal typConnection As clsConnectionVars) As cls_AddressCorrection
        Dim sWhere As String = ""
        Try
            Dim sSQL As String
            Dim dtsDataset As DataSet
            Dim sOrder As String

            sSQL = ""
            sOrder = ""
            ' Clearing first means a fix from an earlier call, or from the caller, does not
            ' survive when no matching rule supplies that field.
            typAddressCorrection.NameFix = ""
            typAddressCorrection.AddressFix = ""
            typAddressCorrection.SuburbFix = ""
            typAddressCorrection.PostCodeFix = ""
            typAddressCorrection.StateIDFix = 0
            typAddressCorrection.CountryIDFix = 0

            typAddressCorrection._CountryFixCode = ""
            typAddressCorrection._CountryFixDescription = ""
            typAddressCorrection._StateFixCode = ""
            typAddressCorrection._StateFixDescription = ""

            With typAddressCorrection

                sWhere = ""
                'check for Name
                If sWhere <> "" Then sWhere &= " AND "
                ' Each field adds "(col = value OR col = '')", which makes a blank rule field a
                ' wildcard. This differs from isExist_AddressCorrection, which requires an exact
                ' match.
                If .Name > "" Then
                    sWhere &= " (Name = " & typConnection.dbcConnector.Str2SQL(.Name)
                    sWhere &= " OR Name = '') "
                Else
                    sWhere &= " (Name = '') "
                End If

                'check for Address
                If sWhere <> "" Then sWhere &= " AND "
                If .Address > "" Then
                    sWhere &= " ( Address = " & typConnection.dbcConnector.Str2SQL(.Address)
                    sWhere &= " OR Address = '') "
                Else
                    sWhere &= " (Address = '') "
                End If

                'check for Suburb
                If sWhere <> "" Then sWhere &= " AND "
                If .Suburb.ToString > "" Then
                    sWhere &= " (Suburb = " & typConnection.dbcConnector.Str2SQL(.Suburb)
                    sWhere &= " OR Suburb = '') "
                Else
                    sWhere &= " (Suburb = '')"
                End If

                'check for PostCode
                If sWhere <> "" Then sWhere &= " AND "
                If .PostCode.ToString > "" Then
                    sWhere &= " (PostCode = " & typConnection.dbcConnector.Str2SQL(.PostCode)
                    sWhere &= " OR PostCode = '') "
                Else
                    sWhere &= " (PostCode = '')"
                End If

                'check for StateCode
                If sWhere <> "" Then sWhere &= " AND "
                If .StateCode.ToString > "" Then
                    sWhere &= " (StateCode = " & typConnection.dbcConnector.Str2SQL(.StateCode)
                    sWhere &= " OR StateCode = '') "
                Else
                    sWhere &= " (StateCode = '') "
                End If

                'check for CountryCode
                If sWhere <> "" Then sWhere &= " AND "
                If .CountryCode.ToString > "" Then
                    sWhere &= " (CountryCode = " & typConnection.dbcConnector.Str2SQL(.CountryCode)
                    sWhere &= " OR CountryCode = '') "
                Else
                    sWhere &= " (CountryCode = '') "
                End If

            End With


            ' The variable carries both the WHERE and the ORDER BY, since GetSQL_AddressCorrection
            ' appends its condition verbatim.
            sOrder = " WHERE " & sWhere
            ' Ascending order puts an empty value before a non-empty one. More specific rules
            ' therefore come later and, in the loop below, overwrite wildcard rules. Name ranks
            ' first, then Address, and so on.
            sOrder &= " ORDER BY Name, Address, Suburb, PostCode, StateCode, CountryCode"
            sSQL = GetSQL_AddressCorrection(typConnection, sOrder)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' For an empty result or a connector error, the fixes stay cleared and nothing is
            ' reported.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.False Then

                ' Each fix field is taken from the last matching row with a non-blank value, so
                ' different rules can supply different fields. Example: rule A (Name '', Suburb
                ' "X", SuburbFix "Y") sorts before rule B (Name "Smith", Suburb '', SuburbFix
                ' "Z"). For a record with Name "Smith" and Suburb "X", both match, and SuburbFix
                ' ends as "Z".
                For Each rdrRow As DataRow In dtsDataset.Tables(0).Rows

                    ' Blank fixes are skipped, so a value set by an earlier row is kept.
                    If rdrRow("NameFix") <> "" Then typAddressCorrection.NameFix = rdrRow("NameFix").ToString
                    If rdrRow("AddressFix") <> "" Then typAddressCorrection.AddressFix = rdrRow("AddressFix").ToString
                    If rdrRow("SuburbFix") <> "" Then typAddressCorrection.SuburbFix = rdrRow("SuburbFix").ToString
                    If rdrRow("PostCodeFix") <> "" Then typAddressCorrection.PostCodeFix = rdrRow("PostCodeFix").ToString
                    ' A StateIDFix of 0 means the row has no state fix. The ID, code and
                    ' description are copied together so the three stay consistent with each
                    ' other.
                    If rdrRow("StateIDFix") <> 0 Then
                        typAddressCorrection.StateIDFix = rdrRow("StateIDFix")
                        typAddressCorrection._StateFixCode = rdrRow("_StateFixCode")
                        typAddressCorrection._StateFixDescription = rdrRow("_StateFixDescription")
                    End If
                    ' The same all-or-nothing copy applies to the country fix, keyed on a non-zero
                    ' CountryIDFix.
                    If rdrRow("CountryIDFix") <> 0 Then
                        typAddressCorrection.CountryIDFix = rdrRow("CountryIDFix")
                        typAddressCorrection._CountryFixCode = rdrRow("_CountryFixCode")
                        typAddressCorrection._CountryFixDescription = rdrRow("_CountryFixDescription")
                    End If

                Next

            End If

        Catch ex As Exception
            ' An exception leaves the object with whatever fixes were merged before the failure,
            ' and that object is still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAddressCorrection
    End Function


End Class
