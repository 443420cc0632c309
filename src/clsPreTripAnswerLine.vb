' Reads, writes and builds SQL for rows of the TMS_PreTripAnswerLine table, moving values between
' table rows and DBStructure.cls_TMS_PreTripAnswerLine objects. Each SQL builder joins the
' object's values straight into the command text, and when it throws it returns an EXEC
' LogCriticalError command naming the method instead of partial SQL. The insert and update
' wrappers pass that text to the connector's ExecSQL and report failure through the connection's
' handler. SavePreTripAnswerLines stamps every child line with its parent's ID before building
' each insert. GetPreTripAnswerLines runs the work-diary query and wraps its first table in a
' DataView.
Option Strict On
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Holds only shared functions and no state; every call gets its connector and error handler from
''' the passed clsConnectionVars.
''' </summary>
Public Class clsPreTripAnswerLine

    '***********************************************************************
    ''' <Description>
    ''' 	Returns a TMS_PreTripAnswerLine Type filled with the values from a table row
    ''' </Description>
    Public Shared Function Populate_TMS_PreTripAnswerLine(ByVal dtvView As DataView, ByVal typConnection As DBStructure.clsConnectionVars, _
            Optional ByVal lRow As Long = 0) As DBStructure.cls_TMS_PreTripAnswerLine

        ' Created up front so the caller always gets an object back; when the view is missing, the
        ' row is out of range or reading fails, fields not yet assigned keep whatever defaults the
        ' class gives them.
        Dim typTMS_PreTripAnswerLine As New DBStructure.cls_TMS_PreTripAnswerLine
        Dim drwView As DataRowView

        Try
            ' A missing view or table is reported using the connector's last stored error rather
            ' than a new exception, and the empty object is still returned.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf dtvView.Count > lRow Then
                ' lRow is zero-based and only used when it is below Count. For example, with 3
                ' rows, lRow 3 skips population without any error report. Because Count is an
                ' Integer, any lRow that passes the check fits in CInt.
                drwView = dtvView(CInt(lRow))
                With drwView
                    ' These casts throw on a DBNull value. The Catch below then reports the error,
                    ' and any fields already assigned are kept.
                    typTMS_PreTripAnswerLine.ID = CType(.Item("ID"), Long)
                    typTMS_PreTripAnswerLine.LineNo = CType(.Item("LineNo"), Integer)
                    typTMS_PreTripAnswerLine.QuestionID = CType(.Item("QuestionID"), Long)
                    typTMS_PreTripAnswerLine.AnswerValue = CType(.Item("AnswerValue"), Integer)
                    typTMS_PreTripAnswerLine.PreTripAnswerID = CType(.Item("PreTripAnswerID"), Long)
                    ' GPSAnswerValue is the only column checked for null; a null leaves the
                    ' default. Val reads the leading number from the text, so "12.7" gives 12.7,
                    ' which CInt rounds to 13, and text with no leading number gives 0.
                    If Not IsDBNull(.Item("GPSAnswerValue")) Then
                        typTMS_PreTripAnswerLine.GPSAnswerValue = CInt(Val(.Item("GPSAnswerValue").ToString()))
                    End If
                    typTMS_PreTripAnswerLine.ManualEditFlag = CType(.Item("ManualEditFlag"), Integer)
                End With
                drwView = Nothing
            End If

        Catch ex As Exception
            ' Even after an error the object is returned, possibly partly filled, so callers
            ' cannot tell failure from the return value alone.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_PreTripAnswerLine

    End Function
    '***********************************************************************

    '***********************************************************************
    ''' <Description>
    ''' 	This function contains all the SQL commands necessary to update a full row and
    '''   takes in the new data through a TMS_PreTripAnswerLine Type
    ''' </Description>
    Public Shared Function UpdateTMS_PreTripAnswerLine(ByVal typTMS_PreTripAnswerLine As DBStructure.cls_TMS_PreTripAnswerLine, _
          ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        Dim blnTemp As Boolean = False

        Try
            Dim strSQL As String = ""

            '  Get the code to update a cls_TMS_PreTripAnswerLine
            strSQL = GetSQL_Update_TMS_PreTripAnswerLine(typTMS_PreTripAnswerLine, typConnection)

            '  Then run the command and return the boolean value
            blnTemp = typConnection.dbcConnector.ExecSQL(strSQL)
            ' When ExecSQL reports failure, the connector's last error is passed to the handler
            ' and False is returned.
            If blnTemp = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Forces False for any exception, including one thrown after ExecSQL had already
            ' returned True.
            blnTemp = False
        End Try

        Return blnTemp

    End Function
    '***********************************************************************

    '***********************************************************************
    ''' <Description>
    ''' 	Inserts a new row into the table with the values from the passed
    '''   TMS_PreTripAnswerLine type
    ''' </Description>
    Public Shared Function InsertTMS_PreTripAnswerLine(ByVal typTMS_PreTripAnswerLine As DBStructure.cls_TMS_PreTripAnswerLine, _
          ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        Dim blnTemp As Boolean = False

        Try
            Dim strSQL As String = ""

            '  Get the code to insert a cls_TMS_PreTripAnswerLine
            strSQL = GetSQL_Insert_TMS_PreTripAnswerLine(typTMS_PreTripAnswerLine, typConnection)

            '  Then run the command and return the boolean value
            blnTemp = typConnection.dbcConnector.ExecSQL(strSQL)
            ' Same failure path as the update wrapper: the connector's last error is reported and
            ' False is returned.
            If blnTemp = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            blnTemp = False
        End Try

        Return blnTemp

    End Function
    '***********************************************************************

    '***********************************************************************
    ''' <Description>
    ''' 	Insert all the answer lines which are associated with the passed en route pre-trip answer object.
    ''' </Description>
    Public Shared Function SavePreTripAnswerLines(ByVal typPreTripAnswer As cls_TMS_PreTripAnswer, ByVal typConnection As clsConnectionVars) As Boolean

        '  Insert all the lines under the PreTripAnswer ID
        Try
            Dim strSQL As String = ""
            Dim lngLine As Integer
            Dim blnTransaction As Boolean = True

            ' Each line is stamped with the parent's ID before its insert is built, so the parent
            ' answer must already have its ID. An empty AnswerLines list skips the loop and
            ' returns True, as nothing failed.
            For lngLine = 0 To (typPreTripAnswer.AnswerLines.Count - 1)
                ' Overwrites PreTripAnswerID on the caller's own line objects, so after this call
                ' they point at this parent even if the save later fails.
                typPreTripAnswer.AnswerLines(lngLine).PreTripAnswerID = typPreTripAnswer.ID
                strSQL = DBStructure.clsPreTripAnswerLine.GetSQL_Insert_TMS_PreTripAnswerLine(typPreTripAnswer.AnswerLines(lngLine), typConnection)
                ' Each insert runs in its own ExecTransaction call. The loop stops at the first
                ' failure, so later lines are not tried and False is returned, while lines
                ' inserted before the failure are not removed here.
                blnTransaction = typConnection.dbcConnector.ExecTransaction(strSQL)

                If blnTransaction = False Then
                    Exit For
                End If
            Next

            Return (blnTransaction)

        Catch ex As Exception
            ' Any exception, such as one from a missing AnswerLines list, is reported, and False
            ' is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function
    '***********************************************************************

    '***********************************************************************
    ''' <Description>
    ''' 	Returns the SQL Code needed to insert a specific row of data based on the
    '''   TMS_PreTripAnswerLine data type sent as a parameter
    ''' </Description>
    Public Shared Function GetSQL_Insert_TMS_PreTripAnswerLine(ByVal typTMS_PreTripAnswerLine As DBStructure.cls_TMS_PreTripAnswerLine, _
          ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strTemp As String = ""

        Try
            With typTMS_PreTripAnswerLine
                '  Generate the Insert values string
                strTemp = " INSERT INTO [TMS_PreTripAnswerLine] "
                strTemp = strTemp & " ( "
                strTemp = strTemp & "  [LineNo] "
                strTemp = strTemp & ", [QuestionID] "
                strTemp = strTemp & ", [AnswerValue] "
                strTemp = strTemp & ", [PreTripAnswerID] "
                strTemp = strTemp & ", [GPSAnswerValue] "
                strTemp = strTemp & ", [ManualEditFlag] "
                strTemp = strTemp & " ) "
                strTemp = strTemp & " VALUES "
                strTemp = strTemp & " ( "
                ' Values are joined unquoted as numbers. For example, LineNo 2, QuestionID 15,
                ' AnswerValue 1, PreTripAnswerID 40, GPSAnswerValue 0 and ManualEditFlag 0 give
                ' "VALUES (  2, 15, 1, 40, 0, 0 )".
                strTemp = strTemp & "  " & .LineNo
                strTemp = strTemp & ", " & .QuestionID
                strTemp = strTemp & ", " & .AnswerValue
                strTemp = strTemp & ", " & .PreTripAnswerID
                strTemp = strTemp & ", " & .GPSAnswerValue
                strTemp = strTemp & ", " & .ManualEditFlag
                strTemp = strTemp & " ) "
            End With

        Catch ex As Exception
            ' Returning a logging command rather than an empty string means a caller that executes
            ' the result records the failure instead of running nothing.
            strTemp = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strTemp

    End Function
    '***********************************************************************

    '***********************************************************************
    ''' <Description>
    ''' 	Returns the SQL Code needed to update a specific row of data based on the
    '''   TMS_PreTripAnswerLine data type sent as a parameter
    ''' </Description>
    Public Shared Function GetSQL_Update_TMS_PreTripAnswerLine(ByVal typTMS_PreTripAnswerLine As DBStructure.cls_TMS_PreTripAnswerLine, _
          ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strTemp As String = ""

        Try
            With typTMS_PreTripAnswerLine
                '  Generate the values that need to be updated
                strTemp = " UPDATE [TMS_PreTripAnswerLine] "
                strTemp = strTemp & " SET "
                ' Every column is overwritten, including PreTripAnswerID and GPSAnswerValue, so
                ' the object must be fully filled, for example by Populate_TMS_PreTripAnswerLine,
                ' or stored values are replaced with defaults.
                strTemp = strTemp & "  [LineNo] = " & .LineNo
                strTemp = strTemp & ", [QuestionID] = " & .QuestionID
                strTemp = strTemp & ", [AnswerValue] = " & .AnswerValue
                strTemp = strTemp & ", [PreTripAnswerID] = " & .PreTripAnswerID
                strTemp = strTemp & ", [GPSAnswerValue] = " & .GPSAnswerValue
                strTemp = strTemp & ", [ManualEditFlag] = " & .ManualEditFlag

                ' Generate the condition which makes the program affect one specific row
                strTemp = strTemp & " WHERE "
                strTemp = strTemp & " [ID] "
                strTemp = strTemp & " = "
                ' The row is picked only by the object's ID, so it must hold the ID read from the
                ' database; the other fields play no part in choosing the row.
                strTemp = strTemp & CStr(.ID)
            End With

        Catch ex As Exception
            strTemp = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strTemp

    End Function
    '***********************************************************************

    '***********************************************************************
    ''' <Description>
    ''' 	Returns the SQL Code needed to delete a specific row of data based on the
    '''   TMS_PreTripAnswerLine data type sent as a parameter
    ''' </Description>
    Public Shared Function GetSQL_Delete_TMS_PreTripAnswerLine(ByVal typTMS_PreTripAnswerLine As DBStructure.cls_TMS_PreTripAnswerLine, _
          ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strTemp As String = ""

        Try
            ' Generate the SQL to delete the record
            strTemp = " DELETE [TMS_PreTripAnswerLine] "
            strTemp = strTemp & " WHERE "
            strTemp = strTemp & " [ID] = " & CStr(typTMS_PreTripAnswerLine.ID)

        Catch ex As Exception
            strTemp = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strTemp

    End Function
    '***********************************************************************

    '***********************************************************************
    ''' <Description>
    ''' 	Returns the TMS_PreTripAnswerLine SQL Select command with the
    ''' 	passed condition appended to it
    ''' </Description>
    Public Shared Function GetSQL_TMS_PreTripAnswerLine(ByVal sCondition As String, _
          ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            ' The selected columns are the ones Populate_TMS_PreTripAnswerLine reads, so a view
            ' built from this query can be passed to it row by row.
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [LineNo] "
            strSQL = strSQL & ", [QuestionID] "
            strSQL = strSQL & ", [AnswerValue] "
            strSQL = strSQL & ", [PreTripAnswerID] "
            strSQL = strSQL & ", [GPSAnswerValue] "
            strSQL = strSQL & ", [ManualEditFlag] "
            strSQL = strSQL & " FROM [TMS_PreTripAnswerLine] "
            ' sCondition is appended right after the table name with no space or keyword added, so
            ' it must carry its own, e.g. " WHERE [PreTripAnswerID] = 40". An empty condition
            ' selects every row.
            strSQL = strSQL & sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds the query for all answer lines of one work diary, adding each diary line's local
    ''' time, the question code and text, and the parent answer's question set and vehicle type.
    ''' </summary>
    Public Shared Function GetSQL_WorkDiaryPreTripAnswers(ByVal lWorkDiaryID As Long, ByVal lTimeZoneID As Long, typConnection As clsConnectionVars) As String

        Dim strSQL As String
        Dim TimeZone As New cls_TimeZone()

        strSQL = ""

        Try
            ' The time zone is looked up only for a positive ID; otherwise the Offset and
            ' DSTUsedFlag of a newly created cls_TimeZone are written into the SQL.
            If lTimeZoneID > 0 Then TimeZone = DBStructure.clsTimeZone.GetTimeZone(lTimeZoneID, True, typConnection)

            strSQL = " SELECT "
            strSQL = strSQL & "  [TMS_PreTripAnswerLine].[ID] "
            strSQL = strSQL & ", [TMS_PreTripAnswerLine].[LineNo] "
            strSQL = strSQL & ", [TMS_PreTripAnswerLine].[QuestionID] "
            strSQL = strSQL & ", [TMS_PreTripAnswerLine].[AnswerValue] "
            strSQL = strSQL & ", [TMS_PreTripAnswerLine].[PreTripAnswerID] "
            strSQL = strSQL & ", [TMS_PreTripAnswerLine].[GPSAnswerValue] "
            strSQL = strSQL & ", [TMS_PreTripAnswerLine].[ManualEditFlag] "
            ' The UTC LineTime is converted inside SQL by dbo.ConvertFromUTCDate, which gets the
            ' zone ID, offset and DST flag as literal arguments.
            strSQL = strSQL & ", dbo.ConvertFromUTCDate([TMS_WorkDiaryLine].[LineTime], " & lTimeZoneID &
                                    ", " & TimeZone.Offset & ", " & TimeZone.DSTUsedFlag & ") AS [LineTime]"
            strSQL = strSQL & ", [QA_Question].[Code] AS QuestionCode"
            strSQL = strSQL & ", [QA_Question].[Question] AS QuestionDesc"
            strSQL = strSQL & ", [TMS_PreTripAnswer].[QuestionSetID] "
            strSQL = strSQL & ", [TMS_PreTripAnswer].[VehicleTypeID] "
            strSQL = strSQL & " FROM [TMS_PreTripAnswerLine] "
            strSQL = strSQL & " INNER JOIN TMS_PreTripAnswer ON TMS_PreTripAnswer.ID = TMS_PreTripAnswerLine.PreTripAnswerID "
            ' Because of this inner join, answer lines whose parent answer is not referenced by a
            ' diary line are left out. A parent referenced by several diary lines returns each of
            ' its answer lines once per diary line.
            strSQL = strSQL & " INNER JOIN TMS_WorkDiaryLine ON TMS_WorkDiaryLine.PreTripAnswerID = TMS_PreTripAnswerLine.PreTripAnswerID "
            ' A left join, so lines whose QuestionID has no QA_Question row are still returned,
            ' with null QuestionCode and QuestionDesc.
            strSQL = strSQL & " LEFT JOIN QA_Question ON QA_Question.ID = TMS_PreTripAnswerLine.QuestionID "
            strSQL = strSQL & " WHERE TMS_WorkDiaryLine.WorkDiaryID = " & lWorkDiaryID
            ' Rows are grouped in time order of the diary lines, then by LineNo within each
            ' pre-trip answer.
            strSQL = strSQL & " ORDER BY TMS_WorkDiaryLine.LineTime, [TMS_PreTripAnswerLine].[LineNo] "

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    Public Shared Function GetSQL_RollbackPreTripAnswerLines(ByVal lWorkDiaryID As Long, typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            ' Removes only rows from TMS_PreTripAnswerLine, namely the answer lines whose parent
            ' answer is referenced by a line of the given work diary. The parent answers and diary
            ' lines stay.
            strSQL = " DELETE [TMS_PreTripAnswerLine] FROM [TMS_PreTripAnswerLine] "
            strSQL = strSQL & " INNER JOIN TMS_WorkDiaryLine ON TMS_WorkDiaryLine.PreTripAnswerID = TMS_PreTripAnswerLine.PreTripAnswerID "
            strSQL = strSQL & " WHERE TMS_WorkDiaryLine.WorkDiaryID = " & lWorkDiaryID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Runs the work-diary query from GetSQL_WorkDiaryPreTripAnswers and returns its rows with
    ''' local times and question text.
    ''' </summary>
    Public Shared Function GetPreTripAnswerLines(ByVal lWorkDiaryID As Long, ByVal lTimeZoneID As Long,
        typConnection As clsConnectionVars) As DataView

        ' Starts as an empty view, so a query error returns an empty view while an exception
        ' returns Nothing; callers must handle both.
        Dim edvPreTripAnswers As New DataView()
        Dim strSQL As String = ""
        Dim ds As DataSet

        Try

            strSQL = GetSQL_WorkDiaryPreTripAnswers(lWorkDiaryID, lTimeZoneID, typConnection)
            ds = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Only the Error result is treated as failure. Any other result, empty or not, builds
            ' a view over the first table of the data set.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case Else
                    gcmlFunction.SetDefault(ds, "")
                    edvPreTripAnswers = New DataView(ds.Tables(0))
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            edvPreTripAnswers = Nothing

        End Try

        Return edvPreTripAnswers

    End Function

End Class
