' Maps rows of the TMS_CompanyFatigueRule table to cls_TMS_FatigueRule objects and builds the SQL
' text that selects, inserts, updates and deletes them. Reads run from GetTMS_CompanyFatigueRule
' by ID, to the overload taking a search clause, to GetSQL_TMS_CompanyFatigueRule, then to the
' connector's dataset, and end in Populate_TMS_CompanyFatigueRule. Inserts and updates build their
' text with the matching GetSQL_ method and run it through typConnection.dbcConnector.ExecSQL.
' Every method is Shared and keeps no state; the connection object supplies the connector, the
' current user ID and the error handler. Failures go to chlHandler.Err_Handler, and the methods
' return a blank object, False, or a LogCriticalError call rather than throwing.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports CommonLibrary 
Imports DBConnector
Imports DBConnector.DBConnector

Public Class clsCompanyFatigueRule

    ''' <summary>
    ''' Copies row lRow of the first table into a new object; lRow defaults to 0, so callers that
    ''' pass nothing get the first row. Option Strict Off lets each Object returned by .Item be
    ''' converted implicitly to the property's type. An index past the last row, or a failed
    ''' conversion, is caught below, and any properties already set keep their values.
    ''' </summary>
    Public Shared Function Populate_TMS_CompanyFatigueRule(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_FatigueRule
        Dim typTMS_CompanyFatigueRule As New cls_TMS_FatigueRule
        Try
            Dim typDataStatus As TrueFalseErrorType
            typDataStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' DatasetIsEmpty gives three results. Error is reported through the handler. True
            ' means no rows, and Exit Try jumps straight to the Return with a default object and
            ' no error raised. Only False reaches the row read.
            If typDataStatus <> TrueFalseErrorType.Error Then
                If typDataStatus = TrueFalseErrorType.True Then Exit Try

                With dtsDataset.Tables(0).Rows(lRow)
                    ' Only DateCreated and LastUpdated are checked for DBNull; every other column
                    ' is assigned as it comes from the row.
                    typTMS_CompanyFatigueRule.ID = .Item("ID")
                    ' RuleNo goes through ToString, so a NULL RuleNo becomes an empty string
                    ' instead of a DBNull value.
                    typTMS_CompanyFatigueRule.RuleNo = .Item("RuleNo").ToString
                    typTMS_CompanyFatigueRule.TimePeriod = .Item("TimePeriod")
                    typTMS_CompanyFatigueRule.MaxWork = .Item("MaxWork")
                    typTMS_CompanyFatigueRule.MaxLongHours = .Item("MaxLongHours")
                    typTMS_CompanyFatigueRule.MinTotalRest = .Item("MinTotalRest")
                    typTMS_CompanyFatigueRule.MinRestBlockLength = .Item("MinRestBlockLength")
                    typTMS_CompanyFatigueRule.NightRestFlag = .Item("NightRestFlag")
                    typTMS_CompanyFatigueRule.MinConsecutiveDays = .Item("MinConsecutiveDays")
                    typTMS_CompanyFatigueRule.EnteredByID = .Item("EnteredByID")
                    ' When either date is NULL its property is left at the default value of the
                    ' new object.
                    If IsDBNull(.Item("DateCreated")) = False Then typTMS_CompanyFatigueRule.DateCreated = .Item("DateCreated")
                    If IsDBNull(.Item("LastUpdated")) = False Then typTMS_CompanyFatigueRule.LastUpdated = .Item("LastUpdated")
                    typTMS_CompanyFatigueRule.LastUserID = .Item("LastUserID")
                    typTMS_CompanyFatigueRule.FatigueSchemeID = .Item("FatigueSchemeID")
                    typTMS_CompanyFatigueRule.HoursBeforeFirst = .Item("HoursBeforeFirst")

                End With
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The object is returned even after an error, so its contents alone cannot show whether
        ' the row was empty or the read failed.
        Return typTMS_CompanyFatigueRule
    End Function

    ''' <summary>
    ''' Builds the UPDATE with GetSQL_Update_TMS_CompanyFatigueRule and returns ExecSQL's result. If
    ''' building the text failed, the string passed to ExecSQL is the LogCriticalError call instead.
    ''' </summary>
    Public Shared Function UpdateTMS_CompanyFatigueRule(ByVal typTMS_CompanyFatigueRule As cls_TMS_FatigueRule, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_CompanyFatigueRule(typTMS_CompanyFatigueRule, typConnection)

            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If bSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    Public Shared Function InsertTMS_CompanyFatigueRule(ByVal typTMS_CompanyFatigueRule As cls_TMS_FatigueRule, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try

            Dim sSQL As String = ""

            sSQL = ""
            sSQL = "DECLARE @RuleNo AS NVarChar(10) "
            ' GenerateNumber's result is wrapped in parentheses after SET, so it has to be SQL
            ' text that yields a single value.
            sSQL = sSQL & " SET @RuleNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "COMPANY_FATIGUE_RULE", "", "", False, "", 0, False) & ") "
            sSQL = sSQL & GetSQL_Insert_TMS_CompanyFatigueRule(typTMS_CompanyFatigueRule, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If bSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    Public Shared Function GetSQL_Insert_TMS_CompanyFatigueRule(ByVal typTMS_CompanyFatigueRule As cls_TMS_FatigueRule, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_CompanyFatigueRule
                sSQL = " INSERT INTO [TMS_CompanyFatigueRule] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [RuleNo] "
                sSQL = sSQL & ", [TimePeriod] "
                sSQL = sSQL & ", [MaxWork] "
                sSQL = sSQL & ", [MaxLongHours] "
                sSQL = sSQL & ", [MinTotalRest] "
                sSQL = sSQL & ", [MinRestBlockLength] "
                sSQL = sSQL & ", [NightRestFlag] "
                sSQL = sSQL & ", [MinConsecutiveDays] "
                sSQL = sSQL & ", [EnteredByID] "
                sSQL = sSQL & ", [DateCreated] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [LastUserID] "
                sSQL = sSQL & ", [FatigueSchemeID] "
                sSQL = sSQL & ", [HoursBeforeFirst] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                sSQL = sSQL & "  @RuleNo "
                sSQL = sSQL & ", " & .TimePeriod
                sSQL = sSQL & ", " & .MaxWork
                sSQL = sSQL & ", " & .MaxLongHours
                sSQL = sSQL & ", " & .MinTotalRest
                sSQL = sSQL & ", " & .MinRestBlockLength
                sSQL = sSQL & ", " & .NightRestFlag
                sSQL = sSQL & ", " & .MinConsecutiveDays
                ' EnteredByID and LastUserID both come from the handler's current UserID, and both
                ' dates come from the server's getdate(), so those four properties on the object
                ' are ignored.
                sSQL = sSQL & ", " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", " & .FatigueSchemeID
                sSQL = sSQL & ", " & .HoursBeforeFirst
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure the method returns a call to LogCriticalError that names this method, not
            ' an empty string, so a caller that runs the result logs the failure. In
            ' InsertTMS_CompanyFatigueRule this call would follow the DECLARE and SET.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' RuleNo is the only value passed through Str2SQL; every other value is concatenated raw.
    ''' DateCreated and EnteredByID are left unchanged. LastUserID is taken from the object here,
    ''' whereas the insert takes it from the handler.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_CompanyFatigueRule(ByVal typTMS_CompanyFatigueRule As cls_TMS_FatigueRule, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_CompanyFatigueRule

                sSQL = " UPDATE [TMS_CompanyFatigueRule] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [RuleNo] = " & typConnection.dbcConnector.Str2SQL(.RuleNo)
                sSQL = sSQL & ", [TimePeriod] = " & .TimePeriod
                sSQL = sSQL & ", [MaxWork] = " & .MaxWork
                sSQL = sSQL & ", [MaxLongHours] = " & .MaxLongHours
                sSQL = sSQL & ", [MinTotalRest] = " & .MinTotalRest
                sSQL = sSQL & ", [MinRestBlockLength] = " & .MinRestBlockLength
                sSQL = sSQL & ", [NightRestFlag] = " & .NightRestFlag
                sSQL = sSQL & ", [MinConsecutiveDays] = " & .MinConsecutiveDays
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [LastUserID] = " & .LastUserID
                sSQL = sSQL & ", [FatigueSchemeID] = " & .FatigueSchemeID
                sSQL = sSQL & ", [HoursBeforeFirst] = " & .HoursBeforeFirst
                ' The statement matches a single row by ID. For example, an ID of 42 ends the text
                ' with " WHERE  [ID]  = 42".
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the object's ID; no method in this class runs it, so the
    ''' caller must pass it to the connector.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CompanyFatigueRule(ByVal typTMS_CompanyFatigueRule As cls_TMS_FatigueRule, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [TMS_CompanyFatigueRule] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typTMS_CompanyFatigueRule.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended right after the table name, so it must start with a space, as in "
    ''' WHERE [ID] = 5". An empty string selects every row. The columns listed here must keep the
    ''' names that Populate_TMS_CompanyFatigueRule reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CompanyFatigueRule(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [RuleNo] "
            sSQL = sSQL & ", [TimePeriod] "
            sSQL = sSQL & ", [MaxWork] "
            sSQL = sSQL & ", [MaxLongHours] "
            sSQL = sSQL & ", [MinTotalRest] "
            sSQL = sSQL & ", [MinRestBlockLength] "
            sSQL = sSQL & ", [NightRestFlag] "
            sSQL = sSQL & ", [MinConsecutiveDays] "
            sSQL = sSQL & ", [EnteredByID] "
            sSQL = sSQL & ", [DateCreated] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & ", [FatigueSchemeID] "
            sSQL = sSQL & ", [HoursBeforeFirst] "
            sSQL = sSQL & " FROM [TMS_CompanyFatigueRule] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Turns the numeric ID into a clause and passes it to the String overload. For example, 15
    ''' becomes " WHERE [ID] = 15". Passing a String argument selects the other overload instead.
    ''' </summary>
    Public Shared Function GetTMS_CompanyFatigueRule(ByVal lTMS_CompanyFatigueRuleID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_FatigueRule
        Dim typTMS_CompanyFatigueRule As New cls_TMS_FatigueRule
        Try
            typTMS_CompanyFatigueRule = GetTMS_CompanyFatigueRule(" WHERE [ID] = " & lTMS_CompanyFatigueRuleID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_CompanyFatigueRule
    End Function

    ''' <summary>
    ''' Runs the built SELECT and fills the result from row 0 only. If several rows match, the first
    ''' row in dataset order is returned. If none match, the result is a blank object and no error
    ''' is reported.
    ''' </summary>
    Public Shared Function GetTMS_CompanyFatigueRule(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_FatigueRule
        Dim typTMS_CompanyFatigueRule As New cls_TMS_FatigueRule
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_CompanyFatigueRule(sSearchClause, typConnection)
            typTMS_CompanyFatigueRule = Populate_TMS_CompanyFatigueRule(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_CompanyFatigueRule
    End Function


End Class
