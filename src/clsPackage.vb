' Reads, writes and reshapes warehouse package (pallet) headers in WMS_Package by building SQL
' text and running it through the connector held on the connection object. Reads build a SELECT
' with GetSQL_WMS_Package, map its first row with Populate_WMS_Package, and can load the package's
' lines. Writes build INSERT or UPDATE text and run it with ExecTransaction, so headers, lines,
' package-number records and document links commit or roll back together. Most write methods take
' a flag saying whether the caller already has a transaction open: when false they begin, commit
' and roll back themselves, and when true they leave that to the caller. Split, cancel,
' deconstruct, restore and reverse-despatch load a package with its lines, check its flags, post
' stock movements and update the header in one transaction, reporting failures to the handler and
' returning False, zero or an empty package.
Imports CentralHandlerLibrary.Handler
Imports System.Web.UI
Imports System.Text

Public Class clsPackage

#Region " Population Functions "

 ''' <summary>
 ''' Client preference reader for the PACKAGE group. CancelPackage creates it on first use. Because
 ''' it is Shared, every later call reuses the instance built from the first caller's connection.
 ''' </summary>
 Private Shared _typClientPreference As clsDefaultValueVar    'TM01


 ''' <summary>
 ''' Maps row lRow of the first table in dtsDataset onto a new package. Columns are assigned
 ''' directly, so every non-null column named here must be present. When bGetExtraDetails is true,
 ''' the dataset must come from GetSQL_WMS_Package with the same flag, because only that query
 ''' supplies the joined code and description columns.
 ''' </summary>
 Public Shared Function Populate_WMS_Package(ByVal dtsDataset As DataSet, ByVal lRow As Long, ByVal bGetExtraDetails As Boolean, ByVal typConnection As clsConnectionVars) As cls_WMS_Package

   Dim typWMS_PackageReturn As New cls_WMS_Package

   Try
     ' Three outcomes: Error reports the connector's stored exception, False means rows exist and
     ' the package is filled, and True (no rows) falls through and returns the package as
     ' constructed.
     Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
       Case DBConnector.TrueFalseErrorType.Error
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       Case DBConnector.TrueFalseErrorType.False
         ' lRow is not range-checked. An index past the last row raises an exception, which the
         ' Catch below reports, and the package comes back unfilled.
         Dim drReturn As DataRow = dtsDataset.Tables(0).Rows(lRow)

         typWMS_PackageReturn.ID = drReturn("ID")
         typWMS_PackageReturn.PalletNo = drReturn("PalletNo").ToString
         typWMS_PackageReturn.Barcode = drReturn("Barcode").ToString
         typWMS_PackageReturn.PalletTypeID = drReturn("PalletTypeID")
         typWMS_PackageReturn.PackageTypeID = drReturn("PackageTypeID")
         typWMS_PackageReturn.PrincipalID = drReturn("PrincipalID")
         typWMS_PackageReturn.BinLocationID = drReturn("BinLocationID")
         typWMS_PackageReturn.PackageNumberID = drReturn("PackageNumberID")
         ' DateEntered is the only column guarded against NULL. When it is NULL the property keeps
         ' its constructed value.
         If Not IsDBNull(drReturn("DateEntered")) Then typWMS_PackageReturn.DateEntered = drReturn("DateEntered")
         typWMS_PackageReturn.EnteredByID = drReturn("EnteredByID")
         typWMS_PackageReturn.WarehouseID = drReturn("WarehouseID")
         typWMS_PackageReturn.IsDespatched = drReturn("IsDespatched")
         typWMS_PackageReturn.IsReserved = drReturn("IsReserved")
         typWMS_PackageReturn.ProductID = drReturn("ProductID")
         typWMS_PackageReturn.InStocktake = drReturn("InStocktake")
         typWMS_PackageReturn.IsPrinted = drReturn("IsPrinted")
         typWMS_PackageReturn.StoreReceiverID = drReturn("StoreReceiverID")
         typWMS_PackageReturn.IsChildPackage = drReturn("IsChildPackage")
         typWMS_PackageReturn.PackageTypeEnum = drReturn("PackageTypeEnum")
         typWMS_PackageReturn.IncludeSlipSheet = drReturn("IncludeSlipSheet")
         typWMS_PackageReturn.NotForStorageFlag = drReturn("NotForStorageFlag")

         ' The underscore fields come from LEFT JOINs. A missing bin, pack type or pallet type
         ' gives NULL, and ToString turns that into an empty string instead of failing.
         If bGetExtraDetails Then

           typWMS_PackageReturn._BinLocationCode = drReturn("BinLocationCode").ToString
           typWMS_PackageReturn._BinLocationDesc = drReturn("BinLocationDesc").ToString
           typWMS_PackageReturn._PackageTypeCode = drReturn("PackageTypeCode").ToString
           typWMS_PackageReturn._PackageTypeDesc = drReturn("PackageTypeDesc").ToString
           ' Val on the text form turns a NULL from the join into 0. DBNull gives "" through
           ' ToString, and Val("") is 0.
           typWMS_PackageReturn._PackageTypeUOMID = Val(drReturn("PackageTypeUOMID").ToString)
           typWMS_PackageReturn._PalletTypeCode = drReturn("PalletTypeCode").ToString
           typWMS_PackageReturn._PalletTypeDesc = drReturn("PalletTypeDesc").ToString

         End If

         drReturn = Nothing
     End Select

   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   ' The package is returned even after an error or an empty result. Callers such as
   ' GetWMS_Package tell a found package from an empty one by testing ID > 0.
   Return typWMS_PackageReturn

 End Function

#End Region

