' Shared helpers that build SQL text for the QA_QuestionSetLine table, run it through
' typConnection.dbcConnector, and copy DataView rows into cls_QA_QuestionSetLine objects. Reading
' goes from GetQA_QuestionSetLine to GetSQL_QA_QuestionSetLine (a select plus the caller's
' condition), then GetDataView, then Populate_QA_QuestionSetLine. Saving replaces a set's lines
' wholesale: SaveQuestionSetLines deletes all stored lines for the set ID, then inserts each line
' in list order. Every method passes exceptions to typConnection.chlHandler.Err_Handler, and the
' four SQL builders return an EXEC LogCriticalError statement instead of their SQL when they fail.
' Values are concatenated straight into the SQL text.
Imports System.Data.SqlClient

Public Class clsQA_QuestionSetLine

  Public Shared Function Populate_QA_QuestionSetLine( _
                           ByVal dtvView As DataView, _
                           ByVal typConnection As clsConnectionVars, _
                           Optional ByVal lRow As Long = 0) As cls_QA_QuestionSetLine

    Dim typReturn As cls_QA_QuestionSetLine = New cls_QA_QuestionSetLine

    Try

      ' When the view or its table is missing, the error handler gets the connector's last error
      ' exception rather than a caught one, and the object is returned with default field values.
      If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then

        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                           , typConnection.dbcConnector.GetErrorException _
                                           , vbCritical)

      Else

        ' lRow is zero-based: with 3 rows, lRow 0 to 2 fills the object, while lRow 3 or more
        ' leaves it at defaults and reports no error.
        If dtvView.Count > lRow Then

          With dtvView.Item(CInt(lRow))

            ' Each row item is converted implicitly to the field type, so a DBNull value raises an
            ' exception that the Catch below handles, leaving fields assigned before it in place.
            typReturn.ID = .Item("ID")
            typReturn.QuestionSetID = .Item("QuestionSetID")
            typReturn.LineNo = .Item("LineNo")
            typReturn.QuestionID = .Item("QuestionID")
          End With

        End If

      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                         , ex _
                                         , vbCritical)
    End Try

    ' An object is returned in every case, never Nothing, so a missing row shows up only as
    ' default values such as ID 0.
    Return typReturn

  End Function

  Public Shared Function SaveQuestionSetLines(ByVal typQuestionSet As cls_QA_QuestionSet _
                                            , ByVal typConnection As clsConnectionVars) As Boolean

    Try

      Dim sSQL As String = "" 
      ' The stored lines are deleted first, so the in-memory Lines list becomes the complete set;
      ' if the delete fails, nothing is inserted and False is returned.
      sSQL = GetSQL_Delete_QA_QuestionSetLine(typQuestionSet.ID, typConnection)
      Dim bSaved As Boolean
      bSaved = typConnection.dbcConnector.ExecTransaction(sSQL)

      if bSaved  = false then
        return false
      end if

      For i As Integer = 0 To typQuestionSet.Lines.Count - 1
        ' Stamping each line with the set's ID before building its insert makes lines added to a
        ' new set carry its key, and it changes the caller's line objects.
        typQuestionSet.Lines.Item(i).QuestionSetID = typQuestionSet.ID
        sSQL = GetSQL_Insert_QA_QuestionSetLine(typQuestionSet.Lines.Item(i), typConnection)
        bSaved = typConnection.dbcConnector.ExecTransaction(sSQL)

        ' The loop stops at the first failed insert and False is returned; lines inserted before
        ' it stay saved.
        if bSaved = false then
          exit for
        end if
      Next i

     ' With an empty Lines list the loop never runs, so bSaved still holds the delete's result and
     ' the set ends with no lines.
     return bSaved
      
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                         , ex _
                                         , vbCritical)
      Return False
    End Try
  End Function

  Public Shared Function GetSQL_Insert_QA_QuestionSetLine( _
                                        ByVal typQA_QuestionSetLine As cls_QA_QuestionSetLine _
                                        , ByVal typConnection As clsConnectionVars _
                                         ) As String

    Dim sSQL As String = ""

    Try
      With typQA_QuestionSetLine

        sSQL = " INSERT INTO [QA_QuestionSetLine] "
        sSQL += " ( "
        sSQL += "  [QuestionSetID] "
        sSQL += ", [LineNo] "
        sSQL += ", [QuestionID] "
        sSQL += " ) "
        sSQL += " VALUES "
        sSQL += " ( "
        sSQL += "  " & .QuestionSetID
        sSQL += ", " & .LineNo
        sSQL += ", " & .QuestionID
        sSQL += " ) "
      End With
    Catch ex As Exception
      ' On failure the text returned is a call to LogCriticalError naming this method, so running
      ' it as the insert runs that procedure instead.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                         , ex _
                                         , vbCritical)
    End Try

    Return sSQL

  End Function

  Public Shared Function GetSQL_Update_QA_QuestionSetLine( _
                                        ByVal typQA_QuestionSetLine As cls_QA_QuestionSetLine _
                                        , ByVal typConnection As clsConnectionVars _
                                         ) As String

    Dim sSQL As String = ""

    Try

      With typQA_QuestionSetLine

        ' All three data columns are overwritten for the single row matching ID;
        ' SaveQuestionSetLines does not use this statement.
        sSQL = " UPDATE [QA_QuestionSetLine] "
        sSQL += " SET "
        sSQL += "  [QuestionSetID] = " & .QuestionSetID
        sSQL += ", [LineNo] = " & .LineNo
        sSQL += ", [QuestionID] = " & .QuestionID
        sSQL += " WHERE "
        sSQL += " [ID] "
        sSQL += " = "
        sSQL &= .ID

      End With

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                         , ex _
                                         , vbCritical)
    End Try

    Return sSQL

  End Function

  Public Shared Function GetSQL_Delete_QA_QuestionSetLine( _
                                        ByVal lQuestionSetID As Long _
                                        , ByVal typConnection As clsConnectionVars _
                                         ) As String

    Dim sSQL As String = ""

    Try
      ' Rows are matched on QuestionSetID, not on a line's ID, so this removes every line of the
      ' set at once.
      sSQL = " DELETE [QA_QuestionSetLine] "
      sSQL += " WHERE "
      sSQL += " [QuestionSetID] = " & lQuestionSetID

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                         , ex _
                                         , vbCritical)
    End Try

    Return sSQL

  End Function

  Public Shared Function GetSQL_QA_QuestionSetLine( _
                                        ByVal typConnection As clsConnectionVars _
                                        , Optional ByVal sCondition As String = "" _
                                         ) As String

    Dim sSQL As String = ""

    Try
      sSQL = " SELECT "
      sSQL += "  [ID] "
      sSQL += ", [QuestionSetID] "
      sSQL += ", [LineNo] "
      sSQL += ", [QuestionID] "
      ' The trailing space after the table name lets sCondition be appended directly; it must
      ' carry its own WHERE or ORDER BY keyword, and an empty condition selects every line.
      sSQL += " FROM [QA_QuestionSetLine] "

      'Allows generic conditions to be added. Ex. where or Order clauses.
      sSQL += sCondition

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                         , ex _
                                         , vbCritical)
    End Try

    Return sSQL

  End Function

  Public Shared Function GetQA_QuestionSetLine( _
                                        ByVal sWhere As String _
                                        , ByVal typConnection As clsConnectionVars _
                                  ) As cls_QA_QuestionSetLine

    Dim typReturn As cls_QA_QuestionSetLine = New cls_QA_QuestionSetLine

    Try

      Dim sSQL As String = ""

      ' sWhere is used as the whole condition, so it needs its own WHERE keyword; when it matches
      ' several rows, only the first row in the view's order is used.
      sSQL = GetSQL_QA_QuestionSetLine(typConnection, sWhere)
      typReturn = Populate_QA_QuestionSetLine(typConnection.dbcConnector.GetDataView(sSQL), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                         , ex _
                                         , vbCritical)
    End Try

    Return typReturn

  End Function
End Class
