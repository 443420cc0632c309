Imports CentralHandlerLibrary

''' <summary>
''' Shared helpers only. Nothing is kept between calls.
''' </summary>
Public Class clsSalesOrderMakeProduct
    ''' <summary>
    ''' One sales order line whose product is a make item, together with the batch or job found for
    ''' it.
    ''' </summary>
    Public Class cls_MakeOrderLine
        Implements IComparable(Of cls_MakeOrderLine)

        ' A public class that can hold information about things to be made and when

        Public SalesOrderLineID As Long
        Public ProductID As Long
        Public Quantity As Decimal

        Public JobOrBatchAlreadyExists As Boolean
        Public bJobOrBatchUnchanged As Boolean
        Public DateWanted As Nullable(Of Date)
        Public ProductCode As String
        Public MasterBatchID As Long
        Public MFGJobID As Long
        Public IsForecast As Boolean = False

        'Interface for sort
        Public Function CompareTo(ByVal other As cls_MakeOrderLine) As Integer _
            Implements System.IComparable(Of clsSalesOrderMakeProduct.cls_MakeOrderLine).CompareTo

            ' A line with no DateWanted compares equal to every other line, so undated lines get
            ' no fixed place in the sort.
            If DateWanted Is Nothing Or other.DateWanted Is Nothing Then
                CompareTo = 0
            Else
                ' Sorting puts the latest DateWanted first, because the arguments are reversed;
                ' for example 5 Mar sorts ahead of 1 Mar. The order in which the later screens
                ' open follows this.
                CompareTo = other.DateWanted.Value.CompareTo(DateWanted.Value)
            End If
        End Function

    End Class

    ''' <summary>
    ''' Returns True once the prompts have run. It returns False when prompting is skipped or an
    ''' error is reported.
    ''' </summary>
    Public Shared Function RedirectUserAfterTakingOrder(ByRef lstSalesOrder As List(Of cls_SalesOrder), _
                                                     ByVal eProcessMode As eSalesOrderProcessMode, _
                                                     ByVal typConnection As clsConnectionVars) As Boolean

        'This function takes a list of Sales Orders and, if products are to be made off the back of the orders
        'then this enquires whether the user wants to add a job/batch for them
        'it also then asks whether you want to amend the job/batch if the details have changed

        Try
            Dim hstMakeProducts As New Hashtable
            Dim bMakeBatch As Boolean
            Dim bMakeMFGJob As Boolean
            Dim eMBQueryAns As MsgBoxResult
            Dim lNewMBJobCreateCount As Integer
            Dim lMBJobAmendCount As Integer
            Dim bOrderPlaced As Boolean
            Dim bMFGJobIssue As Boolean
            Dim lstMakeDetails As New List(Of cls_MakeOrderLine)
            Dim idxCount As Integer
            Dim lstProductCodes As New List(Of String)
            Dim strProducts As String
            Dim lstExistingProductCodes As New List(Of String)
            Dim strExistingProducts As String
            Dim defVar As New clsDefaultValueVar(typConnection, "SALES_ORDER")
            Dim lOperationalStatusID_Forecast As Long
            Dim bAtLeastOnceInAdd As Boolean

            ' Copies, make orders and quotes never prompt. Only a placed sale does.
            Select Case eProcessMode
                Case eSalesOrderProcessMode.CopyOrder, _
                eSalesOrderProcessMode.MakeOrder, _
                eSalesOrderProcessMode.Quote
                    'Only ask after a Sale placed
                    Return False
            End Select

            If defVar Is Nothing Then
                defVar = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            End If

            'determine whether batches or jobs checking is necessary and whether the prompt can be shown
            If Not clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Manufacturing, typConnection, False) AndAlso _
            Not clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Formulations, typConnection, False) Then
                'Formulations nor Manufacturing installed - don't bother ...
                Return False
            End If

            ' The prompt is offered only when PROMPT_MAKE_JOB holds the same numeric value as the
            ' Yes setting.
            If Val(defVar.GetValue("PROMPT_MAKE_JOB", clsDefaultValueVar.EnumReturnValue.DefaultValue)) <> _
            Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, CType(6, ManageParameters.ReturnTypes))) Then
                'don't try anything and get out of here
                Return False
            End If

            bMakeMFGJob = clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Manufacturing, typConnection, False)
            bMakeBatch = clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Formulations, typConnection, False)
            'If we Manufacturing and Formulations installed at same site then default to MFGJobs
            'discrepancy would occur if user turn on/off Manufacturing parameter (converting MFGJob into MasterBatch)
            If bMakeMFGJob Then
                ' When both modules are installed, jobs take precedence and the batch paths below
                ' are never taken. This keeps one kind of make record per site.
                bMakeBatch = False
            End If

            'Physical Status "Forecast" ID
            lOperationalStatusID_Forecast = Val(typConnection.prmParameters.GetParamID("SALES_ORDER_PHYSICAL_STATUS", ManageParameters.SearchParam_Types.NumField1, _
                                                                                      9, ManageParameters.SearchParam_SortByTypes.ID))
            'first look through and see which orders are being amended or made and collate what things need to be made
            bAtLeastOnceInAdd = False
            hstMakeProducts.Clear()
            For Each typSalesOrder As cls_SalesOrder In lstSalesOrder
                ' Every order is processed even after one returns True, so the hashtable gathers
                ' lines from all of them.
                If OrderedAMakeProduct(typSalesOrder, hstMakeProducts, lOperationalStatusID_Forecast, typConnection) Then
                    bAtLeastOnceInAdd = True
                End If
            Next

            'Check if all remains orders is not hit "Forecast" (it should apply if Order is in ADD mode only).
            If Not bAtLeastOnceInAdd Then
                ' No order had a changed make line, so there is nothing to ask about.
                Return False
            End If


            'get the relevant files in question
            lstProductCodes.Clear()
            lstExistingProductCodes.Clear()

            'take this list of makes, if any get created/amended
            For Each objDcy As DictionaryEntry In hstMakeProducts
                Dim typOrderLine As cls_MakeOrderLine
                typOrderLine = objDcy.Value

                'this to prevent running out of control when auto appending an invalid product/UoM from SalesOrdEntr
                If typOrderLine.ProductID > 0 Then
                    'check to see whether there isn't an associated job/batch for them
                    If bMakeBatch Then
                        'check for existing batch
                        CheckFormulationsIfBatchExists(typOrderLine, typConnection)
                    ElseIf bMakeMFGJob Then
                        'check for existing job
                        CheckManufacturingIfJobExists(typOrderLine, typConnection)
                    End If
                    ' Only lines with a positive ProductID go on to the prompts.
                    lstMakeDetails.Add(typOrderLine)
                End If
            Next
            ' Iterating a Hashtable gives no defined order, so this sort is what sets the order in
            ' which screens are opened.
            lstMakeDetails.Sort()

            'query the user whether to add any jobs/batches
            'can only add new ones for products without any associated job/batch as it will create a duplicate
            'to amend existing ones then need to use the full-entry screen as here you risk overwriting previously mixed
            'components, etc
            bOrderPlaced = False
            bMFGJobIssue = False
            For idxCount = 0 To lstMakeDetails.Count - 1
                ' Existing record with changes goes to the amend prompt. Existing record with no
                ' changes is left alone. No record goes to the create prompt.
                If lstMakeDetails(idxCount).JobOrBatchAlreadyExists Then
                    If Not lstMakeDetails(idxCount).bJobOrBatchUnchanged Then
                        'only means something by way of amending if the date and qty has changed
                        bOrderPlaced = True
                        ' Product codes are de-duplicated, so several lines for one product appear
                        ' once in the message.
                        If Not lstExistingProductCodes.Contains(lstMakeDetails(idxCount).ProductCode) Then
                            lstExistingProductCodes.Add(lstMakeDetails(idxCount).ProductCode)
                        End If
                    End If
                Else
                    bMFGJobIssue = True
                    If Not lstProductCodes.Contains(lstMakeDetails(idxCount).ProductCode) Then
                        lstProductCodes.Add(lstMakeDetails(idxCount).ProductCode)
                    End If
                End If
            Next
            ' For example, codes A and B become "A, B".
            strProducts = String.Join(", ", lstProductCodes.ToArray)
            strExistingProducts = String.Join(", ", lstExistingProductCodes.ToArray)

            If bMFGJobIssue Then
                If bMakeBatch Then
                    'Formulations is installed
                    eMBQueryAns = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_78", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strProducts)
                ElseIf bMakeMFGJob Then
                    'Manufacturing is installed
                    eMBQueryAns = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_79", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strProducts)
                End If
                If eMBQueryAns = MsgBoxResult.Yes Then
                    For idxCount = 0 To lstMakeDetails.Count - 1
                        If Not lstMakeDetails(idxCount).JobOrBatchAlreadyExists Then
                            'will only add new ones through this screen
                            Dim typEntryScreen As clsSalesOrderMakeProductInterface

                            If bMakeBatch Then 'Formulations is installed so make Master Batch

                                'see whether we normal master batch or forecast master batch
                                If lstMakeDetails(idxCount).IsForecast Then
                                    ' Lines on a forecast order open the forecast batch screen,
                                    ' and the others open the normal one.
                                    typEntryScreen = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumasterbatchforecast_entry", False)
                                Else
                                    typEntryScreen = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumasterbatch_entry", False)
                                End If

                                typEntryScreen.SalesOrderDetailHasChanged = True
                                typEntryScreen.SalesOrderLineID = lstMakeDetails(idxCount).SalesOrderLineID
                                typEntryScreen.Quantity = lstMakeDetails(idxCount).Quantity
                                ' DateWanted must have a value here, because reading .Value of an
                                ' empty Nullable throws.
                                typEntryScreen.DateWanted = lstMakeDetails(idxCount).DateWanted.Value
                                typEntryScreen.Show()
                            ElseIf bMakeMFGJob Then 'Manufacturing is installed so make MFG Jobs
                                typEntryScreen = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumfgjob_entry", False)

                                typEntryScreen.SalesOrderDetailHasChanged = True
                                ' Only the job screen is given the product. The batch screen
                                ' receives the line, quantity and date.
                                typEntryScreen.ProductID = lstMakeDetails(idxCount).ProductID 'So that the 'ProductID' field isn't blank
                                typEntryScreen.SalesOrderLineID = lstMakeDetails(idxCount).SalesOrderLineID
                                typEntryScreen.Quantity = lstMakeDetails(idxCount).Quantity
                                typEntryScreen.DateWanted = lstMakeDetails(idxCount).DateWanted.Value
                                typEntryScreen.Show()
                            End If
                            ' The screen is shown modelessly, so pending messages are processed
                            ' here before the next one opens.
                            System.Windows.Forms.Application.DoEvents()

                            ' Counts the screens opened here. The count is what the summary
                            ' message reports.
                            lNewMBJobCreateCount += 1
                        End If
                    Next
                End If
            End If

            If lNewMBJobCreateCount > 0 Then
                If bMakeBatch Then
                    'Formulations is installed
                    typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_85", MsgBoxStyle.Information, lNewMBJobCreateCount)
                ElseIf bMakeMFGJob Then
                    'Manufacturing is installed
                    typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_86", MsgBoxStyle.Information, lNewMBJobCreateCount)
                End If
            End If

            If bOrderPlaced Then
                'ask whether to amend the job or batch
                If bMakeBatch Then
                    'Formulations is installed
                    eMBQueryAns = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_80", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strExistingProducts)
                ElseIf bMakeMFGJob Then
                    'Manufacturing is installed
                    eMBQueryAns = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_81", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strExistingProducts)
                End If
                If eMBQueryAns = MsgBoxResult.Yes Then
                    For idxCount = 0 To lstMakeDetails.Count - 1
                        If lstMakeDetails(idxCount).JobOrBatchAlreadyExists And Not lstMakeDetails(idxCount).bJobOrBatchUnchanged Then
                            'it's an edit and there's been a change
                            Dim typEntryScreen As clsSalesOrderMakeProductInterface

                            If bMakeBatch Then 'Formulations is installed so make Master Batch

                                'see whether we normal master batch or forecast master batch
                                If lstMakeDetails(idxCount).IsForecast Then
                                    typEntryScreen = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumasterbatchforecast_edit", False)
                                Else
                                    typEntryScreen = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumasterbatch_edit", False)
                                End If

                                typEntryScreen.SalesOrderDetailHasChanged = True
                                ' The edit screens locate the existing record by its batch or job
                                ' ID, not by the sales order line.
                                typEntryScreen.ReferenceID = lstMakeDetails(idxCount).MasterBatchID
                                typEntryScreen.Quantity = lstMakeDetails(idxCount).Quantity
                                typEntryScreen.DateWanted = lstMakeDetails(idxCount).DateWanted.Value
                                typEntryScreen.Show()
                            ElseIf bMakeMFGJob Then 'Manufacturing is installed so make MFG Jobs
                                typEntryScreen = typConnection.chlHandler.ApplicationObject.GetMenuForm("mnumfgjob_edit", False)

                                typEntryScreen.SalesOrderDetailHasChanged = True
                                typEntryScreen.ReferenceID = lstMakeDetails(idxCount).MFGJobID
                                typEntryScreen.Quantity = lstMakeDetails(idxCount).Quantity
                                typEntryScreen.DateWanted = lstMakeDetails(idxCount).DateWanted.Value
                                typEntryScreen.Show()
                            End If

                            System.Windows.Forms.Application.DoEvents()

                            lMBJobAmendCount += 1
                        End If
                    Next
                End If
            End If

            If lMBJobAmendCount > 0 Then
                If bMakeBatch Then
                    'Formulations is installed
                    typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_87", MsgBoxStyle.Information, lMBJobAmendCount)
                ElseIf bMakeMFGJob Then
                    'Manufacturing is installed
                    typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_88", MsgBoxStyle.Information, lMBJobAmendCount)
                End If
            End If

            'Get here if everything went OK
            Return True

        Catch ex As Exception
            ' Any exception is reported here, and the function then returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns True when the caller may go ahead. It returns False when there is no data to check,
    ''' when the user picks Cancel, or when any delete or cancel fails.
    ''' </summary>
    Public Shared Function HasMakeProductBeenRemoved(ByRef typSalesOrder As cls_SalesOrder, _
                                                      ByRef dtsProductDetail As DataSet, _
                                                       ByVal typConnection As clsConnectionVars) As Boolean

        'function to delete Master Batches / MFGJob against products not in the sales order or given a full-credit
        'just amending a quantity should suffice -> but change date should pull up a window

        Dim bFound As Boolean
        Dim typProduct As cls_Product 'clsProduct
        Dim lNumMinusBatches As Long
        Dim lNumMinusJobs As Long
        Dim lstAffectedProductCodes As List(Of String)
        Dim lstAffectedExistingProductCodes As List(Of String)
        Dim lstExistingMakeItems As List(Of clsSalesOrderMakeProduct.cls_MakeOrderLine)
        Dim lstNewMakeItems As List(Of clsSalesOrderMakeProduct.cls_MakeOrderLine)
        Dim eMessageAns As MsgBoxResult
        Dim typMFGJobObj As clsMFGJob

        HasMakeProductBeenRemoved = True
        'assume everything is OK

        Try
            'catch all for null datasets and the like
            If dtsProductDetail Is Nothing _
            OrElse dtsProductDetail.Tables.Count < 1 _
            OrElse typSalesOrder.SalesOrderLines Is Nothing Then
                ' A missing data set or missing lines returns False, so the caller does not
                ' proceed.
                HasMakeProductBeenRemoved = False
                Exit Function
            End If

            'initialise arrays and lists
            lstAffectedProductCodes = New List(Of String)
            lstAffectedExistingProductCodes = New List(Of String)
            lstExistingMakeItems = New List(Of cls_MakeOrderLine)
            lstNewMakeItems = New List(Of cls_MakeOrderLine)
            typMFGJobObj = New clsMFGJob(typConnection)

            'look through sales order line structure in memory first
            For lSOLIdx As Integer = 0 To typSalesOrder.SalesOrderLines.Length - 1

                bFound = False
                'assume that it can't be found

                If typSalesOrder.SalesOrderLines(lSOLIdx) Is Nothing Then
                    'assume that the product deduction is valid
                    bFound = True
                Else
                    'still might have given the product a full credit
                    For lDSIdx As Integer = 0 To dtsProductDetail.Tables(0).Rows.Count - 1
                        ' Lines are matched on ProductID alone. A line whose product still appears
                        ' in any row of the data set counts as present.
                        If Val(dtsProductDetail.Tables(0).Rows(lDSIdx).Item("ProductID")) = typSalesOrder.SalesOrderLines(lSOLIdx).ProductID Then
                            'line has been found
                            bFound = True
                            Exit For
                        End If
                    Next
                End If

                If Not bFound Then
                    'product not in data-set and no batch no exists: warn user
                    Dim tmpMakeOrderLine As New cls_MakeOrderLine
                    typProduct = clsProduct.GetProduct(typConnection, typSalesOrder.SalesOrderLines(lSOLIdx).ProductID, False, False)
                    If typProduct.MakeItem = DBConnector.YesNoType.Yes Then
                        'the product isn't mentioned in the data set
                        'therefore has been deleted from the sales order
                        'see if there is a master batch code against this product

                        tmpMakeOrderLine.SalesOrderLineID = typSalesOrder.SalesOrderLines(lSOLIdx).ID
                        tmpMakeOrderLine.ProductID = typProduct.ID
                        tmpMakeOrderLine.Quantity = typSalesOrder.SalesOrderLines(lSOLIdx).QtyOrdered
                        tmpMakeOrderLine.ProductCode = typProduct.Code

                        ' A batch is checked first. A job is looked for only when no batch is
                        ' found, so each removed line goes to at most one of the two lists.
                        If CheckFormulationsIfBatchExists(tmpMakeOrderLine, typConnection) Then
                            If Not lstAffectedExistingProductCodes.Contains(typProduct.Code) Then
                                lstAffectedExistingProductCodes.Add(typProduct.Code)
                            End If

                            lstNewMakeItems.Add(tmpMakeOrderLine)
                        Else
                            'check for MFGJob
                            If CheckManufacturingIfJobExists(tmpMakeOrderLine, typConnection) Then
                                If Not lstAffectedProductCodes.Contains(typProduct.Code) Then
                                    lstAffectedProductCodes.Add(typProduct.Code)
                                End If

                                lstExistingMakeItems.Add(tmpMakeOrderLine)
                            End If
                        End If
                    End If
                End If

            Next

            'MB
            If lstNewMakeItems.Count > 0 Then

                Dim strProducts As String
                'ask user whether to delete or retain the product - there is an option to halt deletion
                strProducts = String.Join(", ", lstAffectedExistingProductCodes.ToArray)
                eMessageAns = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_89", _
                    MsgBoxStyle.Question + _
                    MsgBoxStyle.YesNoCancel + _
                    MsgBoxStyle.Critical, _
                    lstNewMakeItems.Count, _
                    strProducts)

                ' Cancel stops everything with False before any job is handled. No keeps the
                ' batches and carries on to the job check.
                If eMessageAns = MsgBoxResult.Cancel Then
                    HasMakeProductBeenRemoved = False
                    Exit Function
                ElseIf eMessageAns = MsgBoxResult.Yes Then
                    For lMBIdx As Integer = 0 To lstNewMakeItems.Count - 1

                        'get relevant master batch product code against deleted item(s)
                        If clsMasterBatch.DeleteMasterBatch(lstNewMakeItems(lMBIdx).MasterBatchID, _
                                                                0, False, typConnection, Nothing, Nothing) Then
                            lNumMinusBatches += 1
                        Else
                            ' A failed delete does not stop the loop. The remaining batches are
                            ' still deleted, and the overall result becomes False.
                            HasMakeProductBeenRemoved = False
                        End If
                    Next
                End If
            End If

            'MFGJob
            If lstExistingMakeItems.Count > 0 Then

                Dim strProducts As String
                'ask user whether to delete or retain the product - there is an option to halt deletion
                strProducts = String.Join(", ", lstAffectedProductCodes.ToArray)
                eMessageAns = typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_90", _
                    MsgBoxStyle.Question + _
                    MsgBoxStyle.YesNoCancel + _
                    MsgBoxStyle.Critical, _
                    lstExistingMakeItems.Count, _
                    strProducts)

                If eMessageAns = MsgBoxResult.Cancel Then
                    HasMakeProductBeenRemoved = False
                    Exit Function
                ElseIf eMessageAns = MsgBoxResult.Yes Then
                    For lJobIdx As Integer = 0 To lstExistingMakeItems.Count - 1

                        'get relevant MGF Job code against deleted item(s)
                        If typMFGJobObj.CancelJob(lstExistingMakeItems(lJobIdx).MFGJobID, False) Then
                            lNumMinusJobs += 1
                        Else
                            ' A failed cancel does not stop the loop. The remaining jobs are still
                            ' cancelled, and the overall result becomes False.
                            HasMakeProductBeenRemoved = False
                        End If
                    Next
                End If
            End If

            ' The counts include only successful deletes and cancels.
            If lNumMinusBatches > 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_91", MsgBoxStyle.Information, lNumMinusBatches)
            End If
            If lNumMinusJobs > 0 Then
                typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_92", MsgBoxStyle.Information, lNumMinusJobs)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Adds one entry to hstMakeProductCodes for each changed make line. The hashtable is shared
    ''' across orders by the caller.
    ''' </summary>
    Public Shared Function OrderedAMakeProduct(ByVal typSalesOrder As cls_SalesOrder, _
                                               ByRef hstMakeProductCodes As Hashtable, _
                                               ByVal lOperationalStatusID_Forecast As Long, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean

        'just to work out what has changed and works out what items to make and when using a hash table
        Dim typProduct As cls_Product
        Dim typOrderLine As cls_MakeOrderLine
        Dim bMakeProductOrdered As Boolean

        OrderedAMakeProduct = False

        Try

            With typSalesOrder
                If .SalesOrderLines Is Nothing Then Exit Function

                For Each typSalesOrderLine As cls_SalesOrderLine In .SalesOrderLines
                    'determine whether the order line has changed
                    'if not then don't bother carrying on!

                    With typSalesOrderLine
                        ' A line whose quantity and despatch date both equal their original values
                        ' is skipped, so only new or changed lines are collected.
                        If .QtyOrdered = ._OrigQtyOrdered _
                        AndAlso .DespatchDate = ._OrigDespatchDate Then Continue For
                    End With

                    typProduct = clsProduct.GetProduct(typConnection, typSalesOrderLine.ProductID, False, False)

                    If typProduct.MakeItem = DBConnector.YesNoType.Yes Then
                        'then it's got a make item on the end so add the code to the list

                        bMakeProductOrdered = True

                        'need the Sales Order code, as logic differs according to whether it's a forecast order or not
                        'need run through the effective master batch maintenance screen.  Allow the user to set the amount for the quantity
                        typOrderLine = New cls_MakeOrderLine
                        typOrderLine.SalesOrderLineID = typSalesOrderLine.ID
                        typOrderLine.Quantity = typSalesOrderLine.QtyOrdered
                        typOrderLine.ProductID = typSalesOrderLine.ProductID
                        typOrderLine.DateWanted = typSalesOrderLine.DespatchDate
                        typOrderLine.ProductCode = typProduct.Code

                        'to handle the creation via the mnuMasterBatch and the mnuMasterBatchForecast
                        typOrderLine.IsForecast = typSalesOrder.OperationalStatusID = lOperationalStatusID_Forecast

                        ' The key is "orderID|lineID", for example "120|4501". Hashtable.Add
                        ' throws on a key it already holds, so each order line can be collected
                        ' only once per hashtable. The exception is caught below and the function
                        ' then returns False.
                        hstMakeProductCodes.Add(typSalesOrder.ID & "|" & typSalesOrderLine.ID, typOrderLine)
                    End If

                Next
            End With

            ' True only when at least one changed line was for a make item.
            OrderedAMakeProduct = bMakeProductOrdered

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Private Shared Function CheckFormulationsIfBatchExists(ByVal typMakeDetails As cls_MakeOrderLine, ByVal typConnection As clsConnectionVars) As Boolean
        'Private because not used elsewhere
        'Boolean to control access and checking of product number against batches

        'Note: cancelled batches are allowed in with the others
        'These will prevent a valid batch being created/amended

        CheckFormulationsIfBatchExists = False

        Try
            Dim strSQL As String = ""
            Dim strOptWhere As String = ""
            Dim dvwView As DataView
            Dim lBatchMaster As Long

            ' Batches whose status equals this parameter ID are left out of the lookup. Every
            ' other status counts as existing.
            lBatchMaster = clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", -1, CType(4, ManageParameters.ReturnTypes), False)

            'set this to false for the time being
            typMakeDetails.bJobOrBatchUnchanged = False
            ' The line is cleared to hold only a batch ID, so the job branch never acts on a stale
            ' job ID.
            typMakeDetails.MFGJobID = 0

            'Since 2015, keep monitor the code duplication here
            'Duplication also found in clsMasterBatch
            'Alter it, please correct them
            strOptWhere = " WHERE [SalesOrderLineID] = " & typMakeDetails.SalesOrderLineID.ToString
            ' Both values are Long, so the appended text is always numeric.
            strOptWhere &= " AND StatusID <> " & lBatchMaster
            strSQL = clsMasterBatch.GetSQL_FML_MasterBatch(typConnection, strOptWhere)

            dvwView = typConnection.dbcConnector.GetDataView(strSQL)

            If dvwView IsNot Nothing AndAlso dvwView.Count > 0 Then
                ' Only the first row is used when several batches are linked to the same sales
                ' order line.
                typMakeDetails.MasterBatchID = dvwView(0)("ID")
                ' A line counts as unchanged only if product, quantity and day all match. Only the
                ' date part is compared, so a wanted time of 5 Mar 14:00 against a due date of 5
                ' Mar 00:00 still counts as unchanged. A null due date or a missing DateWanted
                ' leaves the line marked changed.
                If typMakeDetails.ProductID = dvwView(0)("ProductID") AndAlso _
                        typMakeDetails.Quantity = dvwView(0)("Quantity") AndAlso _
                        Not IsDBNull(dvwView(0)("ScheduleDueDate")) AndAlso _
                        typMakeDetails.DateWanted IsNot Nothing Then
                    'if this fits then set the amend variable to true
                    If typMakeDetails.DateWanted.Value.Date = CDate(dvwView(0)("ScheduleDueDate")).Date Then
                        typMakeDetails.bJobOrBatchUnchanged = True
                    End If
                End If
                'merely a flag to show that there's an item that needs adding and that it can't be added through this screen
                CheckFormulationsIfBatchExists = True
            End If

            ' The flag mirrors the return value, so callers can read it from the line later.
            typMakeDetails.JobOrBatchAlreadyExists = CheckFormulationsIfBatchExists

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Private Shared Function CheckManufacturingIfJobExists(ByVal typMakeDetails As cls_MakeOrderLine, ByVal typConnection As clsConnectionVars) As Boolean
        'boolean to control access and checking of product number against job

        'Note: Completed and cancelled jobs are allowed in with the others
        'These will prevent a valid job being created/amended

        CheckManufacturingIfJobExists = False

        Try
            Dim strSQL As String = ""
            Dim dvwView As DataView
            Dim lMFGJobStatus As Long

            ' Jobs whose status equals this parameter ID are left out of the lookup. Every other
            ' status counts as existing.
            lMFGJobStatus = clsParamVar.GetID(typConnection, "MFG_JOB_STATUS", -1, CType(4, ManageParameters.ReturnTypes), False)

            'set this to false for the time being
            typMakeDetails.bJobOrBatchUnchanged = False
            ' The line is cleared to hold only a job ID, so the batch branch never acts on a stale
            ' batch ID.
            typMakeDetails.MasterBatchID = 0

            strSQL = clsMFGJob.GetSQL_MFG_Job(" WHERE [SalesOrderLineID] = " & typMakeDetails.SalesOrderLineID.ToString _
                                                & " AND StatusID <> " & lMFGJobStatus, typConnection)

            dvwView = typConnection.dbcConnector.GetDataView(strSQL)

            If dvwView IsNot Nothing AndAlso dvwView.Count > 0 Then
                ' Only the first row is used when several jobs are linked to the same sales order
                ' line.
                typMakeDetails.MFGJobID = dvwView(0)("ID")
                ' Same matching rules as for batches: product, quantity and day must all match. A
                ' null DateRequired or a missing DateWanted leaves the line marked changed.
                If typMakeDetails.ProductID = dvwView(0)("ProductID") AndAlso _
                        typMakeDetails.Quantity = dvwView(0)("Quantity") AndAlso _
                        Not IsDBNull(dvwView(0)("DateRequired")) AndAlso _
                        typMakeDetails.DateWanted IsNot Nothing Then
                    'if this fits then set the amend variable to true
                    If typMakeDetails.DateWanted.Value.Date = CDate(dvwView(0)("DateRequired")).Date Then
                        typMakeDetails.bJobOrBatchUnchanged = True
                    End If
                End If
                'merely a flag to show that there's an item that needs adding and that it can't be added through this screen
                CheckManufacturingIfJobExists = True
            End If

            ' The flag mirrors the return value, so callers can read it from the line later.
            typMakeDetails.JobOrBatchAlreadyExists = CheckManufacturingIfJobExists

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function CancelAssocMasterBatches(ByVal typSalesOrder As cls_SalesOrder, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean

        Dim typSalesOrderLine As cls_SalesOrderLine
        Dim typProduct As cls_Product
        Dim strSOLineIDs As String = ""
        Dim strSQL As String
        Dim dtsBatches As DataSet
        Dim lngBatchID As Long
        Dim typDataRow As DataRowView
        Dim strBatches As String = ""

        CancelAssocMasterBatches = True
        'assume that everything is OK

        Try

            'get the sales order line ids which might need cancelling.
            With typSalesOrder
                ' An order with no lines returns True.
                If .SalesOrderLines Is Nothing Then Exit Function

                For Each typSalesOrderLine In .SalesOrderLines
                    'check  if product is a make item
                    typProduct = clsProduct.GetProduct(typConnection, typSalesOrderLine.ProductID, False, False)
                    'if so cancel the master batch
                    If typProduct.MakeItem = DBConnector.YesNoType.Yes Then
                        If strSOLineIDs <> "" Then
                            strSOLineIDs = strSOLineIDs & ","
                        End If
                        ' The IDs are built as a comma list, for example "12,15,20", for the IN
                        ' clause.
                        strSOLineIDs = strSOLineIDs & typSalesOrderLine.ID.ToString
                    End If
                Next
            End With

            ' When no line is a make item, no query runs and the result stays True.
            If strSOLineIDs <> "" Then

                strSQL = ""
                strSQL = " SELECT "
                strSQL = strSQL & " ID, BatchNumber "
                strSQL = strSQL & " FROM FML_MasterBatch "
                ' No status filter is applied here, so every batch linked to these lines is listed
                ' and cancelled.
                strSQL = strSQL & " WHERE SalesOrderLineID IN ("
                strSQL = strSQL & strSOLineIDs & ")"

                dtsBatches = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBatches)

                    Case DBConnector.TrueFalseErrorType.False
                        'so there are batches to be cancelled
                        'work out what they are:
                        For Each typDataRow In dtsBatches.Tables(0).DefaultView
                            If strBatches <> "" Then
                                strBatches = strBatches & ControlChars.NewLine
                            End If

                            ' Column 1 is BatchNumber and column 0 is ID, following the SELECT
                            ' list order above.
                            strBatches = strBatches & typDataRow(1).ToString
                        Next

                        ' Answering No leaves the batches untouched, and the result stays True.
                        If typConnection.chlHandler.MLMsg_Handler("frmSalesOrder_97", MsgBoxStyle.Question + MsgBoxStyle.YesNo, strBatches) = MsgBoxResult.No Then 'batches not to be cancelled
                            Exit Function
                        End If

                        'cancel  the batches:
                        For Each typDataRow In dtsBatches.Tables(0).DefaultView
                            'Cancel the batch without generating any stock as well
                            'thus, the lSiteID id 0
                            lngBatchID = typDataRow(0)
                            ' A failed cancel is kept; the later batches are still cancelled.
                            If Not clsMasterBatch.CancelMasterBatch(lngBatchID, _
                                                                    0, _
                                                                    typConnection, _
                                                                    False, Nothing, Nothing) Then CancelAssocMasterBatches = False
                        Next

                    Case DBConnector.TrueFalseErrorType.Error
                        'Data error has occured
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                                typConnection.dbcConnector.GetErrorException, _
                                                                MsgBoxStyle.Critical)

                    Case DBConnector.TrueFalseErrorType.True
                        CancelAssocMasterBatches = True

                End Select
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            CancelAssocMasterBatches = False
        End Try

    End Function

    Public Shared Function ChangeStatusOfAssocMasterBatches(ByVal typSalesOrder As cls_SalesOrder, _
                                                                ByVal bDoNotCheckStatus As Boolean, _
                                                                ByVal typConnection As clsConnectionVars) As Boolean

        'Reset the forecast status to confirmed
        'Only executed if a sales order status change from forecast to confirmed
        'or new order not a forecast

        Dim typSalesOrderLine As cls_SalesOrderLine
        Dim typProduct As cls_Product
        Dim strSOLineIDs As String = ""
        Dim strSQL As String
        Dim dtsBatches As DataSet
        Dim typDataRow As DataRowView

        ChangeStatusOfAssocMasterBatches = True
        'assume that everything is OK

        Try
            'Are we changing status?
            If Not bDoNotCheckStatus _
            AndAlso Not (typSalesOrder._OrigOperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Forecast, typConnection) _
            And (typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Entered, typConnection) _
            Or typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Confirmed, typConnection))) Then
                ' Work goes ahead only when bDoNotCheckStatus is set, or when the order moves from
                ' Forecast to Entered or Confirmed. Otherwise it exits returning True.
                Exit Function
            End If

            'get the sales order line ids which might need confirming.
            With typSalesOrder
                ' An order with no lines returns True.
                If .SalesOrderLines Is Nothing Then Exit Function

                For Each typSalesOrderLine In .SalesOrderLines
                    'check  if product is a make item
                    typProduct = clsProduct.GetProduct(typConnection, typSalesOrderLine.ProductID, False, False)
                    'if so amend the master batch
                    If typProduct.MakeItem = DBConnector.YesNoType.Yes Then
                        If strSOLineIDs <> "" Then
                            strSOLineIDs = strSOLineIDs & ","
                        End If
                        strSOLineIDs = strSOLineIDs & typSalesOrderLine.ID.ToString
                    End If
                Next
            End With

            If strSOLineIDs <> "" Then

                strSQL = ""
                strSQL = " SELECT "
                ' Only ID is selected, so column 0 of each row is the batch ID.
                strSQL = strSQL & " ID "
                strSQL = strSQL & " FROM FML_MasterBatch "
                strSQL = strSQL & " WHERE SalesOrderLineID IN ("
                strSQL = strSQL & strSOLineIDs & ")"

                dtsBatches = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBatches)

                    Case DBConnector.TrueFalseErrorType.False
                        'so there are batches to be changed
                        'only change them to confirmed and leave their details as entered.
                        'change back:
                        For Each typDataRow In dtsBatches.Tables(0).DefaultView
                            ' Every batch linked to these lines is confirmed. The query does not
                            ' filter on status. A failed confirm is kept; the later batches are
                            ' still confirmed.
                            If Not clsMasterBatch.ConfirmMasterBatch(typDataRow(0), typConnection, False) Then ChangeStatusOfAssocMasterBatches = False
                        Next

                    Case DBConnector.TrueFalseErrorType.Error
                        'Data error has occured
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                                typConnection.dbcConnector.GetErrorException, _
                                                                MsgBoxStyle.Critical)

                    Case DBConnector.TrueFalseErrorType.True
                        'No data to change.
                        ChangeStatusOfAssocMasterBatches = True

                End Select
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ChangeStatusOfAssocMasterBatches = False
        End Try

    End Function

End Class
