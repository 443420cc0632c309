' Builds and runs SQL for TMS_QuestionSetLine rows, the ordered questions belonging to a question
' set, and maps query rows into cls_TMS_QuestionSetLine objects. SaveQuestionSetLines is the write
' path used by clsQuestionSet: it deletes every line of the set and inserts the object's Lines
' again, relying on the transaction the caller already opened. The GetSQL functions return SQL
' text only; on failure they return a LogCriticalError call instead.
Imports System.Reflection

Public Class clsQuestionSetLine
    ''' <summary>
    ''' Copies one row of the view into a new line object; when lRow is at or past the row count,
    ''' the blank object is returned without any report.
    ''' </summary>
    Public Shared Function Populate_TMS_QuestionSetLine(ByVal dtvView As System.Data.DataView, _
   ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_QuestionSetLine
        Dim typTMS_QuestionSetLine As New cls_TMS_QuestionSetLine

        Try
            ' Raise the error if the view is missing
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then

                ' A missing view is reported with whatever last exception the connector holds,
                ' since no exception exists at this point.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                If dtvView.Count > lRow Then
                    ' Read the requested row
                    With dtvView.Item(lRow)

                        typTMS_QuestionSetLine.ID = .Item("ID")
                        typTMS_QuestionSetLine.QuestionSetID = .Item("QuestionSetID")
                        typTMS_QuestionSetLine.LineNo = .Item("LineNo")
                        typTMS_QuestionSetLine.QuestionID = .Item("QuestionID")
                    End With
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QuestionSetLine
    End Function

    ''' <summary>
    ''' Replaces all stored lines of the set with typQuestionSet.Lines; it neither begins nor
    ''' commits a transaction, so it must be called after the caller's BeginTransaction and before
    ''' commit.
    ''' </summary>
    Public Shared Function SaveQuestionSetLines(ByVal typQuestionSet As cls_TMS_QuestionSet, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            ' Delete first, by set ID: stored line IDs are not kept, every line is inserted anew
            ' with a fresh ID.
            sSQL = clsQuestionSetLine.GetSQL_Delete_TMS_QuestionSetLine(typQuestionSet.ID, typConnection)
            Dim bSucceeded As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bSucceeded Then Return False
            ' With an empty Lines list the loop does not run and the result is that of the delete
            ' alone.
            For idx As Integer = 0 To typQuestionSet.Lines.Count - 1
                ' Stamps the set's current ID into each line object, so after an insert the
                ' caller's lines carry the new set ID.
                typQuestionSet.Lines.Item(idx).QuestionSetID = typQuestionSet.ID
                sSQL = clsQuestionSetLine.GetSQL_Insert_TMS_QuestionSetLine(typQuestionSet.Lines.Item(idx), typConnection)
                bSucceeded = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' Stops at the first failed insert; the remaining lines are skipped and False is
                ' returned so the caller rolls back.
                If Not bSucceeded Then
                    Exit For
                End If
            Next

            Return bSucceeded

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds the INSERT for one line; ID is left to the table, and QuestionSetID must already be
    ''' set by the caller.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_QuestionSetLine(ByVal typTMS_QuestionSetLine As cls_TMS_QuestionSetLine, _
                                ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTMS_QuestionSetLine
                sSQL = " INSERT INTO [TMS_QuestionSetLine] "
                sSQL &= " ( "
                sSQL &= "  [QuestionSetID] "
                sSQL &= ", [LineNo] "
                sSQL &= ", [QuestionID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .QuestionSetID
                sSQL &= ", " & .LineNo
                sSQL &= ", " & .QuestionID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE for one line keyed on its ID; SaveQuestionSetLines does not use it, since
    ''' it deletes and re-inserts.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_QuestionSetLine(ByVal typTMS_QuestionSetLine As cls_TMS_QuestionSetLine, _
                                ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTMS_QuestionSetLine
                sSQL = " UPDATE [TMS_QuestionSetLine] "
                sSQL &= " SET "
                sSQL &= "  [QuestionSetID] = " & .QuestionSetID
                sSQL &= ", [LineNo] = " & .LineNo
                sSQL &= ", [QuestionID] = " & .QuestionID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes all lines of one set, keyed by the set's ID rather than a line ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_QuestionSetLine(ByVal lQuestionSetID As Long, _
                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [TMS_QuestionSetLine] "
            sSQL &= " WHERE "
            sSQL &= " [QuestionSetID] = " & lQuestionSetID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended raw and must start with its own space and keyword, for example "
    ''' WHERE [QuestionSetID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_TMS_QuestionSetLine(ByVal sCondition As String, _
                            ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [QuestionSetID] "
            sSQL &= ", [LineNo] "
            sSQL &= ", [QuestionID] "
            sSQL &= " FROM [TMS_QuestionSetLine] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns only row 0 of the query, so a clause matching a whole set yields its first line
    ''' only.
    ''' </summary>
    Public Shared Function GetTMS_QuestionSetLine(ByVal sWhere As String, ByVal typConnection As clsConnectionVars) As cls_TMS_QuestionSetLine
        Dim typTMS_QuestionSetLine As New cls_TMS_QuestionSetLine

        Try
            Dim sSQL As String = ""

            sSQL = clsQuestionSetLine.GetSQL_TMS_QuestionSetLine(sWhere, typConnection)
            typTMS_QuestionSetLine = clsQuestionSetLine.Populate_TMS_QuestionSetLine( _
                                            typConnection.dbcConnector.GetDataView(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_QuestionSetLine
    End Function

End Class
