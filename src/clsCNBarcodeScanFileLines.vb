' Maps rows of the TMS_CNBarcodeScanFileLines table to and from cls_TMS_CNBarcodeScanFileLines
' objects by building SQL text and running it through the connector in clsConnectionVars. Reads go
' from GetTMS_CNBarcodeScanFileLines(ID), which builds a WHERE clause, to the search-clause
' overload, which wraps it with GetSQL_TMS_CNBarcodeScanFileLines, fetches a DataSet and passes it
' to Populate_TMS_CNBarcodeScanFileLines. Writes call a GetSQL_ builder and then ExecSQL, and
' GetSQL_InsertLines chains the insert builder for every line of a parent scan file. Failures are
' reported through chlHandler.Err_Handler instead of being thrown, so callers get a default
' object, False, or an empty or logging SQL string.
Imports CentralHandlerLibrary.Handler
Imports DBConnector

Public Class clsCNBarcodeScanFileLines

 ''' <summary>
 ''' Copies one row (lRow, first row by default) of the dataset's first table into a new object. On
 ''' an empty dataset or a connector error the object keeps its defaults: ID 0, Barcode "" and
 ''' Scanned No. An lRow past the last row throws, and the exception is caught and reported.
 ''' </summary>
 Public Shared Function Populate_TMS_CNBarcodeScanFileLines(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_CNBarcodeScanFileLines

  Dim typTMS_CNBarcodeScanFileLines As New cls_TMS_CNBarcodeScanFileLines

  Try

   ' check the dataset has info
   Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
    Case TrueFalseErrorType.False
     ' dataset has data
     With dtsDataset.Tables(0).Rows(lRow)

      ' CLng throws on a DBNull column, so these four columns must hold values; after a throw the
      ' caller gets the object filled only up to the failing field.
      typTMS_CNBarcodeScanFileLines.ID = CLng(.Item("ID"))
      typTMS_CNBarcodeScanFileLines.CNBarcodeScanFileID = CLng(.Item("CNBarcodeScanFileID"))
      typTMS_CNBarcodeScanFileLines.TrackingID = CLng(.Item("TrackingID"))
      typTMS_CNBarcodeScanFileLines.CNItemDetailID = CLng(.Item("CNItemDetailID"))
      typTMS_CNBarcodeScanFileLines.Barcode = .Item("Barcode").ToString
      ' Assigned without an explicit conversion, so the column value is converted implicitly to
      ' YesNoType.
      typTMS_CNBarcodeScanFileLines.Scanned = .Item("Scanned")

     End With
    Case TrueFalseErrorType.Error
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    Case Else
     ' do nothing, dataset is empty
   End Select

  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typTMS_CNBarcodeScanFileLines

 End Function

 ''' <summary>
 ''' Returns ExecSQL's result, so False means the statement did not run; that failure is reported
 ''' with the connector's last exception.
 ''' </summary>
 Public Shared Function UpdateTMS_CNBarcodeScanFileLines(ByVal typTMS_CNBarcodeScanFileLines As cls_TMS_CNBarcodeScanFileLines, ByVal typConnection As clsConnectionVars) As Boolean

  ' The function name doubles as the return value, so an exception caught below leaves the result
  ' False.
  UpdateTMS_CNBarcodeScanFileLines = False

  Try

   Dim strSQL As String = ""

   strSQL = GetSQL_Update_TMS_CNBarcodeScanFileLines(typTMS_CNBarcodeScanFileLines, typConnection)

   UpdateTMS_CNBarcodeScanFileLines = typConnection.dbcConnector.ExecSQL(strSQL)

   If UpdateTMS_CNBarcodeScanFileLines = False Then
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
   End If
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

 End Function

 Public Shared Function InsertTMS_CNBarcodeScanFileLines(ByVal typTMS_CNBarcodeScanFileLines As cls_TMS_CNBarcodeScanFileLines, ByVal typConnection As clsConnectionVars) As Boolean

  InsertTMS_CNBarcodeScanFileLines = False

  Try
   Dim strSQL As String = ""

   strSQL = GetSQL_Insert_TMS_CNBarcodeScanFileLines(typTMS_CNBarcodeScanFileLines, typConnection)

   InsertTMS_CNBarcodeScanFileLines = typConnection.dbcConnector.ExecSQL(strSQL)

   If InsertTMS_CNBarcodeScanFileLines = False Then
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
   End If
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

 End Function

 ''' <summary>
 ''' Builds a single INSERT that leaves ID out of the column list, so ID is left to the database. An
 ''' empty Barcode is reported and gives "", with no statement. Example: CNBarcodeScanFileID 5,
 ''' TrackingID 7, CNItemDetailID 9 gives VALUES ( 5, 7, 9, then the quoted barcode, then Scanned as
 ''' its numeric enum value from CStr ).
 ''' </summary>
 Public Shared Function GetSQL_Insert_TMS_CNBarcodeScanFileLines(ByVal typTMS_CNBarcodeScanFileLines As cls_TMS_CNBarcodeScanFileLines, ByVal typConnection As clsConnectionVars) As String

  Dim sSQL As String = ""

  Try

   With typTMS_CNBarcodeScanFileLines

    If .Barcode = "" Then
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
     Return sSQL
    End If

    sSQL = " INSERT INTO [TMS_CNBarcodeScanFileLines] "
    sSQL = sSQL & " ( "
    sSQL = sSQL & "  [CNBarcodeScanFileID] "
    sSQL = sSQL & ", [TrackingID] "
    sSQL = sSQL & ", [CNItemDetailID] "
    sSQL = sSQL & ", [Barcode] "
    sSQL = sSQL & ", [Scanned] "
    sSQL = sSQL & " ) "
    sSQL = sSQL & " VALUES "
    sSQL = sSQL & " ( "
    sSQL = sSQL & "  " & .CNBarcodeScanFileID
    sSQL = sSQL & ", " & .TrackingID
    sSQL = sSQL & ", " & .CNItemDetailID
    ' Barcode is the only text value, so it is the only one passed through Str2SQL; the numeric
    ' fields are concatenated directly.
    sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Barcode)
    sSQL = sSQL & ", " & CStr(.Scanned)
    sSQL = sSQL & " ) "
   End With
  Catch ex As Exception
   ' On an exception the returned text becomes a LogCriticalError call naming this method, so
   ' running it logs the failure and writes no row.
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL

 End Function

 ''' <summary>
 ''' Overwrites every column except ID on the row whose ID matches the object's ID; the same
 ''' empty-Barcode rule as the insert builder applies.
 ''' </summary>
 Public Shared Function GetSQL_Update_TMS_CNBarcodeScanFileLines(ByVal typTMS_CNBarcodeScanFileLines As cls_TMS_CNBarcodeScanFileLines, ByVal typConnection As clsConnectionVars) As String

  Dim sSQL As String = ""

  Try
   With typTMS_CNBarcodeScanFileLines

    If .Barcode = "" Then
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
     Return sSQL
    End If

    sSQL = " UPDATE [TMS_CNBarcodeScanFileLines] "
    sSQL = sSQL & " SET "
    sSQL = sSQL & "  [CNBarcodeScanFileID] = " & .CNBarcodeScanFileID
    sSQL = sSQL & ", [TrackingID] = " & .TrackingID
    sSQL = sSQL & ", [CNItemDetailID] = " & .CNItemDetailID
    sSQL = sSQL & ", [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
    sSQL = sSQL & ", [Scanned] = " & CStr(.Scanned)
    sSQL = sSQL & " WHERE "
    sSQL = sSQL & " [ID] "
    sSQL = sSQL & " = "
    sSQL = sSQL & .ID
   End With
  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL

 End Function

 ''' <summary>
 ''' Needs only the ID, so unlike the insert and update builders it does no Barcode check.
 ''' </summary>
 Public Shared Function GetSQL_Delete_TMS_CNBarcodeScanFileLines(ByVal typTMS_CNBarcodeScanFileLines As cls_TMS_CNBarcodeScanFileLines, ByVal typConnection As clsConnectionVars) As String

  Dim sSQL As String = ""

  Try
   sSQL = " DELETE [TMS_CNBarcodeScanFileLines] "
   sSQL = sSQL & " WHERE "
   sSQL = sSQL & " [ID] = " & typTMS_CNBarcodeScanFileLines.ID

  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 ''' <summary>
 ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and a
 ''' WHERE or ORDER BY; an empty string selects every row.
 ''' </summary>
 Public Shared Function GetSQL_TMS_CNBarcodeScanFileLines(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
  Dim sSQL As String = ""

  Try
   sSQL = " SELECT "
   sSQL = sSQL & "  [ID] "
   sSQL = sSQL & ", [CNBarcodeScanFileID] "
   sSQL = sSQL & ", [TrackingID] "
   sSQL = sSQL & ", [CNItemDetailID] "
   sSQL = sSQL & ", [Barcode] "
   sSQL = sSQL & ", [Scanned] "
   sSQL = sSQL & " FROM [TMS_CNBarcodeScanFileLines] "
   sSQL = sSQL & sCondition
  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL

 End Function

 ''' <summary>
 ''' Concatenates one INSERT per line into a single batch, which works because each generated
 ''' statement starts and ends with a space. Each line's CNBarcodeScanFileID is overwritten with the
 ''' parent's ID first, so the parent must already have its ID, and the line objects are changed in
 ''' place. An empty list gives "", and a line with an empty Barcode adds "" after being reported,
 ''' so it is left out of the batch.
 ''' </summary>
 Public Shared Function GetSQL_InsertLines(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile, ByVal typConnection As clsConnectionVars) As String

  Dim sSQL As String = ""

  Try
   With typCNBarcodeScanFile
    For intIndex As Integer = 0 To .CNBarcodeScanFileLines.Count - 1
     .CNBarcodeScanFileLines(intIndex).CNBarcodeScanFileID = .ID
     sSQL = sSQL & clsCNBarcodeScanFileLines.GetSQL_Insert_TMS_CNBarcodeScanFileLines(.CNBarcodeScanFileLines(intIndex), typConnection)
    Next
   End With

  Catch ex As Exception
   ' A Nothing line list throws here and is handled like any other exception.
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
   ' Any error discards the whole batch rather than returning a LogCriticalError call as the
   ' single-row builders do.
   sSQL = ""
  End Try

  Return sSQL

 End Function

 ''' <summary>
 ''' Looks a line up by ID; if no row matches, the result is a default object with ID 0.
 ''' </summary>
 Public Shared Function GetTMS_CNBarcodeScanFileLines(ByVal lTMS_CNBarcodeScanFileLinesID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_CNBarcodeScanFileLines

  Dim typTMS_CNBarcodeScanFileLines As New cls_TMS_CNBarcodeScanFileLines

  Try

   typTMS_CNBarcodeScanFileLines = GetTMS_CNBarcodeScanFileLines(" WHERE [ID] = " & lTMS_CNBarcodeScanFileLinesID, typConnection)
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typTMS_CNBarcodeScanFileLines

 End Function

 ''' <summary>
 ''' If the clause matches several rows, only the first is used, because Populate is called with its
 ''' default row index 0.
 ''' </summary>
 Public Shared Function GetTMS_CNBarcodeScanFileLines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_CNBarcodeScanFileLines

  Dim typTMS_CNBarcodeScanFileLines As New cls_TMS_CNBarcodeScanFileLines

  Try
   Dim sSQL As String = ""
   sSQL = GetSQL_TMS_CNBarcodeScanFileLines(sSearchClause, typConnection)
   typTMS_CNBarcodeScanFileLines = Populate_TMS_CNBarcodeScanFileLines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typTMS_CNBarcodeScanFileLines

 End Function

End Class
