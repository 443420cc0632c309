' Tests the Pricing library's saving and lookup of prices, using small helpers that insert Param
' rows for a pricing code and its three lookup tables, save a price through GetSQL_SavePricing,
' and search it through the code's variables. A price is keyed by code, debtor (table 1), zone
' (table 2) and an apply value (table 3). It holds an effective date, an optional end date and
' quantity breaks. Other tests cover a consignment's cubic conversion, promotion free lines and
' reading a price level. Each test ends by requiring an empty handler message history.
Imports CentralHandlerLibrary
Imports DBConnector
Imports Pricing

''' <summary>
''' Pricing: prices saved and found by code, key and date; the cubic conversion; promotions; price
''' levels; on a fresh stand-in database.
''' </summary>
Public Class PricingTests

    ''' <summary>
    ''' Description repeats the Code. sFields and sValues must each begin with a comma so they
    ''' extend the column and value lists, and the new row's ID comes from Identity.
    ''' </summary>
    Private Shared Function AddParam(dbc As iDatabaseInterface, sParam As String, sCode As String, Optional sFields As String = "", Optional sValues As String = "") As Long
        Assert.True(dbc.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]" & sFields & ") VALUES (" & dbc.Str2SQL(sParam) & ", " &
                                dbc.Str2SQL(sCode) & ", " & dbc.Str2SQL(sCode) & sValues & ")"))
        Return dbc.Identity
    End Function

    ''' <summary>A pricing code keyed by debtor (line 1) and charge zone (line 2), with how-to-apply on line 3.</summary>
    Friend Shared Function AddCode(dbc As iDatabaseInterface, sCode As String) As Long
        ' Each table gets its own PRICING_TABLE row with its enum type in NumField1, and the code
        ' row stores their IDs in NumField1 to NumField3, which fixes the table order. Each call
        ' inserts a fresh set of table rows.
        Dim lDebtor As Long = AddParam(dbc, "PRICING_TABLE", "DEBTOR", ", [NumField1]", ", " & CInt(enumPricingTableType.Debtor))
        Dim lZone As Long = AddParam(dbc, "PRICING_TABLE", "ZONE", ", [NumField1]", ", " & CInt(enumPricingTableType.Charge_Zone))
        Dim lApply As Long = AddParam(dbc, "PRICING_TABLE", "APPLY", ", [NumField1]", ", " & CInt(enumPricingTableType.PRICING_HEADER))
        Return AddParam(dbc, "PRICING_CODE", sCode, ", [NumField1], [NumField2], [NumField3]", ", " & lDebtor & ", " & lZone & ", " & lApply)
    End Function

    ''' <summary>
    ''' A debtor or zone of 0 saves a price that the first test expects to be returned for other
    ''' debtors.
    ''' </summary>
    Friend Shared Sub SavePrice(chlHandler As Handler, lCodeID As Long, lDebtorID As Long, lZoneID As Long, dteFrom As Date, decValue As Decimal,
                                 Optional dteEnd As Date = Nothing, Optional lApplyID As Long = 0, Optional decBreaks() As Decimal = Nothing)
        Dim typPricing As New cls_Pricing
        With typPricing.Pricing
            .PricingCodeID = lCodeID
            .PricingTableID_1 = lDebtorID
            .PricingTableID_2 = lZoneID
            .PricingTableID_3 = lApplyID
            .PricingEffectiveDate.EffectiveDate = dteFrom
            .PricingEffectiveDate.FixedValue = decValue
            ' Nothing for a Date is its default value, so an end date is saved, with _UseEndDate
            ' set, only when the caller passes one.
            If dteEnd <> Nothing Then
                .PricingEffectiveDate.EndDate = dteEnd
                .PricingEffectiveDate._UseEndDate = True
            End If
            If decBreaks IsNot Nothing Then
                For i As Integer = 0 To decBreaks.Length - 1
                    ' Breaks are keyed from 1 and cover bands of ten quantities: index 0 is 0 to 9
                    ' and index 1 is 10 to 19, each at its own per-unit value.
                    .PricingEffectiveDate.QuantityBreak.Add(i + 1, New cls_PricingQuantityBreak With {.QtyFrom = i * 10, .QtyTo = i * 10 + 9, .ValuePerUnit = decBreaks(i)})
                Next
            End If
        End With
        ' GetSQL_SavePricing only returns SQL. It is run here, and the SQL itself is the failure
        ' message.
        Dim sSQL As String = Pricing.clsPricing.GetSQL_SavePricing(typPricing, chlHandler, Nothing, False)
        Assert.True(chlHandler.DatabaseObject.ExecSQL(sSQL), sSQL)
    End Sub

    Private Shared Function Search(typCode As clsNewPricingCodeVariables, lDebtorID As Long, dteOn As Date, Optional bAllowGeneral As Boolean = True,
                                   Optional bIncludeEnded As Boolean = False) As cls_PricingSearch
        Dim typSearch As New cls_PricingSearch
        ' SetPricingTableID changes typCode itself, so a table value set before a call stays for
        ' later searches on the same object; the zone set in the replacement test works this way.
        typCode.SetPricingTableID(enumPricingTableType.Debtor, lDebtorID)
        typCode.AssignToPricingSearch(typSearch, dteOn, enumPricingTableType.INVOICE)
        ' Any result other than True, an error included, gives Nothing, which the tests use to
        ' assert that no price was found.
        If typCode.SearchPricingValues(typSearch, False, bAllowGeneral, bIncludeEnded) <> TrueFalseErrorType.True Then Return Nothing
        Return typSearch
    End Function

    ''' <summary>
    ''' A general price of 5 and a debtor 7 price of 9 are saved. Debtor 7 gets 9. Debtor 8 falls
    ''' back to 5, or gets nothing when general prices are not allowed. A date before the effective
    ''' date finds nothing.
    ''' </summary>
    <Fact>
    Public Sub SavedPriceIsFoundForItsDebtorAndTheGeneralRateForOthers()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Dim lCode As Long = AddCode(dbc, "ADMIN")
        SavePrice(chlHandler, lCode, 0, 0, #1/1/2024#, 5D)
        SavePrice(chlHandler, lCode, 7, 0, #1/1/2024#, 9D)

        Dim typCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lCode, chlHandler, Nothing, False)
        ' The code's variables load all three of its pricing tables.
        Assert.Equal(3, typCode.lstCodeTables.Count)
        Assert.Equal(9D, Search(typCode, 7, #3/1/2024#).FixedValue)
        Assert.Equal(5D, Search(typCode, 8, #3/1/2024#).FixedValue)
        Assert.Null(Search(typCode, 8, #3/1/2024#, bAllowGeneral:=False))
        Assert.Null(Search(typCode, 7, #12/31/2023#))

        ' GetDebtorPricingValues looks up by code, debtor and date without the code's variables,
        ' and fills FixedValue on the search object.
        Dim typDebtorSearch As New cls_PricingSearch With {.PricingCodeID = lCode, .PricingTableID_1 = 7, .SearchDate = #3/1/2024#}
        Assert.Equal(TrueFalseErrorType.True, Pricing.clsPricing.GetDebtorPricingValues(typDebtorSearch, chlHandler, Nothing))
        Assert.Equal(9D, typDebtorSearch.FixedValue)
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The price with the later effective date wins while it is in force. Once its end date has
    ''' passed, the search falls back to the earlier price, unless ended prices are included, in
    ''' which case the ended price is still returned.
    ''' </summary>
    <Fact>
    Public Sub LatestDateInForceWinsAndEndedPricesAreSkipped()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Dim lCode As Long = AddCode(dbc, "ADMIN")
        SavePrice(chlHandler, lCode, 7, 0, #1/1/2024#, 9D)
        SavePrice(chlHandler, lCode, 7, 0, #6/1/2024#, 11D, dteEnd:=#6/30/2024#)
        Dim typCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lCode, chlHandler, Nothing, False)

        Assert.Equal(9D, Search(typCode, 7, #5/31/2024#).FixedValue)
        Assert.Equal(11D, Search(typCode, 7, #6/15/2024#).FixedValue)
        Assert.Equal(9D, Search(typCode, 7, #7/1/2024#).FixedValue)
        Assert.Equal(11D, Search(typCode, 7, #7/1/2024#, bIncludeEnded:=True).FixedValue)
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Saving again under the same code, debtor, zone and effective date leaves one header and one
    ''' effective-date row, and the second value and its two breaks replace the first value and its
    ''' three.
    ''' </summary>
    <Fact>
    Public Sub SavingTheSameKeyAndDateReplacesItsValuesAndBreaks()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Dim lCode As Long = AddCode(dbc, "HANDLING")
        SavePrice(chlHandler, lCode, 7, 3, #1/1/2024#, 1D, decBreaks:={2D, 1.5D, 1D})
        SavePrice(chlHandler, lCode, 7, 3, #1/1/2024#, 2D, decBreaks:={3D, 2.5D})

        Assert.Equal(1, dbc.GetDataTable("SELECT [ID] FROM [PricingHeader]").Rows.Count)
        Assert.Equal(1, dbc.GetDataTable("SELECT [ID] FROM [PricingEffectiveDate]").Rows.Count)
        Dim typCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lCode, chlHandler, Nothing, False)
        ' The zone must be set to 3 to match the saved key, because Search sets only the debtor.
        typCode.SetPricingTableID(enumPricingTableType.Charge_Zone, 3)
        Dim typFound As cls_PricingSearch = Search(typCode, 7, #2/1/2024#)
        Assert.Equal(2D, typFound.FixedValue)
        Assert.Equal(2, typFound.PricingHeader.PricingEffectiveDate.QuantityBreak.Count)
        ' Break key 2 is the second break of the second save, at 2.5 a unit.
        Assert.Equal(2.5D, CType(typFound.PricingHeader.PricingEffectiveDate.QuantityBreak(2), cls_PricingQuantityBreak).ValuePerUnit)
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' GetFeedBack reads the Param behind a found price's table value. Debtor 7's price holds the
    ''' per-unit row, so prmApply comes back with its NumField1. Debtor 8's price has no apply
    ''' value, and the call with 1 instead of 0 also returns False.
    ''' </summary>
    <Fact>
    Public Sub FeedBackGivesTheParameterAPriceHoldsInATable()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Dim lCode As Long = AddCode(dbc, "ADMIN")
        ' This calc type row is the apply value saved with debtor 7's price.
        Dim lPerUnit As Long = AddParam(dbc, "VALUE_ADD_CALC_TYPE", "UNIT", ", [NumField1]", ", " & CInt(enumValueAddCalcType.enumPerUnit))
        SavePrice(chlHandler, lCode, 7, 0, #1/1/2024#, 9D, lApplyID:=lPerUnit)
        SavePrice(chlHandler, lCode, 8, 0, #1/1/2024#, 4D)
        Dim typCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lCode, chlHandler, Nothing, False)

        Dim prmApply As New ManageParameters.cls_Param
        Assert.True(typCode.GetFeedBack(Search(typCode, 7, #2/1/2024#).PricingHeader, enumPricingTableType.PRICING_HEADER, 0, prmApply))
        Assert.Equal(CDec(enumValueAddCalcType.enumPerUnit), prmApply.NumField1)
        Assert.False(typCode.GetFeedBack(Search(typCode, 8, #2/1/2024#).PricingHeader, enumPricingTableType.PRICING_HEADER, 0, New ManageParameters.cls_Param))
        Assert.False(typCode.GetFeedBack(Search(typCode, 7, #2/1/2024#).PricingHeader, enumPricingTableType.PRICING_HEADER, 1, New ManageParameters.cls_Param))
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' With no CUBIC code the conversion is 0. Once prices exist, the found rate is multiplied by
    ''' the quantity. Debtor 7 in zone 3 gets 333 × 2 = 666, or 333 alone when the last argument is
    ''' True. Zone 4 has no price of its own, so it uses the general 250 × 2 = 500.
    ''' </summary>
    <Fact>
    Public Sub CubicConversionUsesTheDebtorsZoneRateElseTheGeneralOne()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Dim objConsignment As New Consignment(chlHandler)
        Assert.Equal(0D, objConsignment.GetCubicConversion(7, #2/1/2024#, 2D, 3, False))

        Dim lCode As Long = AddCode(dbc, "CUBIC")
        SavePrice(chlHandler, lCode, 0, 0, #1/1/2024#, 250D)
        SavePrice(chlHandler, lCode, 7, 3, #1/1/2024#, 333D)
        Assert.Equal(666D, objConsignment.GetCubicConversion(7, #2/1/2024#, 2D, 3, False))
        Assert.Equal(333D, objConsignment.GetCubicConversion(7, #2/1/2024#, 2D, 3, True))
        Assert.Equal(500D, objConsignment.GetCubicConversion(7, #2/1/2024#, 2D, 4, False))
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The promotion gives one free product 200 at price 0 for every 10 of product 100 ordered by
    ''' customer group 4. An order of 25 holds two whole multiples of 10, so it earns 2 free, and
    ''' the free line takes the ordering line's tax ID.
    ''' </summary>
    <Fact>
    Public Sub PromotionAddsChangesAndRemovesFreeLines()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Assert.True(dbc.ExecSQL("INSERT INTO [PromotionPrice] ([Code], [Description], [IsSalesOrder], [CustomerGroupID], [ProductID], [MinQty], [FreeProductID], [FreeQty], [FreeUnitPrice], [StartDate], [Active]) VALUES " &
                                "('B10', 'Free widget', 1, 4, 100, 10, 200, 1, 0, " & dbc.Date2SQL(#1/1/2024#) & ", 1)"))
        Dim typHeader As New cls_GetPromoPriceHeader With {.IsSalesOrder = True, .CustomerID = 1, .CustomerGroupID = 4, .PriceDate = #2/1/2024#}
        typHeader.Lines.Add(New cls_GetPromoPriceLine With {.ID = 11, .ProductID = 100, .Qty = 25, .TaxID = 2})

        Dim typResult As cls_GetPromoPriceResult = clsGetPromoPrice.CalcPromoPrice(typHeader, chlHandler, Nothing, Nothing, False)
        Assert.True(typResult.PricedOK)
        Assert.Equal(200L, typResult.NewLines.Single.ProductID)
        Assert.Equal(2D, typResult.NewLines.Single.Qty)
        Assert.Equal(2L, typResult.NewLines.Single.TaxID)

        ' The order already holds the free line with 1, and an earlier order gave 1: nothing changes.
        typHeader.Lines.Add(New cls_GetPromoPriceLine With {.ID = 12, .ProductID = 200, .Qty = 1, .PromotionPriceID = typResult.NewLines.Single.PromotionPriceID})
        ' IsPrevOrder marks a line from an earlier order. One free unit on this order plus one
        ' given earlier makes up the entitlement of 2, so no line is added, changed or removed.
        typHeader.Lines.Add(New cls_GetPromoPriceLine With {.ProductID = 200, .Qty = 1, .PromotionPriceID = typResult.NewLines.Single.PromotionPriceID, .IsPrevOrder = True})
        typResult = clsGetPromoPrice.CalcPromoPrice(typHeader, chlHandler, Nothing, Nothing, False)
        Assert.Empty(typResult.NewLines)
        Assert.Empty(typResult.UpdateLines)
        Assert.Empty(typResult.RemoveLines)

        ' Another customer group: the promotion no longer applies and its line goes.
        typHeader.CustomerGroupID = 5
        ' Group 5 does not qualify, so the free line on this order is listed for removal by its
        ' ID, 12.
        typResult = clsGetPromoPrice.CalcPromoPrice(typHeader, chlHandler, Nothing, Nothing, False)
        Assert.Equal(12L, typResult.RemoveLines.Single)
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PriceLevelIsReadByTheCallersClause()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        Assert.True(dbc.ExecSQL("INSERT INTO [PriceLevel] ([Code], [Description], [DiscountLevel]) VALUES ('TRADE', 'Trade', 10), ('LIST', 'List price', 0)"))
        Assert.Equal("LIST", clsPriceLevel.GetPriceLevel("WHERE DiscountLevel = 0", chlHandler, dbc).Code)
        Assert.Equal(0L, clsPriceLevel.GetPriceLevel("WHERE DiscountLevel = 5", chlHandler, dbc).ID)
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub
End Class
