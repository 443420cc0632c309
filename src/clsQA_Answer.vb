' Reads and writes pre-trip answer records in the QA_Answer table, each with an optional signature
' image. The GetSQL_ functions only build SQL text; the other methods run that text through the
' connector on typConnection and map rows into cls_QA_Answer through Populate_QA_Answer. Saving a
' work diary first deletes the answers and answer lines linked to that diary, then inserts each
' answer again, saves its lines, and copies the new ID onto the diary line with the same time.
' Answer times are stored in UTC and converted back to the requested time zone when read. Each
' method catches its own errors and passes them to the connection's error handler.
Imports Advanced_Search_Interface

Public Class clsQA_Answer

#Region "Public Methods"

    ''' <summary>
    ''' Copies the zero-based row lRow of the first table into a new answer. An empty or failed
    ''' dataset gives back an empty object. Because the Finally assigns the result, an exception
    ''' such as an lRow past the end still returns the partly filled object. The image column is
    ''' read only when bGetImage is set, so a dataset built by GetSQL_QA_Answer, which has no
    ''' SignatureImage column, must be passed with False.
    ''' </summary>
    Public Shared Function Populate_QA_Answer(ByVal dtsDataset As DataSet, ByVal bGetImage As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_QA_Answer
        Dim tmpns As New cls_QA_Answer

        Try
            ' The check has three outcomes; True (empty) matches no case and leaves tmpns
            ' untouched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.[False]
                    With dtsDataset.Tables(0).Rows(lRow)
                        tmpns.ID = .Item("ID")
                        If Not IsDBNull(.Item("AnswerTime")) Then tmpns.AnswerTime = .Item("AnswerTime")
                        tmpns.VehicleTypeID = .Item("VehicleTypeID")
                        tmpns.QuestionSetID = .Item("QuestionSetID")

                        If bGetImage AndAlso Not IsDBNull(.Item("SignatureImage")) Then
                            tmpns.SignatureImage = clsImages.BytesToImage(CType(.Item("SignatureImage"), Byte()), typConnection)
                        End If

                    End With

                Case DBConnector.TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        Finally
            ' Setting the function name here returns tmpns on every path, including after a
            ' handled exception.
            Populate_QA_Answer = tmpns

        End Try

    End Function



    ''' <summary>
    ''' Returns False if the rollback fails, if an insert or line save fails (the loop stops at that
    ''' answer), or on an exception. With no answers it returns the rollback result. The ID of each
    ''' saved answer is written back into the objects held by typWorkDiary.
    ''' </summary>
    Public Shared Function SaveQA_Answers(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean
        Dim iNumPreTripAnswers, iNumDiaryLines As Integer
        Dim sSQL As String = ""
        ' Keyed "?" to match the placeholder in the insert text. It is reused across answers, but
        ' it is only passed when the current answer has a signature.
        Dim ccolParameters As New Hashtable


        Try
            'Rollback the current lines
            sSQL = clsQA_Answer.GetSQL_RollbackPreTripAnswers(typWorkDiary.ID, typConnection)
            ' The rollback finds old answers through the PreTripAnswerID on this diary's lines.
            ' That is why it runs before any insert: re-saving a diary then replaces its answers
            ' instead of adding copies.
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bOK Then Return False

            For iNumPreTripAnswers = 0 To typWorkDiary.PreTripAnswers.Count - 1

                ' The image bytes become the value bound to the "?" that GetSQL_Insert_QA_Answer
                ' emits whenever a signature is present.
                If Not typWorkDiary.PreTripAnswers(iNumPreTripAnswers).SignatureImage Is Nothing Then ccolParameters("?") = clsImages.ImageToBytes(typWorkDiary.PreTripAnswers(iNumPreTripAnswers).SignatureImage, eImageDocType.TripAnsSignature, typConnection)

                'Insert a row into the QA_Answer table
                Dim typPreTripAnswer As cls_TMS_PreTripAnswer = typWorkDiary.PreTripAnswers(iNumPreTripAnswers)
                ' Only the four stored fields are copied. The time is converted to UTC with the
                ' diary's TimeZoneID.
                sSQL = clsQA_Answer.GetSQL_Insert_QA_Answer(New cls_QA_Answer With {.AnswerTime = typPreTripAnswer.AnswerTime, .VehicleTypeID = typPreTripAnswer.VehicleTypeID, .QuestionSetID = typPreTripAnswer.QuestionSetID, .SignatureImage = typPreTripAnswer.SignatureImage}, typWorkDiary.TimeZoneID, typConnection)
                ' This branch matches the placeholder branch in the insert builder, so parameters
                ' are sent only when the SQL contains "?".
                If Not typWorkDiary.PreTripAnswers(iNumPreTripAnswers).SignatureImage Is Nothing Then
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL, ccolParameters)
                Else
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
                If Not bOK Then Exit For

                ' Read straight after the insert, so it is the new row's ID. It has to be set
                ' before SaveQA_AnswerLines, which receives this answer.
                typWorkDiary.PreTripAnswers(iNumPreTripAnswers).ID = typConnection.dbcConnector.Identity


                'Save the actual QA_AnswerLines data
                bOK = clsQA_AnswerLine.SaveQA_AnswerLines(typWorkDiary.PreTripAnswers(iNumPreTripAnswers), typConnection)
                If Not bOK Then Exit For

                'Update the work diary line with this Pre-Trip Answer ID
                For iNumDiaryLines = 0 To typWorkDiary.DiaryLines.Count - 1
                    ' Needs an exact time match. Only the first diary line with that time gets the
                    ' ID, and the rollback finds answers only through this link.
                    If typWorkDiary.DiaryLines(iNumDiaryLines).LineTime = typWorkDiary.PreTripAnswers(iNumPreTripAnswers).AnswerTime Then
                        typWorkDiary.DiaryLines(iNumDiaryLines).PreTripAnswerID = typWorkDiary.PreTripAnswers(iNumPreTripAnswers).ID
                        Exit For
                    End If
                Next
            Next

            ' After an Exit For this holds False; otherwise it holds the last step's result.
            Return bOK
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Values are written straight into the text. For example, VehicleTypeID 3, QuestionSetID 7 and
    ''' no signature give "VALUES ( &lt;date&gt;, 3, 7, NULL )". On error the result is an EXEC
    ''' LogCriticalError statement naming this method, so running it logs the failure instead of
    ''' inserting.
    ''' </summary>
    Public Shared Function GetSQL_Insert_QA_Answer(ByVal typQA_Answer As cls_QA_Answer, ByVal lTimeZoneID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typQA_Answer
                sSQL = " INSERT INTO [QA_Answer] "
                sSQL &= " ( "
                sSQL &= "  [AnswerTime] "
                sSQL &= ", [VehicleTypeID] "
                sSQL &= ", [QuestionSetID] "
                sSQL &= ", [SignatureImage] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The local answer time becomes UTC and is then formatted by the connector for
                ' SQL.
                sSQL = sSQL & "  " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.AnswerTime, lTimeZoneID, typConnection))
                sSQL = sSQL & ", " & CStr(.VehicleTypeID)
                sSQL = sSQL & ", " & CStr(.QuestionSetID)
                ' The "?" is a positional parameter, so the caller must supply the image bytes
                ' with the statement.
                If Not .SignatureImage Is Nothing Then
                    sSQL &= ", ?"
                Else
                    sSQL &= ", NULL "
                End If
                sSQL &= " ) "
            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Builds a delete keyed only on ID, with the same LogCriticalError fallback on error.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_Answer(ByVal typQA_Answer As cls_QA_Answer, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [QA_Answer] "
            sSQL &= " WHERE "
            sSQL = sSQL & " [ID] = " & CStr(typQA_Answer.ID)
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' sCondition is appended as it stands, so it must carry its own leading space and WHERE. The
    ''' select leaves out SignatureImage.
    ''' </summary>
    Public Shared Function GetSQL_QA_Answer(ByVal lTimeZoneID As Long, ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' The zone's offset and DST flag are passed to dbo.ConvertFromUTCDate, so times come
            ' back in lTimeZoneID's local time.
            Dim typTimeZone As cls_TimeZone = clsTimeZone.GetTimeZone(lTimeZoneID, True, typConnection)
            sSQL = " SELECT "
            sSQL &= "  [QA_Answer].[ID] "
            ' CInt of a VB True is -1, so a zone that uses DST sends -1, and one that does not
            ' sends 0.
            sSQL = sSQL & ", dbo.ConvertFromUTCDate([AnswerTime], " & CStr(lTimeZoneID) & ", " & CStr(typTimeZone.Offset) & ", " & CStr(CInt(typTimeZone.DSTUsedFlag)) & ") AS [AnswerTime] "
            sSQL &= ", [VehicleTypeID] "
            sSQL &= ", [QuestionSetID] "
            sSQL &= " FROM [QA_Answer] "
            sSQL &= sCondition
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Builds one batch for the whole diary.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPreTripAnswers(ByVal lWorkDiaryID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' The answer-line delete text comes first in the batch, before the answer delete.
            sSQL = clsQA_AnswerLine.GetSQL_RollbackPreTripAnswerLines(lWorkDiaryID, typConnection)
            sSQL &= " DELETE [QA_Answer] FROM [QA_Answer] "
            sSQL &= " INNER JOIN TMS_WorkDiaryLine ON TMS_WorkDiaryLine.PreTripAnswerID = QA_Answer.ID "
            ' Only answers joined through this diary's lines are removed.
            sSQL = sSQL & " WHERE TMS_WorkDiaryLine.WorkDiaryID = " & CStr(lWorkDiaryID)
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' When no row is found, the default object is returned.
    ''' </summary>
    Public Shared Function GetQA_Answer(ByVal lTimeZoneID As Long, ByVal sSearchClause As String, ByVal bGetImage As Boolean, ByVal typConnection As clsConnectionVars) As cls_QA_Answer
        Dim typAnswer As New cls_QA_Answer

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_QA_Answer(lTimeZoneID, sSearchClause, typConnection)
            ' Only the first row of the result is used. The statement leaves the image out, so
            ' it is read on its own.
            typAnswer = Populate_QA_Answer(typConnection.dbcConnector.GetDataSet(sSQL), False, typConnection, 0)
            ' Checking ID > 0 skips the image query when the select found no row and left ID
            ' unset.
            If bGetImage And typAnswer.ID > 0 Then typAnswer.SignatureImage = GetPreTripAnswerImage(typAnswer.ID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typAnswer
    End Function


    ''' <summary>
    ''' Maps each found answer by its ID, without images. IDs with no row are simply missing from
    ''' the result.
    ''' </summary>
    Public Shared Function GetPreTripAnswers(ByVal lstAnswerIDs As List(Of Long), ByVal lTimeZoneID As Long, ByVal typConnection As clsConnectionVars) As Dictionary(Of Long, cls_QA_Answer)
        Dim dicAnswers As New Dictionary(Of Long, cls_QA_Answer)

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim sWhere As String = ""
            sWhere = " WHERE ID IN ( "
            Dim typAnswer As cls_QA_Answer
            Dim iCount As Integer

            ' For example, IDs {4, 9} give " WHERE ID IN ( 4, 9 ) ".
            For iCount = 0 To lstAnswerIDs.Count - 1
                If iCount > 0 Then sWhere &= ", "
                sWhere &= CStr(lstAnswerIDs(iCount))
            Next
            sWhere &= " ) "

            sSQL = GetSQL_QA_Answer(lTimeZoneID, sWhere, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.[False]
                    For iRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        typAnswer = Populate_QA_Answer(dtsDataset, False, typConnection, iRow)
                        ' Keys are row IDs from the result. If an Add throws, the exception is
                        ' handled and the answers collected so far are returned.
                        dicAnswers.Add(typAnswer.ID, typAnswer)
                    Next

                Case DBConnector.TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return dicAnswers
    End Function


    ''' <summary>
    ''' Returns Nothing when there is no row, when the column is null, or on error.
    ''' </summary>
    Public Shared Function GetPreTripAnswerImage(ByVal lPreTripAnswerID As Long, ByVal typConnection As clsConnectionVars) As System.Drawing.Image
        Dim imgSignature As System.Drawing.Image = Nothing

        Try
            Dim sSQL As String = ""
            sSQL = "SELECT SignatureImage FROM QA_Answer WHERE ID = " & CStr(lPreTripAnswerID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.[False]
                    If Not IsDBNull(dtsDataset.Tables(0).Rows(0).Item("SignatureImage")) Then
                        imgSignature = clsImages.BytesToImage(CType(dtsDataset.Tables(0).Rows(0).Item("SignatureImage"), Byte()), typConnection)
                    End If

                Case DBConnector.TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return imgSignature
    End Function


    ''' <summary>
    ''' Builds an unsaved answer for one time from a view of answer-line rows. Each row whose
    ''' LineTime equals dteLineTime becomes an answer line. QuestionSetID and VehicleTypeID come
    ''' from the last matching row. With no match, the answer has only its time and no lines. ID is
    ''' left unset. On an exception it returns Nothing.
    ''' </summary>
    Public Shared Function PopulatePreTripAnswerDetails(ByVal dteLineTime As Date, ByVal dtvAnswers As DataView, ByVal typConnection As clsConnectionVars) As cls_QA_Answer
        Try
            Dim iRow As Integer
            Dim typAnswer As New cls_QA_Answer
            typAnswer.AnswerTime = dteLineTime

            For iRow = 0 To dtvAnswers.Count - 1
                ' The match is exact Date equality, so rows that differ even by seconds are left
                ' out.
                If dtvAnswers(iRow)("LineTime") = dteLineTime Then
                    typAnswer.AnswerLines.Add(clsQA_AnswerLine.Populate_QA_AnswerLine(dtvAnswers, typConnection, iRow))
                    typAnswer.QuestionSetID = CLng(dtvAnswers(iRow)("QuestionSetID"))
                    typAnswer.VehicleTypeID = CLng(dtvAnswers(iRow)("VehicleTypeID"))
                End If
            Next

            Return typAnswer
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

#End Region

End Class
