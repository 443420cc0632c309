''' <summary>
''' Reads, writes and queries QA_AnswerLine rows for pre-trip answers. Populate_QA_AnswerLine copies
''' one DataView row into a cls_QA_AnswerLine. The GetSQL_ builders turn such an object or an ID
''' into SQL text by string concatenation, and the other methods run that text through
''' typConnection.dbcConnector. The save methods first stamp each line with its parent answer's ID,
''' then insert the lines one at a time and stop at the first failed insert. Every method reports
''' exceptions to typConnection.chlHandler.Err_Handler and then returns a fallback value instead of
''' throwing.
''' </summary>
Public Class clsQA_AnswerLine
    '1.0 Selects
    '----------------------------------------------------------------------------------
    Public Shared Function Populate_QA_AnswerLine(dtvView As DataView, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_QA_AnswerLine
        ' A new object is always returned, even on failure. If the view or its table is Nothing,
        ' the connector's last error is reported. If lRow is past the end, every field keeps its
        ' default, for example ID 0 and GPSAnswerValue -1.
        Dim typQA_AnswerLine As New cls_QA_AnswerLine
        Try
            If (dtvView Is Nothing) OrElse (dtvView.Table Is Nothing) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            Else
                ' lRow is zero-based: with Count 3, rows 0 to 2 are read and lRow 3 returns the
                ' blank object.
                If dtvView.Count > lRow Then
                    Dim drvRow As DataRowView
                    drvRow = dtvView.Item(lRow)
                    ' These assignments convert the column values implicitly. A DBNull in any of
                    ' these columns throws, and the catch below then returns the object with only
                    ' the fields set before that column.
                    typQA_AnswerLine.ID = drvRow("ID")
                    typQA_AnswerLine.LineNo = drvRow("LineNo")
                    typQA_AnswerLine.QuestionID = drvRow("QuestionID")
                    typQA_AnswerLine.AnswerValue = drvRow("AnswerValue")
                    typQA_AnswerLine.PreTripAnswerID = drvRow("PreTripAnswerID")
                    ' GPSAnswerValue is the one column allowed to be null; when it is, the field
                    ' stays -1. Val reads the leading number of the text, so "12.7" becomes 12.7
                    ' and is stored as 13, while text with no leading digits gives 0.
                    If Not IsDBNull(drvRow("GPSAnswerValue")) Then
                        typQA_AnswerLine.GPSAnswerValue = Val(drvRow("GPSAnswerValue").ToString)
                    End If
                    typQA_AnswerLine.ManualEditFlag = drvRow("ManualEditFlag")
                    drvRow = Nothing
                End If
            End If
        Catch ex As Exception
            ' The exception is reported and swallowed, so the caller still gets the partly filled
            ' object from the return below.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typQA_AnswerLine
    End Function
    '1.0 Updates
    '----------------------------------------------------------------------------------
    Public Shared Function UpdateQA_AnswerLine(typQA_AnswerLine As cls_QA_AnswerLine, typConnection As clsConnectionVars) As Boolean
        ' Returns True only when ExecSQL succeeds. A False result is reported with the connector's
        ' error, and an exception is reported and also gives False.
        Dim blnReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_QA_AnswerLine(typQA_AnswerLine, typConnection)
            ' If the builder caught an exception, strSQL holds the EXEC LogCriticalError call, and
            ' that call is what gets executed.
            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not blnReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return blnReturn
    End Function
    '1.0 Inserts
    '----------------------------------------------------------------------------------
    Public Shared Function InsertQA_AnswerLine(typQA_AnswerLine As cls_QA_AnswerLine, typConnection As clsConnectionVars) As Boolean
        ' The INSERT does not write the ID column, and this method does not change the object's
        ' ID. Failures are reported and give False, as in the update above.
        Dim blnReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_QA_AnswerLine(typQA_AnswerLine, typConnection)
            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not blnReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return blnReturn
    End Function
    ''' <summary>
    ''' Save the Lines on the Pre-Trip Answer. ID of the answer must have been saved already.
    ''' </summary>
    Public Shared Function SavePreTripAnswerLines(typPreTripAnswer As cls_QA_Answer, typConnection As clsConnectionVars) As Boolean
        ' The parent answer must already have its ID, because that ID is copied into every line.
        ' Each line is inserted with its own ExecTransaction call. This method issues no delete
        ' for lines inserted before a failure.
        Try

            Dim strSQL As String = ""
            Dim iCounter As Integer

            Dim blnInsertResult As Boolean = True
            ' An empty AnswerLines list skips the loop, so the result stays True as nothing
            ' failed.
            For iCounter = 0 To typPreTripAnswer.AnswerLines.Count - 1
                ' The caller's line objects are changed in place, so they keep the parent ID even
                ' when a later insert fails.
                typPreTripAnswer.AnswerLines(iCounter).PreTripAnswerID = typPreTripAnswer.ID

                strSQL = GetSQL_Insert_QA_AnswerLine(typPreTripAnswer.AnswerLines(iCounter), typConnection)

                ' Unlike InsertQA_AnswerLine, a False result here is not passed to Err_Handler;
                ' the caller only sees the False return.
                blnInsertResult = typConnection.dbcConnector.ExecTransaction(strSQL)

                ' With three lines where the second insert fails, the loop stops there, the third
                ' line is never tried, and the method returns False.
                If Not blnInsertResult Then
                    Exit For
                End If

            Next

            Return blnInsertResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Save the Lines of a work diary's Pre-Trip Answer as QA answer lines. ID of the answer must have been saved already.
    ''' </summary>
    Public Shared Function SaveQA_AnswerLines(typPreTripAnswer As cls_TMS_PreTripAnswer, typConnection As clsConnectionVars) As Boolean
        ' Follows the same flow as SavePreTripAnswerLines, but the source lines are
        ' cls_TMS_PreTripAnswerLine objects. Each one is copied field by field into a temporary
        ' cls_QA_AnswerLine only to build its INSERT.
        Try

            Dim strSQL As String = ""
            Dim iCounter As Integer

            Dim blnInsertResult As Boolean = True
            For iCounter = 0 To typPreTripAnswer.AnswerLines.Count - 1
                ' This stamp must come before the copy on the next lines, or the copy would carry
                ' the line's old PreTripAnswerID.
                typPreTripAnswer.AnswerLines(iCounter).PreTripAnswerID = typPreTripAnswer.ID

                Dim typLine As cls_TMS_PreTripAnswerLine = typPreTripAnswer.AnswerLines(iCounter)
                ' ID is not copied, since the INSERT does not write it.
                strSQL = GetSQL_Insert_QA_AnswerLine(New cls_QA_AnswerLine With {.LineNo = typLine.LineNo, .QuestionID = typLine.QuestionID, .AnswerValue = typLine.AnswerValue, .PreTripAnswerID = typLine.PreTripAnswerID, .GPSAnswerValue = typLine.GPSAnswerValue, .ManualEditFlag = typLine.ManualEditFlag}, typConnection)

                blnInsertResult = typConnection.dbcConnector.ExecTransaction(strSQL)

                If Not blnInsertResult Then
                    Exit For
                End If

            Next

            Return blnInsertResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try

    End Function

    '3.0 SQL
    '----------------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_QA_AnswerLine(typQA_AnswerLine As cls_QA_AnswerLine, typConnection As clsConnectionVars) As String
        ' Values are written unquoted in column order. A line with LineNo 2, QuestionID 15,
        ' AnswerValue 1, PreTripAnswerID 40, no GPS value and flag 0 gives VALUES ( 2, 15, 1, 40,
        ' -1, 0 ).
        Dim strSQL As String = ""
        Try
            With typQA_AnswerLine
                strSQL = " INSERT INTO [QA_AnswerLine] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [LineNo] "
                strSQL = strSQL & ", [QuestionID] "
                strSQL = strSQL & ", [AnswerValue] "
                strSQL = strSQL & ", [PreTripAnswerID] "
                strSQL = strSQL & ", [GPSAnswerValue] "
                strSQL = strSQL & ", [ManualEditFlag] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & .LineNo
                strSQL = strSQL & ", " & .QuestionID
                strSQL = strSQL & ", " & .AnswerValue
                strSQL = strSQL & ", " & .PreTripAnswerID
                strSQL = strSQL & ", " & .GPSAnswerValue
                strSQL = strSQL & ", " & .ManualEditFlag
                strSQL = strSQL & " ) "
            End With
        Catch ex As Exception
            ' On an exception, the text of a LogCriticalError procedure call is returned in place
            ' of the INSERT. Callers that execute the result run that call.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' All six data columns are overwritten from the object, whether or not they changed, and the
    ''' row is chosen only by ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_QA_AnswerLine(typQA_AnswerLine As cls_QA_AnswerLine, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typQA_AnswerLine
                strSQL = " UPDATE [QA_AnswerLine] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [LineNo] = " & .LineNo
                strSQL = strSQL & ", [QuestionID] = " & .QuestionID
                strSQL = strSQL & ", [AnswerValue] = " & .AnswerValue
                strSQL = strSQL & ", [PreTripAnswerID] = " & .PreTripAnswerID
                strSQL = strSQL & ", [GPSAnswerValue] = " & .GPSAnswerValue
                strSQL = strSQL & ", [ManualEditFlag] = " & .ManualEditFlag
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                strSQL = strSQL & .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Deletes a single row by its ID, using the DELETE form without FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_AnswerLine(typQA_AnswerLine As cls_QA_AnswerLine, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [QA_AnswerLine] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typQA_AnswerLine.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must bring its own leading
    ''' space and keyword, for example " WHERE PreTripAnswerID = 40". An empty condition selects
    ''' every row. The selected columns are the ones Populate_QA_AnswerLine reads.
    ''' </summary>
    Public Shared Function GetSQL_QA_AnswerLine(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [LineNo] "
            strSQL = strSQL & ", [QuestionID] "
            strSQL = strSQL & ", [AnswerValue] "
            strSQL = strSQL & ", [PreTripAnswerID] "
            strSQL = strSQL & ", [GPSAnswerValue] "
            strSQL = strSQL & ", [ManualEditFlag] "
            strSQL = strSQL & " FROM [QA_AnswerLine] "
            strSQL = strSQL & sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Builds the query for one work diary. Answer lines reach the diary through the
    ''' PreTripAnswerID on TMS_WorkDiaryLine, and each row is enriched with the question's code and
    ''' text and with the answer header's question set and vehicle type.
    ''' </summary>
    Public Shared Function GetSQL_WorkDiaryPreTripAnswers(lWorkDiaryID As Long, lTimeZoneID As Long, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Dim typTimeZone As New cls_TimeZone
            ' The time zone is looked up only for a positive ID. Otherwise a default cls_TimeZone
            ' supplies the offset and DST flag passed to the SQL function below.
            If lTimeZoneID > 0 Then
                typTimeZone = clsTimeZone.GetTimeZone(lTimeZoneID, True, typConnection)
            End If
            strSQL = " SELECT "
            strSQL = strSQL & "  [QA_AnswerLine].[ID] "
            strSQL = strSQL & ", [QA_AnswerLine].[LineNo] "
            strSQL = strSQL & ", [QA_AnswerLine].[QuestionID] "
            strSQL = strSQL & ", [QA_AnswerLine].[AnswerValue] "
            strSQL = strSQL & ", [QA_AnswerLine].[PreTripAnswerID] "
            strSQL = strSQL & ", [QA_AnswerLine].[GPSAnswerValue] "
            strSQL = strSQL & ", [QA_AnswerLine].[ManualEditFlag] "
            ' LineTime is returned through dbo.ConvertFromUTCDate, which receives the zone ID, its
            ' offset and its DST flag as literal values.
            strSQL = strSQL & ", dbo.ConvertFromUTCDate([TMS_WorkDiaryLine].[LineTime], " & lTimeZoneID & ", " & typTimeZone.Offset & ", " & typTimeZone.DSTUsedFlag & ") AS [LineTime]"
            strSQL = strSQL & ", [QA_Question].[Code] AS QuestionCode"
            strSQL = strSQL & ", [QA_Question].[Question] AS QuestionDesc"
            strSQL = strSQL & ", [QA_Answer].[QuestionSetID] "
            strSQL = strSQL & ", [QA_Answer].[VehicleTypeID] "
            strSQL = strSQL & " FROM [QA_AnswerLine] "
            strSQL = strSQL & " INNER JOIN QA_Answer ON QA_Answer.ID = QA_AnswerLine.PreTripAnswerID "
            ' These are inner joins, so lines without a matching answer or diary line are left
            ' out. If several diary lines share one PreTripAnswerID, each answer line appears once
            ' for each of those diary lines.
            strSQL = strSQL & " INNER JOIN TMS_WorkDiaryLine ON TMS_WorkDiaryLine.PreTripAnswerID = QA_AnswerLine.PreTripAnswerID "
            ' The LEFT JOIN keeps a line whose question is missing, with a null QuestionCode and
            ' QuestionDesc.
            strSQL = strSQL & " LEFT JOIN QA_Question ON QA_Question.ID = QA_AnswerLine.QuestionID "
            strSQL = strSQL & " WHERE TMS_WorkDiaryLine.WorkDiaryID = " & lWorkDiaryID
            ' Rows come back in diary-line time order, and by LineNo within the same time.
            strSQL = strSQL & " ORDER BY TMS_WorkDiaryLine.LineTime, [QA_AnswerLine].[LineNo] "
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Deletes every answer line whose PreTripAnswerID appears on any line of the given work diary.
    ''' The QA_Answer header rows are not touched.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPreTripAnswerLines(lWorkDiaryID As Long, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [QA_AnswerLine] FROM [QA_AnswerLine] "
            strSQL = strSQL & " INNER JOIN TMS_WorkDiaryLine ON TMS_WorkDiaryLine.PreTripAnswerID = QA_AnswerLine.PreTripAnswerID "
            strSQL = strSQL & " WHERE TMS_WorkDiaryLine.WorkDiaryID = " & lWorkDiaryID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return strSQL
    End Function

    'Gets Pre-Trip Answer Lines For A WorkDiary
    '---------------------------------------------------
    Public Shared Function GetPreTripAnswerLines(lWorkDiaryID As Long, lTimeZoneID As Long, typConnection As clsConnectionVars) As DataView
        ' There are three outcomes. A dataset error gives an empty DataView with no table, which
        ' Populate_QA_AnswerLine would report as an error. Any other result, empty or not, gives a
        ' view over the first table. An exception gives Nothing.
        Try
            Dim dtvPreTripAnswerLines As New DataView
            Dim dtsPreTripAnswerLines As DataSet
            Dim strSQL As String
            strSQL = ""
            strSQL = GetSQL_WorkDiaryPreTripAnswers(lWorkDiaryID, lTimeZoneID, typConnection)
            dtsPreTripAnswerLines = typConnection.dbcConnector.GetDataSet(strSQL)
            ' Only the Error result is treated as a failure; an empty result set still falls into
            ' Case Else.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPreTripAnswerLines)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case Else
                    ' SetDefault is applied before the view is built, so the view sees the
                    ' adjusted dataset.
                    gcmlFunction.SetDefault(dtsPreTripAnswerLines, "")
                    dtvPreTripAnswerLines = New DataView(dtsPreTripAnswerLines.Tables(0))
            End Select
            Return dtvPreTripAnswerLines
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' This line is reached only after an exception, since the Try block always returns.
        Return Nothing
    End Function

End Class
''' <summary>
''' Holds the values of one QA_AnswerLine row, as filled by Populate_QA_AnswerLine and written by
''' the INSERT and UPDATE builders.
''' </summary>
Public Class cls_QA_AnswerLine
    Public ID As Long

    Public LineNo As Integer

    Public QuestionID As Long

    Public AnswerValue As Integer

    Public PreTripAnswerID As Long

    ''' <summary>
    ''' The -1 default stands for a GPS value that was never read. When no GPS value was set, the
    ''' INSERT and UPDATE builders write -1 as is.
    ''' </summary>
    Public GPSAnswerValue As Integer = -1

    Public ManualEditFlag As Integer

End Class
