' Turns rows of the StockMovementPackage table into cls_StockMovementPackage objects and builds
' the SELECT, INSERT, UPDATE and DELETE statements for that table by pasting property values into
' SQL text. The single-row insert and update run through ExecSQL, while SaveStockMovementPackages
' and UpdatePackages loop over a movement's package collection and run each statement through
' ExecTransaction. PopulatePackageTransactions turns one package's lines into paired outbound and
' inbound stock transactions between the movement's two warehouses. Failures go to the
' connection's error handler instead of being thrown, and a failed SQL builder returns an EXEC
' LogCriticalError call in place of its statement.
Imports CentralHandlerLibrary
Imports System.Data
Imports DBConnector

Public Class clsStockMovementPackage

  ''' <summary>
  ''' Reads only the row at iRow, which defaults to the first row, into a new object. If the view
  ''' has no such row, the object comes back with its default values.
  ''' </summary>
  Public Shared Function Populate_StockMovementPackage(dtvLines As DataView, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_StockMovementPackage
    Dim typObject As New cls_StockMovementPackage
    Try
      If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
        ' Reporting here does not leave the method, so execution goes on to the Count check below.
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
      End If
      ' For example, with three rows and iRow 3 the check fails and an unfilled object is
      ' returned.
      If dtvLines.Count > iRow Then
        With dtvLines(iRow)
          ' Each Item value is converted on assignment. If one column fails to convert, the fields
          ' set before it keep their values and the partly filled object is still returned after
          ' the Catch reports the error.
          typObject.ID = .Item("ID")
          typObject.StockMovementID = .Item("StockMovementID")
          typObject.PackageID = .Item("PackageID")
          typObject.FromBinLocationID = .Item("FromBinLocationID")
          typObject.ToBinLocationID = .Item("ToBinLocationID")
        End With
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return typObject
  End Function


  ''' <summary>
  ''' Returns the ExecSQL result. On False, the connector's last error is passed to the handler, so
  ''' the caller only needs to check the Boolean.
  ''' </summary>
  Public Shared Function UpdateStockMovementPackage(typStockMovementPackage As cls_StockMovementPackage, typConnection As clsConnectionVars) As Boolean
    Dim bResult As Boolean = False
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Update_StockMovementPackage(typStockMovementPackage, typConnection)
      bResult = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not bResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return bResult
  End Function

  ''' <summary>
  ''' The generated INSERT lists no ID column, so the caller's ID value is not written.
  ''' </summary>
  Public Shared Function InsertStockMovementPackage(typStockMovementPackage As cls_StockMovementPackage, typConnection As clsConnectionVars) As Boolean
    Dim bResult As Boolean = False
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Insert_StockMovementPackage(typStockMovementPackage, typConnection)
      bResult = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not bResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return bResult
  End Function

  ''' <summary>
  ''' Replaces every stored package row of the movement with the current collection.
  ''' typStockMovement.ID must already be set, because it drives both the delete and the foreign key
  ''' of each insert.
  ''' </summary>
  Public Shared Function SaveStockMovementPackages(typStockMovement As cls_StockMovement, typConnection As clsConnectionVars) As Boolean
    Dim bResult As Boolean
    Try
      Dim sSQL As String = ""
      'Delete Existing Packages....
      sSQL = GetSQL_Delete_StockMovementPackage(typStockMovement.ID, typConnection)
      bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
      ' A failed delete returns False without calling the error handler, and no inserts are
      ' attempted.
      If Not bResult Then Return False

      ' With an empty collection, the loop is skipped and the result is the delete's True, so
      ' saving clears the movement's packages.
      For iCount As Integer = 0 To typStockMovement.StockMovementPackages.Count - 1
        With typStockMovement.StockMovementPackages(iCount)
          ' Stamps the movement's ID onto the caller's own package objects before building each
          ' insert, so packages created before the movement had an ID are linked correctly.
          .StockMovementID = typStockMovement.ID
          sSQL = GetSQL_Insert_StockMovementPackage(typStockMovement.StockMovementPackages(iCount), typConnection)
          bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
          ' Stops at the first failed insert, and the False from that insert is returned.
          If Not bResult Then Exit For
        End With
      Next
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return bResult
  End Function

  Public Shared Function GetSQL_Insert_StockMovementPackage(typStockMovementPackage As cls_StockMovementPackage, typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typStockMovementPackage
        sSQL = " INSERT INTO [StockMovementPackage] "
        sSQL &= " ( "
        sSQL &= "  [StockMovementID] "
        sSQL &= ", [PackageID] "
        sSQL &= ", [FromBinLocationID] "
        sSQL &= ", [ToBinLocationID] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        ' Values are added to the SQL text without quotes, so only numeric properties produce
        ' valid SQL here.
        sSQL &= "  " & .StockMovementID
        sSQL &= ", " & .PackageID
        sSQL &= ", " & .FromBinLocationID
        sSQL &= ", " & .ToBinLocationID
        sSQL &= " ) "
      End With
    Catch ex As Exception
      ' On failure, the caller gets a logging call to execute in place of the insert.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return sSQL
  End Function

  Public Shared Function GetSQL_Update_StockMovementPackage(typStockMovementPackage As cls_StockMovementPackage, typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typStockMovementPackage
        sSQL = " UPDATE [StockMovementPackage] "
        sSQL &= " SET "
        sSQL &= "  [StockMovementID] = " & .StockMovementID
        sSQL &= ", [PackageID] = " & .PackageID
        sSQL &= ", [FromBinLocationID] = " & .FromBinLocationID
        sSQL &= ", [ToBinLocationID] = " & .ToBinLocationID
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        ' Rows are matched on ID alone, so typStockMovementPackage.ID must hold the stored row's
        ' key.
        sSQL &= .ID
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return sSQL
  End Function

  Public Shared Function GetSQL_Delete_StockMovementPackage(lStockMovementID As Long, typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      ' For movement 42, this produces DELETE [StockMovementPackage] WHERE [StockMovementID] = 42,
      ' which removes every package row of that movement.
      sSQL = " DELETE [StockMovementPackage] "
      sSQL &= " WHERE "
      sSQL &= " [StockMovementID] = " & lStockMovementID
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return sSQL
  End Function

  Public Shared Function GetSQL_StockMovementPackage(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [StockMovementID] "
      sSQL &= ", [PackageID] "
      sSQL &= ", [FromBinLocationID] "
      sSQL &= ", [ToBinLocationID] "
      sSQL &= " FROM [StockMovementPackage] "
      ' sCondition is added verbatim after the FROM clause, which already ends with a space, so a
      ' value such as "WHERE [StockMovementID] = 42" can be passed as is. Leaving it empty selects
      ' every row.
      sSQL &= sCondition
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' iPackageNo indexes StockMovementPackages. An index out of range raises an exception, which is
  ''' reported, and an empty list is returned.
  ''' </summary>
  Public Shared Function PopulatePackageTransactions(typStockMovement As cls_StockMovement _
                                            , iPackageNo As Integer _
                                            , typConnection As clsConnectionVars) As List(Of cls_WMS_StockTransaction)

    Dim lstPackageTransactions As New List(Of cls_WMS_StockTransaction)
    Try
      With typStockMovement
        With typStockMovement.StockMovementPackages(iPackageNo)
          Dim typTransOUT As cls_WMS_StockTransaction
          ' Each package line adds two transactions in order: outbound, then inbound. So the list
          ' holds twice as many entries as there are package lines. If an exception occurs, an
          ' empty list is returned.
          For iPL As Integer = 0 To ._PackageLines.Count - 1
            With ._PackageLines(iPL)
              typTransOUT = New cls_WMS_StockTransaction
              typTransOUT.PrincipalID = typStockMovement.PrincipalID
              ' Now() is read again for each line, so transactions from one call can carry
              ' slightly different times.
              typTransOUT.TransactionDate = Now()
              typTransOUT.TransactionType = StockTransType.STOCKMOVEMENT
              typTransOUT.ReferenceID = typStockMovement.ID
              typTransOUT.UserID = typConnection.chlHandler.UserID
              typTransOUT.DocumentDate = typStockMovement.StockMovementDate
              typTransOUT.ProductID = .ProductID
              ' Looks up the alternate UOM for this principal, product and line UOM code, and
              ' stores the ID of the object returned.
              typTransOUT.UOMID = clsProdAltUOM.GetProdAltUOM(
                                   typConnection _
                                   , typStockMovement.PrincipalID _
                                   , .ProductID _
                                   , ._UOMCode).ID

              typTransOUT.Serial_Batch = .SerialBatch
              typTransOUT.GradeID = .GradeID
              typTransOUT.MfgDate = .MfgDate
              typTransOUT.UseByDate = .UseByDate

              typTransOUT.WarehouseID = typStockMovement.FromWarehouseID
              typTransOUT.BinLocationID = typStockMovement.StockMovementPackages(iPackageNo).FromBinLocationID
              typTransOUT.PackageID = typStockMovement.StockMovementPackages(iPackageNo).PackageID

              ' The outbound quantity is negative. For example, Quantity 5 gives -5 leaving the
              ' source bin and +5 entering the destination bin.
              typTransOUT.Qty = .Quantity * -1
              typTransOUT.TransactionQty = .Quantity * -1

              lstPackageTransactions.Add(typTransOUT)

              'Add the Reverse Transaction for the destination Warehouse
              Dim typTransIN As cls_WMS_StockTransaction = typTransOUT.Clone(typConnection)
              ' The inbound entry starts from what Clone returns for the outbound transaction.
              ' Only the quantity sign, warehouse and bin are overridden, so the package ID and
              ' dates stay the same.
              typTransIN.Qty *= -1
              typTransIN.TransactionQty *= -1
              typTransIN.WarehouseID = typStockMovement.ToWarehouseID
              typTransIN.BinLocationID = typStockMovement.StockMovementPackages(iPackageNo).ToBinLocationID

              lstPackageTransactions.Add(typTransIN)
            End With
          Next
        End With
      End With

    Catch ex As Exception
      ' Clearing the list ensures a caller never receives a half-built set of pairs.
      lstPackageTransactions.Clear()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return lstPackageTransactions
  End Function

  ''' <summary>
  ''' Moves each package in the movement to its ToBinLocationID in the movement's ToWarehouseID, one
  ''' statement per package.
  ''' </summary>
  Public Shared Function UpdatePackages(typStockMovement As cls_StockMovement, typConnection As clsConnectionVars) As Boolean
    Dim bResult As Boolean
    Try
      Dim sSQL As String = ""
      ' This early return is needed because bResult starts as False and would stay False if the
      ' loop never ran.
      If typStockMovement.StockMovementPackages.Count = 0 Then Return True

      For iCount As Integer = 0 To typStockMovement.StockMovementPackages.Count - 1
        With typStockMovement.StockMovementPackages(iCount)
          sSQL = clsPackage.GetSQL_UpdatePackageLocation(.PackageID, .ToBinLocationID, typStockMovement.ToWarehouseID, typConnection)
          bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
          ' Stops at the first failed location update and returns False. An exception also returns
          ' False, after it is reported.
          If Not bResult Then Exit For
        End With
      Next
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
      Return False
    End Try
    Return bResult
  End Function

End Class
