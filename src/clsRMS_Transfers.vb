' Reads and writes transfer rows in the RMS_Transfers table. Reads go through GetRMS_Transfers and
' GetSQL_RMS_Transfers to Populate_RMS_Transfers, which maps one row into a cls_RMS_Transfers
' object. InsertRMS_Transfers and UpdateRMS_Transfers open a transaction on the shared
' dbcConnector and join the text from the GetSQL_ builders here, in clsRMS_Transactions and in
' clsRMS_PickPutaway into one batch, then run it and commit or roll back. Errors are passed to
' typConnection.chlHandler.Err_Handler rather than rethrown, so callers get a default object, an
' empty or substitute SQL string, or False.
Imports System.Reflection
Imports DBConnector

Public Class clsRMS_Transfers
  ''' <summary>
  ''' Copies row lRow of the first table into a new object. DatasetIsEmpty gives a three-way result:
  ''' on False the row is mapped, on Error the connector's own exception is reported, and on True
  ''' nothing is set, so the caller gets a default object.
  ''' </summary>
  Public Shared Function Populate_RMS_Transfers(dtsDataset As DataSet, _
    typConnection As clsConnectionVars, _
    Optional lRow As Long = 0) As cls_RMS_Transfers

    Dim typReturn As New cls_RMS_Transfers
    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.False

          ' lRow is not range-checked, so a row index past the end throws here and goes to the
          ' Catch, and the default object is returned.
          With dtsDataset.Tables(0).Rows(lRow)
            ' Only Details, TransferDate and CompletionDate are tested for DBNull. The other
            ' columns are assigned directly, so if one of these assignments throws, the Catch
            ' reports it and the object keeps the fields set up to that point.
            typReturn.ID = .Item("ID")
            typReturn.RecordID = .Item("RecordID")
            typReturn.OldWarehouseID = .Item("OldWarehouseID")
            typReturn.NewWarehouseID = .Item("NewWarehouseID")
            typReturn.OldLocationID = .Item("OldLocationID")
            typReturn.NewLocationID = .Item("NewLocationID")
            typReturn.EmployeeID = .Item("EmployeeID")
            ' When a nullable column is NULL, the matching property keeps whatever value the new
            ' object started with.
            If Not IsDBNull(.Item("Details")) Then typReturn.Details = .Item("Details")
            If Not IsDBNull(.Item("TransferDate")) Then typReturn.TransferDate = .Item("TransferDate")
            If Not IsDBNull(.Item("CompletionDate")) Then typReturn.CompletionDate = .Item("CompletionDate")
            typReturn.UserID = .Item("UserID")
            typReturn.Status = .Item("Status")
            typReturn.Descendants = .Item("Descendants")
            typReturn.ParentTfrID = .Item("ParentTfrID")
          End With

        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try

    Return typReturn
  End Function

  ''' <summary>
  ''' Builds one batch for an existing transfer. The parent status update comes first, then a record
  ''' move for a finished status, then a transaction log entry. When Descendants is 1 or 2, the same
  ''' three steps are repeated for the child transfers, matched by ParentTfrID. The result is True
  ''' only if both the execute and the commit succeed.
  ''' </summary>
  Public Shared Function UpdateRMS_Transfers(ByVal typRMS_Transfers As cls_RMS_Transfers, _
    typConnection As clsConnectionVars) As Boolean

    Dim bReturn As Boolean = False
    Try
      '> Create the SQL expression
      Dim strSQL As String = ""
      '> Begin the Transaction
      typConnection.dbcConnector.BeginTransaction()

      ' Passing bDescendants False targets the parent row by its own ID.
      strSQL &= GetSQL_Update_TransferStatus(typRMS_Transfers, False, typConnection)
      ' Records are only touched for Completed, Receipted or Cancelled. GetSQL_Update_RMS_Records
      ' changes the warehouse and location only for Completed or Receipted, so Cancelled updates
      ' just CurStatusID and LastUpdated.
      If typRMS_Transfers.Status = eRMS_TransferStatus.Completed _
       Or typRMS_Transfers.Status = eRMS_TransferStatus.Receipted _
       Or typRMS_Transfers.Status = eRMS_TransferStatus.Cancelled Then
        strSQL &= GetSQL_Update_RMS_Records(typRMS_Transfers, False, typConnection)
      End If
      With typRMS_Transfers
        strSQL &= clsRMS_Transactions.GetSQL_Insert_Transfer_Transactions(._TransactionType, .ID, typConnection)
      End With

      ' Child transfers are inserted with Descendants set to NoDescendant, so when one of them is
      ' passed in later it skips this branch.
      If typRMS_Transfers.Descendants = 2 Or typRMS_Transfers.Descendants = 1 Then
        '> This needs to happen for each Descendant...
        If typRMS_Transfers.Status = eRMS_TransferStatus.Completed _
         Or typRMS_Transfers.Status = eRMS_TransferStatus.Receipted _
         Or typRMS_Transfers.Status = eRMS_TransferStatus.Cancelled Then
          ' This must run before the child status update below. When _DescendentCompletion is
          ' True, that update sets the children's ParentTfrID to 0, and this statement's subquery
          ' on ParentTfrID = ID would then find no records.
          strSQL &= GetSQL_Update_RMS_Records(typRMS_Transfers, True, typConnection)
        End If
        With typRMS_Transfers
          ' Child log entries use the parent's transaction type plus 100, so a _TransactionType of
          ' 5 is logged as 105 for the descendants.
          strSQL &= clsRMS_Transactions.GetSQL_Insert_Transfer_Transactions(._TransactionType + 100, .ID, typConnection)
        End With
        ' This comes last in the descendant steps because it can clear ParentTfrID, which breaks
        ' the link the two statements above rely on.
        strSQL &= GetSQL_Update_TransferStatus(typRMS_Transfers, True, typConnection)
      End If

      '> This function executes the SQL and creates a Transaction if required
      bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

      '> If SUCCESSFUL, commits the Transaction...
      If bReturn Then
        ' The commit result replaces the execute result, so a failed commit also leads to the
        ' rollback below.
        bReturn = typConnection.dbcConnector.CommitTransaction()
      End If
      If bReturn = False Then
        typConnection.dbcConnector.RollbackTransaction()
        '> There will be a message to let the user know, so let's log the error
        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try

    Return bReturn
  End Function

  ''' <summary>
  ''' Inserts a row into the [RMS_Transfers] table.
  ''' </summary>
  ''' <returns>Boolean (True or False)</returns>
  Public Shared Function InsertRMS_Transfers(ByVal typRMS_Transfers As cls_RMS_Transfers, _
    typConnection As clsConnectionVars) As Boolean

    ' Builds one batch that inserts a new transfer and, optionally, its descendant transfers. The
    ' new row's ID is only known inside the database, so it is held in a T-SQL variable for the
    ' whole batch.
    Dim bReturn As Boolean = False
    Try
      '> Create the SQL expression
      Dim sSQL As String = ""
      ' This is the variable name, not a value. It is handed as text to the other builders so
      ' their statements refer to the new ID within the same batch.
      Dim sTransferID As String = " @TransferID "

      '> Begin the Transaction
      typConnection.dbcConnector.BeginTransaction()

      ' The DECLARE has to come before any statement that uses the variable, which is why it opens
      ' the batch.
      sSQL &= " DECLARE " & sTransferID & " AS BIGINT " & vbNewLine

      sSQL &= GetSQL_Insert_RMS_Transfers(typRMS_Transfers, typConnection)
      ' @@IDENTITY holds the last identity value made in the session. It is read straight after
      ' the parent insert, before the pick/putaway, transaction or child inserts can make a newer
      ' one.
      sSQL &= " SET " & sTransferID & " = @@IDENTITY " & vbNewLine

      ' Pick/putaway rows are written only for the two pick statuses.
      If typRMS_Transfers.Status = eRMS_TransferStatus.PickMovement Or _
       typRMS_Transfers.Status = eRMS_TransferStatus.PickTransfer Then
        sSQL &= clsRMS_PickPutaway.GetSQL_Insert_RMS_PickPutaway(typRMS_Transfers, sTransferID, typConnection)
      End If
      sSQL &= clsRMS_Transactions.GetSQL_Insert_Transfer_Transactions(eRMS_TransactionType.TfrEntry, _
          sTransferID, typConnection)

      ' The child steps run in this order: insert the children copied from the parent row, add
      ' their pick rows, update their records via ParentTfrID = @TransferID, then log them.
      If typRMS_Transfers.Descendants = 2 Or typRMS_Transfers.Descendants = 1 Then
        '> This needs to happen for each Descendant...
        sSQL &= GetSQL_Insert_DescendantTransfers(typRMS_Transfers, sTransferID, typConnection)
        If typRMS_Transfers.Status = eRMS_TransferStatus.PickMovement Or _
         typRMS_Transfers.Status = eRMS_TransferStatus.PickTransfer Then
          sSQL &= clsRMS_PickPutaway.GetSQL_Insert_Transfer_Descendants(typRMS_Transfers, _
              sTransferID, typConnection)
        End If
        ' sTransferID is passed so the subquery matches children on @TransferID, because the
        ' object's ID is not assigned for a transfer that is only now being inserted.
        sSQL &= GetSQL_Update_RMS_Records(typRMS_Transfers, True, typConnection, sTransferID)
        sSQL &= clsRMS_Transactions.GetSQL_Insert_Transfer_Transactions(eRMS_TransactionType.TfrEntryDescendant, _
            sTransferID, typConnection)
      End If
      ' On insert, the record update always runs. It sets CurStatusID and LastUpdated, and moves
      ' the location only if the new transfer is already Completed or Receipted. It comes after the
      ' descendants are found, as they are taken from the parent record's warehouse before the move.
      sSQL &= GetSQL_Update_RMS_Records(typRMS_Transfers, False, typConnection)

      '> This function executes the SQL and creates a Transaction if required
      bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

      '> If SUCCESSFUL, commits the Transaction...
      If bReturn Then
        bReturn = typConnection.dbcConnector.CommitTransaction()
      End If
      If bReturn = False Then
        typConnection.dbcConnector.RollbackTransaction()
        '> There will be a message to let the user know, so let's log the error
        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try

    Return bReturn
  End Function
  ''' <summary>
  ''' Columns and values are appended in the same order, so adding a field means changing both
  ''' lists. ID is left out because the database assigns it. Numbers are written as literals, while
  ''' text and dates are formatted by the connector's Str2SQL and Date2SQL.
  ''' </summary>
  Public Shared Function GetSQL_Insert_RMS_Transfers(ByVal typRMS_Transfers As cls_RMS_Transfers, _
      typConnection As clsConnectionVars) As String
    Dim strSQL As String = ""
    Try
      With typRMS_Transfers
        strSQL = " INSERT INTO [RMS_Transfers] " & vbNewLine
        strSQL &= " ( "
        strSQL &= "  [RecordID] " & vbNewLine
        strSQL &= ", [OldWarehouseID] " & vbNewLine
        strSQL &= ", [NewWarehouseID] " & vbNewLine
        strSQL &= ", [OldLocationID] " & vbNewLine
        strSQL &= ", [NewLocationID] " & vbNewLine
        strSQL &= ", [EmployeeID] " & vbNewLine
        strSQL &= ", [Details] " & vbNewLine
        strSQL &= ", [TransferDate] " & vbNewLine
        strSQL &= ", [CompletionDate] " & vbNewLine
        strSQL &= ", [UserID] " & vbNewLine
        strSQL &= ", [Status] " & vbNewLine
        strSQL &= ", [Descendants] " & vbNewLine
        strSQL &= ", [ParentTfrID] " & vbNewLine
        strSQL &= " ) "
        strSQL &= " VALUES "
        strSQL &= " ( " & vbNewLine
        strSQL &= "  " & .RecordID & vbNewLine
        strSQL &= ", " & .OldWarehouseID & vbNewLine
        strSQL &= ", " & .NewWarehouseID & vbNewLine
        strSQL &= ", " & .OldLocationID & vbNewLine
        strSQL &= ", " & .NewLocationID & vbNewLine
        strSQL &= ", " & .EmployeeID & vbNewLine
        strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Details) & vbNewLine
        strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TransferDate) & vbNewLine
        strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CompletionDate) & vbNewLine
        strSQL &= ", " & .UserID & vbNewLine
        strSQL &= ", " & .Status & vbNewLine
        strSQL &= ", " & .Descendants & vbNewLine
        strSQL &= ", " & .ParentTfrID & vbNewLine
        strSQL &= " ) " & vbNewLine
      End With
    Catch ex As Exception
      ' On failure the builder returns an EXEC LogCriticalError call naming this method, and that
      ' call goes into the caller's batch in place of the insert.
      strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name() & "'"
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try

    Return strSQL
  End Function


  ''' <summary>
  ''' Rewrites every column except ID for the row whose ID matches the object's ID.
  ''' </summary>
  Public Shared Function GetSQL_Update_RMS_Transfers(ByVal typRMS_Transfers As cls_RMS_Transfers, _
      typConnection As clsConnectionVars) As String
    Dim strSQL As String = ""
    Try
      With typRMS_Transfers
        strSQL = " UPDATE [RMS_Transfers] " & vbNewLine
        strSQL &= " SET " & vbNewLine
        strSQL &= "  [RecordID] = " & .RecordID & vbNewLine
        strSQL &= ", [OldWarehouseID] = " & .OldWarehouseID & vbNewLine
        strSQL &= ", [NewWarehouseID] = " & .NewWarehouseID & vbNewLine
        strSQL &= ", [OldLocationID] = " & .OldLocationID & vbNewLine
        strSQL &= ", [NewLocationID] = " & .NewLocationID & vbNewLine
        strSQL &= ", [EmployeeID] = " & .EmployeeID & vbNewLine
        strSQL &= ", [Details] = " & typConnection.dbcConnector.Str2SQL(.Details) & vbNewLine
        strSQL &= ", [TransferDate] = " & typConnection.dbcConnector.Date2SQL(.TransferDate) & vbNewLine
        strSQL &= ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate) & vbNewLine
        strSQL &= ", [UserID] = " & .UserID & vbNewLine
        strSQL &= ", [Status] = " & .Status & vbNewLine
        strSQL &= ", [Descendants] = " & .Descendants & vbNewLine
        strSQL &= ", [ParentTfrID] = " & .ParentTfrID & vbNewLine
        strSQL &= " WHERE [ID] = " & .ID & vbNewLine
      End With
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name() & "'"
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try

    Return strSQL
  End Function
  ''' <summary>
  ''' Sets Status and UserID, and sets CompletionDate only for a finished or cancelled status.
  ''' bDescendants chooses the target: with ID 42, False gives "WHERE [ID] = 42", and True gives
  ''' "WHERE [ParentTfrID] = 42", which covers every child of transfer 42.
  ''' </summary>
  Public Shared Function GetSQL_Update_TransferStatus(ByVal typRMS_Transfers As cls_RMS_Transfers, _
      ByVal bDescendants As Boolean, _
      typConnection As clsConnectionVars) As String
    Dim strSQL As String = ""
    Try
      With typRMS_Transfers
        strSQL = " UPDATE [RMS_Transfers] " & vbNewLine
        strSQL &= " SET " & vbNewLine
        strSQL &= "  [Status] = " & .Status & vbNewLine
        strSQL &= ", [UserID] = " & .UserID & vbNewLine
        If typRMS_Transfers.Status = eRMS_TransferStatus.Completed _
          Or typRMS_Transfers.Status = eRMS_TransferStatus.Receipted _
          Or typRMS_Transfers.Status = eRMS_TransferStatus.Cancelled Then
          strSQL &= ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate) & vbNewLine
        End If
        ' When this runs with bDescendants True, the children are detached (ParentTfrID set to 0)
        ' and marked AllDescendants in the same statement that changes their status.
        If typRMS_Transfers._DescendentCompletion = True Then
          ' These pieces end without vbNewLine, so the leading spaces in each fragment and in "
          ' WHERE " are what keep the SQL tokens apart.
          strSQL &= ", [ParentTfrID] = 0 "
          strSQL &= ", [Descendants] = " & eRMS_TransferComplete.AllDescendants
        End If
        strSQL &= " WHERE "
        If bDescendants Then
          '> This is for the Descendant Transfer records
          strSQL &= " [ParentTfrID] = "
        Else
          '> This is for the Parent Transfer records
          strSQL &= " [ID] = "
        End If
        strSQL &= .ID & vbNewLine
      End With
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name() & "'"
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try

    Return strSQL
  End Function
  ''' <summary>
  ''' Deletes only the row with this ID. Child rows that point to it through ParentTfrID are not
  ''' part of this statement.
  ''' </summary>
  Public Shared Function GetSQL_Delete_RMS_Transfers(ByVal typRMS_Transfers As cls_RMS_Transfers, _
      typConnection As clsConnectionVars) As String
    Dim strSQL As String = ""
    Try
      strSQL = " DELETE [RMS_Transfers] "
      strSQL &= " WHERE "
      strSQL &= " [ID] = " & typRMS_Transfers.ID
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name() & "'"
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try

    Return strSQL
  End Function
  ''' <summary>
  ''' sCondition is added verbatim after the FROM line, so it must carry its own keyword and leading
  ''' space, for example " WHERE [ID] = 7". Populate_RMS_Transfers reads these columns by name, so
  ''' the names here must match it.
  ''' </summary>
  Public Shared Function GetSQL_RMS_Transfers(typConnection As clsConnectionVars, _
      Optional sCondition As String = "") As String

    Dim strSQL As String = ""
    Try
      strSQL = " SELECT " & vbNewLine
      strSQL &= "  [ID] " & vbNewLine
      strSQL &= ", [RecordID] " & vbNewLine
      strSQL &= ", [OldWarehouseID] " & vbNewLine
      strSQL &= ", [NewWarehouseID] " & vbNewLine
      strSQL &= ", [OldLocationID] " & vbNewLine
      strSQL &= ", [NewLocationID] " & vbNewLine
      strSQL &= ", [EmployeeID] " & vbNewLine
      strSQL &= ", [Details] " & vbNewLine
      strSQL &= ", [TransferDate] " & vbNewLine
      strSQL &= ", [CompletionDate] " & vbNewLine
      strSQL &= ", [UserID] " & vbNewLine
      strSQL &= ", [Status] " & vbNewLine
      strSQL &= ", [Descendants] " & vbNewLine
      strSQL &= ", [ParentTfrID] " & vbNewLine
      strSQL &= " FROM [RMS_Transfers] " & vbNewLine
      strSQL &= sCondition
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name() & "'"
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try

    Return strSQL
  End Function


  ''' <summary>
  ''' Sets the record's CurStatusID from the transfer object and LastUpdated to the client clock.
  ''' The record's warehouse and location move to the new ones only for Completed or Receipted. The
  ''' target is either the one record in RecordID, or every record named by a child transfer of this
  ''' parent.
  ''' </summary>
  Public Shared Function GetSQL_Update_RMS_Records(ByVal typTransfers As cls_RMS_Transfers, _
      ByVal bDescendants As Boolean, _
      typConnection As clsConnectionVars, _
      Optional sTransferID As String = "") As String
    Dim strSQL As String = ""
    Try
      With typTransfers
        strSQL = " UPDATE [RMS_Records] " & vbNewLine
        strSQL &= " SET " & vbNewLine
        strSQL &= "  [CurStatusID] = " & .CurStatusID & vbNewLine
        strSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(Now) & vbNewLine
        If .Status = eRMS_TransferStatus.Completed _
            Or .Status = eRMS_TransferStatus.Receipted Then
          strSQL &= ", [WarehouseID] = " & .NewWarehouseID & vbNewLine
          strSQL &= ", [LocationID] = " & .NewLocationID & vbNewLine
        End If
        If bDescendants Then
          strSQL &= " WHERE [ID] IN "
          strSQL &= "  ( SELECT RecordID "
          strSQL &= "    FROM   RMS_Transfers "
          strSQL &= "    WHERE [ParentTfrID] = "
          ' An empty sTransferID means the numeric ID is used. InsertRMS_Transfers passes
          ' @TransferID instead, because the new ID exists only in the batch.
          If sTransferID = "" Then
            strSQL &= .ID
          Else
            strSQL &= sTransferID
          End If
          strSQL &= "  ) "
        Else
          strSQL &= " WHERE [ID] = " & .RecordID & vbNewLine
        End If
      End With
    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name() & "'"
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try

    Return strSQL
  End Function

  ''' <summary>
  ''' An INSERT...SELECT that adds one child transfer for each descendant record. Each child copies
  ''' its fields from the just-inserted parent transfer row and gets that parent's ID. Descendants
  ''' come from dbo.RMS_GetDescendants and must have an InStorage or Receipted status and sit in the
  ''' parent record's warehouse; with SameLocAsParent they must also be at the parent's old
  ''' location.
  ''' </summary>
  Public Shared Function GetSQL_Insert_DescendantTransfers(typRMS_Transfers As cls_RMS_Transfers, _
                                                           sSQL_TransferID As String, _
                                                           typConnection As clsConnectionVars) As String
    Dim strSQL As String = ""
    Try
      strSQL &= " INSERT INTO RMS_Transfers " & vbNewLine
      strSQL &= "   ( RecordID " & vbNewLine
      strSQL &= "   , OldWarehouseID " & vbNewLine
      strSQL &= "   , NewWarehouseID " & vbNewLine
      strSQL &= "   , OldLocationID " & vbNewLine
      strSQL &= "   , NewLocationID " & vbNewLine
      strSQL &= "   , EmployeeID " & vbNewLine
      strSQL &= "   , Details " & vbNewLine
      strSQL &= "   , TransferDate " & vbNewLine
      strSQL &= "   , CompletionDate " & vbNewLine
      strSQL &= "   , UserID " & vbNewLine
      strSQL &= "   , Status " & vbNewLine
      strSQL &= "   , Descendants " & vbNewLine
      strSQL &= "   , ParentTfrID ) " & vbNewLine
      strSQL &= " SELECT " & vbNewLine
      strSQL &= "     Descendants.[RecordID] " & vbNewLine
      strSQL &= "   , Parent.[OldWarehouseID] " & vbNewLine
      strSQL &= "   , Parent.[NewWarehouseID] " & vbNewLine
      strSQL &= "   , Parent.[OldLocationID] " & vbNewLine
      strSQL &= "   , Parent.[NewLocationID] " & vbNewLine
      strSQL &= "   , Parent.[EmployeeID] " & vbNewLine
      strSQL &= "   , Parent.[Details] " & vbNewLine
      strSQL &= "   , Parent.[TransferDate] " & vbNewLine
      strSQL &= "   , Parent.[CompletionDate] " & vbNewLine
      strSQL &= "   , Parent.[UserID] " & vbNewLine
      strSQL &= "   , Parent.[Status] " & vbNewLine
      ' Children are written as NoDescendant, so they never trigger descendant processing of their
      ' own.
      strSQL &= "   , " & eRMS_TransferComplete.NoDescendant & " AS [Descendants] " & vbNewLine
      strSQL &= "   , " & sSQL_TransferID & " AS [ParentTfrID] " & vbNewLine
      strSQL &= " FROM	( " & vbNewLine
      strSQL &= " 	SELECT RecordID " & vbNewLine
      strSQL &= " 	FROM dbo.RMS_GetDescendants(" & typRMS_Transfers.RecordID & ",0) AS DescRecords " & vbNewLine
      strSQL &= " 	LEFT JOIN RMS_Records AS Rec ON Rec.ID = DescRecords.RecordID " & vbNewLine
      ' Par is the parent record as it is at this point in the batch. InsertRMS_Transfers
      ' therefore moves the parent record only after this statement, so its warehouse still
      ' matches its descendants' warehouse.
      strSQL &= "   LEFT JOIN RMS_Records AS Par ON Par.ID = " & typRMS_Transfers.RecordID
      ' The status IDs are looked up through clsRMS_RecordStatusVar while the SQL is being built,
      ' and the results are embedded as literals.
      strSQL &= "   WHERE ( Rec.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.InStorage, typConnection)
      strSQL &= "        OR Rec.CurStatusID = " & clsRMS_RecordStatusVar.GetCurStatusID(eRMS_RecordCurStatus.Receipted, typConnection) & " ) "
      strSQL &= "   AND   Rec.WarehouseID = Par.WarehouseID "
      If typRMS_Transfers.Descendants = eRMS_TransferComplete.SameLocAsParent Then
        strSQL &= "   AND   Rec.LocationID = " & typRMS_Transfers.OldLocationID & vbNewLine
      End If
      strSQL &= " ) AS Descendants" & vbNewLine
      ' Parent is joined on the new transfer's ID, so this statement has to follow the parent
      ' insert and the SET of @TransferID in the same batch.
      strSQL &= " LEFT JOIN RMS_Transfers AS Parent ON Parent.ID = " & sSQL_TransferID & vbNewLine

    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name() & "'"
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try
    Return strSQL
  End Function

  ''' <summary>
  ''' Builds a clause on the ID and delegates to the clause-based overload.
  ''' </summary>
  Public Shared Function GetRMS_Transfers(ByVal lRMS_TransfersID As Long, _
    typConnection As clsConnectionVars) As cls_RMS_Transfers
    Dim bReturn As New cls_RMS_Transfers
    Try

      bReturn = GetRMS_Transfers(" WHERE [ID] = " & lRMS_TransfersID, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try
    Return bReturn
  End Function
  ''' <summary>
  ''' Runs the SELECT and maps only row 0. When no row matches, the default object is returned; when
  ''' several match, the others are ignored, and without an ORDER BY which row comes first is not
  ''' fixed.
  ''' </summary>
  Public Shared Function GetRMS_Transfers(ByVal sSearchClause As String, _
      typConnection As clsConnectionVars) As cls_RMS_Transfers

    Dim typReturn As New cls_RMS_Transfers
    Try
      Dim strSQL As String = ""
      strSQL = GetSQL_RMS_Transfers(typConnection, sSearchClause)

      ' The dataset goes straight to Populate_RMS_Transfers, which handles the empty and error
      ' results from GetDataSet.
      typReturn = Populate_RMS_Transfers(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try

    Return typReturn
  End Function

  ''' <summary>
  ''' Finds the open pick transfer for a record, meaning one with status PickMovement or
  ''' PickTransfer. If several match, only the first returned row is used; if none match, a default
  ''' object comes back.
  ''' </summary>
  Public Shared Function GetCurrentTransfer(lRecordID As Long, typConnection As clsConnectionVars) As cls_RMS_Transfers
    Dim typReturn As New cls_RMS_Transfers
    Try
      typReturn = GetRMS_Transfers(" WHERE RecordID = " & lRecordID _
                                    & " AND (Status = " & eRMS_TransferStatus.PickMovement _
                                    & "   OR Status = " & eRMS_TransferStatus.PickTransfer & ")", typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
    End Try
    Return typReturn
  End Function


End Class
