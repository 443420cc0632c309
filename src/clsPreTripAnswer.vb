' Maps rows of the TMS_PreTripAnswer table to and from cls_TMS_PreTripAnswer objects, building the
' SQL text itself and running it through the connector held in typConnection. Reads pass from
' GetTMS_PreTripAnswer or GetPreTripAnswers to GetSQL_TMS_PreTripAnswer, then GetDataSet, then
' Populate_TMS_PreTripAnswer; a signature image is fetched by a separate query when the select did
' not return it. SavePreTripAnswers replaces a work diary's answers: it runs the rollback delete,
' then inserts each answer, saves its lines through clsPreTripAnswerLine and copies the new ID
' onto the diary line with the same time. Answer times are written in UTC and converted back to
' the requested time zone when selected. Errors are passed to typConnection.chlHandler instead of
' being thrown.
Imports System.Drawing
Imports DBConnector

Public Class clsPreTripAnswer
    ''' <summary>
    ''' Reads row lRow (the first row by default) of the dataset's first table; on an error or an
    ''' empty dataset the new, unfilled object is returned.
    ''' </summary>
    Public Shared Function Populate_TMS_PreTripAnswer(ByVal dtsDataset As DataSet, ByVal bGetImage As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_PreTripAnswer
        'Populates an instance of cls_TMS_PreTripAnswer
        Dim typTMS_PreTripAnswer As New cls_TMS_PreTripAnswer
        Dim drTMS_PreTripAnswer As DataRow

        Try
            ' Only the False result fills the object; any other result leaves its defaults in
            ' place.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    drTMS_PreTripAnswer = dtsDataset.Tables(0).Rows(CInt(lRow))
                    'populate columns
                    With drTMS_PreTripAnswer
                        typTMS_PreTripAnswer.ID = .Item("ID")
                        ' A null AnswerTime leaves whatever value the new object already holds.
                        If Not IsDBNull(drTMS_PreTripAnswer.Item("AnswerTime")) Then typTMS_PreTripAnswer.AnswerTime = drTMS_PreTripAnswer.Item("AnswerTime")
                        typTMS_PreTripAnswer.VehicleTypeID = .Item("VehicleTypeID")
                        typTMS_PreTripAnswer.QuestionSetID = .Item("QuestionSetID")
                        If bGetImage = True Then
                            ' The select from GetSQL_TMS_PreTripAnswer has no SignatureImage
                            ' column, so for its rows the image costs a second query by ID;
                            ' datasets that do carry the column are decoded directly, and a null
                            ' there leaves the image unset.
                            If Not .Table.Columns.Contains("SignatureImage") Then
                                typTMS_PreTripAnswer.SignatureImage = GetPreTripAnswerImage(typTMS_PreTripAnswer.ID, typConnection)
                            ElseIf Not IsDBNull(drTMS_PreTripAnswer.Item("SignatureImage")) Then
                                typTMS_PreTripAnswer.SignatureImage = clsImages.BytesToImage(drTMS_PreTripAnswer.Item("SignatureImage"), typConnection)
                            End If
                        End If

                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returned even after a caught exception, so callers get a partly filled object rather
        ' than Nothing.
        Return typTMS_PreTripAnswer

    End Function

    Public Shared Function SavePreTripAnswers(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim i As Integer, j As Integer
            Dim bOK As Boolean
            Dim sSQL As String = ""
            ' Holds the value for the "?" placeholder; the same key is overwritten for each answer
            ' that has an image and is passed only for those answers.
            Dim hshSQL As New Hashtable

            'Delete existing Records
            sSQL = GetSQL_RollbackPreTripAnswers(typWorkDiary.ID, typConnection)

            ' The delete runs as its own ExecTransaction call before any insert; if it fails
            ' nothing is inserted.
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bOK = False Then
                Return False
            End If

            For i = 0 To typWorkDiary.PreTripAnswers.Count - 1
                If Not typWorkDiary.PreTripAnswers(i).SignatureImage Is Nothing Then
                    ' The "?" in the insert statement appears only when SignatureImage is set,
                    ' which is the same test used below to decide whether hshSQL is passed.
                    hshSQL.Item("?") = clsImages.ImageToBytes(typWorkDiary.PreTripAnswers(i).SignatureImage, DBStructure.eImageDocType.TripAnsSignature, typConnection)
                End If

                sSQL = GetSQL_Insert_TMS_PreTripAnswer(typWorkDiary.PreTripAnswers(i), typWorkDiary.TimeZoneID, typConnection)

                If Not typWorkDiary.PreTripAnswers(i).SignatureImage Is Nothing Then
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL, hshSQL)
                Else
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If bOK = False Then
                    ' Stops at the first failed insert and returns False; answers written earlier
                    ' in the loop stay in the database.
                    Exit For
                Else
                    ' Identity is read straight after this answer's insert, so the answer holds
                    ' its new ID before its lines are saved.
                    typWorkDiary.PreTripAnswers(i).ID = typConnection.dbcConnector.Identity
                    bOK = clsPreTripAnswerLine.SavePreTripAnswerLines(typWorkDiary.PreTripAnswers(i), typConnection)
                    If bOK = False Then
                        Exit For
                    Else
                        'update matching diary line record
                        For j = 0 To typWorkDiary.DiaryLines.Count - 1
                            ' Matches on exact equality of the local times and links only the
                            ' first matching diary line. The link is set in memory only, and it is
                            ' what GetSQL_RollbackPreTripAnswers joins on for the next save.
                            If typWorkDiary.DiaryLines(j).LineTime = typWorkDiary.PreTripAnswers(i).AnswerTime Then
                                typWorkDiary.DiaryLines(j).PreTripAnswerID = typWorkDiary.PreTripAnswers(i).ID
                                Exit For
                            End If
                        Next
                    End If
                End If

            Next

            ' With no answers, bOK still holds the True from the delete.
            Return bOK


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The answer time is converted to UTC with the diary's time zone before Date2SQL formats it,
    ''' while the object keeps its local time. With VehicleTypeID 3, QuestionSetID 7 and no image
    ''' the values read "( &lt;date&gt;, 3, 7, NULL  ) ".
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_PreTripAnswer(ByVal typTMS_PreTripAnswer As cls_TMS_PreTripAnswer, ByVal lTimeZoneID As Long, ByVal typConnection As clsConnectionVars) As String
        'Purpose : Returns SQL string
        'Returns : SQL string
        Dim strSQL As String = ""

        Try
            With typTMS_PreTripAnswer

                strSQL = " INSERT INTO [TMS_PreTripAnswer] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [AnswerTime] "
                strSQL = strSQL & ", [VehicleTypeID] "
                strSQL = strSQL & ", [QuestionSetID] "
                strSQL = strSQL & ", [SignatureImage] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.AnswerTime, lTimeZoneID, typConnection))
                strSQL = strSQL & ", " & .VehicleTypeID
                strSQL = strSQL & ", " & .QuestionSetID

                If Not .SignatureImage Is Nothing Then
                    strSQL = strSQL & ", ?"
                Else
                    strSQL = strSQL & ", NULL "
                End If

                strSQL = strSQL & " ) "
            End With

            Return strSQL


        Catch ex As Exception
            ' On failure an EXEC LogCriticalError call naming this method is returned instead of
            ' the statement, so a caller that runs the text logs the error rather than writing
            ' data.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return strSQL
        End Try

    End Function

    ''' <summary>
    ''' Deletes a single answer row by its ID; its lines are not touched here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_PreTripAnswer(ByVal typTMS_PreTripAnswer As cls_TMS_PreTripAnswer, ByVal typConnection As clsConnectionVars) As String
        'Purpose : Returns SQL string
        'Returns : SQL string
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [TMS_PreTripAnswer] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typTMS_PreTripAnswer.ID

            Return strSQL


        Catch ex As Exception
            ' Same error-logging return as the insert builder.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return strSQL
        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended unchanged after FROM, so it must begin with WHERE, or be empty to
    ''' select every row. The time zone's offset and DST flag go to dbo.ConvertFromUTCDate so
    ''' AnswerTime comes back in local time.
    ''' </summary>
    Public Shared Function GetSQL_TMS_PreTripAnswer(ByVal lTimeZoneID As Long, ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        'Purpose : Returns SQL string
        'Returns : SQL string
        Dim strSQL As String = ""
        Dim typTimeZone As cls_TimeZone

        Try
            typTimeZone = clsTimeZone.GetTimeZone(lTimeZoneID, True, typConnection)

            strSQL = " SELECT "
            strSQL = strSQL & "  [TMS_PreTripAnswer].[ID] "
            strSQL = strSQL & ", dbo.ConvertFromUTCDate([AnswerTime], " & lTimeZoneID & ", " & typTimeZone.Offset & ", " & typTimeZone.DSTUsedFlag & ") AS [AnswerTime] "
            strSQL = strSQL & ", [VehicleTypeID] "
            strSQL = strSQL & ", [QuestionSetID] "
            strSQL = strSQL & " FROM [TMS_PreTripAnswer] "

            strSQL = strSQL & sCondition


            Return strSQL


        Catch ex As Exception
            ' Same error-logging return as the other builders.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return strSQL
        End Try

    End Function
    ''' <summary>
    ''' The line rollback SQL is placed first so answer lines are deleted before their answers in
    ''' one batch; answers are found only through diary lines of this work diary that still
    ''' reference them.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPreTripAnswers(ByVal lWorkDiaryID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = clsPreTripAnswerLine.GetSQL_RollbackPreTripAnswerLines(lWorkDiaryID, typConnection)

            strSQL = strSQL & " DELETE [TMS_PreTripAnswer] FROM [TMS_PreTripAnswer] "
            strSQL = strSQL & " INNER JOIN TMS_WorkDiaryLine ON TMS_WorkDiaryLine.PreTripAnswerID = TMS_PreTripAnswer.ID "
            strSQL = strSQL & " WHERE TMS_WorkDiaryLine.WorkDiaryID = " & lWorkDiaryID

            Return strSQL

        Catch ex As Exception
            ' Same error-logging return as the other builders.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return strSQL

        End Try

    End Function

    ''' <summary>
    ''' Returns only the first row the search finds; with no rows or on error the new, empty object
    ''' is returned.
    ''' </summary>
    Public Shared Function GetTMS_PreTripAnswer(ByVal lTimeZoneID As Long, ByVal sSearchClause As String, ByVal bGetImage As Boolean, ByVal typConnection As clsConnectionVars) As cls_TMS_PreTripAnswer
        Dim sSQL As String
        Dim typTMS_PreTripAnswer As New cls_TMS_PreTripAnswer
        Dim dtsTMS_PreTripAnswer As DataSet

        Try
            sSQL = ""

            sSQL = GetSQL_TMS_PreTripAnswer(lTimeZoneID, sSearchClause, typConnection)
            dtsTMS_PreTripAnswer = typConnection.dbcConnector.GetDataSet(sSQL)
            typTMS_PreTripAnswer = Populate_TMS_PreTripAnswer(dtsTMS_PreTripAnswer, bGetImage, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_PreTripAnswer

    End Function
    ''' <summary>
    ''' Loads several answers, without images, in one query. IDs [4, 9] give the condition " WHERE
    ''' ID IN ( 4, 9 ) "; a repeated ID still matches its row once, so the dictionary never sees a
    ''' duplicate key.
    ''' </summary>
    Public Shared Function GetPreTripAnswers(ByVal lstAnswerIDs As List(Of Long), ByVal lTimeZoneID As Long, ByVal typConnection As clsConnectionVars) As Dictionary(Of Long, cls_TMS_PreTripAnswer)
        Dim hshAnswers As New Dictionary(Of Long, cls_TMS_PreTripAnswer)

        Try
            Dim sSQL As String = ""
            Dim dtsPreTripAnswerLines As DataSet
            Dim sCondition As String = ""
            Dim i As Integer
            Dim typAnswer As cls_TMS_PreTripAnswer

            sCondition = " WHERE ID IN ( "
            For i = 0 To lstAnswerIDs.Count - 1
                If i > 0 Then sCondition = sCondition & ", "
                sCondition = sCondition & lstAnswerIDs(i)
            Next
            sCondition = sCondition & " ) "

            sSQL = GetSQL_TMS_PreTripAnswer(lTimeZoneID, sCondition, typConnection)
            dtsPreTripAnswerLines = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPreTripAnswerLines)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For i = 0 To dtsPreTripAnswerLines.Tables(0).Rows.Count - 1
                        typAnswer = Populate_TMS_PreTripAnswer(dtsPreTripAnswerLines, False, typConnection, i)
                        ' Keyed by answer ID so a caller can look an answer up by a diary line's
                        ' PreTripAnswerID.
                        hshAnswers.Add(typAnswer.ID, typAnswer)
                    Next
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return hshAnswers

    End Function
    ''' <summary>
    ''' Returns Nothing when no row is found, the column is null or an error occurs.
    ''' </summary>
    Public Shared Function GetPreTripAnswerImage(ByVal lPreTripAnswerID As Long, ByVal typConnection As clsConnectionVars) As Image
        Dim sSQL As String = ""
        Dim dtsSignature As DataSet
        Dim imgSignature As Image = Nothing

        Try
            sSQL = "SELECT SignatureImage FROM TMS_PreTripAnswer WHERE ID = " & lPreTripAnswerID

            dtsSignature = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSignature)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    If Not IsDBNull(dtsSignature.Tables(0).Rows(0).Item("SignatureImage")) Then
                        imgSignature = clsImages.BytesToImage(dtsSignature.Tables(0).Rows(0).Item("SignatureImage"), typConnection)
                    End If
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return imgSignature

    End Function
    ''' <summary>
    ''' Builds an unsaved answer from the view rows whose LineTime equals dteLineTime; its ID is
    ''' left unset. With no matching rows the answer has only AnswerTime and no lines.
    ''' </summary>
    Public Shared Function PopulatePreTripAnswerDetails(ByVal dteLineTime As Date, ByVal dtvAnswers As DataView, ByVal typConnection As clsConnectionVars) As cls_TMS_PreTripAnswer
        Try
            Dim typPreTripAnswer As New cls_TMS_PreTripAnswer
            Dim i As Integer

            typPreTripAnswer.AnswerTime = dteLineTime
            For i = 0 To dtvAnswers.Count - 1
                If dtvAnswers(i).Item("LineTime") = dteLineTime Then
                    ' The whole view is passed with the index so the line is read from row i.
                    typPreTripAnswer.AnswerLines.Add(clsPreTripAnswerLine.Populate_TMS_PreTripAnswerLine(dtvAnswers, typConnection, i))
                    ' Set from every matching row, so the last matching row's QuestionSetID and
                    ' VehicleTypeID win.
                    typPreTripAnswer.QuestionSetID = dtvAnswers(i).Item("QuestionSetID")
                    typPreTripAnswer.VehicleTypeID = dtvAnswers(i).Item("VehicleTypeID")
                End If
            Next

            Return typPreTripAnswer


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Unlike the readers above, this method returns Nothing on error rather than an empty
            ' object.
            Return Nothing
        End Try
    End Function

End Class
