''' <summary>
''' Jobs that look a record up by its known ID (iGetDetails.GetDetails) to name it in what they report: a locked creditor's
''' opening documents, a short kit component, a job material with no stock row, a handheld's new serial with no stock to swap;
''' on the stand-in database.
''' </summary>
Public Class LookupByIDJobsTests

    ''' <summary>A user row, as lock messages name their holder; returns its ID.</summary>
    Private Shared Function AddUser(ByVal typConnection As clsConnectionVars, ByVal sUsername As String) As Long
        ' Username and Name get the same value, so the lock message reads the same whichever of
        ' the two columns it names the holder by.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES (@Username, @Username)", New Hashtable From {{"@Username", sUsername}}))
        Return typConnection.dbcConnector.Identity
    End Function

    ''' <summary>The one message the handler kept, without its time stamp.</summary>
    Private Shared Function OnlyMessage(ByVal typConnection As clsConnectionVars) As String
        ' The history holds every kept message; the next assert fails if there is more than one
        ' line.
        Dim sHistory As String = typConnection.chlHandler.GetMessageHistory()
        Assert.DoesNotContain(vbCrLf, sHistory)
        ' The format string is used only for its length: it drops the 20-character time stamp and
        ' its trailing space, leaving the text after it.
        Return sHistory.Substring("yyyy-MM-dd HH:mm:ss ".Length)
    End Function

    ''' <summary>clsCreditorInitialLoad keeps its parameter IDs in Shared fields, read from the first database it meets.</summary>
    Private Shared Sub ForgetCreditorLoadIDs()
        ' Reflection sets the Shared field back to 0, so an ID cached from another test's database
        ' is not reused against this one.
        GetType(clsCreditorInitialLoad).GetField("_lTxnTypeID", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, 0L)
    End Sub

    <Fact>
    Public Sub OpeningDocumentsOfACreditorLockedByAnotherUserAreSkippedAndTheCreditorIsNamed()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' This is reset both before the test and in Finally, so neither an earlier nor a later
        ' test shares IDs with this database.
        ForgetCreditorLoadIDs()
        Try
            ' The transaction date literal below is month-first, so it falls in March, which this
            ' opens.
            LedgerTests.AddOpenMarch(typConnection)
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name], [Active]) VALUES ('C001', 'Bolt Supplies', 1)"))
            Dim lCreditorID As Long = typConnection.dbcConnector.Identity()
            Dim typLoads() As cls_FMS_CreditorInitialLoad = {New cls_FMS_CreditorInitialLoad With {.CreditorID = lCreditorID, .Reference = "INV-1", .Description = "Old invoice", .TranDate = #3/2/2026#, .DueDate = #4/1/2026#, .Amount = 300}}
            ' The save must succeed so that an initial-load row exists for UpdateLoading to find.
            Assert.True(clsCreditorInitialLoad.SaveCreditorInitialLoad(lCreditorID, typLoads, typConnection))
            ' anna takes the lock while she is the current user; switching UserID to ben
            ' afterwards makes the lock belong to someone else.
            typConnection.chlHandler.UserID = AddUser(typConnection, "anna")
            Assert.True(clsRecordLock.LockRecord(eRecordLockType.Creditor, lCreditorID, typConnection))
            typConnection.chlHandler.UserID = AddUser(typConnection, "ben")

            Dim dtvPeriods As DataView = Nothing
            ' Every load row's ID is passed in, and the progress bar and label are throwaway
            ' controls. dtvPeriods starts as Nothing.
            clsCreditorInitialLoad.UpdateLoading(typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorInitialLoad]"), New System.Windows.Forms.ProgressBar, New System.Windows.Forms.Label, dtvPeriods, typConnection)

            ' No creditor transaction was written, so the locked creditor's document was skipped
            ' rather than posted.
            Assert.Equal(0, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_CreditorTransaction]").Rows.Count)
            ' The creditor is named by the code and name looked up from its ID, followed by the
            ' lock holder's username.
            Assert.Equal("frmCreditorInitialLoadUpdate_1: " & vbTab & "[C001] Bolt Supplies locked by anna", OnlyMessage(typConnection))
        Finally
            ForgetCreditorLoadIDs()
        End Try
    End Sub

    <Fact>
    Public Sub KitWithAShortComponentNamesTheKitAndTheComponent()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lIDs As New Dictionary(Of String, Long)
        For Each sCode As String In {"KIT", "BOLT"}
            ' Only KIT is flagged as a kit; BOLT is an ordinary product.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [ShortDescription], [LongDescription], [IsKitProduct], [Active]) VALUES (@Code, @Code, @Code, @Kit, 1)", New Hashtable From {{"@Code", sCode}, {"@Kit", If(sCode = "KIT", 1, 0)}}))
            lIDs(sCode) = typConnection.dbcConnector.Identity
        Next
        ' ProductID is the kit and KitProductID its component. At 3 per kit, five kits need 5 × 3
        ' = 15 bolts.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ProdKitProd] ([ProductID], [KitProductID], [KitQuantity]) VALUES (@KitID, @PartID, 3)", New Hashtable From {{"@KitID", lIDs("KIT")}, {"@PartID", lIDs("BOLT")}}))
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Description], [Active]) VALUES (1, 'A', 'A', 1)"))
        ' Identity is read while the Hashtable is built, before this insert runs, so @BinID is the
        ' bin added just above. The 14 units in that bin leave the kit one bolt short.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [SOHQty]) VALUES (-1, @ProductID, 1, @BinID, 14)", New Hashtable From {{"@ProductID", lIDs("BOLT")}, {"@BinID", typConnection.dbcConnector.Identity}}))

        ' Five kits need 15 bolts and 14 are in stock.
        Dim dtsBins As DataSet = clsSalesOrderPickBin.GetPickBins_Kit(Today, New List(Of Long), lIDs("KIT"), 5, 1, clsSalesOrderPickBin.InitialiseReservationsView(typConnection), typConnection)

        ' No bins come back, because the component cannot cover the full quantity.
        Assert.Empty(dtsBins.Tables(0).Rows)
        ' The message gives the kit code, the required component quantity of 15, and the short
        ' component's code.
        Assert.Equal("frmStockMovement_26: KIT, 15, BOLT", OnlyMessage(typConnection))
    End Sub

    <Fact>
    Public Sub JobWhoseMaterialHasNoStockRowInItsWarehouseIsRefusedNamingTheMaterial()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lFrame, lTube As Long
        Dim typJob As cls_MFG_Job = MfgJobTests.NewReleasedJob(typConnection, lFrame, lTube)
        ' The frame is made in warehouse 3; no warehouse is named for its materials.
        typJob.WarehouseID = 0

        ' The insert is refused because the material has no stock row in the job's warehouse.
        Assert.False(New clsMFGJob(typConnection).InsertMFG_Job(typJob, False, typConnection))

        ' The refusal names the material by its product code.
        Assert.Equal("clsMFGJob_2: TUBE", OnlyMessage(typConnection))
    End Sub

    <Fact>
    Public Sub HandheldPickOfANewSerialWithNoStockToSwapNamesTheProductAndTheOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        ' This stores the Yes value for DO_NOT_AUTOMATICALLY_GEOCODE in the ADDRESS preference
        ' group before an order with a destination address is inserted.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)",
                                                       New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}}))
        Dim lBoltID As Long = MfgJobTests.SeedProduct(typConnection, "BOLT")
        ' The order is placed in warehouse 4 with the Entered physical status.
        Dim typOrder As New cls_CustomerOrder With {.OrderDate = New Date(2026, 7, 1), .PrincipalID = 3, .CustomerID = 12, .WarehouseID = 4,
                                                    .OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Entered, ManageParameters.ReturnTypes.NumField1, False),
                                                    .DestinationAddress = New cls_Address With {.Address = "3 Quay Street", .Suburb = "Harbour", .Postcode = "2000"}}
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.LineNumber = "1", .ProductID = lBoltID, .QtyOrdered = 1})
        ' A non-empty return means the order was saved; the order and line IDs used below are read
        ' from typOrder after this call.
        Assert.NotEqual("", clsCustomerOrder.InsertCustomerOrder(typOrder, False, WMS_CommonFunction.e_SystemType.WMS, typConnection))
        ' The handheld picked one of a serial it made up (CreateSerial); warehouse 4 holds no bolts to swap for it.
        Dim hshPick As New Hashtable From {{"@OrderID", typOrder.ID}, {"@LineID", typOrder.CustomerOrderLines(0).ID}, {"@Type", CInt(eServerQueueReferenceType.CustomerOrder)}}
        ' One Hashtable feeds all three inserts, each of which uses only some of its keys.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ServerCustomerOrderPick] ([CustomerOrderID], [DispatchBinID], [UserID]) VALUES (@OrderID, 90, 1)", hshPick))
        ' CreateSerial = 1 marks S-NEW as a serial the handheld made up. One unit is ordered,
        ' picked and shipped.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ServerCustomerOrderPickBatches] ([CustomerOrderID], [CustomerOrderLineID], [SerialBatch], [BinLocationID], [StockBinLocationID], [QtyOrdered], [QtyPicked], [QtyShipped], [ScannedFlag], [CreateSerial]) VALUES (@OrderID, @LineID, 'S-NEW', 10, 10, 1, 1, 1, 1, 1)", hshPick))
        ' The queue entry points at the order by its ID under the CustomerOrder reference type, so
        ' ProcessQueue picks up the pick rows above.
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [ServerQueue] ([ReferenceTypeEnum], [ReferenceID], [UserID], [LogWhen], [ActionEnum]) VALUES (@Type, @OrderID, 1, GETDATE(), 1)", hshPick))

        clsServerQueue.ProcessQueue(typConnection)

        ' The product is named by its code and the order by the order number it was given when
        ' inserted.
        Assert.Equal("CreateNewSerial: clsServerQueue_1: BOLT, CO000001-00", OnlyMessage(typConnection))
    End Sub

End Class
