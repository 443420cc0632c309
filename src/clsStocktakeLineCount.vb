' Reads, inserts and updates stocktake count rows in the StocktakeLineCount table by building SQL
' text from the object's fields and running it through the connection's dbcConnector. Insert and
' update each run in one transaction. Each fills in a missing bin location from the
' product-warehouse record, then finds or creates the matching StocktakeLine, writes the count
' row, and recomputes the line's CountQty from its counts. It commits only if every step returned
' True. Errors are reported through chlHandler rather than thrown, so callers see an empty object,
' a False result, or a LogCriticalError statement in place of the SQL they asked for.
' SaveCountLines and SummariseCountLines call ExecTransaction without opening or committing a
' transaction themselves.
Imports DBConnector
Imports CommonLibrary

Public Class clsStocktakeLineCount

 ''' <summary>
 ''' Copies one row of the view into a new object and always returns that object, so an empty or
 ''' failed read gives back a default instance whose ID is 0.
 ''' </summary>
 Public Shared Function Populate_StocktakeLineCount(dtvView As DataView, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_StocktakeLineCount
  Dim typStocktakeLineCount As New cls_StocktakeLineCount

  Try
   If dtvView Is Nothing OrElse
    dtvView.Table Is Nothing Then
    ' A missing view or table is reported using the connector's last error, and the unpopulated
    ' object is returned.
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    Exit Try
   End If
   ' An out-of-range row returns the empty object without any message; for example, Count 2 with
   ' iRow 2 reads nothing.
   If dtvView.Count <= iRow Then Exit Try

   With dtvView.Item(iRow)
    typStocktakeLineCount.ID = .Item("ID")
    typStocktakeLineCount.StocktakeID = .Item("StocktakeID")
    typStocktakeLineCount.StocktakeLineID = .Item("StocktakeLineID")
    typStocktakeLineCount.CountQty = .Item("CountQty")
    typStocktakeLineCount.EnteredByID = .Item("EnteredByID")
    ' Only the two date columns are checked for NULL; when NULL, EnteredDate and LastUpdated keep
    ' the object's default value.
    If IsDBNull(.Item("EnteredDate")) = False Then
     typStocktakeLineCount.EnteredDate = .Item("EnteredDate")
    End If
    typStocktakeLineCount.LastUserID = .Item("LastUserID")
    If IsDBNull(.Item("LastUpdated")) = False Then
     typStocktakeLineCount.LastUpdated = .Item("LastUpdated")
    End If
    typStocktakeLineCount.UOMID = .Item("UOMID")
    typStocktakeLineCount.EnteredQty = .Item("EnteredQty")
    typStocktakeLineCount.LocationID = .Item("LocationID")
    ' ToString turns a NULL Reference into an empty string instead of assigning DBNull.
    typStocktakeLineCount.Reference = .Item("Reference").ToString

   End With

  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typStocktakeLineCount

 End Function

 ''' <summary>
 ''' Returns True only when the bin lookup, the line lookup, the row update, every line recount and
 ''' the commit all succeed; any False stops the remaining steps.
 ''' </summary>
 Public Shared Function UpdateStocktakeLineCount(typStocktakeLineCount As cls_StocktakeLineCount, typConnection As clsConnectionVars) As Boolean
  Dim bCreated As Boolean = False

  Try
   Dim sSQL As String = ""
   ' Holds the line ID from before the lookup, because PopulateStocktakeLineID may point the count
   ' at a different line when its batch, dates, grade or bin changed.
   Dim vParameters As New List(Of Long)
   ' Must be captured before PopulateStocktakeLineID runs, since that call overwrites
   ' StocktakeLine.ID.
   vParameters.Add(typStocktakeLineCount.StocktakeLine.ID)

   bCreated = typConnection.dbcConnector.BeginTransaction

   If bCreated = True Then
    bCreated = PopulateBinLocationID(typStocktakeLineCount, typConnection)
   End If
   If bCreated = True Then
    bCreated = PopulateStocktakeLineID(typStocktakeLineCount, typConnection)
   End If

   If typStocktakeLineCount.StocktakeLine.ID <> vParameters(0) Then
    vParameters.Add(typStocktakeLineCount.StocktakeLine.ID)
   End If

   If bCreated = True Then
    sSQL = GetSQL_Update_StocktakeLineCount(typStocktakeLineCount, typConnection)
    bCreated = typConnection.dbcConnector.ExecTransaction(sSQL)
   End If

   ' Now we need to update the Stocktake line qty
   If bCreated = True Then
    ' Recomputes the parent line's CountQty as the sum of all its count rows, for example counts
    ' of 5 and 7 give 12, and does the same for the old line when the count moved. It must run
    ' after the count row is written, inside the same transaction, so the new value is included.
    ' A line left with no count rows gets a NULL CountQty, so it reads as not yet counted.
    For Each lLineID As Long In vParameters
     If bCreated = True Then
      sSQL = "UPDATE StocktakeLine SET CountQty = (SELECT SUM(CountQty) FROM StocktakeLineCount WHERE StocktakeLineID = @StocktakeLineID) WHERE ID = @StocktakeLineID"
      bCreated = typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {{"@StocktakeLineID", lLineID}})
     End If
    Next
   End If

   If bCreated = True Then
    ' A failed commit also sets bCreated to False, so the rollback below runs for it too.
    bCreated = typConnection.dbcConnector.CommitTransaction
   End If

   ' Any failed step reaches here with the transaction still open, so it is rolled back before the
   ' connector's stored error is reported.
   If bCreated = False Then
    typConnection.dbcConnector.RollbackTransaction()
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
   End If

  Catch ex As Exception
   ' An exception can come mid-transaction, so it is rolled back here as well.
   typConnection.dbcConnector.RollbackTransaction()
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return bCreated
 End Function

 ''' <summary>
 ''' Follows the same order as UpdateStocktakeLineCount: bin, line, count row, recount, commit. Only
 ''' the resolved line is recounted, since a new row has no previous line.
 ''' </summary>
 Public Shared Function InsertStocktakeLineCount(typStocktakeLineCount As cls_StocktakeLineCount, typConnection As clsConnectionVars) As Boolean
  Dim bCreated As Boolean = False

  Try
   Dim sSQL As String = ""
   bCreated = typConnection.dbcConnector.BeginTransaction

   If bCreated = True Then
    bCreated = PopulateBinLocationID(typStocktakeLineCount, typConnection)
   End If
   If bCreated = True Then
    bCreated = PopulateStocktakeLineID(typStocktakeLineCount, typConnection)
   End If
   If bCreated = True Then
    sSQL = GetSQL_Insert_StocktakeLineCount(typStocktakeLineCount, typConnection)
    bCreated = typConnection.dbcConnector.ExecTransaction(sSQL)
   End If

   ' Now we need to update the Stocktake line qty
   If bCreated = True Then
    ' The inner join updates the line only when it has count rows, and the row inserted just
    ' before in this transaction is part of the sum; for example, existing counts of 5 plus a new
    ' 7 set CountQty to 12.
    sSQL = "UPDATE StocktakeLine SET CountQty = CountLines.CountQty FROM StocktakeLine "
    sSQL &= " INNER JOIN (SELECT SUM(CountQty) AS CountQty, StocktakeLineID FROM StocktakeLineCount WHERE StocktakeLineID ="
    ' The line ID set by PopulateStocktakeLineID is joined into the text directly.
    sSQL &= typStocktakeLineCount.StocktakeLine.ID
    sSQL &= " GROUP BY StocktakeLineCount.StocktakeLineID "
    sSQL &= ") AS CountLines ON CountLines.StocktakeLineID = StocktakeLine.ID "
    bCreated = typConnection.dbcConnector.ExecTransaction(sSQL)
   End If

   If bCreated = True Then
    bCreated = typConnection.dbcConnector.CommitTransaction
   End If

   If bCreated = False Then
    typConnection.dbcConnector.RollbackTransaction()
    ' Reports only when the connector holds an error, then clears it so the same exception is not
    ' picked up again by a later check.
    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
     typConnection.dbcConnector.ClearErrorException()
    End If
   End If

  Catch ex As Exception
   typConnection.dbcConnector.RollbackTransaction()
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return bCreated
 End Function

 ''' <summary>
 ''' Keeps any bin already on the line. Otherwise it takes the bin from the product-warehouse record
 ''' for the line's warehouse, principal and product. It writes the bin back onto the line, because
 ''' PopulateStocktakeLineID matches on BinLocationID and must run after this.
 ''' </summary>
 Private Shared Function PopulateBinLocationID(typCountLine As cls_StocktakeLineCount, typConnection As clsConnectionVars) As Boolean
  Try
   If typCountLine.StocktakeLine.BinLocationID > 0 Then Return True
   With typCountLine.StocktakeLine

    Dim typProdWH As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(.WarehouseID, .PrincipalID, .ProductID, typConnection)
    ' An ID of 0 means no product-warehouse record was found; the False return makes the caller
    ' roll back its transaction.
    If typProdWH.ID = 0 Then
     typConnection.chlHandler.MLMsg_Handler("clsStocktakeLineCount_1", MsgBoxStyle.Exclamation)
     Return False
    End If

    .BinLocationID = typProdWH.BinLocationID
    Return True

   End With

  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
   Return False
  End Try

 End Function

 ''' <summary>
 ''' Looks for an existing line in the same stocktake with the same product, batch, dates, grade,
 ''' bin, batch card and job, and PackageID 0. If none matches, it inserts one. On success it writes
 ''' the line's ID to both StocktakeLine.ID and the count's StocktakeLineID.
 ''' </summary>
 Private Shared Function PopulateStocktakeLineID(typCountLine As cls_StocktakeLineCount, typConnection As clsConnectionVars) As Boolean
  Dim sSQL As String = ""

  Try
   With typCountLine.StocktakeLine
    ' The datatype and datelines may change from one count to another on the same line.
    ' We are bringing the BestBeforeDate down from the datagrid.
    sSQL = "SELECT ID FROM StocktakeLine "
    sSQL &= " WHERE ProductID = " & .ProductID
    sSQL &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)

    ' Year 1 is the default DateTime, taken here as no date, so the line is matched on a NULL
    ' column rather than on that default value.
    If .UseByDate.Year = 1 Then
     sSQL &= " AND UseByDate IS NULL "
    Else
     sSQL &= " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
    End If
    If .MfgDate.Year = 1 Then
     sSQL &= " AND MfgDate IS NULL "
    Else
     sSQL &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
    End If

    sSQL &= " AND GradeID = " & .GradeID
    sSQL &= " AND BinLocationID = " & .BinLocationID
    sSQL &= " AND StocktakeID = " & .StocktakeID
    sSQL &= " AND BatchCardID = " & .BatchCardID
    sSQL &= " AND JobID = " & .JobID

    sSQL &= " AND PackageID = 0 "

   End With

   Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

   ' DatasetIsEmpty is read as -1 for a failed query, 0 for rows found and 1 for no rows.
   Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)

    Case -1
     Return False

    Case 0
     ' Return the StocktakeLine ID so we can get the CountLine.
     typCountLine.StocktakeLine.ID = dsData.Tables(0).Rows(0).Item("ID")
     typCountLine.StocktakeLineID = typCountLine.StocktakeLine.ID
     Return True

    Case 1
     ' No line, create it
     sSQL = GetSQL_InsertStockLineFromCount(typCountLine, typConnection)

     ' Add the record
     If typConnection.dbcConnector.ExecTransaction(sSQL) = True Then
      'Return the ID of the new line
      typCountLine.StocktakeLine.ID = typConnection.dbcConnector.Identity()
      ' Identity is read straight after the insert so that it refers to this new line.
      typCountLine.StocktakeLineID = typCountLine.StocktakeLine.ID
      Return True
     End If
     Return False

   End Select

   ' Reached only for a DatasetIsEmpty result other than -1, 0 or 1, and then the IDs are left
   ' unchanged.
   Return True

  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return False

 End Function

 ''' <summary>
 ''' Builds an INSERT ... SELECT over the stocktake's existing lines. The aggregates collapse them
 ''' into one row, so exactly one line is added, with SOHQty, CountQty and AssignedToID set to 0.
 ''' PageNo is the highest page, and LineNo is one past the highest line; for example, a maximum
 ''' LineNo of 40 gives 41.
 ''' </summary>
 Private Shared Function GetSQL_InsertStockLineFromCount(typCountLine As cls_StocktakeLineCount, typConnection As clsConnectionVars) As String
  Dim sSQL As String = ""

  Try
   With typCountLine.StocktakeLine
    sSQL = " INSERT INTO [StocktakeLine] "
    sSQL &= " ( "
    sSQL &= "  [StocktakeID] "
    sSQL &= ", [WarehouseID] "
    sSQL &= ", [PrincipalID] "
    sSQL &= ", [BinLocationID] "
    sSQL &= ", [ProductID] "
    sSQL &= ", [Serial_Batch] "
    sSQL &= ", [UseByDate] "
    sSQL &= ", [MfgDate] "
    sSQL &= ", [GradeID] "
    sSQL &= ", [SOHQty] "
    sSQL &= ", [CountQty] "
    sSQL &= ", [PageNo] "
    sSQL &= ", [LineNo] "
    sSQL &= ", [AssignedToID] "
    sSQL &= ", [BatchCardID] "
    sSQL &= ", [JobID] "
    sSQL &= " ) "

    sSQL &= " SELECT "
    sSQL &= "  " & .StocktakeID
    sSQL &= ", " & .WarehouseID
    sSQL &= ", " & .PrincipalID
    sSQL &= ", " & .BinLocationID
    sSQL &= ", " & .ProductID
    sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
    sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
    sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
    sSQL &= ", " & .GradeID
    sSQL &= ", 0 " '.SOHQty
    sSQL &= ", 0 " '.CountQty
    sSQL &= ", MAX(PageNo) AS PageNo "
    sSQL &= ", MAX([LineNo]) + 1 AS [LineNo] " ' Guaranteed unique new LineNo
    sSQL &= ", 0 " '.AssignedToID
    sSQL &= ", " & .BatchCardID
    sSQL &= ", " & .JobID
    sSQL &= " FROM StocktakeLine "
    ' MAX over no rows is NULL, so for a stocktake that has no lines yet, PageNo and LineNo are
    ' inserted as NULL.
    sSQL &= " WHERE StocktakeID = " & .StocktakeID
   End With

  Catch ex As Exception
   ' On failure a LogCriticalError call is returned in place of the insert, so the caller executes
   ' that statement instead; the other SQL builders below do the same.
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 ''' <summary>
 ''' The ID column is not listed, and callers read the new value through Identity. EnteredDate and
 ''' LastUpdated both take the server's GetDate(), not the object's values.
 ''' </summary>
 Public Shared Function GetSQL_Insert_StocktakeLineCount(typStocktakeLineCount As cls_StocktakeLineCount, typConnection As clsConnectionVars) As String
  ' Used to insert cls_StocktakeLineCount.
  Dim sSQL As String = ""

  Try
   With typStocktakeLineCount
    sSQL = " INSERT INTO [StocktakeLineCount] "
    sSQL &= " ( "
    sSQL &= "  [StocktakeID] "
    sSQL &= ", [StocktakeLineID] "
    sSQL &= ", [CountQty] "
    sSQL &= ", [EnteredByID] "
    sSQL &= ", [EnteredDate] "
    sSQL &= ", [LastUserID] "
    sSQL &= ", [LastUpdated] "
    sSQL &= ", [UOMID] "
    sSQL &= ", [EnteredQty] "
    sSQL &= ", [LocationID] "
    sSQL &= ", [Reference] "
    sSQL &= " ) "
    sSQL &= " VALUES "
    sSQL &= " ( "
    sSQL &= "  " & .StocktakeID
    sSQL &= ", " & .StocktakeLineID
    sSQL &= ", " & .CountQty
    sSQL &= ", " & .EnteredByID
    sSQL &= ", GetDate() "
    sSQL &= ", " & .LastUserID
    sSQL &= ", GetDate() "
    sSQL &= ", " & .UOMID
    sSQL &= ", " & .EnteredQty
    sSQL &= ", " & .LocationID
    sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
    sSQL &= " ) "
   End With
  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 ''' <summary>
 ''' Rewrites every column of the row with the given ID. EnteredDate keeps the object's value, while
 ''' LastUpdated is set to server time.
 ''' </summary>
 Public Shared Function GetSQL_Update_StocktakeLineCount(typStocktakeLineCount As cls_StocktakeLineCount, typConnection As clsConnectionVars) As String
  ' Used to update cls_StocktakeLineCount.
  Dim sSQL As String = ""

  Try
   With typStocktakeLineCount
    sSQL = " UPDATE [StocktakeLineCount] "
    sSQL &= " SET "
    sSQL &= "  [StocktakeID] = " & .StocktakeID
    sSQL &= ", [StocktakeLineID] = " & .StocktakeLineID
    sSQL &= ", [CountQty] = " & .CountQty
    sSQL &= ", [EnteredByID] = " & .EnteredByID
    sSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
    sSQL &= ", [LastUserID] = " & .LastUserID
    sSQL &= ", [LastUpdated] = getdate() "
    sSQL &= ", [UOMID] = " & .UOMID
    sSQL &= ", [EnteredQty] = " & .EnteredQty
    sSQL &= ", [LocationID] = " & .LocationID
    sSQL &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
    sSQL &= " WHERE "
    sSQL &= " [ID] "
    sSQL &= " = "
    sSQL &= .ID
   End With

  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 ''' <summary>
 ''' Deletes only the row whose ID matches the object's ID.
 ''' </summary>
 Public Shared Function GetSQL_Delete_StocktakeLineCount(typStocktakeLineCount As cls_StocktakeLineCount, typConnection As clsConnectionVars) As String
  ' Used to delete cls_StocktakeLineCount.
  Dim sSQL As String = ""

  Try
   sSQL = " DELETE [StocktakeLineCount] "
   sSQL &= " WHERE "
   sSQL &= " [ID] = " & typStocktakeLineCount.ID

  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 ''' <summary>
 ''' sCondition is appended straight after the FROM clause, so it must begin with a space and its
 ''' own WHERE, as in " WHERE ID = 5". When it is empty, every count row is selected.
 ''' </summary>
 Public Shared Function GetSQL_StocktakeLineCount(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
  ' Used to get cls_StocktakeLineCount.
  Dim sSQL As String = ""

  Try
   sSQL = " SELECT "
   sSQL &= "  [ID] "
   sSQL &= ", [StocktakeID] "
   sSQL &= ", [StocktakeLineID] "
   sSQL &= ", [CountQty] "
   sSQL &= ", [EnteredByID] "
   sSQL &= ", [EnteredDate] "
   sSQL &= ", [LastUserID] "
   sSQL &= ", [LastUpdated] "
   sSQL &= ", [UOMID] "
   sSQL &= ", [EnteredQty] "
   sSQL &= ", [LocationID] "
   sSQL &= ", [Reference] "
   sSQL &= " FROM [StocktakeLineCount] "
   sSQL &= sCondition

  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 ''' <summary>
 ''' Saves every count of the line at iLineNo, stamping each with that line's StocktakeID and ID
 ''' first. It stops at the first failed statement. It does not recount the line's CountQty. With no
 ''' count lines the loop is skipped and True is returned.
 ''' </summary>
 Public Shared Function SaveCountLines(typStocktakeLines() As cls_StocktakeLine, iLineNo As Integer, typConnection As clsConnectionVars) As Boolean
  ' Save the Counts.
  Try
   Dim sSQL As String = "" ' Populated and reused.
   Dim bIsSaved As Boolean = True ' Hope.

   ' Save the count lines for the given stocktake line.
   ' Done this way so that we're reusing a similar routine.
   For i = 0 To typStocktakeLines(iLineNo).CountLines.Count - 1
    With typStocktakeLines(iLineNo)
     ' New record so populate parent.
     .CountLines(i).StocktakeID = .StocktakeID
     .CountLines(i).StocktakeLineID = .ID

     ' An ID of 0 marks a count not yet stored, so it is inserted; any other ID is updated in
     ' place.
     If .CountLines(i).ID = 0 Then ' New record..
      sSQL = GetSQL_Insert_StocktakeLineCount(.CountLines(i), typConnection)
     Else
      sSQL = GetSQL_Update_StocktakeLineCount(.CountLines(i), typConnection)
     End If
     bIsSaved = typConnection.dbcConnector.ExecTransaction(sSQL)

     ' The new ID is read before the next statement runs, so that a later statement does not
     ' change the value Identity returns.
     If bIsSaved = True AndAlso .CountLines(i).ID = 0 Then ' Populate ID for new record.
      .CountLines(i).ID = typConnection.dbcConnector.Identity
     End If
     If bIsSaved = False Then
      Return False
     End If
    End With
   Next

   Return bIsSaved

  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return False
 End Function

 ''' <summary>
 ''' The summary work is done entirely by the SummariseCountLines stored procedure, which is given
 ''' the stocktake's ID.
 ''' </summary>
 Public Shared Function SummariseCountLines(typStocktake As cls_Stocktake, typConnection As clsConnectionVars) As Boolean
  ' Summarise the Count Lines.
  Try
   Dim sSQL As String = ""

   sSQL = "EXEC dbo.SummariseCountLines " & typStocktake.ID
   Return typConnection.dbcConnector.ExecTransaction(sSQL)
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return False
 End Function

 ''' <summary>
 ''' Loads one count by ID through GetSQL_StocktakeLineCount and Populate_StocktakeLineCount. The
 ''' parent line is attached only when a row was found (ID &gt; 0). Otherwise the default object is
 ''' returned without a StocktakeLine.
 ''' </summary>
 Public Shared Function GetStocktakeLineCount(lStocktakeLineCountID As Long, typConnection As clsConnectionVars) As cls_StocktakeLineCount
  ' Load an instance of a 'cls_StocktakeLineCount'.
  Dim typStocktakeLineCount As New cls_StocktakeLineCount

  Try
   Dim sSQL As String = ""
   sSQL = GetSQL_StocktakeLineCount(typConnection, " WHERE ID = " & lStocktakeLineCountID)
   typStocktakeLineCount = Populate_StocktakeLineCount(New DataView(typConnection.dbcConnector.GetDataSet(sSQL).Tables(0)), typConnection, 0)

   If typStocktakeLineCount.ID > 0 Then
    typStocktakeLineCount.StocktakeLine = clsStocktakeLine.GetStocktakeLine(typStocktakeLineCount.StocktakeLineID, typConnection)
   End If

  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typStocktakeLineCount

 End Function


End Class ' clsStocktakeLineCount 
