''' <summary>
''' Produces INSERT statements that add a row to AMS_Transaction, recording an asset's placement,
''' cost, and book and tax depreciation settings. One builder copies a prepared transaction object.
''' The other snapshots a cls_AMS_Asset, taking the transaction type from the caller and the date
''' and user from the asset's last-update fields. Both return SQL text only and leave execution to
''' the caller. On an exception, each reports the error through the connection's handler and returns
''' an EXEC LogCriticalError call naming the method.
''' </summary>
Public Class clsAssetTransaction
    ''' <summary>
    ''' Copies a cls_AMS_Transaction field by field into 22 columns and 22 values matched by
    ''' position, so adding, removing or moving a column means editing both lists in step.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AMS_Transaction(ByVal typAMS_Transaction As cls_AMS_Transaction, _
                                           ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_AMS_Transaction = ""
        Try
            With typAMS_Transaction
                GetSQL_Insert_AMS_Transaction = " INSERT INTO [AMS_Transaction] "
                GetSQL_Insert_AMS_Transaction &= " ( "
                GetSQL_Insert_AMS_Transaction &= "  [TranDate] "
                GetSQL_Insert_AMS_Transaction &= ", [TypeID] "
                GetSQL_Insert_AMS_Transaction &= ", [AssetID] "
                GetSQL_Insert_AMS_Transaction &= ", [ParentID] "
                GetSQL_Insert_AMS_Transaction &= ", [ProductID] "
                GetSQL_Insert_AMS_Transaction &= ", [LocationID] "
                GetSQL_Insert_AMS_Transaction &= ", [DepartmentID] "
                GetSQL_Insert_AMS_Transaction &= ", [GLLocationID] "
                GetSQL_Insert_AMS_Transaction &= ", [PurchaseDate] "
                GetSQL_Insert_AMS_Transaction &= ", [PurchaseCost] "
                GetSQL_Insert_AMS_Transaction &= ", [ResidualValue] "
                GetSQL_Insert_AMS_Transaction &= ", [BookDeprMethodID] "
                GetSQL_Insert_AMS_Transaction &= ", [BookDeprRate] "
                GetSQL_Insert_AMS_Transaction &= ", [BookDeprStartDate] "
                GetSQL_Insert_AMS_Transaction &= ", [BookDeprEndDate] "
                GetSQL_Insert_AMS_Transaction &= ", [BookDeprInitial]"
                GetSQL_Insert_AMS_Transaction &= ", [TaxDeprMethodID] "
                GetSQL_Insert_AMS_Transaction &= ", [TaxDeprRate] "
                GetSQL_Insert_AMS_Transaction &= ", [TaxDeprStartDate] "
                GetSQL_Insert_AMS_Transaction &= ", [TaxDeprEndDate] "
                GetSQL_Insert_AMS_Transaction &= ", [TaxDeprInitial] "
                GetSQL_Insert_AMS_Transaction &= ", [UserID] "
                GetSQL_Insert_AMS_Transaction &= " ) "
                GetSQL_Insert_AMS_Transaction &= " VALUES "
                GetSQL_Insert_AMS_Transaction &= " ( "
                ' Dates pass through the connector's Date2SQL, while every numeric field, keys,
                ' costs and rates alike, is appended as is without quoting.
                GetSQL_Insert_AMS_Transaction &= "  " & typConnection.dbcConnector.Date2SQL(.TranDate)
                GetSQL_Insert_AMS_Transaction &= ", " & .TypeID
                ' The object's ID field, not its AssetID field, supplies the [AssetID] column, so
                ' a caller must put the asset's key in ID. The AssetID and GLAccountID fields are
                ' not written by this statement, and no [ID] column is given.
                GetSQL_Insert_AMS_Transaction &= ", " & .ID
                GetSQL_Insert_AMS_Transaction &= ", " & .ParentID
                GetSQL_Insert_AMS_Transaction &= ", " & .ProductID
                GetSQL_Insert_AMS_Transaction &= ", " & .LocationID
                GetSQL_Insert_AMS_Transaction &= ", " & .DepartmentID
                GetSQL_Insert_AMS_Transaction &= ", " & .GLLocationID
                GetSQL_Insert_AMS_Transaction &= ", " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                GetSQL_Insert_AMS_Transaction &= ", " & .PurchaseCost
                GetSQL_Insert_AMS_Transaction &= ", " & .ResidualValue
                GetSQL_Insert_AMS_Transaction &= ", " & .BookDeprMethodID
                GetSQL_Insert_AMS_Transaction &= ", " & .BookDeprRate
                GetSQL_Insert_AMS_Transaction &= ", " & typConnection.dbcConnector.Date2SQL(.BookDeprStartDate)
                GetSQL_Insert_AMS_Transaction &= ", " & typConnection.dbcConnector.Date2SQL(.BookDeprEndDate)
                GetSQL_Insert_AMS_Transaction &= ", " & .BookDeprInitial
                GetSQL_Insert_AMS_Transaction &= ", " & .TaxDeprMethodID
                GetSQL_Insert_AMS_Transaction &= ", " & .TaxDeprRate
                GetSQL_Insert_AMS_Transaction &= ", " & typConnection.dbcConnector.Date2SQL(.TaxDeprStartDate)
                GetSQL_Insert_AMS_Transaction &= ", " & typConnection.dbcConnector.Date2SQL(.TaxDeprEndDate)
                GetSQL_Insert_AMS_Transaction &= ", " & .TaxDeprInitial
                GetSQL_Insert_AMS_Transaction &= ", " & .UserID
                GetSQL_Insert_AMS_Transaction &= " ) "
            End With
        Catch excError As Exception
            GetSQL_Insert_AMS_Transaction = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same kind of row straight from an asset, with 23 columns because [GLAccountID] is
    ''' included here. lTypeID is the only value not read from the asset; passing 5, for example,
    ''' writes 5 into [TypeID].
    ''' </summary>
    Public Shared Function GetSQL_Insert_AMS_Transaction_by_Asset(ByVal typAMS_Asset As cls_AMS_Asset, _
                                           ByVal lTypeID As Long, _
                                           ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_AMS_Transaction_by_Asset = ""
        Try
            With typAMS_Asset
                GetSQL_Insert_AMS_Transaction_by_Asset = " INSERT INTO [AMS_Transaction] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= " ( "
                ' The column order differs from GetSQL_Insert_AMS_Transaction, with [AssetID]
                ' first. SQL allows this because values are matched to this column list, not to
                ' the table's column order, so only this list and the VALUES list below must
                ' agree.
                GetSQL_Insert_AMS_Transaction_by_Asset &= "  [AssetID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [TranDate] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [TypeID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [ParentID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [ProductID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [LocationID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [DepartmentID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [GLLocationID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [GLAccountID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [PurchaseDate] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [PurchaseCost] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [ResidualValue] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [BookDeprMethodID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [BookDeprRate] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [BookDeprStartDate] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [BookDeprEndDate] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [BookDeprInitial]"
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [TaxDeprMethodID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [TaxDeprRate] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [TaxDeprStartDate] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [TaxDeprEndDate] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [TaxDeprInitial] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", [UserID] "
                GetSQL_Insert_AMS_Transaction_by_Asset &= " ) "
                GetSQL_Insert_AMS_Transaction_by_Asset &= " VALUES "
                GetSQL_Insert_AMS_Transaction_by_Asset &= " ( "
                GetSQL_Insert_AMS_Transaction_by_Asset &= "  " & .ID
                ' The transaction date is the asset's LastUpdated, not the current clock. If
                ' LastUpdated was never set, Date2SQL receives the default Date value.
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & lTypeID
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .ParentID
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .ProductID
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .LocationID
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .DepartmentID
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .GLLocationID
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .GLAccountID
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .PurchaseCost
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .ResidualValue
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .BookDeprMethodID
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .BookDeprRate
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & typConnection.dbcConnector.Date2SQL(.BookDeprStartDate)
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & typConnection.dbcConnector.Date2SQL(.BookDeprEndDate)
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .BookDeprInitial
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .TaxDeprMethodID
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .TaxDeprRate
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & typConnection.dbcConnector.Date2SQL(.TaxDeprStartDate)
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & typConnection.dbcConnector.Date2SQL(.TaxDeprEndDate)
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .TaxDeprInitial
                ' LastUserID fills [UserID], pairing the user with the same last-update stamp used
                ' for TranDate, so both come from the asset as last saved.
                GetSQL_Insert_AMS_Transaction_by_Asset &= ", " & .LastUserID
                GetSQL_Insert_AMS_Transaction_by_Asset &= " ) "
            End With
        Catch excError As Exception
            ' The failure result matches the other builder: an EXEC LogCriticalError call with
            ' this method's name. A caller that runs it therefore logs the failure instead of
            ' executing a partial INSERT.
            GetSQL_Insert_AMS_Transaction_by_Asset = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
