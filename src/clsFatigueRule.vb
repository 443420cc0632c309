' Maps rows of the TMS_FatigueRule table to cls_TMS_FatigueRule objects and writes those objects
' back as SQL text. A read goes from GetTMS_FatigueRule by ID, to the search-clause overload, to
' GetSQL_TMS_FatigueRule for the SELECT, then to the connector's dataset, and
' Populate_TMS_FatigueRule copies one row into a new object. Inserts and updates build their
' statement with the matching GetSQL_ method and run it through ExecSQL, which returns success as
' a Boolean. The class holds no state of its own; every method relies on the passed connection for
' the connector, the error handler and the current user ID. Exceptions are reported to that
' handler and not rethrown, so callers receive defaults, False or a logging statement.
Imports DBConnector
Imports CentralHandlerLibrary.CentralHandlerLibrary

''' <summary>
''' All members are Shared, so callers use the class without creating an instance.
''' </summary>
Public Class clsFatigueRule

    ''' <summary>
    ''' Populates the structure from the dataset row
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="lRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_TMS_FatigueRule(dtsDataset As DataSet,
                                                    typConnection As clsConnectionVars,
                                                    Optional lRow As Long = 0) As cls_TMS_FatigueRule
        ' The object is created before the Try, so the caller always gets a non-null instance. On
        ' an empty dataset, an error or an exception, it keeps default values or whichever fields
        ' were set before the failure.
        Dim typTMS_FatigueRule As New cls_TMS_FatigueRule
        Try

            ' There are three outcomes. Error reports the connector's stored exception, and False
            ' means the dataset has rows, so the row is copied. True, an empty dataset, matches no
            ' Case and leaves the defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' lRow picks the row in the first table, and the default of 0 reads the first
                    ' row. An index at or past the row count throws, and the Catch below reports
                    ' it.
                    Dim drRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    ' Only the two date columns are checked for DBNull. A null in any other column
                    ' makes its cast throw, so every field after it keeps its default; a null
                    ' MaxWork, for example, leaves MaxWork and the fields after it unset while ID,
                    ' RuleNo and TimePeriod are filled.
                    typTMS_FatigueRule.ID = CType(drRow("ID"), Long)
                    typTMS_FatigueRule.RuleNo = drRow("RuleNo").ToString
                    typTMS_FatigueRule.TimePeriod = CType(drRow("TimePeriod"), Double)
                    typTMS_FatigueRule.MaxWork = CType(drRow("MaxWork"), Double)
                    typTMS_FatigueRule.MaxLongHours = CType(drRow("MaxLongHours"), Double)
                    typTMS_FatigueRule.MinTotalRest = CType(drRow("MinTotalRest"), Double)
                    typTMS_FatigueRule.MinRestBlockLength = CType(drRow("MinRestBlockLength"), Double)
                    typTMS_FatigueRule.NightRestFlag = CType(drRow("NightRestFlag"), Integer)
                    typTMS_FatigueRule.MinConsecutiveDays = CType(drRow("MinConsecutiveDays"), Integer)
                    typTMS_FatigueRule.EnteredByID = CType(drRow("EnteredByID"), Long)
                    ' A null date is skipped, so the property keeps its default value.
                    If Not IsDBNull(drRow("DateCreated")) Then typTMS_FatigueRule.DateCreated = CType(drRow("DateCreated"), Date)
                    If Not IsDBNull(drRow("LastUpdated")) Then typTMS_FatigueRule.LastUpdated = CType(drRow("LastUpdated"), Date)
                    typTMS_FatigueRule.LastUserID = CType(drRow("LastUserID"), Long)
                    typTMS_FatigueRule.FatigueSchemeID = CType(drRow("FatigueSchemeID"), Long)
                    ' HoursBeforeFirst is read as Decimal, while the other duration columns are
                    ' read as Double.
                    typTMS_FatigueRule.HoursBeforeFirst = CType(drRow("HoursBeforeFirst"), Decimal)
                    drRow = Nothing

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_FatigueRule

    End Function

    ''' <summary>
    ''' Updates the FatigueRule record with the values in the structure
    ''' </summary>
    ''' <param name="typTMS_FatigueRule"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateTMS_FatigueRule(ByVal typTMS_FatigueRule As cls_TMS_FatigueRule,
                                                 ByVal typConnection As clsConnectionVars) As Boolean
        ' The function name serves as the result variable. Setting it to False first means any
        ' path through the Catch returns False.
        UpdateTMS_FatigueRule = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_TMS_FatigueRule(typTMS_FatigueRule, typConnection)
            ' The ExecSQL result is the return value. When it is False, the connector's last
            ' exception is also reported, so the caller gets both False and the message.
            UpdateTMS_FatigueRule = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not UpdateTMS_FatigueRule Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new TMS_FatigueRule record with the values in the structure
    ''' </summary>
    ''' <param name="typTMS_FatigueRule"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertTMS_FatigueRule(ByVal typTMS_FatigueRule As cls_TMS_FatigueRule,
                                                 ByVal typConnection As clsConnectionVars) As Boolean
        InsertTMS_FatigueRule = False
        Try

            Dim strSQL As String = ""
            ' @RuleNo must be declared in the same batch because the VALUES list from
            ' GetSQL_Insert_TMS_FatigueRule refers to it; that insert text run on its own would
            ' fail on an undeclared variable.
            strSQL = "DECLARE @RuleNo AS NVarChar(10) "
            ' The text returned by GenerateNumber is placed inside parentheses as the SET
            ' expression, so the server evaluates it in the same batch. The object's own RuleNo is
            ' never used on insert.
            strSQL &= " SET @RuleNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "FATIGUE_RULE", "", "", False, "", 0, False) & ") "
            strSQL &= GetSQL_Insert_TMS_FatigueRule(typTMS_FatigueRule, typConnection)

            InsertTMS_FatigueRule = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not InsertTMS_FatigueRule Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_TMS_FatigueRule(ByVal typTMS_FatigueRule As cls_TMS_FatigueRule,
                                                         ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_FatigueRule = ""
        Try
            With typTMS_FatigueRule

                ' The column list must stay in the same order as the VALUES list below. ID is not
                ' among the columns written.
                GetSQL_Insert_TMS_FatigueRule = " INSERT INTO [TMS_FatigueRule] "
                GetSQL_Insert_TMS_FatigueRule &= " ( "
                GetSQL_Insert_TMS_FatigueRule &= "  [RuleNo] "
                GetSQL_Insert_TMS_FatigueRule &= ", [TimePeriod] "
                GetSQL_Insert_TMS_FatigueRule &= ", [MaxWork] "
                GetSQL_Insert_TMS_FatigueRule &= ", [MaxLongHours] "
                GetSQL_Insert_TMS_FatigueRule &= ", [MinTotalRest] "
                GetSQL_Insert_TMS_FatigueRule &= ", [MinRestBlockLength] "
                GetSQL_Insert_TMS_FatigueRule &= ", [NightRestFlag] "
                GetSQL_Insert_TMS_FatigueRule &= ", [MinConsecutiveDays] "
                GetSQL_Insert_TMS_FatigueRule &= ", [EnteredByID] "
                GetSQL_Insert_TMS_FatigueRule &= ", [DateCreated] "
                GetSQL_Insert_TMS_FatigueRule &= ", [LastUpdated] "
                GetSQL_Insert_TMS_FatigueRule &= ", [LastUserID] "
                GetSQL_Insert_TMS_FatigueRule &= ", [FatigueSchemeID] "
                GetSQL_Insert_TMS_FatigueRule &= ", [HoursBeforeFirst] "
                GetSQL_Insert_TMS_FatigueRule &= " ) "
                GetSQL_Insert_TMS_FatigueRule &= " VALUES "
                GetSQL_Insert_TMS_FatigueRule &= " ( "
                GetSQL_Insert_TMS_FatigueRule &= "  @RuleNo"
                ' Numeric properties are concatenated unquoted. TimePeriod 24 and MaxWork 12, for
                ' example, produce " VALUES  (   @RuleNo, 24, 12" and so on.
                GetSQL_Insert_TMS_FatigueRule &= ", " & .TimePeriod
                GetSQL_Insert_TMS_FatigueRule &= ", " & .MaxWork
                GetSQL_Insert_TMS_FatigueRule &= ", " & .MaxLongHours
                GetSQL_Insert_TMS_FatigueRule &= ", " & .MinTotalRest
                GetSQL_Insert_TMS_FatigueRule &= ", " & .MinRestBlockLength
                GetSQL_Insert_TMS_FatigueRule &= ", " & .NightRestFlag
                GetSQL_Insert_TMS_FatigueRule &= ", " & .MinConsecutiveDays
                ' EnteredByID and LastUserID both come from the handler's current UserID, not from
                ' the object. DateCreated and LastUpdated come from the server clock through
                ' getdate().
                GetSQL_Insert_TMS_FatigueRule &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_TMS_FatigueRule &= ", getdate() "
                GetSQL_Insert_TMS_FatigueRule &= ", getdate() "
                GetSQL_Insert_TMS_FatigueRule &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_TMS_FatigueRule &= ", " & .FatigueSchemeID
                GetSQL_Insert_TMS_FatigueRule &= ", " & .HoursBeforeFirst
                GetSQL_Insert_TMS_FatigueRule &= " ) "
            End With

        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError with this method's name.
            ' A caller that executes the string therefore runs that call and not a partial
            ' statement.
            GetSQL_Insert_TMS_FatigueRule = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Update_TMS_FatigueRule(ByVal typTMS_FatigueRule As cls_TMS_FatigueRule,
                                                         ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_FatigueRule = ""
        Try
            With typTMS_FatigueRule
                ' The update rewrites the editable columns and restamps LastUpdated and
                ' LastUserID. It never touches EnteredByID or DateCreated, so the creation details
                ' survive every update.
                GetSQL_Update_TMS_FatigueRule = " UPDATE [TMS_FatigueRule] "
                GetSQL_Update_TMS_FatigueRule &= " SET "
                ' RuleNo, the only text column, goes through Str2SQL; all the other values are
                ' concatenated as plain numbers.
                GetSQL_Update_TMS_FatigueRule &= "  [RuleNo] = " & typConnection.dbcConnector.Str2SQL(.RuleNo)
                GetSQL_Update_TMS_FatigueRule &= ", [TimePeriod] = " & .TimePeriod
                GetSQL_Update_TMS_FatigueRule &= ", [MaxWork] = " & .MaxWork
                GetSQL_Update_TMS_FatigueRule &= ", [MaxLongHours] = " & .MaxLongHours
                GetSQL_Update_TMS_FatigueRule &= ", [MinTotalRest] = " & .MinTotalRest
                GetSQL_Update_TMS_FatigueRule &= ", [MinRestBlockLength] = " & .MinRestBlockLength
                GetSQL_Update_TMS_FatigueRule &= ", [NightRestFlag] = " & .NightRestFlag
                GetSQL_Update_TMS_FatigueRule &= ", [MinConsecutiveDays] = " & .MinConsecutiveDays
                GetSQL_Update_TMS_FatigueRule &= ", [LastUpdated] = getdate() "
                GetSQL_Update_TMS_FatigueRule &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_TMS_FatigueRule &= ", [FatigueSchemeID] = " & .FatigueSchemeID
                GetSQL_Update_TMS_FatigueRule &= ", [HoursBeforeFirst] = " & .HoursBeforeFirst
                ' The target row is chosen by the object's ID alone. An object with ID 7, for
                ' example, ends the statement with " WHERE  [ID]  =  7".
                GetSQL_Update_TMS_FatigueRule &= " WHERE "
                GetSQL_Update_TMS_FatigueRule &= " [ID] "
                GetSQL_Update_TMS_FatigueRule &= " = "
                GetSQL_Update_TMS_FatigueRule &= .ID
            End With

        Catch ex As Exception
            GetSQL_Update_TMS_FatigueRule = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Delete_TMS_FatigueRule(ByVal typTMS_FatigueRule As cls_TMS_FatigueRule,
                                                         ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_FatigueRule = ""
        Try
            ' This method only builds the text; nothing in this class executes it. The row is
            ' matched by ID alone, so only the object's ID matters here.
            GetSQL_Delete_TMS_FatigueRule = " DELETE [TMS_FatigueRule] "
            GetSQL_Delete_TMS_FatigueRule &= " WHERE "
            GetSQL_Delete_TMS_FatigueRule &= " [ID] = " & typTMS_FatigueRule.ID
        Catch ex As Exception
            GetSQL_Delete_TMS_FatigueRule = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the SQL used to get the TMS_FatigueRule
    ''' </summary>
    ''' <param name="sCondition"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_TMS_FatigueRule(ByVal sCondition As String,
                                                  typConnection As clsConnectionVars) As String
        GetSQL_TMS_FatigueRule = ""
        Try
            ' Populate_TMS_FatigueRule reads these column names by name, so renaming a column here
            ' requires the same change there.
            GetSQL_TMS_FatigueRule = " SELECT "
            GetSQL_TMS_FatigueRule &= "  [ID] "
            GetSQL_TMS_FatigueRule &= ", [RuleNo] "
            GetSQL_TMS_FatigueRule &= ", [TimePeriod] "
            GetSQL_TMS_FatigueRule &= ", [MaxWork] "
            GetSQL_TMS_FatigueRule &= ", [MaxLongHours] "
            GetSQL_TMS_FatigueRule &= ", [MinTotalRest] "
            GetSQL_TMS_FatigueRule &= ", [MinRestBlockLength] "
            GetSQL_TMS_FatigueRule &= ", [NightRestFlag] "
            GetSQL_TMS_FatigueRule &= ", [MinConsecutiveDays] "
            GetSQL_TMS_FatigueRule &= ", [EnteredByID] "
            GetSQL_TMS_FatigueRule &= ", [DateCreated] "
            GetSQL_TMS_FatigueRule &= ", [LastUpdated] "
            GetSQL_TMS_FatigueRule &= ", [LastUserID] "
            GetSQL_TMS_FatigueRule &= ", [FatigueSchemeID] "
            GetSQL_TMS_FatigueRule &= ", [HoursBeforeFirst] "
            GetSQL_TMS_FatigueRule &= " FROM [TMS_FatigueRule] "
            ' sCondition is appended verbatim after the FROM clause, which already ends in a
            ' space. An empty condition selects every row, and the Get methods then use only the
            ' first.
            GetSQL_TMS_FatigueRule &= sCondition

        Catch ex As Exception
            GetSQL_TMS_FatigueRule = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gets a populated TMS_FatigueRule
    ''' </summary>
    ''' <param name="lTMS_FatigueRuleID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTMS_FatigueRule(lTMS_FatigueRuleID As Long,
                                              typConnection As clsConnectionVars) As cls_TMS_FatigueRule
        Dim typTMS_FatigueRule As New cls_TMS_FatigueRule
        Try
            ' The Long ID is turned into a search clause, so 42 becomes " WHERE [ID] = 42". The
            ' call then resolves to the String overload by argument type.
            typTMS_FatigueRule = GetTMS_FatigueRule(" WHERE [ID] = " & lTMS_FatigueRuleID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_FatigueRule
    End Function

    ''' <summary>
    ''' Gets a populated TMS_FatigueRule
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTMS_FatigueRule(ByVal sSearchClause As String,
                                              ByVal typConnection As clsConnectionVars) As cls_TMS_FatigueRule
        Dim typTMS_FatigueRule As New cls_TMS_FatigueRule
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TMS_FatigueRule(sSearchClause, typConnection)
            ' Populate is called with its default row of 0. If the clause matches several rows
            ' only the first is returned, and if it matches none a default object comes back.
            typTMS_FatigueRule = Populate_TMS_FatigueRule(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_FatigueRule
    End Function

End Class
