' Handles the completion side of a batch card: posting completed quantities onto pallet packages,
' taking lines off pallets, building serial batch strings, reversing a completion, checking
' stocktake state and reconciling scheduled quantities. SaveAnyPalletLoads is the main path. It
' first strips lines whose pallet changed through RemoveLineFromPallet, then builds or updates one
' package per distinct package number. New packages are queued for a single SavePackages call, and
' their IDs are written back to the completion lines afterwards. Failures are reported through the
' connection's handler and signalled by a False return rather than an exception, and
' ReverseCompletion runs its updates inside one transaction that it commits or rolls back itself.
Imports CommonLibrary
Imports DBConnector


Partial Public Class clsBatchCard
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Returns True without touching anything for a split batch card, a card with no completion
    ''' lines, or when no new package has to be created. Otherwise it returns the result of the last
    ''' save step. Any reserved, despatched or in-stocktake pallet stops the method with False after
    ''' a message naming the pallet.
    ''' </summary>
    Public Shared Function SaveAnyPalletLoads(ByVal typBatchCard As cls_FML_BatchCard, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean

        Try
            Dim typPackages As New List(Of cls_WMS_Package)
            Dim alPackages As New List(Of Long)
            ' lPrincID keeps the value -1 for the whole call; it is passed to the
            ' product-warehouse lookup and stamped on every package built below.
            Dim lPrincID As Long = -1
            Dim lBinLocationID As Long
            Dim typWarehouse As cls_WMS_Warehouse = Nothing
            Dim bChkUpdate As Boolean
            Dim typPackage As New cls_WMS_Package
            Dim typPackageNo As cls_WMS_PackageNumber
            Dim typCompl As New cls_FML_BatchCardCompletion
            Dim clsDefVar As clsDefaultValueVar = Nothing
            Dim typProd As cls_Product
            Dim strSQL As String = ""

            'Check if this Batch Card is a split, and if it is, exit
            If typBatchCard.ParentBatchCardID > 0 Then
                'Split - Exit. The pallet loads will either be cloned or ignored on the SavePallets Screen
                Return True
            End If

            'Exit if no completions have been generated
            If typBatchCard.CompletionLines.Count = 0 Then Return True

            ' typWarehouse is declared Nothing just above, so this block runs on each call. The
            ' bin is the product's own bin in the warehouse when SingleBinProduct is 1, otherwise
            ' the warehouse's finished-goods bin, and that one bin is used for every package and
            ' package line written below.
            If typWarehouse Is Nothing Then
                'get the warehouse settings
                typWarehouse = clsWarehouse.GetWarehouse(typConnection, typBatchCard.WarehouseID, True, False)
                If typWarehouse.SingleBinProduct = 1 Then
                    lBinLocationID = clsProductWarehouse.GetWMS_ProdWH(typBatchCard.WarehouseID, lPrincID, typBatchCard.ProductID, typConnection).BinLocationID
                Else
                    lBinLocationID = typWarehouse.FGBinLocationID
                End If
            End If

            typProd = clsProduct.GetProduct(typConnection, typBatchCard.ProductID, False, True)

            ' The traceability rule is read from the first completion line only and then applied
            ' to all lines; index 0 exists because of the Count = 0 exit above.
            Dim typTraceRule As cls_ProductTraceability = clsProductTraceability.GetProductTraceabilityRule(typBatchCard.CompletionLines(0)._TraceabilityID, typConnection)

            'Firstly, go through all the lines and remove any lines from pallets if they have changed.
            For lPtr As Integer = 0 To typBatchCard.CompletionLines.Count - 1
                With typBatchCard.CompletionLines(lPtr)
                    ' Only lines with a quantity whose current package number differs from a
                    ' non-zero original are taken off their old pallet. Lines never palletised
                    ' (original 0) or unchanged are skipped. Doing all removals before any adds
                    ' means the old pallet is reduced before the quantity lands on its new one.
                    If (.ActualQty > 0) And (.PackageNumberID <> ._OrigPackageNumberID) And (._OrigPackageNumberID > 0) Then
                        'We must delete the current pallet load line first
                        bSuccess = RemoveLineFromPallet(typBatchCard, typBatchCard.CompletionLines(lPtr), typTraceRule, typConnection)
                        If bSuccess = False Then
                            'Failed
                            Return False
                        End If
                    End If
                End With
            Next lPtr

            'First, add all the lines to pallets
            For lPtr As Integer = 0 To (typBatchCard.CompletionLines.Count) - 1
                'Set a flag to see if we have already added the line
                bChkUpdate = False

                'Create a Pack Number Object
                typPackage = New cls_WMS_Package

                'Check if the package has been processed
                If (typBatchCard.CompletionLines(lPtr).PackageNumberID > 0) AndAlso (alPackages.Contains(typBatchCard.CompletionLines(lPtr).PackageNumberID) = True) Then
                    ' alPackages holds the package numbers already built in this call. Because the
                    ' inner loop below gathers every line that shares a package number, a later
                    ' line with the same number must not build a second package.
                    bChkUpdate = True
                End If

                ' Example: lines A and B both carry PackageNumberID 500 with original 0. At A, 500
                ' is not yet in alPackages, so one package is built holding both A and B. At B,
                ' bChkUpdate is True, so B skips this branch and is only looked at by the
                ' grade-change branch below.
                If (typBatchCard.CompletionLines(lPtr).PackageNumberID > 0) And (typBatchCard.CompletionLines(lPtr).PackageNumberID <> typBatchCard.CompletionLines(lPtr)._OrigPackageNumberID) And (bChkUpdate = False) Then
                    'Do not change this line to take the value from the _OrigPackageNumberID - There is a little app consequence in doing this that would confuse a great many users
                    typPackage = clsPackage.GetWMS_Package(typConnection, "WHERE PackageNumberID = " & typBatchCard.CompletionLines(lPtr).PackageNumberID, False, True)

                    'Check it is not reserved / Despatched
                    If typPackage.IsReserved = DBConnector.YesNoType.Yes Or typPackage.IsDespatched = YesNoType.Yes Then
                        ' The whole save stops on the first reserved or despatched pallet; the
                        ' message is given the pallet number to display.
                        typConnection.chlHandler.MLMsg_Handler("clsBatchCard_19", MsgBoxStyle.Exclamation, typPackage.PalletNo)
                        Return False
                    End If

                    ' The package number record supplies the pallet number, barcode and package
                    ' type. Header fields of an existing package are overwritten here, and its
                    ' despatched, printed and reserved flags are reset to No.
                    typPackageNo = clsPackageNumber.GetWMS_PackageNumber(typBatchCard.CompletionLines(lPtr).PackageNumberID, typConnection, False)
                    typPackage.PackageNumberID = typBatchCard.CompletionLines(lPtr).PackageNumberID
                    typPackage.BinLocationID = lBinLocationID
                    typPackage.PrincipalID = lPrincID
                    typPackage.WarehouseID = typBatchCard.WarehouseID
                    typPackage.PalletNo = typPackageNo.PackageNumber
                    typPackage.Barcode = typPackageNo.BarCode
                    typPackage.IsDespatched = YesNoType.No
                    typPackage.IsPrinted = YesNoType.No
                    typPackage.IsReserved = YesNoType.No
                    typPackage.PackageTypeID = typPackageNo.PackageTypeID
                    typPackage.PalletTypeID = 0

                    ' The header product is kept only when the package has none yet or already
                    ' holds the same product. A mixed pallet gets 0; for example, a package
                    ' holding product 7 receiving a line for product 9 ends with ProductID 0.
                    If (typPackage.ProductID = 0) Or (typPackage.ProductID = typBatchCard.CompletionLines(lPtr).ProductID) Then
                        typPackage.ProductID = typBatchCard.CompletionLines(lPtr).ProductID
                    Else
                        typPackage.ProductID = 0
                    End If

                    'set up the pallet lines
                    typCompl = typBatchCard.CompletionLines(lPtr)

                    ' The scan starts at lPtr because any earlier line with this package number
                    ' and a changed pallet would already have built the package and added the
                    ' number to alPackages.
                    For lPtr2 As Integer = lPtr To typBatchCard.CompletionLines.Count - 1
                        ' Only lines moved onto this package are added. Lines already on it from
                        ' an earlier save are left out, so their quantity is not counted twice.
                        If (typCompl.PackageNumberID = typBatchCard.CompletionLines(lPtr2).PackageNumberID) And (typBatchCard.CompletionLines(lPtr2)._OrigPackageNumberID <> typBatchCard.CompletionLines(lPtr2).PackageNumberID) Then
                            Dim typPackageLine As New cls_WMS_PackageLine

                            If typTraceRule.UseByDateEnterable = True Then
                                typPackageLine.UseByDate = typBatchCard.CompletionLines(lPtr2).UseByDate
                            End If
                            ' A Year greater than 1 skips an unset Date, whose default value falls
                            ' in year 1.
                            If (typTraceRule.ManufactureDateEnterable = True) And (typBatchCard.CompletionLines(lPtr2).CompletionDate.Year > 1) Then
                                typPackageLine.MfgDate = typBatchCard.CompletionLines(lPtr2).CompletionDate.Date
                            End If

                            ' The quantity is stored in stock units, ActualQty times _SOHConvQty;
                            ' for example 4 × 12 gives 48. RemoveLineFromPallet subtracts the same
                            ' product.
                            typPackageLine.Quantity = typBatchCard.CompletionLines(lPtr2).ActualQty * typBatchCard.CompletionLines(lPtr2)._SOHConvQty
                            typPackageLine.SerialBatch = typBatchCard.CompletionLines(lPtr2).SerialBatch
                            typPackageLine.ProductID = typBatchCard.CompletionLines(lPtr2).ProductID
                            typPackageLine.GradeID = 0

                            ' An explicit grade on the line wins. Otherwise, when the product
                            ' needs mandatory QA release, a default grade is read from the QA
                            ' defaults: FINISHED_PRODUCT_QAGRADE when the product group's enum
                            ' value is 1, BATCH_QAGRADE otherwise. Any other case leaves the grade
                            ' at 0. The defaults object is created at most once per call.
                            If typBatchCard.CompletionLines(lPtr2).GradeID > 0 Then
                                typPackageLine.GradeID = typBatchCard.CompletionLines(lPtr2).GradeID
                            Else
                                If typProd.MandQARelease = YesNoType.Yes Then
                                    If clsDefVar Is Nothing Then clsDefVar = New clsDefaultValueVar(typConnection, "QA")
                                    If clsParamVar.GetEnum(typConnection, "PRODUCT_GROUP", typProd.ProductGroupID, ManageParameters.ReturnTypes.ID, False) = 1 Then
                                        typPackageLine.GradeID = Val(clsDefVar.GetValue("FINISHED_PRODUCT_QAGRADE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                                    Else
                                        typPackageLine.GradeID = Val(clsDefVar.GetValue("BATCH_QAGRADE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                                    End If
                                End If
                            End If

                            'Set up the Bin ID
                            typPackageLine._BinLocationID = lBinLocationID

                            'Add the package line
                            typPackage.PackageLines.Add(typPackageLine)

                            ' A package loaded from the database already has an ID, so the line
                            ' can be linked now; new packages only get their ID from SavePackages
                            ' and are linked in the final loop.
                            If typPackage.ID > 0 Then
                                'Update the Part Used Line
                                typBatchCard.CompletionLines(lPtr2)._PackageID = typPackage.ID
                            End If
                        End If
                    Next

                    'save the object
                    If bChkUpdate = False Then
                        ' Existing packages are updated straight away, one at a time, and any
                        ' failure ends the method. New ones are queued so they are all created by
                        ' a single SavePackages call. In both cases the number goes into
                        ' alPackages.
                        If typPackage.ID > 0 Then
                            bSuccess = clsPackage.UpdateWMS_Package(typPackage, True, typConnection, Today(), Nothing, Nothing)
                            If bSuccess = False Then Return False
                        Else
                            typPackages.Add(typPackage)
                        End If
                        alPackages.Add(typPackage.PackageNumberID)
                    End If

                ElseIf (typBatchCard.CompletionLines(lPtr).PackageNumberID > 0) And (typBatchCard.CompletionLines(lPtr)._OrigGradeID <> typBatchCard.CompletionLines(lPtr).GradeID) Then
                    ' This branch handles a line that stays on its pallet, or whose package was
                    ' already built this call, but whose grade changed. The pallet is reloaded and
                    ' checked before a single package line is re-graded.
                    typPackage = clsPackage.GetWMS_Package(typConnection, "WHERE PackageNumberID = " & typBatchCard.CompletionLines(lPtr).PackageNumberID, False, True)

                    If typPackage.IsReserved = DBConnector.YesNoType.Yes Or typPackage.IsDespatched = YesNoType.Yes Then
                        typConnection.chlHandler.MLMsg_Handler("clsBatchCard_19", MsgBoxStyle.Exclamation, typPackage.PalletNo)
                        Return False
                    End If

                    ' Unlike the add branch, a grade change is also refused while the pallet is in
                    ' a stocktake.
                    If typPackage.InStocktake = YesNoType.Yes Then
                        typConnection.chlHandler.MLMsg_Handler("clsBatchCard_23", MsgBoxStyle.Exclamation, typPackage.PalletNo)
                        Return False
                    End If

                    For lPtr2 As Integer = 0 To typPackage.PackageLines.Count - 1
                        If (typPackage.PackageLines(lPtr2).ProductID = typBatchCard.CompletionLines(lPtr).ProductID) And (typPackage.PackageLines(lPtr2).SerialBatch = typBatchCard.CompletionLines(lPtr).SerialBatch) Then
                            ' With OrElse, a date that the trace rule does not let users enter is
                            ' not compared at all, so only product, serial batch and the enterable
                            ' dates decide the match.
                            If (typTraceRule.UseByDateEnterable = False) OrElse (typPackage.PackageLines(lPtr2).UseByDate = typBatchCard.CompletionLines(lPtr).UseByDate) Then
                                If (typTraceRule.ManufactureDateEnterable = False) OrElse (typPackage.PackageLines(lPtr2).MfgDate = typBatchCard.CompletionLines(lPtr).CompletionDate.Date) Then
                                    typPackage.PackageLines(lPtr2).GradeID = typBatchCard.CompletionLines(lPtr).GradeID
                                    strSQL = clsPackageLine.GetSQL_Update_WMS_PackageLine(typPackage.PackageLines(lPtr2), typConnection)
                                    bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                                    ' Only the first matching package line is re-graded; a failed
                                    ' update ends the whole method with False.
                                    If bSuccess Then
                                        Exit For
                                    Else
                                        Return False
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next lPtr

            ' With no new packages to create there is nothing left to save, since removals,
            ' updates and grade changes have already been written.
            If typPackages.Count = 0 Then Return True

            'Save the packages and the pallet loads
            bSuccess = clsPackage.SavePackages(typPackages, typBatchCard.ID, ePackageDocType.BatchCard, typConnection, Today(), True)

            ' SavePackages has now assigned IDs to the new packages. Each ID is copied to every
            ' completion line that moved onto that package number, using the same test as the
            ' inner build loop.
            If bSuccess Then
                For lPtr As Integer = 0 To typPackages.Count - 1
                    Dim typPkgNumber As cls_WMS_Package = typPackages(lPtr)

                    For lPtr2 As Integer = 0 To typBatchCard.CompletionLines.Count - 1
                        If (typPkgNumber.PackageNumberID = typBatchCard.CompletionLines(lPtr2).PackageNumberID) And (typBatchCard.CompletionLines(lPtr2)._OrigPackageNumberID <> typBatchCard.CompletionLines(lPtr2).PackageNumberID) Then
                            typBatchCard.CompletionLines(lPtr2)._PackageID = typPkgNumber.ID
                        End If
                    Next
                Next lPtr
            End If
        Catch Ex As Exception
            ' After an exception the method returns whatever bSuccess last held.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds one SQL batch and runs it through a single ExecTransaction call. The batch subtracts
    ''' the completion quantity from the matching line on the line's original pallet and deletes
    ''' that pallet's lines that drop to zero or below. When no lines remain, it detaches the pallet
    ''' from the batch card, reduces the pallet load counts, deletes the load lines and the package,
    ''' and resets the package number. Returns False for a reserved or despatched pallet, a failed
    ''' batch or an exception.
    ''' </summary>
    Private Shared Function RemoveLineFromPallet(ByVal typBatchCard As cls_FML_BatchCard, ByVal typCompletion As cls_FML_BatchCardCompletion, ByVal typTrace As cls_ProductTraceability, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = "", strWhereSQL As String = ""
            ' The lookup uses _OrigPackageNumberID, the pallet the line was saved on before, not
            ' the pallet it has been moved to.
            Dim typPackage As cls_WMS_Package = clsPackage.GetWMS_Package(typConnection, "WHERE PackageNumberID = " & typCompletion._OrigPackageNumberID, False, False)

            If typPackage.IsReserved = DBConnector.YesNoType.Yes Or typPackage.IsDespatched = YesNoType.Yes Then
                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_19", MsgBoxStyle.Exclamation, typPackage.PalletNo)
                Return False
            End If

            ' The filter narrows to this package and product. The date filters are added only when
            ' the trace rule lets that date be entered and the date is set (year above 1), which
            ' mirrors how SaveAnyPalletLoads fills those columns.
            strWhereSQL &= " WHERE WMS_PackageLine.PackageID = " & typPackage.ID

            strWhereSQL &= " AND WMS_PackageLine.ProductID = " & typCompletion.ProductID

            If (typTrace.UseByDateEnterable = True) And (typCompletion.UseByDate.Year > 1) Then strWhereSQL &= " AND WMS_PackageLine.UseByDate = " & typConnection.dbcConnector.Date2SQL(typCompletion.UseByDate)
            If (typTrace.ManufactureDateEnterable = True) And (typCompletion.CompletionDate.Year > 1) Then strWhereSQL &= " AND WMS_PackageLine.MfgDate = " & typConnection.dbcConnector.Date2SQL(typCompletion.CompletionDate.Date)
            strWhereSQL &= " AND SerialBatch = " & typConnection.dbcConnector.Str2SQL(typCompletion.SerialBatch)

            ' The amount subtracted is in stock units, ActualQty times _SOHConvQty; for example 4
            ' × 12 removes 48.
            strSQL = "UPDATE WMS_PackageLine SET Quantity = Quantity - " & (typCompletion.ActualQty * typCompletion._SOHConvQty)
            strSQL &= " FROM WMS_PackageLine"
            strSQL &= strWhereSQL & vbCrLf & vbCrLf

            'Delete the package line if the qty = 0
            strSQL &= " DELETE FROM WMS_PackageLine FROM WMS_PackageLine WHERE PackageID = " & typPackage.ID & " AND Quantity <= 0" & vbCrLf

            'Delete the package if there are no package lines
            strSQL &= " IF NOT EXISTS(SELECT WMS_PackageLine.ID FROM WMS_PackageLine WHERE PackageID = " & typPackage.ID & ") " & vbCrLf
            ' Everything from here to END runs only when the pallet has no package lines left
            ' after the delete above.
            strSQL &= "BEGIN " & vbCrLf
            'No lines, remove the pallet from the Batch Card
            strSQL &= "   UPDATE FML_BatchCardPackage SET PackageID = 0 WHERE PackageNumberID = " & typCompletion._OrigPackageNumberID

            ' Each pallet load is reduced by the number of its load lines that point at this
            ' package. This has to run before the load lines and the WMS_Package row are deleted,
            ' because the subquery finds the package through that row.
            strSQL &= "   UPDATE WMS_PalletLoad SET NumPallets = WMS_PalletLoad.NumPallets - PalletLines.NumPallets "
            strSQL &= "   FROM WMS_PalletLoad "
            strSQL &= "   INNER JOIN ( "
            strSQL &= "      SELECT PalletLoadID, Count(*)  AS NumPallets "
            strSQL &= "      FROM WMS_PalletLoadLine "
            strSQL &= "      WHERE PackageID = (SELECT ID FROM WMS_Package WHERE PackageNumberID = " & typCompletion._OrigPackageNumberID & ")"
            strSQL &= "      GROUP BY PalletLoadID "
            strSQL &= "   ) AS PalletLines ON PalletLines.PalletLoadID = WMS_PalletLoad.ID " & vbCrLf

            'Remove the pallet load line
            strSQL &= "   DELETE FROM WMS_PalletLoadLine WHERE PackageID = (SELECT ID FROM WMS_Package WHERE PackageNumberID = " & typCompletion._OrigPackageNumberID & ")"

            'Remove the pallet
            strSQL &= "   DELETE FROM WMS_Package WHERE PackageNumberID = " & typCompletion._OrigPackageNumberID
            ' The status ID is read from the PACKAGE_NUMBER_STATUS parameter whose NumField1 is 4,
            ' and PackageID is cleared so the number no longer points at the deleted package.
            strSQL &= "   UPDATE WMS_PackageNumber SET PackageID = 0, StatusID = " & clsParamVar.GetID(typConnection, "PACKAGE_NUMBER_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False)
            strSQL &= "   WHERE ID = " & typCompletion._OrigPackageNumberID
            strSQL &= " END " & vbCrLf

            Return typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The result is the batch card's batch number, possibly suppressed, optionally followed by a
    ''' dash and a code made of the last digit of the year and the three-digit day of the year. For
    ''' example, batch "B123" completed on day 33 of a year ending in 4 gives "B123-4033". After an
    ''' exception, whatever had been built so far is returned.
    ''' </summary>
    Public Shared Function CreateSerialBatch(typBatchCard As cls_FML_BatchCard, dtCompletionDate As Date, typConnection As clsConnectionVars, Optional ByVal typBCDefault As clsDefaultValueVar = Nothing, Optional ByVal bIgnoreProdGroup As Boolean = False) As String
        Dim strSerBatch As String = ""
        Dim lCreate As Long
        Dim lHide As Long

        Try

            Dim bHide As Boolean = False

            ' The defaults are loaded only when the caller passes none, so callers can share one
            ' loaded instance across calls.
            If (typBCDefault Is Nothing) Then typBCDefault = New clsDefaultValueVar(typConnection, "BATCH_CARD")

            lHide = Val(typBCDefault.GetValue("HIDE_BATCH_NO_FROM_LABEL", clsDefaultValueVar.EnumReturnValue.DefaultValue))

            ' Hiding is considered only when HIDE_BATCH_NO_FROM_LABEL equals the ID of the Yes
            ' value. The product group is looked up and cached on the batch card when it is still
            ' 0.
            If (lHide = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                If typBatchCard._ProductGroupID = 0 Then
                    typBatchCard._ProductGroupID = clsProduct.GetProductGroupID(typBatchCard.ProductID, typConnection)
                End If

                ' With bIgnoreProdGroup the batch number is hidden outright. Otherwise it is
                ' hidden for a group flagged in PRODUCT_GROUP_FORMULA unless
                ' ALLOW_BLEND_GENERATE_BATCH_NUMBER is Yes, or for a group whose PRODUCT_GROUP
                ' flag is 1.
                If Not bIgnoreProdGroup Then
                    'Find out if the batch card is either a blend or haccp, however pick up the compatibility parameters first
                    If Val(clsParamVar.GetValue(typConnection, "PRODUCT_GROUP_FORMULA", ManageParameters.ReturnTypes.ID, typBatchCard._ProductGroupID, ManageParameters.ReturnTypes.FlagField1, False, False)) = 1 Then
                        If typBCDefault.GetValue_DefaultValue("ALLOW_BLEND_GENERATE_BATCH_NUMBER") <> clsYesNoVar.Yes(typConnection) Then bHide = True 'If the batch card is a blend that is generated from the tank tracking 
                    ElseIf Val(clsParamVar.GetValue(typConnection, "PRODUCT_GROUP", ManageParameters.ReturnTypes.ID, typBatchCard._ProductGroupID, ManageParameters.ReturnTypes.FlagField1, False, False)) = 1 Then
                        bHide = True ' Haccp instructions are also generated.
                    End If
                Else
                    bHide = True
                End If
            End If

            lCreate = Val(typBCDefault.GetValue("APPEND_JULIAN_BATCH", clsDefaultValueVar.EnumReturnValue.DefaultValue))

            'work out batch number
            If bHide = True Then
                strSerBatch = ""
            Else
                strSerBatch = typBatchCard.BatchNumber
            End If

            'Do we need to append the julian date
            If (lCreate = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                ' The dash is added only when a batch part exists, so a hidden batch number yields
                ' just the code, for example "4033".
                If strSerBatch <> "" Then strSerBatch &= "-"
                strSerBatch &= Right(dtCompletionDate.Year.ToString, 1)
                strSerBatch &= dtCompletionDate.DayOfYear.ToString("000")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSerBatch
    End Function

    ''' <summary>
    ''' Returns True when there are no completion changes or the user answers Yes; False only when
    ''' the user answers No. After an exception it falls through to True.
    ''' </summary>
    Public Shared Function PromptDiscardChanges(bCompletionChangesMade As Boolean, typConnection As clsConnectionVars) As Boolean
        Try
            If bCompletionChangesMade = True Then
                If typConnection.chlHandler.MLMsg_Handler("frmBatchCard_70", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return True
    End Function

    Public Shared Sub ReverseCompletion(lBatchCardID As Long, typConnection As clsConnectionVars)
        Try
            Dim strDisplay As String = ""
            Dim strSQL As String = ""
            Dim bSuccess As Boolean
            Dim typBatchCard As cls_FML_BatchCard

            ' The lock type ID is cached in the shared field _lLockTypeID, resolved once from the
            ' RECORD_LOCK_TYPE parameter whose NumField1 is 105.
            If _lLockTypeID = 0 Then _lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, 105, ManageParameters.SearchParam_SortByTypes.ID)

            'Lock the Batch Card
            If clsRecordLock.CheckLock(_lLockTypeID, lBatchCardID, False, typConnection, strDisplay, "", 0) <> DBConnector.TrueFalseErrorType.False Then
                ' Any CheckLock result other than False, whether locked or an error, shows the
                ' lock message and abandons the reversal.
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, strDisplay)
                'Cannot lock the batch card - exit
                Exit Sub
            End If

            typBatchCard = clsBatchCard.GetFML_BatchCard(lBatchCardID, typConnection, False, True)

            ' Only a batch card whose status is Completed can be reversed.
            If typBatchCard.StatusID <> clsBatchCardStatusVar.GetValue(eBatchCardStatus.Completed, typConnection, ManageParameters.ReturnTypes.ID) Then
                'Not Completed; cannot reverse completion
                typConnection.chlHandler.MLMsg_Handler("clsBatchCard_20", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' The status reset, commitment re-apply, on-order update and history insert all run
            ' inside this one transaction. Each step runs only if the previous one succeeded.
            bSuccess = typConnection.dbcConnector.BeginTransaction()
            If bSuccess = True Then
                ' The card goes back to InProgress with its completion date cleared, and every
                ' batch card line's actual quantity is zeroed.
                strSQL = "UPDATE FML_BatchCard SET StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection, ManageParameters.ReturnTypes.ID) & ", CompletionDate = NULL WHERE ID = " & lBatchCardID & vbCrLf
                strSQL &= " UPDATE FML_BatchCardLine SET ActualQuantity = 0  WHERE BatchCardID = " & lBatchCardID
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            'Give back the quantities on order
            If bSuccess = True Then bSuccess = ReApplyCommittments(lBatchCardID, False, typBatchCard.WarehouseID, typConnection)
            ' The on-order SQL is built with the same False flag passed to ReApplyCommittments,
            ' keeping the two adjustments in the same direction.
            If bSuccess = True Then
                strSQL = clsBatchCardCompletion.GetSQL_UpdateOnOrderQty(lBatchCardID, False, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bSuccess = True Then bSuccess = clsBatchCardHistory.InsertBatchCardHistory(lBatchCardID, eBatchCardHistoryAction.ReverseCompletion, True, typConnection)

            If bSuccess = True Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This also catches a failed BeginTransaction. The rollback undoes every step already
            ' run, and the connector's last error is reported.
            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' This function will check to see if the Batch Card is in the stocktake (and deduct from the new stock)
    ''' </summary>
    ''' <param name="lBatchCardID">The id of the batch card</param>
    ''' <param name="lWarehouseID">The warehouse that the batch card is in</param>
    ''' <returns>TRUE if the batch in in the stocktake. FALSE if the batch can be deducted from the warehouse</returns>
    ''' <remarks></remarks>
    Public Shared Function IsBatchCardInStocktake(lBatchCardID As Long, lWarehouseID As Long, typConnection As clsConnectionVars) As Boolean
        ' Runs two queries and returns False only when both come back empty. The first looks for
        ' any part used by the batch card that sits in the warehouse's WIP bin on a batch record
        ' flagged as in stocktake. The second looks for any non-zero stock of the finished product
        ' in the warehouse that is flagged as in stocktake. A query error or an exception also
        ' returns True.
        Try
            Dim strSQL As String = ""
            Dim ds As DataSet
            Dim typWarehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, lWarehouseID, True, False)

            strSQL = "SELECT TOP 1 FML_BatchCardPartsUsed.ID "
            strSQL &= " FROM FML_BatchCardPartsUsed "
            strSQL &= " INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ProductID = FML_BatchCardPartsUsed.ProductID "
            strSQL &= " AND WMS_ProdWHBatchBin.BinLocationID = " & typWarehouse.WIPBinLocationID
            strSQL &= " AND WMS_ProdWHBatchBin.Serial_Batch = FML_BatchCardPartsUsed.SerialBatch "
            strSQL &= " AND (WMS_ProdWHBatchBin.UseByDate = FML_BatchCardPartsUsed.UseByDate "
            ' In SQL, = never matches NULL, so the IS NULL pair lets two missing dates count as
            ' equal. AND binds tighter than OR, so each pair forms one alternative inside the
            ' parentheses.
            strSQL &= " OR WMS_ProdWHBatchBin.UseByDate IS NULL AND FML_BatchCardPartsUsed.UseByDate IS NULL) "
            strSQL &= " AND (WMS_ProdWHBatchBin.MfgDate = FML_BatchCardPartsUsed.MfgDate "
            strSQL &= " OR WMS_ProdWHBatchBin.MfgDate IS NULL AND FML_BatchCardPartsUsed.MfgDate IS NULL) "
            strSQL &= " AND WMS_ProdWHBatchBin.WarehouseID = " & lWarehouseID
            strSQL &= " WHERE FML_BatchCardPartsUsed.BatchCardID = " & lBatchCardID & " AND WMS_ProdWHBatchBin.InStocktake = " & YesNoType.Yes

            ds = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty returns False when rows were found, meaning a part is in a stocktake,
            ' so True is returned. An empty result falls through to the second query.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error                    'Error Occured
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
            End Select

            strSQL = "SELECT TOP 1 WMS_ProdWHBatchBin.ID FROM "
            strSQL &= " FML_BatchCard "
            strSQL &= " INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ProductID = FML_BatchCard.ProductID AND WMS_ProdWHBatchBin.WarehouseID = " & lWarehouseID
            strSQL &= " WHERE WMS_ProdWHBatchBin.SOHQty <> 0 AND WMS_ProdWHBatchBin.InStocktake = " & YesNoType.Yes
            strSQL &= " AND FML_BatchCard.ID = " & lBatchCardID
            ds = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error                    'Error Occured
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'Return TRUE so the system doesnt deduct from nothing
        Return True

    End Function

    ''' <summary>
    ''' Runs only when the quantity differs from _OldQuantity and the card has schedules. The
    ''' schedule quantities are summed, rounded to 3 decimals and compared with the quantity. On a
    ''' mismatch, the user is asked with a message that depends on whether the schedules are over or
    ''' under. Yes clears the schedules and returns ClearSchedules' result; No returns False.
    ''' </summary>
    Public Shared Function CheckScheduledQuantities(typBatchCard As cls_FML_BatchCard, typConnection As clsConnectionVars) As Boolean
        Dim dblTotQty As Decimal
        Dim typResult As Microsoft.VisualBasic.MsgBoxResult
        Dim bSuccess As Boolean = False

        Try
            If typBatchCard.Quantity <> Convert.ToDouble(typBatchCard._OldQuantity) Then
                Dim typSchedules As List(Of cls_FML_BatchCardPlan) = clsBatchCardPlan.GetFML_BatchCardPlans(typBatchCard.ID, typConnection)

                If typSchedules.Count = 0 Then Return True

                dblTotQty = 0

                For i As Integer = 0 To typSchedules.Count - 1
                    dblTotQty += typSchedules.Item(i).Quantity
                Next i

                ' Example: schedules of 40.0004 and 60 sum to 100.0004, which rounds to 100.000,
                ' so a quantity of 100 counts as matching and True is returned.
                If Convert.ToDouble(gcmlFunction.RoundNumber(dblTotQty, 3)) <> typBatchCard.Quantity Then
                    If Convert.ToDouble(gcmlFunction.RoundNumber(dblTotQty, 3)) > typBatchCard.Quantity Then
                        typResult = typConnection.chlHandler.MLMsg_Handler("clsBatchCard_21", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical)
                    ElseIf Convert.ToDouble(gcmlFunction.RoundNumber(dblTotQty, 3)) < typBatchCard.Quantity Then
                        typResult = typConnection.chlHandler.MLMsg_Handler("clsBatchCard_22", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical)
                    End If

                    If typResult = MsgBoxResult.Yes Then
                        bSuccess = (New clsBatchPlanning(eBatchSchedulingType.PlanOverManyDaysLeaveCurrent, typConnection) With {.BatchCardID = typBatchCard.ID, .GenerateINFOMessages = False}).ClearSchedules(False, typBatchCard._TopMostMasterBatchID, typConnection)
                    Else
                        'Schedules not removed
                        bSuccess = False
                    End If
                Else
                    bSuccess = True
                End If
            Else
                bSuccess = True
            End If
        Catch ex As Exception
            ' After an exception bSuccess keeps its last value, which is False unless a branch had
            ' already set it.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

End Class