#Region " Data Update Functions "

 ''' <summary>
 ''' Rewrites the header, then saves the lines, then raises stock transactions for lines the caller
 ''' has removed, all in one transaction. The transaction is either the caller's (bWithinTxn) or one
 ''' opened here. A caller that passes lstRemovedLines must also pass typOrigPackage, because the
 ''' removed-stock transactions are built from the original package, not the edited one.
 ''' </summary>
 Public Shared Function UpdateWMS_Package(ByVal typWMS_Package As cls_WMS_Package, _
                                          ByVal bWithinTxn As Boolean, _
                                          ByVal typConnection As clsConnectionVars, _
                                          ByVal dteAdjustmentDate As Date, _
                                          Optional ByVal lstRemovedLines As List(Of cls_WMS_PackageLine) = Nothing, _
                                          Optional ByVal typOrigPackage As cls_WMS_Package = Nothing) As Boolean


   Dim bReturnValue As Boolean = False

   Try

     Dim sSQL As String = ""

     If Not bWithinTxn Then

       ' The result of BeginTransaction seeds bReturnValue. If no transaction opens, every write
       ' below is skipped and the method ends in the rollback branch.
       bReturnValue = typConnection.dbcConnector.BeginTransaction

     Else

       ' Inside a caller's transaction, the transaction is assumed to be open already.
       bReturnValue = True

     End If

     If bReturnValue = True Then

       'Update WMS_Package header
       sSQL = GetSQL_Update_WMS_Package(typWMS_Package, typConnection)

       bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

     End If

     'Save Package lines
     If bReturnValue And (typWMS_Package.PackageLines.Count > 0) Then

       ' Lines are saved with dteAdjustmentDate. When the package holds no lines this call is
       ' skipped, so this method writes nothing to the lines.
       bReturnValue = clsPackageLine.SavePackageLines(typWMS_Package, dteAdjustmentDate, typConnection)

     End If

     '250818 raise the stock transaction for any removed lines
     If bReturnValue And lstRemovedLines IsNot Nothing Then

       ''282334 if this package is not Non-Customer group Stock
       If typWMS_Package.PrincipalID > 1 Then

         ' Runs only for principals with an ID above 1. Lower IDs skip the removed-stock
         ' transactions but still keep the header and line changes.
         bReturnValue = clsPackageLine.CreateTransactionsForRemovedStock(typOrigPackage, lstRemovedLines, typConnection)

       End If

     End If

     ' With its own transaction, the method commits only if every step returned True. On any False
     ' it rolls back and reports the connector's stored exception.
     If Not bWithinTxn Then

       If bReturnValue = True Then bReturnValue = typConnection.dbcConnector.CommitTransaction

       If bReturnValue = False Then

         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

       End If

     End If

   Catch eError As Exception
     ' This rollback runs whether or not this method opened the transaction. An exception
     ' therefore also rolls back a transaction the caller opened.
     typConnection.dbcConnector.RollbackTransaction()
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   Return bReturnValue

 End Function
 ''' <summary>
 ''' Inserts the header row only. Lines and the package-number record are left to the caller. With
 ''' bWithinTxn the insert joins the open transaction through ExecTransaction; otherwise it runs
 ''' alone through ExecSQL. Callers read the new key with Identity straight afterwards, as
 ''' SplitPackage does.
 ''' </summary>
 Public Shared Function InsertWMS_Package(ByVal typWMS_Package As cls_WMS_Package, _
                                          ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal bWithinTxn As Boolean = False) As Boolean
   Dim bReturnValue As Boolean = False

   Try
     Dim sSQL As String = ""

     sSQL = GetSQL_Insert_WMS_Package(typWMS_Package, typConnection)

     If bWithinTxn Then
       bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
     Else
       bReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
     End If

     ' A failed execution is reported here, so callers only need to check the Boolean.
     If Not bReturnValue Then
       typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
     End If

   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
   End Try

   Return bReturnValue
 End Function

 

 ''' <summary>
 ''' Inserts every package in lstPackages as a new row, writes each new identity back onto its list
 ''' object, saves its lines, and marks its package number as Used and linked to it. Then it links
 ''' the whole list to one document by type. The loop stops at the first failure. Document linking
 ''' is skipped when lDocumentID is 0 or less. A document type not matched by the Select leaves the
 ''' result as it was.
 ''' </summary>
 Public Shared Function SavePackages(lstPackages As List(Of cls_WMS_Package), lDocumentID As Long, eDocumentType As ePackageDocType, typConnection As clsConnectionVars, dteAdjustmentDate As Date, Optional bAlreadyInTransaction As Boolean = False) As Boolean


   ''TM01 - Check on whether to make this take and any kind of values, probably not - at the moment it only handles Sales Order.
   Dim bReturnValue As Boolean

   Try

     Dim i As Integer
     Dim sSQL As String = ""
     ' The manufacturing-job class is used through an instance built on the connection. The other
     ' document classes below are called through shared methods.
     Dim clsMFGJob As New clsMFGJob(typConnection)

     ' When the caller already has a transaction, commit and rollback stay with the caller, even
     ' when a step fails.
     If bAlreadyInTransaction Then
       bReturnValue = True
     Else
       bReturnValue = typConnection.dbcConnector.BeginTransaction
     End If

     If bReturnValue = True Then

       ' An empty list skips the loop. The result stays True and control goes on to document
       ' linking.
       For i = 0 To lstPackages.Count - 1

         'insert WMS_Package header record
         sSQL = GetSQL_Insert_WMS_Package(lstPackages(i), typConnection)
         bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

         'get the new ID
         If bReturnValue Then lstPackages(i).ID = typConnection.dbcConnector.Identity()

         'Save Package lines
         If bReturnValue Then

           ' Lines are saved only after Identity has set the new header ID on the object, so the
           ' line save sees that ID.
           bReturnValue = clsPackageLine.SavePackageLines(lstPackages(i), dteAdjustmentDate, typConnection)

           If Not bReturnValue Then Exit For

         End If

         'update the Package number record
         If bReturnValue Then

           ' The package-number record gets the new package's ID, its package type and the Used
           ' status. The status ID is looked up through clsPackageNumberStatusVar rather than
           ' written as a fixed number.
           sSQL = clsPackageNumber.GetSQL_Update_WMS_PackageNumber(New cls_WMS_PackageNumber With {.ID = lstPackages(i).PackageNumberID, _
                                                                                                   .PackageID = lstPackages(i).ID, _
                                                                                                   .PackageTypeID = lstPackages(i).PackageTypeID, _
                                                                                                   .StatusID = clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Used, typConnection)}, typConnection)

           bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

         End If

         If Not bReturnValue Then Exit For

       Next

     End If

     'Save the package/doc links
     If bReturnValue And lDocumentID > 0 Then

       ' Each branch receives the list whose IDs were filled in the loop above, so the link rows
       ' point at the newly inserted packages.
       Select Case eDocumentType

         Case ePackageDocType.SalesOrder
           'Sales Order
           bReturnValue = clsSalesOrder.SaveSalesOrderPackages(lDocumentID, lstPackages, typConnection)

         Case ePackageDocType.MFGJob
           'Manufacturing Job
           bReturnValue = clsMFGJob.SaveJobPackages(lDocumentID, lstPackages)

         Case ePackageDocType.PurchaseOrder
           'Purchase Order
           bReturnValue = clsPurchaseOrder.SavePurchaseOrderPackages(lDocumentID, lstPackages, typConnection)

         Case ePackageDocType.BatchCard
           'Batch Card
           bReturnValue = clsBatchCard.SaveBatchCardPackages(lDocumentID, lstPackages, typConnection)

         Case ePackageDocType.StockReceipt
           'Stock Order
           bReturnValue = clsStockOrder.SaveStockOrderPackages(lDocumentID, lstPackages, typConnection)

         Case ePackageDocType.CustomerOrder
           'customer Order
           bReturnValue = clsCustomerOrder.SaveCustomerOrderPackages(lDocumentID, lstPackages, typConnection)

       End Select


     End If

     ' The stored exception is tested for Nothing because a step can return False without storing
     ' one. It is cleared after reporting, so a later failure does not show it again.
     If Not bAlreadyInTransaction Then

       If bReturnValue = True Then bReturnValue = typConnection.dbcConnector.CommitTransaction

       If bReturnValue = False Then

         typConnection.dbcConnector.RollbackTransaction()
         If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
           typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
           typConnection.dbcConnector.ClearErrorException()
         End If
       End If
     End If
   Catch eError As Exception
     'TM01
     If Not bAlreadyInTransaction Then
       ' Unlike UpdateWMS_Package, the rollback here runs only for a transaction this method
       ' opened.
       typConnection.dbcConnector.RollbackTransaction()
     End If
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
     Return False

   End Try

   Return bReturnValue


 End Function

 ''' <summary>
 ''' Saves a mixed list: packages with an ID below 1 are inserted and have their package number
 ''' marked Used, and the others are updated in place. The lines of every package are saved after
 ''' its header. No document links are written. The loop stops at the first failure, and commit or
 ''' rollback follows the same rule as SavePackages.
 ''' </summary>
 Public Shared Function MaintainPackages(lstPackages As List(Of cls_WMS_Package), dteAdjustmentDate As Date, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean

   Dim bReturnValue As Boolean

   Try

     Dim sSQL As String = ""
     Dim clsMFGJob As New clsMFGJob(typConnection)

     If bWithinTxn Then
       bReturnValue = True
     Else
       bReturnValue = typConnection.dbcConnector.BeginTransaction
     End If

     If bReturnValue = True Then

       For Each typPackage As cls_WMS_Package In lstPackages

         ' ID 0 or negative counts as new. For example, a package built in memory with ID 0 is
         ' inserted and then receives its identity.
         If typPackage.ID < 1 Then

           sSQL = GetSQL_Insert_WMS_Package(typPackage, typConnection)
           bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

           'get the new ID
           If bReturnValue Then typPackage.ID = typConnection.dbcConnector.Identity()

           'update the Package number record
           If bReturnValue Then

             sSQL = clsPackageNumber.GetSQL_Update_WMS_PackageNumber(New cls_WMS_PackageNumber With {.ID = typPackage.PackageNumberID, _
                                                                                                     .PackageID = typPackage.ID, _
                                                                                                     .PackageTypeID = typPackage.PackageTypeID, _
                                                                                                     .StatusID = clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Used, typConnection)}, typConnection)

             bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

           End If

         Else

           sSQL = GetSQL_Update_WMS_Package(typPackage, typConnection)
           bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

         End If

         ' Lines are saved for new and existing packages alike, always after the header, so new
         ' packages already carry their identity.
         If bReturnValue Then bReturnValue = clsPackageLine.SavePackageLines(typPackage, dteAdjustmentDate, typConnection)

         If Not bReturnValue Then Exit For

       Next

     End If

     If Not bWithinTxn Then

       If bReturnValue = True Then bReturnValue = typConnection.dbcConnector.CommitTransaction

       If bReturnValue = False Then

         typConnection.dbcConnector.RollbackTransaction()
         If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
           typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
           typConnection.dbcConnector.ClearErrorException()
         End If
       End If
     End If
   Catch eError As Exception
     'TM01
     If Not bWithinTxn Then
       typConnection.dbcConnector.RollbackTransaction()
     End If
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
     Return False

   End Try

   Return bReturnValue


 End Function

#End Region

#Region "SQL Functions"


 ''' <summary>
 ''' Builds the INSERT for all 20 header columns. PalletNo and Barcode go through Str2SQL; the other
 ''' values are appended as their text form. The VALUES list must stay in the same order as the
 ''' column list. DateEntered comes from the server clock and EnteredByID from the current handler
 ''' user, so the package's own values for those two are not written.
 ''' </summary>
 Public Shared Function GetSQL_Insert_WMS_Package(ByVal typWMS_Package As cls_WMS_Package, ByVal typConnection As clsConnectionVars) As String

   Dim sReturn As String = ""

   Try

     With typWMS_Package
       sReturn = " INSERT INTO [WMS_Package] "
       sReturn += " ( "
       sReturn += "  [PalletNo] "
       sReturn += ", [Barcode] "
       sReturn += ", [PalletTypeID] "
       sReturn += ", [PackageTypeID] "
       sReturn += ", [PrincipalID] "
       sReturn += ", [BinLocationID] "
       sReturn += ", [PackageNumberID] "
       sReturn += ", [DateEntered] "
       sReturn += ", [EnteredByID] "
       sReturn += ", [WarehouseID] "
       sReturn += ", [IsDespatched] "
       sReturn += ", [IsReserved] "
       sReturn += ", [ProductID] "
       sReturn += ", [InStocktake] "
       sReturn += ", [IsPrinted] "
       sReturn += ", [StoreReceiverID] "
       sReturn += ", [PackageTypeEnum] "
       sReturn += ", [IsChildPackage] "
       sReturn += ", [IncludeSlipSheet] "
       sReturn += ", [NotForStorageFlag] "
       sReturn += " ) "

       sReturn += " VALUES "
       sReturn += " ( "
       sReturn += "  " & typConnection.dbcConnector.Str2SQL(.PalletNo)
       sReturn += ", " & typConnection.dbcConnector.Str2SQL(.Barcode)
       sReturn += ", " & .PalletTypeID
       sReturn += ", " & .PackageTypeID
       sReturn += ", " & .PrincipalID
       sReturn += ", " & .BinLocationID
       sReturn += ", " & .PackageNumberID
       ' GetDate() is evaluated by the database server, so the entry time follows the server
       ' clock, not the client's.
       sReturn += ", GetDate() "
       sReturn += ", " & typConnection.chlHandler.UserID
       sReturn += ", " & .WarehouseID
       sReturn += ", " & .IsDespatched
       sReturn += ", " & .IsReserved
       sReturn += ", " & .ProductID
       sReturn += ", " & .InStocktake
       sReturn += ", " & .IsPrinted
       sReturn += ", " & .StoreReceiverID
       sReturn += ", " & .PackageTypeEnum
       sReturn += ", " & .IsChildPackage
       sReturn += ", " & .IncludeSlipSheet
       sReturn += ", " & .NotForStorageFlag
       sReturn += " ) "

     End With

   Catch eError As Exception
     ' On an exception, the text returned is a call to the LogCriticalError procedure naming this
     ' method, so whatever executes the string runs that call instead of the INSERT.
     sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   Return sReturn

 End Function
 ''' <summary>
 ''' Builds an UPDATE that sets every header column except DateEntered and EnteredByID, keyed on the
 ''' package ID. The entry date and user keep the values the insert wrote.
 ''' </summary>
 Public Shared Function GetSQL_Update_WMS_Package(ByVal typWMS_Package As cls_WMS_Package, ByVal typConnection As clsConnectionVars) As String

   Dim sReturn As String = ""

   Try

     With typWMS_Package
       sReturn = " UPDATE [WMS_Package] "
       sReturn += " SET "
       sReturn += "  [PalletNo] = " & typConnection.dbcConnector.Str2SQL(.PalletNo)
       sReturn += ", [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
       sReturn += ", [PalletTypeID] = " & .PalletTypeID
       sReturn += ", [PackageTypeID] = " & .PackageTypeID
       sReturn += ", [PrincipalID] = " & .PrincipalID
       sReturn += ", [BinLocationID] = " & .BinLocationID
       sReturn += ", [PackageNumberID] = " & .PackageNumberID
       sReturn += ", [WarehouseID] = " & .WarehouseID
       sReturn += ", [IsDespatched] = " & .IsDespatched
       sReturn += ", [IsReserved] = " & .IsReserved
       sReturn += ", [ProductID] = " & .ProductID
       sReturn += ", [InStocktake] = " & .InStocktake
       sReturn += ", [IsPrinted] = " & .IsPrinted
       sReturn += ", [StoreReceiverID] = " & .StoreReceiverID
       sReturn += ", [IsChildPackage] = " & .IsChildPackage
       sReturn += ", [PackageTypeEnum] = " & .PackageTypeEnum
       sReturn += ", [IncludeSlipSheet] = " & .IncludeSlipSheet
       sReturn += ", [NotForStorageFlag] = " & .NotForStorageFlag
       sReturn += " WHERE "
       sReturn += " [ID] "
       sReturn += " = "
       ' The ID is appended last with no trailing text, so anything added after it needs its own
       ' leading space.
       sReturn &= .ID
     End With

   Catch eError As Exception
     sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   Return sReturn

 End Function

 ''' <summary>
 ''' Builds an UPDATE that changes only the bin and warehouse of one package. All other columns are
 ''' left as they are.
 ''' </summary>
 Public Shared Function GetSQL_UpdatePackageLocation(ByVal lPackageID As Long, ByVal lBinLocationID As Long, ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As String

   Dim sReturn As String = ""

   Try

     sReturn = "UPDATE WMS_Package SET "
     sReturn += "  BinLocationID = " & lBinLocationID
     sReturn += ", WarehouseID = " & lWarehouseID
     sReturn += " WHERE ID = " & lPackageID

   Catch eError As Exception
     sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   Return sReturn

 End Function

 ''' <summary>
 ''' Despatching sets the flag and stamps the server date and the current user. Un-despatching
 ''' clears only the flag and leaves DateDespatched and DespatchedByID as they were. ReverseDespatch
 ''' resets those two itself.
 ''' </summary>
 Public Shared Function GetSQL_UpdatePackageIsDespatched(lPackageID As Long, bIsDespatched As Boolean, typConnection As clsConnectionVars) As String

   Dim sReturn As String = ""

   Try

     sReturn = "UPDATE WMS_Package SET "

     If bIsDespatched Then
       'Despatch Package 
       sReturn += " IsDespatched = " & Val(DBConnector.YesNoType.Yes)
       sReturn += " ,DateDespatched = GETDATE() "
       sReturn += " ,DespatchedByID = " & typConnection.chlHandler.UserID.ToString

     Else
       'Un-Despatch Package (no reverse transaction required)

       sReturn += " IsDespatched = " & Val(DBConnector.YesNoType.No)

     End If

     sReturn += " WHERE ID = " & lPackageID

   Catch eError As Exception
     sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   Return sReturn

 End Function

 ''' <summary>
 ''' Deletes only the header row with this ID. Lines, package numbers and document links are not
 ''' part of this statement.
 ''' </summary>
 Public Shared Function GetSQL_Delete_WMS_Package(lPackageID As Long, typConnection As clsConnectionVars) As String

   Dim sReturn As String = ""

   Try
     sReturn = " DELETE [WMS_Package] "
     sReturn += " WHERE "
     sReturn += " [ID] = " & lPackageID

   Catch eError As Exception
     sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   Return sReturn

 End Function

 ''' <summary>
 ''' Builds the package SELECT. sCondition is appended as given after FROM and any joins, so it must
 ''' begin with WHERE; an empty condition selects every package. The column names and aliases here
 ''' must match what Populate_WMS_Package reads.
 ''' </summary>
 Public Shared Function GetSQL_WMS_Package(sCondition As String, bGetExtraDetails As Boolean, typConnection As clsConnectionVars) As String

   Dim sReturn As String = ""

   Try

     sReturn = " SELECT " & vbNewLine
     sReturn += "  [WMS_Package].[ID] " & vbNewLine
     sReturn += ", [WMS_Package].[PalletNo] " & vbNewLine
     sReturn += ", [WMS_Package].[Barcode] " & vbNewLine
     sReturn += ", [WMS_Package].[PalletTypeID] " & vbNewLine
     sReturn += ", [WMS_Package].[PackageTypeID] " & vbNewLine
     sReturn += ", [WMS_Package].[PrincipalID] " & vbNewLine
     sReturn += ", [WMS_Package].[BinLocationID] " & vbNewLine
     sReturn += ", [WMS_Package].[PackageNumberID] " & vbNewLine
     sReturn += ", [WMS_Package].[DateEntered] " & vbNewLine
     sReturn += ", [WMS_Package].[EnteredByID] " & vbNewLine
     sReturn += ", [WMS_Package].[WarehouseID] " & vbNewLine
     sReturn += ", [WMS_Package].[IsDespatched] " & vbNewLine
     sReturn += ", [WMS_Package].[IsReserved] " & vbNewLine
     sReturn += ", [WMS_Package].[ProductID] " & vbNewLine
     sReturn += ", [WMS_Package].[InStocktake] " & vbNewLine
     sReturn += ", [WMS_Package].[IsPrinted] " & vbNewLine
     sReturn += ", [WMS_Package].[StoreReceiverID] " & vbNewLine
     sReturn += ", [WMS_Package].[IsChildPackage] " & vbNewLine
     sReturn += ", [WMS_Package].[PackageTypeEnum] " & vbNewLine
     sReturn += ", [WMS_Package].[IncludeSlipSheet] " & vbNewLine
     sReturn += ", [WMS_Package].[NotForStorageFlag] " & vbNewLine

     If bGetExtraDetails Then

       ' The last argument is the alias Populate_WMS_Package reads; for example, BinLocationCode
       ' feeds _BinLocationCode.
       sReturn += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
       sReturn += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationDesc")
       sReturn += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_PackType", "P_PackType_ML", "PackageTypeCode")
       sReturn += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_PackType", "P_PackType_ML", "PackageTypeDesc")
       ' NumField1 of the pack-type Param row is read as the package type's unit-of-measure ID.
       sReturn += ", P_PackType.NumField1 AS PackageTypeUOMID "
       sReturn += ", P_PalletType.Code AS PalletTypeCode "
       sReturn += ", P_Pallettype.Description AS PalletTypeDesc"

     End If

     sReturn += " FROM [WMS_Package] " & vbNewLine

     ' The joins are added only with the extra columns, because those columns refer to the joined
     ' aliases.
     If bGetExtraDetails Then

       sReturn += " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_Package.BinLocationID " & vbNewLine
       ' The language test sits in the ON clause, so a missing translation gives NULL columns
       ' instead of dropping the package from the result.
       sReturn += " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID " & vbNewLine
       sReturn += " AND WMS_BinLocation_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine

       sReturn += " LEFT JOIN Param AS P_PackType ON P_PackType.ID = WMS_Package.PackageTypeID " & vbNewLine
       sReturn += " LEFT JOIN Param_ML AS P_PackType_ML ON (P_PackType_ML.ParamID = P_PackType.ID AND P_PackType_ML.LanguageID = "
       sReturn += typConnection.chlHandler.Language.CurrentLanguageID & ")" & vbNewLine

       ' The pallet type has no translation join. Its code and description are read straight from
       ' Param.
       sReturn += " LEFT JOIN Param AS P_PalletType ON P_PalletType.ID = WMS_Package.PalletTypeID "

     End If

     sReturn += sCondition

   Catch eError As Exception
     sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   Return sReturn
 End Function

#End Region

#Region "Get Functions"

 ''' <summary>
 ''' Looks up one package by ID by building a WHERE on the key and passing it to the condition
 ''' overload.
 ''' </summary>
 Public Shared Function GetWMS_Package(typConnection As clsConnectionVars, lWMS_PackageID As Long, bGetExtraDetails As Boolean, Optional bGetPackageLines As Boolean = False) As cls_WMS_Package
   Dim typReturnValue As New cls_WMS_Package

   Try
     typReturnValue = GetWMS_Package(typConnection, " WHERE [WMS_Package].[ID] = " & lWMS_PackageID, bGetExtraDetails, bGetPackageLines)
   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
   End Try

   Return typReturnValue
 End Function
 ''' <summary>
 ''' Get Package object from a 'where' condition
 ''' </summary>
 ''' <param name="typConnection">Connection</param>
 ''' <param name="sWhere">Where condition, starts with 'WHERE '</param>
 ''' <param name="bGetExtraDetails">Get the code and description of the Bin Location and Package Type</param>
 ''' <param name="bGetPackageLines">Get the Package Lines</param>
 ''' <returns>Package object or New Package object</returns>
 ''' <remarks></remarks>
 Public Shared Function GetWMS_Package(typConnection As clsConnectionVars, sWhere As String, Optional bGetExtraDetails As Boolean = False, Optional bGetPackageLines As Boolean = False) As cls_WMS_Package

   ' Only row 0 is mapped. A condition matching several packages returns whichever row the
   ' database lists first, and no match returns an empty package.
   Dim typReturnValue As New cls_WMS_Package

   Try

     Dim sSQL As String = ""

     sSQL = GetSQL_WMS_Package(sWhere, bGetExtraDetails, typConnection)

     typReturnValue = Populate_WMS_Package(typConnection.dbcConnector.GetDataSet(sSQL), 0, bGetExtraDetails, typConnection)

     ' Lines are loaded only when a package was found. Without a match, PackageLines keeps
     ' whatever the new package started with.
     If bGetPackageLines And typReturnValue.ID > 0 Then

       'TM02
       typReturnValue.PackageLines = clsPackageLine.GetPackageLines(typReturnValue.ID, typConnection)

       ' Copies the header's bin into _BinLocationID on every loaded line, so each line carries
       ' its package's current bin.
       For i As Integer = 0 To typReturnValue.PackageLines.Count - 1
         typReturnValue.PackageLines(i)._BinLocationID = typReturnValue.BinLocationID
       Next

     End If

   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   Return typReturnValue
 End Function

 ''' <summary>
 ''' The result starts as True and becomes False only when a row is found and its IsReserved is not
 ''' Yes. An error, a missing package or an exception all count as reserved.
 ''' </summary>
 Public Shared Function IsPackageReserved(lPackageID As Long, typConnection As clsConnectionVars) As Boolean

   'safest to return True if an error
   IsPackageReserved = True

   Try

     Dim sSQL As String = ""

     sSQL = "SELECT IsReserved FROM WMS_Package WHERE ID = " & lPackageID

     Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

     ' Case -1 reports the connector's error, case 0 means a row exists and reads it, and case 1
     ' means no row.
     Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)

       Case -1
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         Return True

       Case 0

         If dsData.Tables(0).Rows(0)("IsReserved") = DBConnector.YesNoType.Yes Then
           Return True

         Else
           Return False
         End If

       Case 1
         Return True

     End Select

   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
     ' Exit Function returns the value already set at the start, True.
     Exit Function

   End Try

   'safest to return True if an error
   IsPackageReserved = True

 End Function

 ''' <summary>
 ''' Breaks a package up. It refuses despatched or reserved packages with a message. Then it moves
 ''' each line's stock with TransferStock, and only afterwards runs one SQL batch that marks the
 ''' package despatched, sets its package number to Deconstructed, deletes its batch-card and
 ''' purchase-order links, and clears IsChildPackage on packages referenced by its lines. A package
 ''' with no lines runs only the batch.
 ''' </summary>
 Public Shared Function DeconstructPackage(lPackageID As Long, typConnection As clsConnectionVars, Optional bWithinTransaction As Boolean = False) As Boolean

   Dim bReturnValue As Boolean

   Try

     Dim sSQL As String = ""

     ' An ID that matches nothing gives an empty package. Both flag checks compare to Yes.
     Dim typPackage As cls_WMS_Package = GetWMS_Package(typConnection, lPackageID, False, True)

     'Check that package is not despatched or reserved.
     If typPackage.IsDespatched = DBConnector.YesNoType.Yes Then
       typConnection.chlHandler.MLMsg_Handler("clsPackage_1", MsgBoxStyle.Exclamation)
       Return False
     End If

     If typPackage.IsReserved = DBConnector.YesNoType.Yes Then
       typConnection.chlHandler.MLMsg_Handler("clsPackage_2", MsgBoxStyle.Exclamation)
       Return False
     End If

     'set the WMS_Package.IsDespatched flag.
     sSQL = "UPDATE WMS_Package SET IsDespatched = " & DBConnector.YesNoType.Yes & " WHERE ID = " & lPackageID & vbNewLine

     'set the package number record to in-active
     sSQL += " UPDATE WMS_PackageNumber SET StatusID = " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Deconstructed, typConnection)
     sSQL += " FROM WMS_PackageNumber "
     ' The join limits the status change to the one package-number record this package points at.
     sSQL += " INNER JOIN WMS_Package ON WMS_Package.PackageNumberID = WMS_PackageNumber.ID AND WMS_Package.ID = " & lPackageID & vbNewLine

     'remove the job/package link
     sSQL += " DELETE FROM FML_BatchCardPackage WHERE PackageID = " & lPackageID & vbNewLine

     'remove the PO link
     sSQL += " DELETE FROM PurchaseOrderPackage WHERE PackageID = " & lPackageID & vbNewLine

     'update all child packages flags
     sSQL += " UPDATE ChildPackage SET IsChildPackage = " & 0 & " FROM WMS_PackageLine " & vbNewLine
     ' Child packages are found through the ChildPackageID on this package's lines, so only direct
     ' children lose the flag.
     sSQL += " INNER JOIN WMS_Package AS ChildPackage ON ChildPackage.ID = WMS_PackageLine.ChildPackageID "
     sSQL += " WHERE WMS_PackageLine.PackageID = " & lPackageID

     ' The SQL is only built above, so when a check fails and returns, nothing has yet been
     ' written to the database.
     If Not bWithinTransaction Then
       If typConnection.dbcConnector.BeginTransaction = False Then Return False
     End If

     If typPackage.PackageLines.Count = 0 Then
       bReturnValue = True

     Else

       ' Each line's stock is moved with today's date. The original package is passed so the
       ' movement has the package's own location. The loop stops at the first failed line.
       For Each typLine As cls_WMS_PackageLine In typPackage.PackageLines
         'pass the original package
         bReturnValue = clsPackageLine.TransferStock(typLine, typPackage, typConnection, Today, True)

         If Not bReturnValue Then Exit For

       Next

     End If

     'change the status of the package number to ' Deconstructed ' (2)

     'delete the FML_BatchCardPackage record that links this package to a job


     If bReturnValue Then

       'Execute the SQL.
       bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

     End If

     ' With its own transaction, the method commits only when the transfers and the batch all
     ' succeeded, and otherwise rolls back and reports.
     If Not bWithinTransaction Then

       If bReturnValue Then bReturnValue = typConnection.dbcConnector.CommitTransaction

       If Not bReturnValue Then
         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       End If

     End If

   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
     Return False

   End Try

   Return bReturnValue

 End Function

#End Region

#Region "Maintenance Functions"

 ''' <summary>
 ''' Runs the despatch-flag UPDATE either in the caller's transaction or in one of its own. If
 ''' BeginTransaction fails it returns False without running anything. In its own branch a failed
 ''' statement is rolled back and returns False; only exceptions reach the handler.
 ''' </summary>
 Public Shared Function UpdatePackageIsDespatched(lPackageID As Long, bIsDispatched As Boolean, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
   Dim bReturnValue As Boolean = False

   Try

     Dim sSQL As String = ""

     ' The SQL text comes from GetSQL_UpdatePackageIsDespatched, so despatching also stamps date
     ' and user, and un-despatching sets only the flag.
     sSQL = clsPackage.GetSQL_UpdatePackageIsDespatched(lPackageID, bIsDispatched, typConnection)

     Dim dbcConnector = typConnection.dbcConnector

     If bWithinTxn Then
       bReturnValue = dbcConnector.ExecTransaction(sSQL)

     Else
       If dbcConnector.BeginTransaction Then

         If dbcConnector.ExecTransaction(sSQL) Then
           bReturnValue = dbcConnector.CommitTransaction()
         Else
           dbcConnector.RollbackTransaction()
         End If
       End If

     End If

     dbcConnector = Nothing

   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   Return bReturnValue

 End Function

 ''' <summary>
 ''' Cancels a package and writes its stock off. It refuses when the warehouse is in stocktake or no
 ''' cancel reason is configured. It builds one negative stock transaction per line with a product.
 ''' Then, in a transaction it always opens itself, it marks the package number Cancelled, marks the
 ''' package despatched, posts the adjustment and clears child flags. Every early exit returns
 ''' False, because bReturnValue starts False.
 ''' </summary>
 Public Shared Function CancelPackage(lPackageID As Long, typConnection As clsConnectionVars) As Boolean

   Dim bReturnValue As Boolean = False

   Try

     Dim bOK As Boolean
     ' An upper bound of -1 gives an empty array. ReDim Preserve below grows it by one element per
     ' posted line.
     Dim typStockTransactions(-1) As cls_WMS_StockTransaction

     Dim typPackage As cls_WMS_Package = GetWMS_Package(typConnection, lPackageID, False, True)

     'Is the Warehouse in Stocktake ?
     If clsWarehouse.InStockTake(typPackage.WarehouseID, typConnection) Then
       ' The message receives the warehouse code as its argument.
       typConnection.chlHandler.MLMsg_Handler("frmStockAdjustment_10", MsgBoxStyle.Exclamation, clsWarehouse.GetWarehouse(typConnection, typPackage.WarehouseID, True, False).Code)
       Exit Function
     End If

     'Get Reason
     If _typClientPreference Is Nothing Then _typClientPreference = New clsDefaultValueVar(typConnection, "PACKAGE")

     ' The reason comes from the default value of REASON_FOR_CANCEL_PACKAGE. Val turns a missing
     ' or non-numeric value into 0, which fails the < 1 test and stops the cancel before anything
     ' is written.
     Dim lReasonID As Long = Val(_typClientPreference.GetValue("REASON_FOR_CANCEL_PACKAGE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
     If lReasonID < 1 Then
       typConnection.chlHandler.MLMsg_Handler("frmCancelPackage_1", MsgBoxStyle.Exclamation)
       Exit Function
     End If

     Dim typProduct As cls_Product
     Dim typProdAltUOM As cls_ProdAltUOM
     For Each typLine As cls_WMS_PackageLine In typPackage.PackageLines

       'need Product details to get the UOMID
       typProduct = clsProduct.GetProduct(typConnection, typLine.ProductID, False, False)
       ' The product and its alternate unit are fetched for every line, before the ProductID test.
       ' The unit is the one matching the product's stock-on-hand unit for this principal.
       typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, typPackage.PrincipalID, typLine.ProductID, typProduct.SOH_UOMID)

       If typLine.ProductID > 0 Then

         ' ReDim to the current Count adds one slot. With 0 posted lines, ReDim (0) gives one
         ' element, filled at index 0; with 1, ReDim (1) gives two, filled at index 1.
         ReDim Preserve typStockTransactions(typStockTransactions.Count)
         typStockTransactions(typStockTransactions.Count - 1) = New cls_WMS_StockTransaction

         With typStockTransactions(typStockTransactions.Count - 1)

           .PrincipalID = typPackage.PrincipalID
           .ProductID = typLine.ProductID
           .WarehouseID = typPackage.WarehouseID
           .BinLocationID = typPackage.BinLocationID

           .Serial_Batch = typLine.SerialBatch
           .GradeID = typLine.GradeID
           .UseByDate = typLine.UseByDate
           .MfgDate = typLine.MfgDate

           ' The line quantity is negated to take stock off. A line of 12 posts -12, and
           ' TransactionQty copies that same value.
           .Qty = typLine.Quantity * -1
           .TransactionDate = Now

           .DocumentDate = Now
           .TransactionType = StockTransType.PALLETADJUST
           .UserID = typConnection.chlHandler.UserID

           .ReasonID = lReasonID
           .UOMID = typProdAltUOM.ID
           .TransactionQty = .Qty
           .Reference = typPackage.PalletNo
           ._ReasonDesc = ""

           .PackageID = typPackage.ID

         End With

       End If

     Next

     ' If no line had a product, the user is told and nothing is written.
     If typStockTransactions.Count < 1 Then
       typConnection.chlHandler.MLMsg_Handler("frmCancelPackage_2", MsgBoxStyle.Exclamation)
       Exit Function
     End If

     'BEGIN TRANSACTION
     bOK = typConnection.dbcConnector.BeginTransaction

     If bOK = False Then Exit Function

     ' Each step runs inside the transaction opened above (each call gets True for that), and
     ' later steps run only while all earlier ones succeed.
     If bOK = True Then bOK = clsPackageNumber.UpdatePackageNumberStatus(typPackage.PackageNumberID, ePackageNumberStatus.Cancelled, typConnection, True)

     'Update flags (within tran)
     If bOK = True Then bOK = clsPackage.UpdatePackageIsDespatched(typPackage.ID, True, typConnection, True)

     'POST STOCK
     If bOK = True Then bOK = clsStockAdjustment.SaveStockAdjustment(typStockTransactions, typConnection, False, Nothing, "", True, True)

     'CLEAR all Child Flags (250211)
     If bOK = True Then bOK = ClearChildFlags(typPackage, typConnection)

     If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction

     If bOK = False Then
       typConnection.dbcConnector.RollbackTransaction()
       If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       End If
     End If

     bReturnValue = bOK

   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
     Exit Function

   End Try

   Return bReturnValue

 End Function

 ''' <summary>
 ''' Sets IsChildPackage to 0 on every package referenced by a line's ChildPackageID, one UPDATE per
 ''' child, skipping lines whose ChildPackageID is 0 or below. It writes through ExecTransaction, so
 ''' it must run inside an open transaction, as in CancelPackage.
 ''' </summary>
 Private Shared Function ClearChildFlags(typPackage As cls_WMS_Package, typConnection As clsConnectionVars) As Boolean

   ClearChildFlags = True

   Try

     Dim sSQL As String = ""

     For Each typPackageLine As cls_WMS_PackageLine In typPackage.PackageLines

       If typPackageLine.ChildPackageID > 0 Then

         sSQL = "UPDATE WMS_Package SET IsChildPackage = " & 0 & " WHERE ID = " & typPackageLine.ChildPackageID
         ' Holds False once an update fails, and stays True when no line points to a child
         ' package. Runs inside the caller's transaction through ExecTransaction.
         ClearChildFlags = typConnection.dbcConnector.ExecTransaction(sSQL)

         If Not ClearChildFlags Then Exit For

       End If

     Next

   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

 End Function

 ''' <summary>
 ''' Sums Quantity over all lines of the package and hands the package type back through the ByRef
 ''' argument. For example, lines of 10 and 5.5 give 15.5. A package that is not found has no lines
 ''' and returns 0. An exception also returns 0.
 ''' </summary>
 Public Shared Function GetPackageLineTotalItemQuantity(lPackageID As Long, typConnection As clsConnectionVars, Optional ByRef lPackageTypeID As Long = Nothing) As Decimal

   GetPackageLineTotalItemQuantity = 0

   Try

     Dim decTotalProdQty As Decimal = 0

     Dim typPackage As cls_WMS_Package = GetWMS_Package(typConnection, lPackageID, False, True)

     With typPackage
       For i As Integer = 0 To .PackageLines.Count - 1
         decTotalProdQty += .PackageLines(i).Quantity
       Next
       lPackageTypeID = typPackage.PackageTypeID
     End With

     Return decTotalProdQty

   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
     Return 0


   End Try

 End Function

 ''' <summary>
 ''' Splits one package in two and returns the new package's ID, or 0 on any failure. The original
 ''' keeps decNewQtyForThisPallet, and the new package takes the rest on a single line cloned from
 ''' the first line. Example: lines of 30 and 20 (total 50) with 35 to keep give a new line of 15,
 ''' and the original becomes 30 and 5. The new package number comes from the same prefix as the
 ''' original's number, with lPackageTypeID passed to the lookup.
 ''' </summary>
 Public Shared Function SplitPackage(lPackageID As Long, decNewQtyForThisPallet As Decimal, bWithinTxn As Boolean, typConnection As clsConnectionVars, Optional lPackageTypeID As Long = 0) As Long

   SplitPackage = 0
   Dim bTxnStarted As Boolean = False

   Try

     Dim bOK As Boolean

     Dim typOrigPackage As cls_WMS_Package = GetWMS_Package(typConnection, lPackageID, True, True)


     ' The free package number is chosen before any transaction opens. Only the status change
     ' below runs inside it.
     Dim typNewPalletNumber As cls_WMS_PackageNumber = clsPackageNumber.GetNextAvailablePackageNumber(clsPackageNumber.GetWMS_PackageNumber(typOrigPackage.PackageNumberID, typConnection, False).PrefixID, typConnection, lPackageTypeID)
     ' Without a free number the user is told and 0 is returned before a transaction opens.
     If typNewPalletNumber.ID < 1 Then
       typConnection.chlHandler.MLMsg_Handler("clsPackage_3", MsgBoxStyle.Exclamation)
       Exit Function
     End If

     'Populate a new WMS_Pacakge object
     Dim typNewPackage As cls_WMS_Package

     'OPEN a Tran
     If bWithinTxn = False Then
       bTxnStarted = typConnection.dbcConnector.BeginTransaction
       If bTxnStarted = False Then Exit Function
     End If

     'Update the WMS_PackageNumber
     bOK = clsPackageNumber.UpdatePackageNumberStatus(typNewPalletNumber.ID, ePackageNumberStatus.Used, typConnection, True)


     'Update the original Package 
     'Quantity becomes origQuantity - dec in params
     '------------------------------------------------
     If bOK = True Then

       'Get the total qty on the package dec var (Sum all package lines)
       Dim decOrigPackageTotalQuantity As Decimal
       With typOrigPackage
         decOrigPackageTotalQuantity = 0

         ' Totals the original's lines and stamps the header bin onto each line before the
         ' remainder is worked out.
         For i As Integer = 0 To .PackageLines.Count - 1
           decOrigPackageTotalQuantity += .PackageLines(i).Quantity

           typOrigPackage.PackageLines(i)._BinLocationID = typOrigPackage.BinLocationID

         Next
       End With

       'Repopulate a new Package Object with ALL details the same as for the original but the Pallet Number and unique lines
       typNewPackage = clsPackage.GetSplitPackage_NewPackage(typOrigPackage, typNewPalletNumber, decOrigPackageTotalQuantity - decNewQtyForThisPallet, typConnection)

       ' Walks the original's lines and draws down the quantity to keep. A line at least as large
       ' as what is left is cut to that amount and ends the walk; a smaller line keeps its
       ' quantity and reduces what is left.
       With typOrigPackage

         For i As Integer = 0 To .PackageLines.Count - 1

           With .PackageLines(i)

             If .Quantity >= decNewQtyForThisPallet Then
               .Quantity = decNewQtyForThisPallet
               decNewQtyForThisPallet = 0
             Else
               decNewQtyForThisPallet -= .Quantity
             End If

             ._PrevPackageID = 0

           End With

           If decNewQtyForThisPallet <= 0 Then Exit For

         Next

       End With

       ' The original is updated inside the open transaction with today as the adjustment date. No
       ' removed-lines list is passed, so no removed-stock transactions are raised.
       bOK = UpdateWMS_Package(typOrigPackage, True, typConnection, Today)     'adjustdate used

     End If

     'Insert the new WMS_Package Object
     '------------------------------------------------
     If bOK = True Then
       ' The insert runs inside the transaction, and Identity is read straight afterwards, before
       ' any other statement can change it.
       If InsertWMS_Package(typNewPackage, typConnection, True) Then

         'Get the new ID
         typNewPackage.ID = typConnection.dbcConnector.Identity()

         bOK = typNewPackage.ID > 0

         'Insert the new WMS_PackageLines
         '------------------------------------------------
         If bOK = True Then bOK = clsPackageLine.SavePackageLines(typNewPackage, Today, typConnection)

         'Update the WMS_PackageNumber
         If bOK = True Then bOK = clsPackageNumber.UpdatePackageIDField(typNewPalletNumber.ID, typNewPackage.ID, typConnection, True)

         ' The new ID is returned only after the header, lines and package-number link were all
         ' written.
         If bOK = True Then SplitPackage = typNewPackage.ID

       End If
     End If

     ' Inside a caller's transaction the ID is returned without a commit, and the caller can still
     ' roll it back.
     If bWithinTxn = False Then
       If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction
       If bOK = False Then
         typConnection.dbcConnector.RollbackTransaction()
         SplitPackage = 0
       End If
     End If

     bTxnStarted = False

   Catch eError As Exception
     'ROLLBACK Tran
     If bWithinTxn = False Then
       ' Rolls back only a transaction this method opened.
       If bTxnStarted = True Then typConnection.dbcConnector.RollbackTransaction()
     End If
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

 End Function

 ''' <summary>
 ''' Splits a package whose lines the caller has already prepared. Each line's Quantity is what the
 ''' original keeps, and its _NewPackageQuantity is what moves to the new package. Zero-quantity
 ''' lines are dropped from each side, the original is updated, and the new package is inserted with
 ''' its lines and linked to a fresh package number. Then pallet labels are queued for both
 ''' packages. Returns True only when a new package ID was produced.
 ''' </summary>
 Public Shared Function SplitPackageMultiLine(typPackage As cls_WMS_Package, decNewQtyForThisPallet As Decimal, iNumPalletLabels As Integer, bWithinTxn As Boolean, typConnection As clsConnectionVars, lPrinterAreaID As Long) As Boolean

   Dim lNewPackageID As Long = 0
   Dim bTxnStarted As Boolean = False

   Try

     Dim bOK As Boolean
     Dim typNewPackage As cls_WMS_Package

     Dim lstPackageLinesToRemove As New List(Of cls_WMS_PackageLine)
     ' The free number is looked up for the package's own type and the prefix of its current
     ' number.
     Dim typNewPalletNumber As cls_WMS_PackageNumber = clsPackageNumber.GetNextAvailablePackageNumber(clsPackageNumber.GetWMS_PackageNumber(typPackage.PackageNumberID, typConnection, False).PrefixID, typConnection, typPackage.PackageTypeID)

     'Populate a new WMS_Pacakge object
     Dim lstNewPackages As New List(Of cls_WMS_Package)

     If typNewPalletNumber.ID < 1 Then
       typConnection.chlHandler.MLMsg_Handler("clsPackage_3", MsgBoxStyle.Exclamation)
       Exit Function
     End If

     'OPEN a Tran
     If bWithinTxn = False Then
       bTxnStarted = typConnection.dbcConnector.BeginTransaction
       If bTxnStarted = False Then Exit Function
     End If

     'Update the WMS_PackageNumber
     bOK = clsPackageNumber.UpdatePackageNumberStatus(typNewPalletNumber.ID, ePackageNumberStatus.Used, typConnection, True)

     If bOK = True Then

       'Get the total qty on the old package dec var (Sum all package lines)
       Dim decOrigPackageTotalQuantity As Decimal
       With typPackage
         decOrigPackageTotalQuantity = 0

         For i As Integer = 0 To .PackageLines.Count - 1
           decOrigPackageTotalQuantity += .PackageLines(i).Quantity

           typPackage.PackageLines(i)._BinLocationID = typPackage.BinLocationID

         Next
       End With


       'Repopulate a new Package Object with ALL details the same as for the original but the Pallet Number and unique lines
       typNewPackage = clsPackage.GetSplitPackage_NewPackageMultiLine(typPackage, typNewPalletNumber, decOrigPackageTotalQuantity - decNewQtyForThisPallet, typConnection)

       'Update the KEPT part of pallet with new quantities here
       With typNewPackage

         ' New-side lines take their _NewPackageQuantity and lose their PackageID, so they are no
         ' longer tied to the original header when saved under the new one.
         For i As Integer = 0 To .PackageLines.Count - 1

           .PackageLines(i).Quantity = typNewPackage.PackageLines(i)._NewPackageQuantity

           .PackageLines(i).PackageID = 0

           ' Zero lines are gathered first and removed after the loop, because removing inside an
           ' indexed loop would shift the later lines.
           If .PackageLines(i).Quantity = 0 Then

             lstPackageLinesToRemove.Add(typNewPackage.PackageLines(i))

           End If

         Next

       End With


       'remove the zero qty lines
       For i As Integer = 0 To lstPackageLinesToRemove.Count - 1
         ' Remove matches by object reference, so exactly the collected lines are dropped.
         typNewPackage.PackageLines.Remove(lstPackageLinesToRemove(i))
       Next

       ' The list is emptied so it can gather the original's zero lines next.
       lstPackageLinesToRemove.Clear()

       'Update the original Package
       With typPackage
         For i As Integer = 0 To .PackageLines.Count - 1

           ' Original lines with a quantity of 0 are taken out of the object before
           ' UpdateWMS_Package saves its lines.
           If typPackage.PackageLines(i).Quantity = 0 Then
             'remove to avoid the update of original package
             lstPackageLinesToRemove.Add(typPackage.PackageLines(i))
           End If

         Next

       End With

       For i As Integer = 0 To lstPackageLinesToRemove.Count - 1
         typPackage.PackageLines.Remove(lstPackageLinesToRemove(i))
       Next


       'Update the existing package, though the new package is at the far side of the transaction creation anyway, we just re-assign a new barcode and make no stock changes on this one
       bOK = UpdateWMS_Package(typPackage, True, typConnection, Today)     'adjustdate used

     End If

     'Insert the new WMS_Package Object(s)
     '------------------------------------------------
     If bOK = True Then

       ' Same insert, Identity read and package-number link as SplitPackage, inside the
       ' transaction opened above.
       If InsertWMS_Package(typNewPackage, typConnection, True) Then

         'Get the new ID
         typNewPackage.ID = typConnection.dbcConnector.Identity()

         bOK = typNewPackage.ID > 0

         'Insert the new WMS_PackageLines
         If bOK = True Then bOK = clsPackageLine.SavePackageLines(typNewPackage, Today, typConnection)

         'Update the WMS_PackageNumber
         If bOK = True Then bOK = clsPackageNumber.UpdatePackageIDField(typNewPalletNumber.ID, typNewPackage.ID, typConnection, True)

         If bOK = True Then lNewPackageID = typNewPackage.ID

       End If

     End If

     'Print the Pallet Label(s)
     If bOK Then

       ' Each pass queues two pallet-label requests, one for the original and one for the new
       ' package, and sends both in one ExecSQL call. For example, iNumPalletLabels of 2 queues
       ' four requests; 0 or less queues none.
       For i As Integer = 0 To iNumPalletLabels - 1

         Dim strConn As New System.Text.StringBuilder

         Dim typPrintRequest As New cls_PrintRequest
         typPrintRequest.DocumentType = EnumPrintRequestDocumentType.PalletLabel
         typPrintRequest.DocumentID = typPackage.ID
         typPrintRequest.PrinterAreaID = lPrinterAreaID
         typPrintRequest.UserID = typConnection.chlHandler.UserID

         strConn.AppendLine(clsPrintRequest.GetSQL_Insert_PrintRequest(typPrintRequest, typConnection))

         Dim typPackageNumber As New cls_PrintRequest
         typPackageNumber.DocumentType = EnumPrintRequestDocumentType.PalletLabel
         typPackageNumber.DocumentID = typNewPackage.ID
         typPackageNumber.PrinterAreaID = lPrinterAreaID
         typPackageNumber.UserID = typConnection.chlHandler.UserID

         strConn.AppendLine(clsPrintRequest.GetSQL_Insert_PrintRequest(typPackageNumber, typConnection))

         bOK = typConnection.dbcConnector.ExecSQL(strConn.ToString)

         If Not bOK Then Exit For

       Next

     End If

     If bWithinTxn = False Then
       If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction
       If bOK = False Then typConnection.dbcConnector.RollbackTransaction()
     End If

     ' Any failure, including a failed print request, makes the method report no new package.
     If bOK = False Then lNewPackageID = 0

     bTxnStarted = False

   Catch eError As Exception

     'ROLLBACK Tran
     If bWithinTxn = False Then
       If bTxnStarted = True Then typConnection.dbcConnector.RollbackTransaction()
     End If
     lNewPackageID = 0
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

   Return lNewPackageID <> 0

 End Function

 ''' <summary>
 ''' Builds the new half of a single-line split. It clones the original, clears the ID and status
 ''' flags, takes the package number, pallet number, barcode and package type from the new number
 ''' record, records the current user, and sets NotForStorageFlag. It keeps only the first line,
 ''' with cleared IDs and the remainder quantity. With no lines, or after an exception, the blank
 ''' package created first is returned instead of the clone.
 ''' </summary>
 Private Shared Function GetSplitPackage_NewPackage(typOriginalPackage As cls_WMS_Package, typNewPackageNumber As cls_WMS_PackageNumber, decNewProductQty As Decimal, typConnection As clsConnectionVars) As cls_WMS_Package


   GetSplitPackage_NewPackage = New cls_WMS_Package

   'CloneMe vs Clone
   'Clone = Create new Property Vars of values, no ID
   'CloneMe = Create new Property Vars of values, same ID

   Try

     Dim typNewPackage As cls_WMS_Package = typOriginalPackage.Clone(typConnection)

     With typNewPackage

       'Clone all values except:

       'ID
       .ID = Nothing

       'BUT
       .InStocktake = DBConnector.YesNoType.No
       .IsPrinted = DBConnector.YesNoType.No
       .IsDespatched = DBConnector.YesNoType.No
       .IsReserved = DBConnector.YesNoType.No
       .InStocktake = DBConnector.YesNoType.No

       'New Values
       .PackageNumberID = typNewPackageNumber.ID
       .PalletNo = typNewPackageNumber.PackageNumber
       .Barcode = typNewPackageNumber.BarCode
       ' The package type follows the new number record, which need not match the original's.
       .PackageTypeID = typNewPackageNumber.PackageTypeID
       .EnteredByID = typConnection.chlHandler.UserID

       .NotForStorageFlag = DBConnector.YesNoType.Yes

       'Remove split-pack flag from prev package SINGE line
       'We want to remove all lines except the first to prevent extra unavailable storage space
       If .PackageLines.Count < 1 Then Exit Function

       ' Removes index 1 until one line is left. Four lines need three removals.
       While .PackageLines.Count > 1
         .PackageLines.RemoveAt(1)
       End While

       'LineQuantity = decNewProductQty 
       With .PackageLines.Item(0)
         ' The kept line loses its own ID and its package ID, so it is saved as a new line of the
         ' new package.
         .ID = Nothing
         .PackageID = Nothing
         .Quantity = decNewProductQty
       End With

     End With

     GetSplitPackage_NewPackage = typNewPackage


   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

 End Function

 ''' <summary>
 ''' Builds the new half of a multi-line split. The header is cloned and adjusted the same way as in
 ''' GetSplitPackage_NewPackage, but all lines are kept as they are and SplitPackageMultiLine sets
 ''' their quantities. The clone is returned only when it has at least one line; otherwise the blank
 ''' package created first is returned.
 ''' </summary>
 Private Shared Function GetSplitPackage_NewPackageMultiLine(typOriginalPackage As cls_WMS_Package, typNewPackageNumber As cls_WMS_PackageNumber, decNewProductQty As Decimal, typConnection As clsConnectionVars) As cls_WMS_Package


   GetSplitPackage_NewPackageMultiLine = New cls_WMS_Package

   'CloneMe vs Clone
   'Clone = Create new Property Vars of values, no ID
   'CloneMe = Create new Property Vars of values, same ID

   Try

     Dim typNewPackage As cls_WMS_Package = typOriginalPackage.Clone(typConnection)

     With typNewPackage

       'Clone all values except:

       'ID
       .ID = Nothing

       'BUT
       .InStocktake = DBConnector.YesNoType.No
       .IsPrinted = DBConnector.YesNoType.No
       .IsDespatched = DBConnector.YesNoType.No
       .IsReserved = DBConnector.YesNoType.No
       .InStocktake = DBConnector.YesNoType.No

       'New Values
       .PackageNumberID = typNewPackageNumber.ID
       .PalletNo = typNewPackageNumber.PackageNumber
       .Barcode = typNewPackageNumber.BarCode
       .PackageTypeID = typNewPackageNumber.PackageTypeID
       .EnteredByID = typConnection.chlHandler.UserID

       If .PackageLines.Count >= 1 Then

         .NotForStorageFlag = DBConnector.YesNoType.Yes

         Return typNewPackage

       End If


     End With


   Catch eError As Exception
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)

   End Try

 End Function


 ''' <summary>
 ''' Puts stock back onto a package whose lines have been zeroed. It posts a PALLETADJUST
 ''' transaction for each line's OrigQuantity, updates stock levels, then moves OrigQuantity back
 ''' into Quantity and sets OrigQuantity to 0, all in one transaction. It refuses packages that are
 ''' in stocktake, reserved, despatched, without lines, or whose first line still holds stock. Every
 ''' refusal returns False.
 ''' </summary>
 Public Shared Function RestorePackageStock(lPackageID As Long, typConnection As clsConnectionVars) As Boolean

   'remove all stock off pallet (
   '- free stock only ...and restore - set OrigQty to zero)


   Try

     Dim typStockTransactions As New List(Of cls_WMS_StockTransaction)


     Dim typStockTransaction As cls_WMS_StockTransaction

     Dim bOK As Boolean
     Dim lReasonID As Long
     Dim lProductID As Long
     Dim lProductUOMID As Long

     Dim sSQL As String = ""

     'Get Reason
     Dim clsPkgDefVal As New clsDefaultValueVar(typConnection, "PACKAGE")
     ' The reason is the default value of RESTORE_STOCK_REASON. Val makes a missing value 0.
     lReasonID = Val(clsPkgDefVal.GetValue("RESTORE_STOCK_REASON", clsDefaultValueVar.EnumReturnValue.DefaultValue))

     'Populate the Package object
     Dim typPackage As cls_WMS_Package = GetWMS_Package(typConnection, lPackageID, False, True)

     'Validate
     If typPackage.InStocktake = DBConnector.YesNoType.Yes Then
       typConnection.chlHandler.MLMsg_Handler("clsPackage_4", MsgBoxStyle.Exclamation, typPackage.PalletNo)
       Exit Function
     End If

     'Validate
     If typPackage.IsReserved = DBConnector.YesNoType.Yes Then
       typConnection.chlHandler.MLMsg_Handler("clsPackage_5", MsgBoxStyle.Exclamation, typPackage.PalletNo)
       Exit Function
     End If

     'Validate
     If typPackage.IsDespatched = DBConnector.YesNoType.Yes Then
       typConnection.chlHandler.MLMsg_Handler("clsPackage_6", MsgBoxStyle.Exclamation, typPackage.PalletNo)
       Exit Function
     End If

     'Validate
     If typPackage.PackageLines.Count > 0 Then
       ' Only the first line is tested for a positive quantity.
       If typPackage.PackageLines(0).Quantity > 0 Then
         typConnection.chlHandler.MLMsg_Handler("clsPackage_7", MsgBoxStyle.Exclamation, typPackage.PalletNo)
         Exit Function
       End If
     End If

     'Validate
     If typPackage.PackageLines.Count = 0 Then
       typConnection.chlHandler.MLMsg_Handler("clsPackage_8", MsgBoxStyle.Exclamation, typPackage.PalletNo)
       Exit Function
     End If

     'Loop through lines
     '----------------------
     '1. Raise the Stock Txn (-ve Orig Qty).


     For i As Integer = 0 To typPackage.PackageLines.Count - 1

       typStockTransaction = New cls_WMS_StockTransaction

       With typPackage.PackageLines(i)

         'get the altUOMID for SOH_UOMID
         If lProductID <> .ProductID Then
           lProductID = .ProductID
           lProductUOMID = clsProdAltUOM.GetProductSOH_UOMID(typConnection, .ProductID)
         End If

         typStockTransaction.WarehouseID = typPackage.WarehouseID
         typStockTransaction.PrincipalID = typPackage.PrincipalID
         typStockTransaction.BinLocationID = typPackage.BinLocationID
         typStockTransaction.ProductID = .ProductID
         typStockTransaction.GradeID = .GradeID
         ' OrigQuantity is posted as it is, so a line with OrigQuantity 8 adds 8 units.
         typStockTransaction.Qty = .OrigQuantity
         typStockTransaction.TransactionDate = Now
         typStockTransaction.TransactionType = StockTransType.PALLETADJUST
         typStockTransaction.UserID = typConnection.chlHandler.UserID
         typStockTransaction.ReasonID = lReasonID
         typStockTransaction.UOMID = lProductUOMID
         typStockTransaction.TransactionQty = .OrigQuantity
         typStockTransaction.DocumentDate = Today
         typStockTransaction.Serial_Batch = .SerialBatch
         typStockTransaction.UseByDate = .UseByDate
         typStockTransaction.MfgDate = .MfgDate
         typStockTransaction.Reference = typPackage.PalletNo
         typStockTransaction.PackageID = typPackage.ID
         typStockTransactions.Add(typStockTransaction)

       End With

     Next

     'Save to DB
     '-------------------------------------------------------
     bOK = typConnection.dbcConnector.BeginTransaction

     ' Order inside the transaction: transactions first, then stock levels from the same list,
     ' then the line quantities. Each step runs only while the earlier ones succeeded.
     If bOK = True Then bOK = clsStockTransaction.InsertStockTransactions(typStockTransactions, typConnection)

     'Update WMS_ProductWarehouseBin
     If bOK = True Then bOK = clsProductWarehouseBatchBin.UpdateStockLevels(typStockTransactions, typConnection, False, False)

     'Update the package lines record - set OrigQty to zero
     If bOK = True Then
       ' Applies to every line of the package. A line with Quantity 0 and OrigQuantity 8 becomes
       ' Quantity 8 and OrigQuantity 0.
       sSQL = "UPDATE WMS_PackageLine SET Quantity = OrigQuantity, OrigQuantity = 0 WHERE PackageID = " & typPackage.ID
       bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
     End If

     If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction

     If bOK = False Then
       typConnection.dbcConnector.RollbackTransaction()
       If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       End If
     End If

     Return bOK

   Catch eError As Exception
     typConnection.dbcConnector.RollbackTransaction()
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
     Return False

   End Try

 End Function

 ''' <summary>
 ''' Undoes a despatch. It refuses packages that are not despatched or have no lines. For each line
 ''' with stock it posts a positive REVERSEDESPATCH transaction, updates stock levels, restores
 ''' zeroed line quantities from OrigQuantity, and clears the despatch flag, user and date, all in
 ''' one transaction.
 ''' </summary>
 Public Shared Function ReverseDespatch(lPackageID As Long, typConnection As clsConnectionVars) As Boolean

   Try

     Dim typStockTransactions As New List(Of cls_WMS_StockTransaction)

     Dim typStockTransaction As cls_WMS_StockTransaction

     Dim bOK As Boolean
     Dim lProductID As Long
     Dim lProductUOMID As Long

     Dim sSQL As String = ""

     'Populate the Package object
     Dim typPackage As cls_WMS_Package = GetWMS_Package(typConnection, lPackageID, False, True)

     'Validate
     If typPackage.IsDespatched <> DBConnector.YesNoType.Yes Then
       typConnection.chlHandler.MLMsg_Handler("clsPackage_9", MsgBoxStyle.Exclamation, typPackage.PalletNo)
       Exit Function
     End If

     'Validate
     If typPackage.PackageLines.Count = 0 Then

       typConnection.chlHandler.MLMsg_Handler("clsPackage_10", MsgBoxStyle.Exclamation, typPackage.PalletNo)
       Exit Function

     End If

     ' This changes only the object in memory. The database flag is cleared by the UPDATE near the
     ' end.
     typPackage.IsDespatched = DBConnector.YesNoType.No

     'Loop through lines
     '----------------------
     '1. Raise the Stock Txn (-ve Orig Qty).
     For i As Integer = 0 To typPackage.PackageLines.Count - 1

       typStockTransaction = New cls_WMS_StockTransaction


       With typPackage.PackageLines(i)

         'get the altUOMID for SOH_UOMID
         If lProductID <> .ProductID Then
           lProductID = .ProductID
           lProductUOMID = clsProdAltUOM.GetProductSOH_UOMID(typConnection, .ProductID)
         End If

         ' A zeroed line takes its OrigQuantity. Quantity 0 with OrigQuantity 6 posts 6; when both
         ' are 0 the line is skipped.
         If .Quantity = 0 Then .Quantity = .OrigQuantity

         If .Quantity = 0 Then Continue For

         typStockTransaction.WarehouseID = typPackage.WarehouseID
         typStockTransaction.PrincipalID = typPackage.PrincipalID
         typStockTransaction.BinLocationID = typPackage.BinLocationID
         typStockTransaction.ProductID = .ProductID
         typStockTransaction.GradeID = .GradeID
         typStockTransaction.Qty = .Quantity
         typStockTransaction.TransactionDate = Now
         ' No ReasonID is set here, unlike in RestorePackageStock.
         typStockTransaction.TransactionType = StockTransType.REVERSEDESPATCH
         typStockTransaction.UserID = typConnection.chlHandler.UserID
         typStockTransaction.UOMID = lProductUOMID
         typStockTransaction.TransactionQty = .Quantity
         typStockTransaction.DocumentDate = Today
         typStockTransaction.Serial_Batch = .SerialBatch
         typStockTransaction.UseByDate = .UseByDate
         typStockTransaction.MfgDate = .MfgDate
         typStockTransaction.Reference = typPackage.PalletNo
         typStockTransaction.PackageID = typPackage.ID

         typStockTransactions.Add(typStockTransaction)

       End With

     Next

     'Validate
     If typStockTransactions.Count = 0 Then

       ' All lines being empty gives the same message as having no lines, and nothing is written.
       typConnection.chlHandler.MLMsg_Handler("clsPackage_10", MsgBoxStyle.Exclamation, typPackage.PalletNo)
       Exit Function

     End If

     'Save to DB
     '-------------------------------------------------------
     bOK = typConnection.dbcConnector.BeginTransaction()

     'Insert StockTransaction lines (+ve)
     If bOK = True Then bOK = clsStockTransaction.InsertStockTransactions(typStockTransactions, typConnection)

     'Update WMS_ProductWarehouseBin
     If bOK = True Then bOK = clsProductWarehouseBatchBin.UpdateStockLevels(typStockTransactions, typConnection, False, False)

     'Update the package lines record - set OrigQty to zero
     If bOK = True Then

       sSQL = "UPDATE WMS_PackageLine SET Quantity = OrigQuantity, OrigQuantity = 0 WHERE PackageID = " & typPackage.ID

       ' Restricts the restore to the same lines the loop took from OrigQuantity, so lines that
       ' still held a quantity keep it.
       sSQL += " AND Quantity = 0 AND OrigQuantity <> 0 "

       bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

     End If

     If bOK = True Then

       ' Resets the despatch user to 0 and the date to NULL, undoing what
       ' GetSQL_UpdatePackageIsDespatched stamps on despatch.
       sSQL = "UPDATE WMS_Package SET IsDespatched = " & DBConnector.YesNoType.No & ", DespatchedByID = 0, DateDespatched = NULL WHERE ID = " & typPackage.ID

       bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

     End If

     If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction

     If bOK = False Then
       typConnection.dbcConnector.RollbackTransaction()
       If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
       End If
     End If

     Return bOK

   Catch eError As Exception
     typConnection.dbcConnector.RollbackTransaction()
     typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eError, MsgBoxStyle.Critical)
     Return False

   End Try

 End Function

#End Region

End Class
