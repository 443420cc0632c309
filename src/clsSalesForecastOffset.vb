' Maps rows of the SalesForecastOffset table to cls_SalesForecastOffset objects and back by
' building SELECT, INSERT, UPDATE and DELETE statements as strings from the object's fields. Reads
' go from GetSalesForecastOffset or GetSalesForecastOffsetList through GetSQL_SalesForecastOffset
' and the connector's GetDataSet into Populate_SalesForecastOffsetList. Writes open a transaction
' on the connector shared through typConnection, run the generated statement, and then commit or
' roll back. Errors are passed to the connection's handler rather than rethrown, so callers
' receive an empty list, a default object, Nothing or False instead of an exception.
Imports CentralHandlerLibrary

Public Class clsSalesForecastOffset

  Public Shared Function Populate_SalesForecastOffsetList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_SalesForecastOffset)

    Dim lstSalesForecastOffsetList As New List(Of cls_SalesForecastOffset)

    Try
      ' DatasetIsEmpty gives a three-state answer; an empty dataset adds nothing, so the caller
      ' gets an empty list rather than Nothing.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case DBConnector.TrueFalseErrorType.True
          ' No changes, do nothing
        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                               typConnection.dbcConnector.GetErrorException,
                                               MsgBoxStyle.Critical)
        ' Only the first table is read, and each column goes through CLng, so a DBNull or
        ' non-numeric value throws; the catch reports it, and the rows converted before that point
        ' stay in the returned list.
        Case DBConnector.TrueFalseErrorType.False
          ' Process the data set
          For Each objRow As DataRow In dtsDataset.Tables(0).Rows
            Dim typSalesForecastOffset As New cls_SalesForecastOffset
            typSalesForecastOffset.ID = CLng(objRow("ID"))
            typSalesForecastOffset.PeriodID = CLng(objRow("PeriodID"))
            typSalesForecastOffset.ProductID = CLng(objRow("ProductID"))
            typSalesForecastOffset.WarehouseID = CLng(objRow("WarehouseID"))
            typSalesForecastOffset.ForecastOffsetQty = CLng(objRow("ForecastOffsetQty"))
            lstSalesForecastOffsetList.Add(typSalesForecastOffset)
            objRow = Nothing
          Next

      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return lstSalesForecastOffsetList

  End Function


  ''' <summary>
  ''' The transaction is opened before the SQL is built, so an exception anywhere below is rolled
  ''' back in the catch. If building the SQL fails, the text produced is the LogCriticalError call,
  ''' and that text is what gets executed here. The result is True only when both execution and
  ''' commit succeed.
  ''' </summary>
  Public Shared Function UpdateSalesForecastOffset(ByVal typSalesForecastOffset As cls_SalesForecastOffset, ByVal typConnection As clsConnectionVars) As Boolean

    Dim bolSuccess As Boolean = False
    Dim sSql As String

    Try

      'wrap inside a transaction
      typConnection.dbcConnector.BeginTransaction()

      sSql = GetSQL_Update_SalesForecastOffset(typSalesForecastOffset, typConnection)

      bolSuccess = typConnection.dbcConnector.ExecTransaction(sSql)

      ' The commit is tried only after a successful execution, and its result replaces bolSuccess,
      ' so a failed commit also leads to the rollback below.
      If bolSuccess Then
        bolSuccess = typConnection.dbcConnector.CommitTransaction()
      End If

      ' The connector keeps the last failure, and GetErrorException hands it to the handler after
      ' the rollback.
      If Not bolSuccess Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return bolSuccess

  End Function

  Public Shared Function InsertSalesForecastOffset(ByVal typSalesForecastOffset As cls_SalesForecastOffset,
                                                   ByVal typConnection As clsConnectionVars) As Boolean

    Dim bolSuccess As Boolean = False
    Dim sSql As String

    Try
      'wrap inside a transaction
      typConnection.dbcConnector.BeginTransaction()

      sSql = GetSQL_Insert_SalesForecastOffset(typSalesForecastOffset, typConnection)

      bolSuccess = typConnection.dbcConnector.ExecTransaction(sSql)

      ' As with the update, a failed commit turns bolSuccess back to False and falls into the
      ' rollback branch.
      If bolSuccess Then
        bolSuccess = typConnection.dbcConnector.CommitTransaction()
      End If

      If Not bolSuccess Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        ' The stored error is cleared once it has been reported, so a later GetErrorException call
        ' does not report this failure again; the update path does not do this.
        typConnection.dbcConnector.ClearErrorException()
      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return bolSuccess

  End Function

  ''' <summary>
  ''' Values are joined in without quotes, which matches the numeric fields. ID is not in the column
  ''' list, so the object's ID is not written. For example, PeriodID 12, ProductID 5, WarehouseID 2
  ''' and ForecastOffsetQty 40 give INSERT INTO [SalesForecastOffset] ( [PeriodID], [ProductID],
  ''' [WarehouseID], [ForecastOffsetQty] ) VALUES ( 12, 5, 2, 40 ).
  ''' </summary>
  Public Shared Function GetSQL_Insert_SalesForecastOffset(ByVal typSalesForecastOffset As cls_SalesForecastOffset, ByVal typConnection As clsConnectionVars) As String

    Dim sSql As String = ""

    Try
      With typSalesForecastOffset
        sSql = " INSERT INTO [SalesForecastOffset] "
        sSql &= " ( "
        sSql &= "  [PeriodID] "
        sSql &= ", [ProductID] "
        sSql &= ", [WarehouseID] "
        sSql &= ", [ForecastOffsetQty] "
        sSql &= " ) "
        sSql &= " VALUES "
        sSql &= " ( "
        sSql &= "  " & .PeriodID
        sSql &= ", " & .ProductID
        sSql &= ", " & .WarehouseID
        sSql &= ", " & .ForecastOffsetQty
        sSql &= " ) "
      End With
    Catch ex As Exception
      ' On failure, the returned text calls the LogCriticalError procedure with this method's
      ' name. A caller that runs the result therefore runs that call in place of the insert.
      sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSql

  End Function


  ''' <summary>
  ''' All columns except ID are overwritten from the object, and ID alone picks the row. For
  ''' example, ID 7 with quantity 40 ends in SET ... [ForecastOffsetQty] = 40 WHERE [ID] = 7.
  ''' </summary>
  Public Shared Function GetSQL_Update_SalesForecastOffset(ByVal typSalesForecastOffset As cls_SalesForecastOffset, ByVal typConnection As clsConnectionVars) As String

    Dim sSql As String = ""

    Try
      With typSalesForecastOffset
        sSql = " UPDATE [SalesForecastOffset] "
        sSql &= " SET "
        sSql &= " [PeriodID] = " & .PeriodID
        sSql &= ", [ProductID] = " & .ProductID
        sSql &= ", [WarehouseID] = " & .WarehouseID
        sSql &= ", [ForecastOffsetQty] = " & .ForecastOffsetQty
        sSql &= " WHERE "
        sSql &= " [ID] "
        sSql &= " = "
        sSql &= .ID
      End With
    Catch ex As Exception
      sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSql

  End Function

  ''' <summary>
  ''' Only the statement is built and returned. Running it is left to the caller, and it removes
  ''' only the row whose ID matches the object's ID.
  ''' </summary>
  Public Shared Function GetSQL_Delete_SalesForecastOffset(ByVal typSalesForecastOffset As cls_SalesForecastOffset, ByVal typConnection As clsConnectionVars) As String

    Dim sSql As String

    Try
      sSql = " DELETE [SalesForecastOffset] "
      sSql &= " WHERE "
      sSql &= " [ID] = " & typSalesForecastOffset.ID
    Catch ex As Exception
      sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSql

  End Function

  ''' <summary>
  ''' sCondition is added word for word after the FROM clause. It must therefore carry its own
  ''' leading space and keyword, such as " WHERE [ID] = 7". With the empty default, every row is
  ''' selected.
  ''' </summary>
  Public Shared Function GetSQL_SalesForecastOffset(ByVal typConnection As clsConnectionVars,
                                                    Optional ByVal sCondition As String = "") As String

    Dim sSQL As String

    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [PeriodID] "
      sSQL &= ", [ProductID] "
      sSQL &= ", [WarehouseID] "
      sSQL &= ", [ForecastOffsetQty] "
      sSQL &= " FROM [SalesForecastOffset] "
      sSQL &= sCondition
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' The ID becomes a WHERE clause for the string overload. A missing ID gives a new default
  ''' object, while Nothing passes through only if that overload hit an exception.
  ''' </summary>
  Public Shared Function GetSalesForecastOffset(ByVal lSalesForecastOffsetID As Long,
                                                ByVal typConnection As clsConnectionVars) As cls_SalesForecastOffset

    Dim typSalesForecastOffset As New cls_SalesForecastOffset

    Try
      typSalesForecastOffset = GetSalesForecastOffset(" WHERE [ID] = " & lSalesForecastOffsetID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return typSalesForecastOffset

  End Function

  ''' <summary>
  ''' Only the first row of the result is returned, so when the clause matches several rows the rest
  ''' are dropped. When no row matches, a new default object is returned. Nothing is returned only
  ''' when an exception reaches the catch below.
  ''' </summary>
  Public Shared Function GetSalesForecastOffset(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SalesForecastOffset

    Dim sSQL As String
    Dim lstSalesForecastOffsetList As List(Of cls_SalesForecastOffset)

    Try
      sSQL = GetSQL_SalesForecastOffset(typConnection, sSearchClause)
      lstSalesForecastOffsetList = Populate_SalesForecastOffsetList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
      If lstSalesForecastOffsetList.Count > 0 Then
        Return lstSalesForecastOffsetList(0)
      Else
        Return New cls_SalesForecastOffset
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return Nothing

  End Function

  ''' <summary>
  ''' Every matching row is returned in dataset order. If an exception reaches the catch, the empty
  ''' list created at the start is returned instead.
  ''' </summary>
  Public Shared Function GetSalesForecastOffsetList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_SalesForecastOffset)

    Dim sSQL As String
    Dim lstSalesForecastOffsetList As New List(Of cls_SalesForecastOffset)

    Try
      sSQL = GetSQL_SalesForecastOffset(typConnection, sSearchClause)
      lstSalesForecastOffsetList = Populate_SalesForecastOffsetList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return lstSalesForecastOffsetList

  End Function


End Class
