''' <summary>
''' Builds SQL text for the PurchaseOrderAnswer table and maps a DataView row back into a
''' cls_PurchaseOrderAnswer object. Every method is Shared and takes a clsConnectionVars, whose
''' dbcConnector quotes text and runs statements and whose chlHandler receives caught exceptions.
''' The SQL builders return an "EXEC LogCriticalError" call naming the method when building fails.
''' SavePurchaseOrderAnswers ties them together: it deletes all answers of an order, then walks
''' order lines, batch detail lines and their answers, inserting each one.
''' </summary>
Public Class clsPurchaseOrderAnswer

  ''' <summary>
  ''' With no table, the handler gets the connector's last error exception rather than a new one.
  ''' When iRow is at or past the end of the view, nothing is read and a new object with default
  ''' values is returned; for example, an empty view with iRow 0 fails the Count &gt; iRow test.
  ''' </summary>
  Public Shared Function Populate_PurchaseOrderAnswer(dtvLines As DataView, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_PurchaseOrderAnswer
    Dim typPurchaseOrderAnswer As New cls_PurchaseOrderAnswer
    Try
      If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      ElseIf dtvLines.Count > iRow Then
        With dtvLines.Item(iRow)
          ' Columns are read by name through the row's default indexer; a conversion error on any
          ' column is caught and reported, and the object filled up to that column is still
          ' returned.
          typPurchaseOrderAnswer.ID = !ID
          typPurchaseOrderAnswer.PurchaseOrderID = !PurchaseOrderID
          typPurchaseOrderAnswer.PurchaseOrderBatchDetailID = !PurchaseOrderBatchDetailID
          typPurchaseOrderAnswer.QuestionID = !QuestionID
          typPurchaseOrderAnswer.NumericAnswer = !NumericAnswer
          ' ToString turns a DBNull text column into an empty string instead of failing the
          ' assignment.
          typPurchaseOrderAnswer.TextAnswer = !TextAnswer.ToString
        End With
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typPurchaseOrderAnswer
  End Function

  Public Shared Function GetSQL_Insert_PurchaseOrderAnswer(typPurchaseOrderAnswer As cls_PurchaseOrderAnswer, typConnection As clsConnectionVars) As String
    Dim sRetVal As String = ""

    Try
      With typPurchaseOrderAnswer
        ' ID is not listed, so the insert writes only the five data columns; numeric fields are
        ' concatenated as they stand and only TextAnswer passes through Str2SQL.
        sRetVal = " INSERT INTO [PurchaseOrderAnswer] "
        sRetVal &= " ( "
        sRetVal &= "  [PurchaseOrderID] "
        sRetVal &= ", [PurchaseOrderBatchDetailID] "
        sRetVal &= ", [QuestionID] "
        sRetVal &= ", [NumericAnswer] "
        sRetVal &= ", [TextAnswer] "
        sRetVal &= " ) "
        sRetVal &= " VALUES "
        sRetVal &= " ( "
        sRetVal &= "  " & .PurchaseOrderID
        sRetVal &= ", " & .PurchaseOrderBatchDetailID
        sRetVal &= ", " & .QuestionID
        sRetVal &= ", " & .NumericAnswer
        sRetVal &= ", " & typConnection.dbcConnector.Str2SQL(.TextAnswer)
        sRetVal &= " ) "

      End With
    Catch ex As Exception
      ' A failed build yields a logging call naming this method instead of a partial statement, so
      ' executing the result still records the failure.
      sRetVal = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sRetVal
  End Function

  Public Shared Function GetSQL_Update_PurchaseOrderAnswer(typPurchaseOrderAnswer As cls_PurchaseOrderAnswer, typConnection As clsConnectionVars) As String
    Dim sRetVal As String = ""
    Try
      With typPurchaseOrderAnswer
        sRetVal = " UPDATE [PurchaseOrderAnswer] "
        sRetVal &= " SET "
        sRetVal &= "  [PurchaseOrderID] = " & .PurchaseOrderID
        sRetVal &= ", [PurchaseOrderBatchDetailID] = " & .PurchaseOrderBatchDetailID
        sRetVal &= ", [QuestionID] = " & .QuestionID
        sRetVal &= ", [NumericAnswer] = " & .NumericAnswer
        sRetVal &= ", [TextAnswer] = " & typConnection.dbcConnector.Str2SQL(.TextAnswer)
        sRetVal &= " WHERE "
        sRetVal &= " [ID] "
        sRetVal &= " = "
        ' The row to change is chosen by the answer's own ID, so the object must carry the ID read
        ' back by Populate_PurchaseOrderAnswer.
        sRetVal &= .ID

      End With
    Catch ex As Exception
      sRetVal = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sRetVal
  End Function

  Public Shared Function GetSQL_Delete_PurchaseOrderAnswer(lPurchaseOrderID As Long, typConnection As clsConnectionVars) As String
    Dim sRetVal As String = ""

    Try
      ' Rows are matched by PurchaseOrderID, so one statement removes every answer of the order,
      ' which the save relies on before re-inserting.
      sRetVal = " DELETE [PurchaseOrderAnswer] "
      sRetVal &= " WHERE "
      sRetVal &= " [PurchaseOrderID] = " & lPurchaseOrderID

    Catch ex As Exception
      sRetVal = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sRetVal
  End Function

  Public Shared Function GetSQL_PurchaseOrderAnswer(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""

    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [PurchaseOrderID] "
      sSQL &= ", [PurchaseOrderBatchDetailID] "
      sSQL &= ", [QuestionID] "
      sSQL &= ", [NumericAnswer] "
      sSQL &= ", [TextAnswer] "
      sSQL &= " FROM [PurchaseOrderAnswer] "
      ' sCondition is appended right after the table name, so it needs its own leading space and
      ' keyword, such as " WHERE ..."; the default empty string selects all rows.
      sSQL &= sCondition

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  Public Shared Function SavePurchaseOrderAnswers(typPurchaseOrder As cls_PurchaseOrder, typConnection As clsConnectionVars) As Boolean
    ' Starts False, so an exception before the first execution still reports failure.
    Dim bRetVal As Boolean
    Try

      Dim sSQL As String = ""

      ' Delete any existing answers
      sSQL = GetSQL_Delete_PurchaseOrderAnswer(typPurchaseOrder.ID, typConnection)
      bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
      If Not bRetVal Then Return False

      ' Now re-insert all answers
      Dim iLine As Integer
      Dim iBatchDetailLine As Integer
      Dim iBatchDetail As Integer
      ' When the order has no lines or no answers, only the delete runs and its result is
      ' returned.
      For iLine = 0 To typPurchaseOrder.PurchaseOrderLines.Length - 1
        With typPurchaseOrder.PurchaseOrderLines(iLine)
          For iBatchDetailLine = 0 To .BatchDetailLines.Count - 1
            For iBatchDetail = 0 To .BatchDetailLines.Item(iBatchDetailLine).PurchaseOrderAnswers.Count - 1
              With .BatchDetailLines.Item(iBatchDetailLine)
                ' The order ID and the batch detail line's ID (the inner With makes .ID refer to
                ' that line) are written onto each answer before its insert, so the caller's
                ' objects carry these keys afterward.
                .PurchaseOrderAnswers.Item(iBatchDetail).PurchaseOrderID = typPurchaseOrder.ID
                .PurchaseOrderAnswers.Item(iBatchDetail).PurchaseOrderBatchDetailID = .ID
                sSQL = GetSQL_Insert_PurchaseOrderAnswer(.PurchaseOrderAnswers.Item(iBatchDetail), typConnection)
                bRetVal = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' A failed insert ends the save at once, so a later insert cannot overwrite
                ' bRetVal.
                If Not bRetVal Then Return False
              End With
            Next
          Next
        End With
      Next

    Catch ex As Exception
      ' Any exception, including one from a missing PurchaseOrderLines array, is reported and
      ' turns the result into False.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      bRetVal = False
    End Try

    Return bRetVal
  End Function

End Class
