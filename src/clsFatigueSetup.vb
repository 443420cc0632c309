''' <summary>
''' Maps rows of the TMS_FatigueSetup table to and from cls_TMS_FatigueSetup objects. Reads go
''' through GetTMS_FatigueSetup, which builds a SELECT with GetSQL_TMS_FatigueSetup, fetches a
''' DataSet and hands its first row to Populate_TMS_FatigueSetup. Writes go through
''' Save_TMS_FatigueSetup, which wraps the UPDATE and INSERT text from the two builders in one IF
''' EXISTS batch and runs it with CompleteTransaction. Each method catches exceptions, passes them
''' to the connection's Err_Handler and then returns a value: a default object, False, or a logging
''' statement.
''' </summary>
Public Class clsFatigueSetup
    ''' <summary>
    ''' Fills a new object from row lRow of the first table. lRow is narrowed to Integer, and an
    ''' index past the last row raises an exception that the Catch reports; the object is still
    ''' returned.
    ''' </summary>
    Public Shared Function Populate_TMS_FatigueSetup(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_FatigueSetup
        Dim typTMS_FatigueSetup As New cls_TMS_FatigueSetup
        Try
            ' DatasetIsEmpty gives a three-way result, and the True (empty) case has no branch, so
            ' an empty result returns the object with its constructor defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typTMS_FatigueSetup.ID = CType(.Item("ID"), Long)
                        ' Only the four hour columns and LastUpdated are checked for DBNull; a
                        ' NULL in one of them leaves the class's default value in place.
                        If Not IsDBNull(.Item("StartNightWorkHour")) Then typTMS_FatigueSetup.StartNightWorkHour = CDate(.Item("StartNightWorkHour"))
                        If Not IsDBNull(.Item("FinishNightWorkHour")) Then typTMS_FatigueSetup.FinishNightWorkHour = CDate(.Item("FinishNightWorkHour"))
                        If Not IsDBNull(.Item("StartNightRestHour")) Then typTMS_FatigueSetup.StartNightRestHour = CDate(.Item("StartNightRestHour"))
                        If Not IsDBNull(.Item("FinishNightRestHour")) Then typTMS_FatigueSetup.FinishNightRestHour = CDate(.Item("FinishNightRestHour"))
                        ' LongHoursBaseFigure, LastUserID and TimeBeforeRest are converted without
                        ' a DBNull check, so a NULL there throws; fields set before it stay filled
                        ' and the partly filled object is returned.
                        typTMS_FatigueSetup.LongHoursBaseFigure = CInt(.Item("LongHoursBaseFigure"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_FatigueSetup.LastUpdated = CDate(.Item("LastUpdated"))
                        typTMS_FatigueSetup.LastUserID = CLng(.Item("LastUserID"))
                        typTMS_FatigueSetup.TimeBeforeRest = CDec(.Item("TimeBeforeRest"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_FatigueSetup
    End Function
    ''' <summary>
    ''' Returns CompleteTransaction's result, or False when building or running the batch throws.
    ''' </summary>
    Public Shared Function Save_TMS_FatigueSetup(ByVal typFatigueSetup As cls_TMS_FatigueSetup, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFunctionReturnValue As Boolean

        Try
            Dim sSQL As String = ""

            ' The existence test looks for any row in the table, not for typFatigueSetup.ID, so
            ' once any row exists the UPDATE branch runs and its WHERE [ID] decides which row
            ' changes; an ID matching no row changes nothing and no INSERT follows.
            sSQL = "IF EXISTS(SELECT ID FROM TMS_FatigueSetup) " & vbNewLine
            sSQL = sSQL & " BEGIN " & vbNewLine
            ' Both statements are built before execution even though the server runs only one
            ' branch; if a builder fails, its EXEC LogCriticalError text takes that branch's
            ' place.
            sSQL = sSQL & GetSQL_Update_TMS_FatigueSetup(typFatigueSetup, typConnection)
            sSQL = sSQL & " END ELSE BEGIN " & vbNewLine
            sSQL = sSQL & GetSQL_Insert_TMS_FatigueSetup(typFatigueSetup, typConnection)
            sSQL = sSQL & " END "

            bFunctionReturnValue = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bFunctionReturnValue
    End Function
    ''' <summary>
    ''' Builds INSERT text with the values concatenated in; ID is not in the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_FatigueSetup(ByVal typTMS_FatigueSetup As cls_TMS_FatigueSetup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            With typTMS_FatigueSetup
                sSQLString = " INSERT INTO [TMS_FatigueSetup] "
                sSQLString = sSQLString & " ( "
                sSQLString = sSQLString & "  [StartNightWorkHour] "
                sSQLString = sSQLString & ", [FinishNightWorkHour] "
                sSQLString = sSQLString & ", [StartNightRestHour] "
                sSQLString = sSQLString & ", [FinishNightRestHour] "
                sSQLString = sSQLString & ", [LongHoursBaseFigure] "
                sSQLString = sSQLString & ", [LastUpdated] "
                sSQLString = sSQLString & ", [LastUserID] "
                sSQLString = sSQLString & ", [TimeBeforeRest] "
                sSQLString = sSQLString & " ) "
                sSQLString = sSQLString & " VALUES "
                sSQLString = sSQLString & " ( "
                sSQLString = sSQLString & "  " & typConnection.dbcConnector.Date2SQL(.StartNightWorkHour)
                sSQLString = sSQLString & ", " & typConnection.dbcConnector.Date2SQL(.FinishNightWorkHour)
                sSQLString = sSQLString & ", " & typConnection.dbcConnector.Date2SQL(.StartNightRestHour)
                sSQLString = sSQLString & ", " & typConnection.dbcConnector.Date2SQL(.FinishNightRestHour)
                sSQLString = sSQLString & ", " & .LongHoursBaseFigure
                ' LastUpdated takes the server clock through getdate(), so the object's own
                ' LastUpdated field is not written.
                sSQLString = sSQLString & ", " & "getdate() "
                sSQLString = sSQLString & ", " & .LastUserID
                ' Invariant culture keeps the decimal point a dot: 4.5 is written as 4.5 rather
                ' than 4,5, which in this comma-separated VALUES list would read as two values.
                sSQLString = sSQLString & ", " & .TimeBeforeRest.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQLString = sSQLString & " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a statement that logs the method name in place of the
            ' INSERT, so a batch built from it still holds valid text.
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function
    ''' <summary>
    ''' Uses the same value formatting as the INSERT builder; the WHERE limits the change to the row
    ''' whose ID equals the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_FatigueSetup(ByVal typTMS_FatigueSetup As cls_TMS_FatigueSetup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""
        Try
            With typTMS_FatigueSetup
                sSQLString = " UPDATE [TMS_FatigueSetup] "
                sSQLString = sSQLString & " SET "
                sSQLString = sSQLString & "  [StartNightWorkHour] = " & typConnection.dbcConnector.Date2SQL(.StartNightWorkHour)
                sSQLString = sSQLString & ", [FinishNightWorkHour] = " & typConnection.dbcConnector.Date2SQL(.FinishNightWorkHour)
                sSQLString = sSQLString & ", [StartNightRestHour] = " & typConnection.dbcConnector.Date2SQL(.StartNightRestHour)
                sSQLString = sSQLString & ", [FinishNightRestHour] = " & typConnection.dbcConnector.Date2SQL(.FinishNightRestHour)
                sSQLString = sSQLString & ", [LongHoursBaseFigure] = " & .LongHoursBaseFigure
                sSQLString = sSQLString & ", [LastUpdated] = " & "getdate() "
                sSQLString = sSQLString & ", [LastUserID] = " & .LastUserID
                sSQLString = sSQLString & ", [TimeBeforeRest] = " & .TimeBeforeRest.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQLString = sSQLString & " WHERE "
                sSQLString = sSQLString & " [ID] "
                sSQLString = sSQLString & " = "
                sSQLString = sSQLString & .ID
            End With
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function
    ''' <summary>
    ''' Only returns DELETE text for the object's ID; this method does not execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_FatigueSetup(ByVal typTMS_FatigueSetup As cls_TMS_FatigueSetup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            sSQLString = " DELETE [TMS_FatigueSetup] "
            sSQLString = sSQLString & " WHERE "
            sSQLString = sSQLString & " [ID] = " & typTMS_FatigueSetup.ID
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function
    ''' <summary>
    ''' sCondition is appended as is after the FROM, so it must be empty for all rows or a whole
    ''' clause with a leading space, such as " WHERE [ID] = 3". The selected column names match
    ''' those Populate_TMS_FatigueSetup reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_FatigueSetup(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            sSQLString = " SELECT "
            sSQLString = sSQLString & "  [ID] "
            sSQLString = sSQLString & ", [StartNightWorkHour] "
            sSQLString = sSQLString & ", [FinishNightWorkHour] "
            sSQLString = sSQLString & ", [StartNightRestHour] "
            sSQLString = sSQLString & ", [FinishNightRestHour] "
            sSQLString = sSQLString & ", [LongHoursBaseFigure] "
            sSQLString = sSQLString & ", [LastUpdated] "
            sSQLString = sSQLString & ", [LastUserID] "
            sSQLString = sSQLString & ", [TimeBeforeRest] "
            sSQLString = sSQLString & " FROM [TMS_FatigueSetup] " & sCondition
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function
    ''' <summary>
    ''' Turns the ID into a search clause, so 7 gives " WHERE [ID] = 7", and passes it to the string
    ''' overload.
    ''' </summary>
    Public Shared Function GetTMS_FatigueSetup(ByVal lTMS_FatigueSetupID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_FatigueSetup
        Dim fu As New cls_TMS_FatigueSetup
        Try
            fu = GetTMS_FatigueSetup(" WHERE [ID] = " & lTMS_FatigueSetupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return fu
    End Function
    ''' <summary>
    ''' Only row 0 of the result is used, so a clause matching several rows yields the first row
    ''' returned, and one matching none yields a default object.
    ''' </summary>
    Public Shared Function GetTMS_FatigueSetup(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_FatigueSetup
        Dim fu As New cls_TMS_FatigueSetup
        Try
            Dim sSQLString As String = ""

            sSQLString = GetSQL_TMS_FatigueSetup(sSearchClause, typConnection)
            fu = Populate_TMS_FatigueSetup(typConnection.dbcConnector.GetDataSet(sSQLString), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return fu
    End Function
End Class
