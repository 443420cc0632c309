Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' A promotion (a PromotionPrice row): on a sales order (IsSalesOrder 1) or purchase order (0) of
''' the customer / customer group, or creditor / creditor group, and warehouse it names (0: any),
''' ordered from StartDate to EndDate (none: no end), every MinQty bought of ProductID (0: of any
''' product of ProductGroupID) brings FreeQty of FreeProductID (0: the order's promotion product)
''' in FreeUOMID at FreeUnitPrice, on a line described by Description.
''' </summary>
Public Class cls_PromotionPrice
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public IsSalesOrder As Boolean
    Public CustomerID As Long
    Public CustomerGroupID As Long
    Public CreditorID As Long
    Public CreditorGroupID As Long
    Public WarehouseID As Long
    Public ProductID As Long
    Public ProductGroupID As Long
    Public MinQty As Decimal
    Public FreeProductID As Long
    Public FreeQty As Decimal
    Public FreeUOMID As Long
    Public FreeUnitPrice As Decimal
    Public StartDate As Date
    Public EndDate As Date
    Public Active As Boolean = True
End Class

''' <summary>Works out the promotion lines of an order.</summary>
Public Class clsGetPromoPrice

    ''' <summary>
    ''' The promotion lines typHeader's order is due: for each promotion that applies, the free
    ''' quantity its qualifying lines (those of earlier orders included) earn less what earlier
    ''' orders already gave, as a new line, a change to the order's line of that promotion, or that
    ''' line's removal when nothing is due; lines of promotions that no longer apply are removed.
    ''' The promotions are lstPromotions when given (unless bForceReload), else the active
    ''' PromotionPrice rows. PricedOK is False on an error, which goes to the handler.
    ''' </summary>
    Public Shared Function CalcPromoPrice(ByVal typHeader As cls_GetPromoPriceHeader, ByVal chlHandler As Handler, ByVal prmParameters As clsManageParameters,
                                          ByVal lstPromotions As List(Of cls_PromotionPrice), ByVal bForceReload As Boolean) As cls_GetPromoPriceResult
        Dim typResult As New cls_GetPromoPriceResult
        Try
            Dim dtePrice As Date = If(typHeader.PriceDate = Date.MinValue, typHeader.OrderDate, typHeader.PriceDate).Date
            If lstPromotions Is Nothing OrElse bForceReload Then
                lstPromotions = GetPromotions(typHeader.IsSalesOrder, dtePrice, chlHandler)
                If lstPromotions Is Nothing Then Return typResult
            End If

            Dim lstApplied As New List(Of Long)
            For Each typPromo As cls_PromotionPrice In lstPromotions
                If Not Applies(typPromo, typHeader, dtePrice) Then Continue For
                lstApplied.Add(typPromo.ID)

                Dim lstQualifying As List(Of cls_GetPromoPriceLine) = typHeader.Lines.Where(Function(x) x.PromotionPriceID <= 0 AndAlso
                    If(typPromo.ProductID > 0, x.ProductID = typPromo.ProductID, typPromo.ProductGroupID > 0 AndAlso x.ProductGroupID = typPromo.ProductGroupID)).ToList
                Dim decBought As Decimal = lstQualifying.Sum(Function(x) x.Qty)
                Dim decDue As Decimal = 0
                Dim lFreeProductID As Long = If(typPromo.FreeProductID > 0, typPromo.FreeProductID, typHeader.PromoProductID)
                If typPromo.MinQty > 0 AndAlso lFreeProductID > 0 Then decDue = Math.Floor(decBought / typPromo.MinQty) * typPromo.FreeQty
                decDue -= typHeader.Lines.Where(Function(x) x.IsPrevOrder AndAlso x.PromotionPriceID = typPromo.ID).Sum(Function(x) x.Qty)
                If decDue < 0 Then decDue = 0

                Dim lstOwn As List(Of cls_GetPromoPriceLine) = typHeader.Lines.Where(Function(x) Not x.IsPrevOrder AndAlso x.PromotionPriceID = typPromo.ID).ToList
                If lstOwn.Count = 0 Then
                    If decDue > 0 Then
                        typResult.NewLines.Add(New cls_GetPromoPriceResultLine With {
                            .ProductID = lFreeProductID, .ProductDesc = typPromo.Description, .Param_UOMID = typPromo.FreeUOMID, .Qty = decDue,
                            .UnitPrice = typPromo.FreeUnitPrice, .TaxID = If(lstQualifying.Count > 0, lstQualifying(0).TaxID, 0), .PromotionPriceID = typPromo.ID})
                    End If
                Else
                    Dim typLine As cls_GetPromoPriceLine = lstOwn(0)
                    If decDue = 0 Then
                        typResult.RemoveLines.Add(typLine.ID)
                    ElseIf typLine.Qty <> decDue Then
                        typResult.UpdateLines.Add(New cls_GetPromoPriceResultLine With {
                            .ID = typLine.ID, .ProductID = typLine.ProductID, .ProductDesc = typPromo.Description, .Param_UOMID = typLine.ParamUOMID,
                            .Qty = decDue, .UnitPrice = typLine.UnitPrice, .TaxID = typLine.TaxID, .PromotionPriceID = typPromo.ID})
                    End If
                    For i As Integer = 1 To lstOwn.Count - 1
                        typResult.RemoveLines.Add(lstOwn(i).ID)
                    Next
                End If
            Next

            For Each typLine As cls_GetPromoPriceLine In typHeader.Lines
                If Not typLine.IsPrevOrder AndAlso typLine.PromotionPriceID > 0 AndAlso Not lstApplied.Contains(typLine.PromotionPriceID) Then
                    typResult.RemoveLines.Add(typLine.ID)
                End If
            Next
            typResult.PricedOK = True
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typResult.PricedOK = False
        End Try
        Return typResult
    End Function

    ''' <summary>Whether the promotion is for this kind of order, party, warehouse and date.</summary>
    Private Shared Function Applies(ByVal typPromo As cls_PromotionPrice, ByVal typHeader As cls_GetPromoPriceHeader, ByVal dtePrice As Date) As Boolean
        If Not typPromo.Active OrElse typPromo.IsSalesOrder <> typHeader.IsSalesOrder Then Return False
        If typPromo.StartDate.Date > dtePrice OrElse (typPromo.EndDate <> Date.MinValue AndAlso typPromo.EndDate.Date < dtePrice) Then Return False
        If typPromo.WarehouseID > 0 AndAlso typPromo.WarehouseID <> typHeader.WarehouseID Then Return False
        If typHeader.IsSalesOrder Then
            If typPromo.CustomerID > 0 AndAlso typPromo.CustomerID <> typHeader.CustomerID Then Return False
            If typPromo.CustomerGroupID > 0 AndAlso typPromo.CustomerGroupID <> typHeader.CustomerGroupID AndAlso
               typPromo.CustomerGroupID <> typHeader.AltCustomerGroupID Then Return False
        Else
            If typPromo.CreditorID > 0 AndAlso typPromo.CreditorID <> typHeader.CreditorID Then Return False
            If typPromo.CreditorGroupID > 0 AndAlso typPromo.CreditorGroupID <> typHeader.CreditorGroupID Then Return False
        End If
        Return True
    End Function

    ''' <summary>The active promotions of this kind of order in force on dtePrice; Nothing on an error, which goes to the handler.</summary>
    Private Shared Function GetPromotions(ByVal bIsSalesOrder As Boolean, ByVal dtePrice As Date, ByVal chlHandler As Handler) As List(Of cls_PromotionPrice)
        Dim dbc As iDatabaseInterface = chlHandler.DatabaseObject
        Dim dtsData As DataSet = dbc.GetDataSet("SELECT * FROM [PromotionPrice] WHERE [Active] = 1 AND [IsSalesOrder] = @IsSalesOrder" &
                                                " AND [StartDate] <= @Date AND ([EndDate] IS NULL OR [EndDate] >= @Date) ORDER BY [ID]",
                                                New Hashtable From {{"@IsSalesOrder", If(bIsSalesOrder, 1, 0)}, {"@Date", dtePrice}})
        Dim lstPromotions As New List(Of cls_PromotionPrice)
        Select Case dbc.DatasetIsEmpty(dtsData)
            Case TrueFalseErrorType.Error
                chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbc.GetErrorException, MsgBoxStyle.Critical)
                dbc.ClearErrorException()
                Return Nothing
            Case TrueFalseErrorType.False
                For Each drwRow As DataRow In dtsData.Tables(0).Rows
                    lstPromotions.Add(New cls_PromotionPrice With {
                        .ID = CLng(drwRow("ID")), .Code = If(IsDBNull(drwRow("Code")), "", CStr(drwRow("Code"))),
                        .Description = If(IsDBNull(drwRow("Description")), "", CStr(drwRow("Description"))), .IsSalesOrder = bIsSalesOrder,
                        .CustomerID = clsPricing.LngOf(drwRow("CustomerID")), .CustomerGroupID = clsPricing.LngOf(drwRow("CustomerGroupID")),
                        .CreditorID = clsPricing.LngOf(drwRow("CreditorID")), .CreditorGroupID = clsPricing.LngOf(drwRow("CreditorGroupID")),
                        .WarehouseID = clsPricing.LngOf(drwRow("WarehouseID")), .ProductID = clsPricing.LngOf(drwRow("ProductID")),
                        .ProductGroupID = clsPricing.LngOf(drwRow("ProductGroupID")), .MinQty = clsPricing.DecOf(drwRow("MinQty")),
                        .FreeProductID = clsPricing.LngOf(drwRow("FreeProductID")), .FreeQty = clsPricing.DecOf(drwRow("FreeQty")),
                        .FreeUOMID = clsPricing.LngOf(drwRow("FreeUOMID")), .FreeUnitPrice = clsPricing.DecOf(drwRow("FreeUnitPrice")),
                        .StartDate = CDate(drwRow("StartDate")), .EndDate = If(IsDBNull(drwRow("EndDate")), Date.MinValue, CDate(drwRow("EndDate"))),
                        .Active = True})
                Next
        End Select
        Return lstPromotions
    End Function
End Class
