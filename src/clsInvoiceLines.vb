' Maps rows of the FMS_InvoiceLines table to cls_FMS_InvoiceLines objects and back by building SQL
' text and running it through the connector carried in clsConnectionVars. Reads go through
' GetSQL_FMS_InvoiceLines, which takes its column list from GetSQL_TableFields, then through
' Populate_FMS_InvoiceLines, which copies one dataset row into an object; GetInvoiceLines repeats
' that for every row of a header and attaches each line's sublines. Writes build INSERT, UPDATE or
' DELETE text with the GetSQL_ functions, and InsertFMS_InvoiceLines and UpdateFMS_InvoiceLines
' execute it. Exceptions are passed to chlHandler.Err_Handler, so callers get a default object,
' False, an empty array or a LogCriticalError call instead. The class also answers AdvancedTextBox
' lookups by line ID or invoice number.
Imports CentralHandlerLibrary.Handler
Imports System.Reflection

''' <summary>
''' Apart from GetDetails, which the iGetDetails interface requires as an instance method, every
''' member is Shared and works only from its arguments.
''' </summary>
Public Class clsInvoiceLines
  Implements AdvancedTextBox.iGetDetails

#Region " Populate structures "

  ''' <summary>
  ''' Copies row lRow of the first table into a new object, defaulting to the first row. When the
  ''' dataset is empty or reports an error, it returns an object with default values. Any exception,
  ''' including lRow being past the last row, is reported, and the object comes back with whichever
  ''' fields were set before the failure.
  ''' </summary>
  Shared Function Populate_FMS_InvoiceLines(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceLines
    Dim typFMS_InvoiceLines As New cls_FMS_InvoiceLines
    Dim dtrRow As System.Data.DataRow

    Try
      ' DatasetIsEmpty gives three outcomes, so an error, an empty result and rows present are
      ' each handled separately.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
        ' Nothing is copied here, so an empty result returns a fresh object with default values.
        Case DBConnector.TrueFalseErrorType.True
        Case DBConnector.TrueFalseErrorType.False
          ' The column names read below must match those produced by GetSQL_FMS_InvoiceLines and
          ' GetSQL_TableFields.
          dtrRow = dtsDataset.Tables(0).Rows(lRow)
          With typFMS_InvoiceLines
            .ID = dtrRow.Item("ID")
            .InvoiceHeaderID = dtrRow.Item("InvoiceHeaderID")
            .Qty = dtrRow.Item("Qty")
            .Amount = dtrRow.Item("Amount")
            .LineID = dtrRow.Item("LineID")
            ' ToString turns a DBNull text column into an empty string, so null text never reaches
            ' the object.
            .Notes = dtrRow.Item("Notes").ToString
            .TextField1 = dtrRow.Item("TextField1").ToString
            .TextField2 = dtrRow.Item("TextField2").ToString
            .TextField3 = dtrRow.Item("TextField3").ToString
            .TextField4 = dtrRow.Item("TextField4").ToString
            .TextField5 = dtrRow.Item("TextField5").ToString
            .TextField6 = dtrRow.Item("TextField6").ToString
            .TextField7 = dtrRow.Item("TextField7").ToString
            .TextField8 = dtrRow.Item("TextField8").ToString
            .TextField9 = dtrRow.Item("TextField9").ToString
            .TextField10 = dtrRow.Item("TextField10").ToString
            .TextField11 = dtrRow.Item("TextField11").ToString
            .TextField12 = dtrRow.Item("TextField12").ToString
            .TextField13 = dtrRow.Item("TextField13").ToString
            .TextField14 = dtrRow.Item("TextField14").ToString
            .TextField15 = dtrRow.Item("TextField15").ToString
            ' The numeric and flag columns are assigned as they come, without the DBNull handling
            ' that the text and date columns get.
            .NumField1 = dtrRow.Item("NumField1")
            .NumField2 = dtrRow.Item("NumField2")
            .NumField3 = dtrRow.Item("NumField3")
            .NumField4 = dtrRow.Item("NumField4")
            .NumField5 = dtrRow.Item("NumField5")
            .NumField6 = dtrRow.Item("NumField6")
            .NumField7 = dtrRow.Item("NumField7")
            .NumField8 = dtrRow.Item("NumField8")
            .NumField9 = dtrRow.Item("NumField9")
            .NumField10 = dtrRow.Item("NumField10")
            .FlagField1 = dtrRow.Item("FlagField1")
            .FlagField2 = dtrRow.Item("FlagField2")
            .FlagField3 = dtrRow.Item("FlagField3")
            ' A null date is skipped, so the property keeps whatever value a new object starts
            ' with.
            If Not IsDBNull(dtrRow.Item("DateField1")) Then
              .DateField1 = dtrRow.Item("DateField1")
            End If
            If Not IsDBNull(dtrRow.Item("DateField2")) Then
              .DateField2 = dtrRow.Item("DateField2")
            End If

          End With
      End Select

    Catch ex As Exception
      ' The partly filled object is still returned after the error is reported.
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return typFMS_InvoiceLines
  End Function

  ''' <summary>
  ''' Builds an invoice line from a pre-invoice line. PreInvoiceHeaderID becomes InvoiceHeaderID,
  ''' and ID is copied unchanged rather than generated. Every subline is rebuilt as a new
  ''' cls_FMS_InvoiceSublines, with PreInvoiceLineID becoming InvoiceLineID. If
  ''' typLine.InvoiceSublines is Nothing, reading Length throws. The exception is reported, and the
  ''' result keeps its header fields but has no subline array.
  ''' </summary>
  Shared Function Populate_FMS_InvoiceLines(ByVal typLine As cls_FMS_PreInvoiceLines, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceLines
    Dim typFMS_InvoiceLines As New cls_FMS_InvoiceLines

    Try
      With typLine
        typFMS_InvoiceLines.ID = .ID
        typFMS_InvoiceLines.InvoiceHeaderID = .PreInvoiceHeaderID
        typFMS_InvoiceLines.Qty = .Qty
        typFMS_InvoiceLines.Amount = .Amount
        typFMS_InvoiceLines.LineID = .LineID
        typFMS_InvoiceLines.Notes = .Notes
        typFMS_InvoiceLines.TextField1 = .TextField1
        typFMS_InvoiceLines.TextField2 = .TextField2
        typFMS_InvoiceLines.TextField3 = .TextField3
        typFMS_InvoiceLines.TextField4 = .TextField4
        typFMS_InvoiceLines.TextField5 = .TextField5
        typFMS_InvoiceLines.TextField6 = .TextField6
        typFMS_InvoiceLines.TextField7 = .TextField7
        typFMS_InvoiceLines.TextField8 = .TextField8
        typFMS_InvoiceLines.TextField9 = .TextField9
        typFMS_InvoiceLines.TextField10 = .TextField10
        typFMS_InvoiceLines.TextField11 = .TextField11
        typFMS_InvoiceLines.TextField12 = .TextField12
        typFMS_InvoiceLines.TextField13 = .TextField13
        typFMS_InvoiceLines.TextField14 = .TextField14
        typFMS_InvoiceLines.TextField15 = .TextField15
        typFMS_InvoiceLines.NumField1 = .NumField1
        typFMS_InvoiceLines.NumField2 = .NumField2
        typFMS_InvoiceLines.NumField3 = .NumField3
        typFMS_InvoiceLines.NumField4 = .NumField4
        typFMS_InvoiceLines.NumField5 = .NumField5
        typFMS_InvoiceLines.NumField6 = .NumField6
        typFMS_InvoiceLines.NumField7 = .NumField7
        typFMS_InvoiceLines.NumField8 = .NumField8
        typFMS_InvoiceLines.NumField9 = .NumField9
        typFMS_InvoiceLines.NumField10 = .NumField10
        typFMS_InvoiceLines.FlagField1 = .FlagField1
        typFMS_InvoiceLines.FlagField2 = .FlagField2
        typFMS_InvoiceLines.FlagField3 = .FlagField3
        typFMS_InvoiceLines.DateField1 = .DateField1
        typFMS_InvoiceLines.DateField2 = .DateField2
      End With

      ' ReDim takes the upper bound, so 3 source sublines give ReDim (2) and indexes 0 to 2. An
      ' empty source gives ReDim (-1), which is a zero-length array.
      ReDim typFMS_InvoiceLines.InvoiceSublines(typLine.InvoiceSublines.Length - 1)
      For nIndex As Integer = 0 To typLine.InvoiceSublines.Length - 1

        ' ReDim leaves every slot Nothing, so each element must be created before its fields can
        ' be set.
        typFMS_InvoiceLines.InvoiceSublines(nIndex) = New cls_FMS_InvoiceSublines
        With typLine.InvoiceSublines(nIndex)
          typFMS_InvoiceLines.InvoiceSublines(nIndex).ID = .ID
          typFMS_InvoiceLines.InvoiceSublines(nIndex).InvoiceLineID = .PreInvoiceLineID
          typFMS_InvoiceLines.InvoiceSublines(nIndex).LineID = .LineID
          typFMS_InvoiceLines.InvoiceSublines(nIndex).TextField1 = .TextField1
          typFMS_InvoiceLines.InvoiceSublines(nIndex).TextField2 = .TextField2
          typFMS_InvoiceLines.InvoiceSublines(nIndex).TextField3 = .TextField3
          typFMS_InvoiceLines.InvoiceSublines(nIndex).TextField4 = .TextField4
          typFMS_InvoiceLines.InvoiceSublines(nIndex).TextField5 = .TextField5
          typFMS_InvoiceLines.InvoiceSublines(nIndex).NumField1 = .NumField1
          typFMS_InvoiceLines.InvoiceSublines(nIndex).NumField2 = .NumField2
          typFMS_InvoiceLines.InvoiceSublines(nIndex).NumField3 = .NumField3
          typFMS_InvoiceLines.InvoiceSublines(nIndex).NumField4 = .NumField4
          typFMS_InvoiceLines.InvoiceSublines(nIndex).NumField5 = .NumField5
          typFMS_InvoiceLines.InvoiceSublines(nIndex).NumField6 = .NumField6
          typFMS_InvoiceLines.InvoiceSublines(nIndex).NumField7 = .NumField7
          typFMS_InvoiceLines.InvoiceSublines(nIndex).DocumentLineID = .DocumentLineID

        End With
      Next
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return typFMS_InvoiceLines
  End Function

#End Region

#Region " Update records functions "

  ''' <summary>
  ''' Builds the UPDATE text and executes it, returning True only when ExecSQL succeeds. If building
  ''' the text failed, sSQL holds the LogCriticalError call, and that call is what runs, so bOK then
  ''' reflects that call.
  ''' </summary>
  Shared Function UpdateFMS_InvoiceLines(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, ByVal typConnection As clsConnectionVars) As Boolean
    Dim bOK As Boolean = False
    Dim sSQL As String = ""

    Try
      sSQL = GetSQL_Update_FMS_InvoiceLines(typFMS_InvoiceLines, typConnection)
      bOK = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not bOK Then
        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return bOK
  End Function

  ''' <summary>
  ''' Calls GetSQL_Insert_FMS_InvoiceLines without sInvHeaderAutoID, so the object's own
  ''' InvoiceHeaderID is written. Returns False when execution fails or throws, and the error has
  ''' already been reported.
  ''' </summary>
  Shared Function InsertFMS_InvoiceLines(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, ByVal typConnection As clsConnectionVars) As Boolean
    Dim bOK As Boolean = False
    Dim sSQL As String = ""

    Try
      sSQL = GetSQL_Insert_FMS_InvoiceLines(typFMS_InvoiceLines, typConnection)
      bOK = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not bOK Then
        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return bOK
  End Function

  ''' <summary>
  ''' Resolves a line for AdvancedTextBox and, on success, overwrites lID with the line ID, sCode
  ''' with the header's InvoiceNo and sDescription with CustName. It returns True only when exactly
  ''' one row matches. When nothing matches, several rows match or an error occurs, it returns False
  ''' and leaves the ByRef values unchanged. The query goes through chlHandler.DatabaseObject rather
  ''' than a clsConnectionVars.
  ''' </summary>
  Public Function GetDetails(ByRef lID As Long, _
                             ByRef sCode As String, _
                             ByRef sDescription As String, _
                             ByVal sSearch1 As String, _
                             ByVal sSearch2 As String, _
                             ByVal eSearch As AdvancedTextBox.eSearchField, _
                             ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

    Try
      Dim sSQL As String = ""
      sSQL &= " SELECT "
      sSQL &= "  [FMS_InvoiceLines].[ID] "
      sSQL &= ", [FMS_InvoiceHeader].[InvoiceNo] "
      sSQL &= ", [FMS_InvoiceHeader].[CustName] "
      sSQL &= " FROM "
      sSQL &= " [FMS_InvoiceLines] "
      ' LEFT JOIN keeps lines whose header row is missing; their InvoiceNo and CustName come back
      ' null.
      sSQL &= " LEFT JOIN [FMS_InvoiceHeader] ON [FMS_InvoiceHeader].[ID] = [FMS_InvoiceLines].[InvoiceHeaderID] "
      ' An ID search matches the line's own ID, and a Code search matches the header's invoice
      ' number as a quoted string. A Description search adds a condition on ID = -1 and does not
      ' use sSearch1 or sSearch2.
      Select Case eSearch
        Case AdvancedTextBox.eSearchField.ID
          sSQL &= " WHERE FMS_InvoiceLines.ID = " & lID
        Case AdvancedTextBox.eSearchField.Code
          sSQL &= " WHERE FMS_InvoiceHeader.InvoiceNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
        Case AdvancedTextBox.eSearchField.Description
          sSQL &= " WHERE FMS_InvoiceLines.ID = -1 "
      End Select
      Dim dtsDetails As System.Data.DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
      Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDetails)
        Case DBConnector.TrueFalseErrorType.Error
          chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException)
          Return False
        Case DBConnector.TrueFalseErrorType.True
          Return False
        Case DBConnector.TrueFalseErrorType.False
          ' Several lines can share one invoice number. A Code search that hits three lines
          ' returns three rows and is treated as no unique match.
          If dtsDetails.Tables(0).Rows.Count > 1 Then
            Return False
          End If
          sCode = dtsDetails.Tables(0).Rows(0).Item("InvoiceNo")
          ' ToString turns a null CustName from the LEFT JOIN into an empty description.
          sDescription = dtsDetails.Tables(0).Rows(0).Item("CustName").ToString
          lID = dtsDetails.Tables(0).Rows(0).Item("ID")
          Return True
      End Select
    Catch ex As Exception
      chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try
    ' Reached only after an exception, because every branch of the Select above returns.
    Return False
  End Function

  Shared Function GetSQL_Insert_FMS_InvoiceLines(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, ByVal typConnection As clsConnectionVars, Optional ByVal sInvHeaderAutoID As String = "") As String
    Dim sSQL As String = ""

    Try
      With typFMS_InvoiceLines
        sSQL = " INSERT INTO [FMS_InvoiceLines] "
        sSQL &= " ( "
        sSQL &= "  [InvoiceHeaderID] " & vbNewLine
        ' GetSQL_TableFields starts without a comma, so the comma is added here after
        ' InvoiceHeaderID.
        sSQL &= "  ," & GetSQL_TableFields(typConnection)
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        If sInvHeaderAutoID <> "" Then
          sSQL &= "  " & sInvHeaderAutoID
        Else
          sSQL &= "  " & .InvoiceHeaderID
        End If
        sSQL &= ", " & .Qty
        sSQL &= ", " & .Amount
        sSQL &= ", " & .LineID
        ' Text values go through Str2SQL, while numbers and flags are concatenated directly.
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField4)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField5)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField6)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField7)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField8)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField9)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField10)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField11)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField12)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField13)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField14)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TextField15)
        sSQL &= ", " & .NumField1
        sSQL &= ", " & .NumField2
        sSQL &= ", " & .NumField3
        sSQL &= ", " & .NumField4
        sSQL &= ", " & .NumField5
        sSQL &= ", " & .NumField6
        sSQL &= ", " & .NumField7
        sSQL &= ", " & .NumField8
        sSQL &= ", " & .NumField9
        sSQL &= ", " & .NumField10
        sSQL &= ", " & .FlagField1
        sSQL &= ", " & .FlagField2
        sSQL &= ", " & .FlagField3
        ' Dates are formatted by the connector's Date2SQL, so how a null or default date is
        ' written depends on that method.
        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateField1)
        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateField2)
        sSQL &= " ) "
      End With
    Catch ex As Exception
      ' On failure, the caller receives a call to the LogCriticalError procedure named with this
      ' method, for example EXEC LogCriticalError 'GetSQL_Insert_FMS_InvoiceLines'. Anything that
      ' executes the returned text will therefore log instead of inserting.
      sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return sSQL
  End Function

  ''' <summary>
  ''' Overwrites every stored column of the row whose ID matches the object's ID, including Notes
  ''' and all text fields. It uses the same column set as the insert except ID, which appears only
  ''' in the WHERE clause.
  ''' </summary>
  Shared Function GetSQL_Update_FMS_InvoiceLines(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""

    Try
      With typFMS_InvoiceLines
        sSQL = " UPDATE [FMS_InvoiceLines] "
        sSQL &= " SET "
        sSQL &= " [InvoiceHeaderID] = " & .InvoiceHeaderID & ", "
        sSQL &= " [Qty] = " & .Qty & ", "
        sSQL &= " [Amount] = " & .Amount & ", "
        sSQL &= " [LineID] = " & .LineID & ", "
        sSQL &= " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
        sSQL &= " [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1) & ", "
        sSQL &= " [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2) & ", "
        sSQL &= " [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3) & ", "
        sSQL &= " [TextField4] = " & typConnection.dbcConnector.Str2SQL(.TextField4) & ", "
        sSQL &= " [TextField5] = " & typConnection.dbcConnector.Str2SQL(.TextField5) & ", "
        sSQL &= " [TextField6] = " & typConnection.dbcConnector.Str2SQL(.TextField6) & ", "
        sSQL &= " [TextField7] = " & typConnection.dbcConnector.Str2SQL(.TextField7) & ", "
        sSQL &= " [TextField8] = " & typConnection.dbcConnector.Str2SQL(.TextField8) & ", "
        sSQL &= " [TextField9] = " & typConnection.dbcConnector.Str2SQL(.TextField9) & ", "
        sSQL &= " [TextField10] = " & typConnection.dbcConnector.Str2SQL(.TextField10) & ", "
        sSQL &= " [TextField11] = " & typConnection.dbcConnector.Str2SQL(.TextField11) & ", "
        sSQL &= " [TextField12] = " & typConnection.dbcConnector.Str2SQL(.TextField12) & ", "
        sSQL &= " [TextField13] = " & typConnection.dbcConnector.Str2SQL(.TextField13) & ", "
        sSQL &= " [TextField14] = " & typConnection.dbcConnector.Str2SQL(.TextField14) & ", "
        sSQL &= " [TextField15] = " & typConnection.dbcConnector.Str2SQL(.TextField15) & ", "
        sSQL &= " [NumField1] = " & .NumField1 & ", "
        sSQL &= " [NumField2] = " & .NumField2 & ", "
        sSQL &= " [NumField3] = " & .NumField3 & ", "
        sSQL &= " [NumField4] = " & .NumField4 & ", "
        sSQL &= " [NumField5] = " & .NumField5 & ", "
        sSQL &= " [NumField6] = " & .NumField6 & ", "
        sSQL &= " [NumField7] = " & .NumField7 & ", "
        sSQL &= " [NumField8] = " & .NumField8 & ", "
        sSQL &= " [NumField9] = " & .NumField9 & ", "
        sSQL &= " [NumField10] = " & .NumField10 & ", "
        sSQL &= " [FlagField1] = " & .FlagField1 & ", "
        sSQL &= " [FlagField2] = " & .FlagField2 & ", "
        sSQL &= " [FlagField3] = " & .FlagField3 & ", "
        sSQL &= " [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1) & ", "
        ' The last assignment ends without a comma, because WHERE follows directly.
        sSQL &= " [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2) & " "
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        ' ID is appended as a bare number. For ID 15, the statement ends WHERE [ID] = 15 and
        ' touches one row at most.
        sSQL &= .ID
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return sSQL
  End Function
  ''' <summary>
  ''' Same as GetSQL_Update_FMS_InvoiceLines, but Notes and TextField1 to TextField15 are left out
  ''' of the SET list, so those stored columns keep their current values.
  ''' </summary>
  Shared Function GetSQL_Update_FMS_InvoiceLines_NonML(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""

    Try
      With typFMS_InvoiceLines
        sSQL = " UPDATE [FMS_InvoiceLines] "
        sSQL &= " SET "
        sSQL &= " [InvoiceHeaderID] = " & .InvoiceHeaderID & ", "
        sSQL &= " [Qty] = " & .Qty & ", "
        sSQL &= " [Amount] = " & .Amount & ", "
        sSQL &= " [LineID] = " & .LineID & ", "
        sSQL &= " [NumField1] = " & .NumField1 & ", "
        sSQL &= " [NumField2] = " & .NumField2 & ", "
        sSQL &= " [NumField3] = " & .NumField3 & ", "
        sSQL &= " [NumField4] = " & .NumField4 & ", "
        sSQL &= " [NumField5] = " & .NumField5 & ", "
        sSQL &= " [NumField6] = " & .NumField6 & ", "
        sSQL &= " [NumField7] = " & .NumField7 & ", "
        sSQL &= " [NumField8] = " & .NumField8 & ", "
        sSQL &= " [NumField9] = " & .NumField9 & ", "
        sSQL &= " [NumField10] = " & .NumField10 & ", "
        sSQL &= " [FlagField1] = " & .FlagField1 & ", "
        sSQL &= " [FlagField2] = " & .FlagField2 & ", "
        sSQL &= " [FlagField3] = " & .FlagField3 & ", "
        sSQL &= " [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1) & ", "
        sSQL &= " [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2) & " "
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        sSQL &= .ID
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return sSQL
  End Function

  ''' <summary>
  ''' Deletes the single line whose ID matches the object's ID. Only FMS_InvoiceLines is affected by
  ''' this statement.
  ''' </summary>
  Shared Function GetSQL_Delete_FMS_InvoiceLines(ByVal typFMS_InvoiceLines As cls_FMS_InvoiceLines, _
                                                 ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""

    Try
      sSQL = " DELETE [FMS_InvoiceLines] "
      sSQL &= " WHERE "
      sSQL &= " [ID] = " & typFMS_InvoiceLines.ID
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Deletes every line belonging to one header. For header 8, the statement ends [InvoiceHeaderID]
  ''' = 8, however many lines that header has.
  ''' </summary>
  Shared Function GetSQL_Delete_FMS_InvoiceLines(ByVal lInvoiceHeaderID As Long, _
                                                 ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""

    Try
      sSQL = " DELETE [FMS_InvoiceLines] " & vbNewLine
      sSQL &= " WHERE " & vbNewLine
      sSQL &= " [InvoiceHeaderID] = " & lInvoiceHeaderID & vbNewLine
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Selects ID, InvoiceHeaderID and the columns from GetSQL_TableFields, which are the names
  ''' Populate_FMS_InvoiceLines reads. sCondition is appended verbatim, so it must begin with a
  ''' space and its own keyword, for example " WHERE [ID] = 7".
  ''' </summary>
  Shared Function GetSQL_FMS_InvoiceLines(ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""

    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [InvoiceHeaderID] " & vbNewLine
      sSQL &= ", " & GetSQL_TableFields(typConnection)
      sSQL &= " FROM [FMS_InvoiceLines] "
      ' With an empty sCondition, the statement returns every line in the table.
      sSQL &= sCondition
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return sSQL
  End Function

  ''' <summary>
  ''' Returns the shared column list used by both SELECT and INSERT. Every name but the first starts
  ''' with a comma, so the caller supplies the comma before Qty. The order here fixes the order of
  ''' the VALUES list in GetSQL_Insert_FMS_InvoiceLines.
  ''' </summary>
  Shared Function GetSQL_TableFields(ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""

    Try
      sSQL &= "  [Qty] " & vbNewLine
      sSQL &= ", [Amount] " & vbNewLine
      sSQL &= ", [LineID] " & vbNewLine
      sSQL &= ", [Notes] " & vbNewLine
      sSQL &= ", [TextField1] " & vbNewLine
      sSQL &= ", [TextField2] " & vbNewLine
      sSQL &= ", [TextField3] " & vbNewLine
      sSQL &= ", [TextField4] " & vbNewLine
      sSQL &= ", [TextField5] " & vbNewLine
      sSQL &= ", [TextField6] " & vbNewLine
      sSQL &= ", [TextField7] " & vbNewLine
      sSQL &= ", [TextField8] " & vbNewLine
      sSQL &= ", [TextField9] " & vbNewLine
      sSQL &= ", [TextField10] " & vbNewLine
      sSQL &= ", [TextField11] " & vbNewLine
      sSQL &= ", [TextField12] " & vbNewLine
      sSQL &= ", [TextField13] " & vbNewLine
      sSQL &= ", [TextField14] " & vbNewLine
      sSQL &= ", [TextField15] " & vbNewLine
      sSQL &= ", [NumField1] " & vbNewLine
      sSQL &= ", [NumField2] " & vbNewLine
      sSQL &= ", [NumField3] " & vbNewLine
      sSQL &= ", [NumField4] " & vbNewLine
      sSQL &= ", [NumField5] " & vbNewLine
      sSQL &= ", [NumField6] " & vbNewLine
      sSQL &= ", [NumField7] " & vbNewLine
      sSQL &= ", [NumField8] " & vbNewLine
      sSQL &= ", [NumField9] " & vbNewLine
      sSQL &= ", [NumField10] " & vbNewLine
      sSQL &= ", [FlagField1] " & vbNewLine
      sSQL &= ", [FlagField2] " & vbNewLine
      sSQL &= ", [FlagField3] " & vbNewLine
      sSQL &= ", [DateField1] " & vbNewLine
      sSQL &= ", [DateField2] " & vbNewLine

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return sSQL
  End Function

  ''' <summary>
  ''' Wraps the ID in a WHERE clause and defers to the string overload; an ID of 42 becomes " WHERE
  ''' [ID] = 42". InvoiceSublines is not loaded here, unlike in GetInvoiceLines.
  ''' </summary>
  Public Shared Function GetFMS_InvoiceLines(ByVal lFMS_InvoiceLinesID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceLines
    Dim typFMS_InvoiceLines As New cls_FMS_InvoiceLines

    Try

      typFMS_InvoiceLines = GetFMS_InvoiceLines(" WHERE " & "[ID] = " & lFMS_InvoiceLinesID, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return typFMS_InvoiceLines
  End Function
  ''' <summary>
  ''' Returns all lines of one header in ascending ID order, each with its sublines fetched by the
  ''' line's ID, which means one extra query per line. The result starts as a zero-length array and
  ''' stays that way when there are no rows or the dataset reports an error. An exception part-way
  ''' through returns the lines gathered so far.
  ''' </summary>
  Public Shared Function GetInvoiceLines(ByVal lInvoiceHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceLines()
    Dim typFMS_InvoiceLines() As cls_FMS_InvoiceLines = {}

    Try
      Dim sSQL As String = ""

      ' ORDER BY is appended after the WHERE clause that GetSQL_FMS_InvoiceLines builds from the
      ' condition.
      sSQL = GetSQL_FMS_InvoiceLines(typConnection, " WHERE [InvoiceHeaderID] = " & lInvoiceHeaderID)
      sSQL &= " ORDER by ID "
      Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
        Case DBConnector.TrueFalseErrorType.True
        Case DBConnector.TrueFalseErrorType.False
          For ctr As Integer = 0 To ds.Tables(0).Rows.Count - 1
            ' Grows the array by one slot per row. At length 2, ReDim Preserve (2) gives length 3,
            ' and the new line goes at index 2.
            ReDim Preserve typFMS_InvoiceLines(typFMS_InvoiceLines.Length)
            ' Passing ctr makes Populate read the row at that position instead of the first row.
            typFMS_InvoiceLines(typFMS_InvoiceLines.Length - 1) = Populate_FMS_InvoiceLines(ds, typConnection, ctr)
            With typFMS_InvoiceLines(typFMS_InvoiceLines.Length - 1)
              .InvoiceSublines = InvoiceSubline.GetInvoiceSubLines(.ID, typConnection)
            End With

          Next
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return typFMS_InvoiceLines
  End Function

  ''' <summary>
  ''' Returns only the first row matching sSearchClause, because Populate reads row 0 by default. If
  ''' nothing matches, a new object with default values is returned. Sublines are not loaded.
  ''' </summary>
  Public Shared Function GetFMS_InvoiceLines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceLines
    Dim typFMS_InvoiceLines As New cls_FMS_InvoiceLines

    Try
      Dim sSQL As String = ""

      sSQL = GetSQL_FMS_InvoiceLines(typConnection, sSearchClause)
      typFMS_InvoiceLines = Populate_FMS_InvoiceLines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
    End Try

    Return typFMS_InvoiceLines
  End Function

#End Region

End Class
