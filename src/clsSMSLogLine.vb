' Maps rows of the SMSLogLine table to cls_SMSLogLine objects and back, building SELECT, INSERT,
' UPDATE and DELETE text by string concatenation and running it through the dbcConnector held in
' the passed clsConnectionVars. Reads go GetSMSLogLine, then GetSQL_SMSLogLine, then GetDataSet,
' then Populate_SMSLogLine. Writes go InsertSMSLogLine or UpdateSMSLogLine, then the matching
' GetSQL builder, then a one-statement transaction committed only when execution succeeds.
' Failures are reported through chlHandler.Err_Handler instead of being thrown, so callers get a
' default object, False or a fallback SQL string.
Imports CentralHandlerLibrary
Imports System.Reflection
Imports DBConnector
Public Class clsSMSLogLine
#Region "Populate"
    ''' <summary>
    ''' Fills a new cls_SMSLogLine from row iRow of the first table; if a conversion throws partway,
    ''' the fields set before it stay filled and the rest keep their defaults.
    ''' </summary>
    Public Shared Function Populate_SMSLogLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_SMSLogLine
        Dim typSMSLogLine As New cls_SMSLogLine
        Dim drwDataRow As DataRow
        Try
            ' DatasetIsEmpty gives a three-way result and only False (rows present) reads data;
            ' True has no branch, so a missing row comes back as an object with ID 0 and empty
            ' strings.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' iRow is not range-checked here; an index past the last row throws and ends
                    ' in the Catch, returning the default object.
                    drwDataRow = dtsDataset.Tables(0).Rows(iRow)
                    With drwDataRow
                        ' CLng and CInt throw on DBNull, so ID, SMSLogID, StatusID, LastUserID and
                        ' AttemptNumber must be non-null in the row, while the string columns use
                        ' ToString, which turns DBNull into an empty string.
                        typSMSLogLine.ID = CLng(.Item("ID"))
                        typSMSLogLine.SMSLogID = CLng(.Item("SMSLogID"))
                        typSMSLogLine.TelephoneNo = .Item("TelephoneNo").ToString
                        typSMSLogLine.StatusID = CLng(.Item("StatusID"))
                        typSMSLogLine.LastUserID = CLng(.Item("LastUserID"))
                        ' LastUpdated is the only null-guarded column; when it is null the field
                        ' keeps the Date default.
                        If Not IsDBNull(.Item("LastUpdated")) Then typSMSLogLine.LastUpdated = CDate(.Item("LastUpdated")) 'else do nothing
                        typSMSLogLine.ErrorMessage = .Item("ErrorMessage").ToString
                        typSMSLogLine.ExternalMessageID = .Item("ExternalMessageID").ToString
                        typSMSLogLine.AttemptNumber = CInt(.Item("AttemptNumber"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSMSLogLine
    End Function
#End Region
#Region "SET"
    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_SMSLogLine in its own transaction and returns True only
    ''' when both execution and commit succeed; any other outcome rolls back and logs the
    ''' connector's stored exception.
    ''' </summary>
    Public Shared Function UpdateSMSLogLine(ByVal typSMSLogLine As cls_SMSLogLine, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateSMSLogLine = False
        Try
            Dim sSQL As String = ""

            'Start SQL Transaction
            typConnection.dbcConnector.BeginTransaction()

            'Update SMSLogLine 
            sSQL = GetSQL_Update_SMSLogLine(typSMSLogLine, typConnection)
            UpdateSMSLogLine = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The return variable doubles as the step flag: a failed ExecTransaction skips the
            ' commit and drops into the rollback below, and a failed commit does the same.
            If UpdateSMSLogLine Then UpdateSMSLogLine = typConnection.dbcConnector.CommitTransaction()
            If Not UpdateSMSLogLine Then
                'Roll back
                typConnection.dbcConnector.RollbackTransaction()

                'Log error
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            'Roll Back (just in case)
            typConnection.dbcConnector.RollbackTransaction()

            'Log error
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Follows the same transaction pattern as UpdateSMSLogLine; the new row's ID is not read back,
    ''' so typSMSLogLine.ID is unchanged after a successful insert.
    ''' </summary>
    Public Shared Function InsertSMSLogLine(ByVal typSMSLogLine As cls_SMSLogLine, ByVal typConnection As clsConnectionVars) As Boolean
        InsertSMSLogLine = False
        Try
            Dim sSQL As String = ""

            'Start SQL Transaction
            typConnection.dbcConnector.BeginTransaction()

            'Insert SMSLogLine header
            sSQL = GetSQL_Insert_SMSLogLine(typSMSLogLine, typConnection)
            InsertSMSLogLine = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertSMSLogLine Then InsertSMSLogLine = typConnection.dbcConnector.CommitTransaction()

            If Not InsertSMSLogLine Then
                'Roll back
                typConnection.dbcConnector.RollbackTransaction()

                'Log error
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Runs only on the non-exception failure path, after the stored exception has been
                ' logged.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            'Roll Back (just in case)
            typConnection.dbcConnector.RollbackTransaction()

            'Log error
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "SQL Commands"
    ''' <summary>
    ''' ID is left out of the column list, so the database has to supply it, and LastUpdated is set
    ''' on the server by getdate() while the object's own LastUpdated is ignored. Example: SMSLogID
    ''' 5, StatusID 1, LastUserID 2, AttemptNumber 1 give VALUES ( 5, quoted phone, 1, 2, getdate(),
    ''' quoted error, quoted external ID, 1 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_SMSLogLine(ByVal typSMSLogLine As cls_SMSLogLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_SMSLogLine = ""
        Try
            With typSMSLogLine
                GetSQL_Insert_SMSLogLine = " INSERT INTO [SMSLogLine] "
                GetSQL_Insert_SMSLogLine += " ( "
                GetSQL_Insert_SMSLogLine += "  [SMSLogID] "
                GetSQL_Insert_SMSLogLine += ", [TelephoneNo] "
                GetSQL_Insert_SMSLogLine += ", [StatusID] "
                GetSQL_Insert_SMSLogLine += ", [LastUserID] "
                GetSQL_Insert_SMSLogLine += ", [LastUpdated] "
                GetSQL_Insert_SMSLogLine += ", [ErrorMessage] "
                GetSQL_Insert_SMSLogLine += ", [ExternalMessageID] "
                GetSQL_Insert_SMSLogLine += ", [AttemptNumber] "
                GetSQL_Insert_SMSLogLine += " ) "
                GetSQL_Insert_SMSLogLine += " VALUES "
                GetSQL_Insert_SMSLogLine += " ( "
                ' Numeric fields are concatenated as they are and appear unquoted; only the three
                ' string fields pass through Str2SQL.
                GetSQL_Insert_SMSLogLine += "  " & .SMSLogID
                GetSQL_Insert_SMSLogLine += ", " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                GetSQL_Insert_SMSLogLine += ", " & .StatusID
                GetSQL_Insert_SMSLogLine += ", " & .LastUserID
                GetSQL_Insert_SMSLogLine += ", getdate() "
                GetSQL_Insert_SMSLogLine += ", " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                GetSQL_Insert_SMSLogLine += ", " & typConnection.dbcConnector.Str2SQL(.ExternalMessageID)
                GetSQL_Insert_SMSLogLine += ", " & .AttemptNumber
                GetSQL_Insert_SMSLogLine += " ) "
            End With
        Catch ex As Exception
            ' On failure the text becomes a call to LogCriticalError naming this method, so
            ' whatever executes the returned string runs that procedure instead of the INSERT.
            GetSQL_Insert_SMSLogLine = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes every column except ID from the object, so any field the caller left at its default
    ''' overwrites the stored value; LastUpdated again comes from getdate(). Example: ID 42 ends the
    ''' text with " WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_SMSLogLine(ByVal typSMSLogLine As cls_SMSLogLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_SMSLogLine = ""
        Try
            With typSMSLogLine
                GetSQL_Update_SMSLogLine = " UPDATE [SMSLogLine] "
                GetSQL_Update_SMSLogLine += " SET "
                GetSQL_Update_SMSLogLine += "  [SMSLogID] = " & .SMSLogID
                GetSQL_Update_SMSLogLine += ", [TelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                GetSQL_Update_SMSLogLine += ", [StatusID] = " & .StatusID
                GetSQL_Update_SMSLogLine += ", [LastUserID] = " & .LastUserID
                GetSQL_Update_SMSLogLine += ", [LastUpdated] = getdate() "
                GetSQL_Update_SMSLogLine += ", [ErrorMessage] = " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                GetSQL_Update_SMSLogLine += ", [ExternalMessageID] = " & typConnection.dbcConnector.Str2SQL(.ExternalMessageID)
                GetSQL_Update_SMSLogLine += ", [AttemptNumber] = " & .AttemptNumber
                GetSQL_Update_SMSLogLine += " WHERE "
                GetSQL_Update_SMSLogLine += " [ID] "
                GetSQL_Update_SMSLogLine += " = "
                GetSQL_Update_SMSLogLine += CStr(.ID)
            End With
        Catch ex As Exception
            GetSQL_Update_SMSLogLine = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only builds text and runs nothing, so the caller must execute it. Example: ID 7 gives "
    ''' DELETE [SMSLogLine]  WHERE  [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_SMSLogLine(ByVal typSMSLogLine As cls_SMSLogLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_SMSLogLine = ""
        Try

            GetSQL_Delete_SMSLogLine = " DELETE [SMSLogLine] "
            GetSQL_Delete_SMSLogLine += " WHERE "
            GetSQL_Delete_SMSLogLine += " [ID] = " & typSMSLogLine.ID
        Catch ex As Exception
            GetSQL_Delete_SMSLogLine = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must bring its own leading
    ''' space and keyword, for example " WHERE [ID] = 3"; with the default empty string every row is
    ''' selected. The column list matches the names Populate_SMSLogLine reads.
    ''' </summary>
    Public Shared Function GetSQL_SMSLogLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_SMSLogLine = ""
        Try
            GetSQL_SMSLogLine = " SELECT "
            GetSQL_SMSLogLine += "  [ID] "
            GetSQL_SMSLogLine += ", [SMSLogID] "
            GetSQL_SMSLogLine += ", [TelephoneNo] "
            GetSQL_SMSLogLine += ", [StatusID] "
            GetSQL_SMSLogLine += ", [LastUserID] "
            GetSQL_SMSLogLine += ", [LastUpdated] "
            GetSQL_SMSLogLine += ", [ErrorMessage] "
            GetSQL_SMSLogLine += ", [ExternalMessageID] "
            GetSQL_SMSLogLine += ", [AttemptNumber] "
            GetSQL_SMSLogLine += " FROM [SMSLogLine] "
            GetSQL_SMSLogLine += sCondition
        Catch ex As Exception
            GetSQL_SMSLogLine = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the String overload; ID 12 becomes " WHERE
    ''' [ID] = 12". Overload resolution picks this version for a Long first argument.
    ''' </summary>
    Public Shared Function GetSMSLogLine(ByVal lSMSLogLineID As Long, ByVal typConnection As clsConnectionVars) As cls_SMSLogLine
        GetSMSLogLine = New cls_SMSLogLine
        Try
            GetSMSLogLine = GetSMSLogLine(" WHERE [ID] = " & lSMSLogLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 of the result is used, so extra matches are ignored and no match gives the
    ''' default object with ID 0.
    ''' </summary>
    Public Shared Function GetSMSLogLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SMSLogLine
        GetSMSLogLine = New cls_SMSLogLine
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_SMSLogLine(typConnection, sSearchClause)
            GetSMSLogLine = Populate_SMSLogLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a row other than lExceptID already holds the given telephone number, letting
    ''' an edited record skip matching itself; with the default 0 only a row whose ID is 0 is
    ''' excluded. Example: lExceptID 8 adds " AND [ID] &lt;&gt; 8" after the quoted number.
    ''' </summary>
    Public Shared Function IsExist_SMSLogLine(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        IsExist_SMSLogLine = False
        Try
            Dim sSQL As String = ""
            Dim dtsPop As DataSet

            sSQL = GetSQL_SMSLogLine(typConnection, " WHERE [TelephoneNo] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dtsPop = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A database error is logged and then counts as not existing, the same answer as an
            ' empty result.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPop)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    IsExist_SMSLogLine = False
                Case TrueFalseErrorType.False
                    IsExist_SMSLogLine = True
                Case TrueFalseErrorType.True
                    IsExist_SMSLogLine = False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
