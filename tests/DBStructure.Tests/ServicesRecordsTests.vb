''' <summary>
''' The services' smaller records on the stand-in database: widgets, web users and their password requests,
''' the menu structure, help texts and the login audit.
''' </summary>
Public Class ServicesRecordsTests

    ''' <summary>A widget's product lines, read as its callers read them.</summary>
    Private Shared Function ReadLines(lWidgetID As Long, typConnection As clsConnectionVars) As Long()
        ' The WHERE clause is built by joining the numeric ID straight into the SQL, and ORDER BY
        ' [ID] fixes the row order so that the result can be compared with an exact array.
        Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(clsWidgetLine.GetSQL_WidgetLine(typConnection, " WHERE [WidgetID] = " & lWidgetID & " ORDER BY [ID]"))
        ' Each row index from 0 to the row count minus one is turned into a line record by
        ' Populate_WidgetLine, and only its ProductID is kept, so the caller sees the product IDs
        ' in ID order.
        Return Enumerable.Range(0, dtsLines.Tables(0).Rows.Count).Select(Function(i) clsWidgetLine.Populate_WidgetLine(dtsLines, typConnection, i).ProductID).ToArray
    End Function

    <Fact>
    Public Sub WidgetIsSavedWithItsProductsAndReadBack()
        ' Every test below ends by requiring the connection's message history to be an empty
        ' string, so any message recorded during the steps fails the test even when the other
        ' asserts pass.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typWidget As New cls_Widget With {.Code = "SALES", .Description = "Sales today"}
        typWidget.Lines.Add(New cls_WidgetLine With {.ProductID = 11})
        typWidget.Lines.Add(New cls_WidgetLine With {.ProductID = 12})

        ' The insert must fill in typWidget.ID, because the read-back that follows looks the
        ' widget up by that ID.
        Assert.True(clsWidget.InsertWidget(typWidget, typConnection))
        Dim typRead As cls_Widget = clsWidget.GetWidget(typWidget.ID, typConnection)
        Assert.Equal("Sales today", typRead.Description)
        ' Products 11 and 12 must come back in the order they were added.
        Assert.Equal({11L, 12L}, typRead.Lines.Select(Function(l) l.ProductID).ToArray)
        Assert.True(clsWidget.IsExist_Widget("SALES", 0, typConnection))

        ' The widget read back is edited and saved with its lines.
        typRead.Description = "Sales this week"
        ' Dropping the first line (product 11) means that a correct update leaves only product 12
        ' stored.
        typRead.Lines.RemoveAt(0)
        Assert.True(clsWidget.UpdateWidget(typRead, typConnection))
        ' The update is committed, not left in an open transaction.
        Assert.False(typConnection.dbcConnector.IsInTransaction())
        Assert.Equal("Sales this week", clsWidget.GetWidget(typWidget.ID, typConnection).Description)
        ' The lines are read straight from their table through ReadLines rather than through
        ' GetWidget, so this checks the rows the update actually left behind.
        Assert.Equal({12L}, ReadLines(typWidget.ID, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WebUserIsSavedAndItsPasswordRequestsKeptAndDropped()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Email is given as an array holding one address record.
        Dim typUser As New cls_WebUser With {.UserName = "jo@acme.test", .Password = "pw", .DisplayName = "Jo", .DebtorID = 4,
                                       .Email = {New cls_Email With {.EmailAddress = "jo@acme.test"}}}

        Assert.True(clsWebUser.InsertWebUser(typUser, typConnection))
        ' The new user is found again by name.
        typUser = clsWebUser.GetWebUser(" WHERE [UserName] = " & typConnection.dbcConnector.Str2SQL("jo@acme.test"), typConnection)
        ' The existence check is passed the user name with 0 as its second argument.
        Assert.True(clsWebUser.IsExist_WebUser("jo@acme.test", 0, typConnection))
        ' The increment is keyed by user name while the reset takes the whole user record; each is
        ' checked by reading the user back by ID, so the stored count must go from 0 to 1 and back
        ' to 0.
        clsWebUser.IncrementFailedLoginAttempts("jo@acme.test", typConnection)
        Assert.Equal(1, clsWebUser.GetWebUser(typUser.ID, typConnection).FailedLoginAttempts)
        clsWebUser.ResetFailedLoginAttempts(typUser, typConnection)
        Assert.Equal(0, clsWebUser.GetWebUser(typUser.ID, typConnection).FailedLoginAttempts)

        ' A new Guid is made on each run, so the request ID differs every time the test runs.
        Dim typRequest As New cls_WebUserPasswordRequest With {.WebUserID = typUser.ID, .RequestID = Guid.NewGuid, .RequestDateTime = #2026-05-01 10:00#}
        Assert.True(clsWebUserPasswordRequest.SaveWebUserPasswordRequest(typRequest, typConnection))
        ' Saved again, the same request is overwritten rather than added twice.
        typRequest.RequestDateTime = #2026-05-01 10:05#
        ' The second save must update the row already stored for this RequestID, which the count
        ' of 1 over the whole table then checks.
        Assert.True(clsWebUserPasswordRequest.SaveWebUserPasswordRequest(typRequest, typConnection))
        Assert.Equal(1, typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [WebUserPasswordRequest]").Rows.Count)
        ' The request is found again by the ID that the mailed link carries.
        Dim sRequestClause As String = " WHERE [RequestID] = " & typConnection.dbcConnector.Str2SQL(typRequest.RequestID.ToString)
        Assert.Equal(typUser.ID, clsWebUserPasswordRequest.GetWebUserPasswordRequest(sRequestClause, typConnection).WebUserID)
        ' The delete is given the user rather than the request, so it drops that user's requests.
        Assert.True(clsWebUserPasswordRequest.DeleteWebUserPasswordRequests(typUser, typConnection))
        ' A lookup that finds nothing must still return a record, since .ID is read without a null
        ' check; that record's ID is 0.
        Assert.Equal(0L, clsWebUserPasswordRequest.GetWebUserPasswordRequest(sRequestClause, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub MenuStructureIsSavedWithNewChildrenUnderANewParent()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' New items carry the caller's own numbers, which the save turns into database IDs.
        Dim lstMenu As New List(Of cls_MenuStructure) From {
            New cls_MenuStructure With {.ID = 1001, ._IsNew = True, .MenuName = "mnuSales", .Description = "Sales", .Level = 0},
            New cls_MenuStructure With {.ID = 1002, ._IsNew = True, .MenuName = "mnuInvoices", .Description = "Invoices", .ParentID = 1001, .Level = 1, .SortingPosition = 1}}

        ' After the save, the child's ParentID must have been remapped to the parent's new
        ' database ID, which the next asserts check by looking both items up by MenuName.
        Assert.True(clsMenuStructure.SaveMenuStructure(lstMenu, typConnection))
        Dim lstRead As List(Of cls_MenuStructure) = clsMenuStructure.GetMenuStructure(typConnection)
        Dim typParent As cls_MenuStructure = lstRead.Single(Function(m) m.MenuName = "mnuSales")
        Assert.Equal(typParent.ID, lstRead.Single(Function(m) m.MenuName = "mnuInvoices").ParentID)

        Assert.True(clsMenuStructure.DeleteMenuStructure(lstRead.Single(Function(m) m.MenuName = "mnuInvoices"), typConnection))
        ' The whole menu read must hold exactly one item, so the test depends on the menu table
        ' holding no other rows.
        Assert.Equal({"mnuSales"}, clsMenuStructure.GetMenuStructure(typConnection).Select(Function(m) m.MenuName).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub HelpTextIsSavedAndReadBackByControl()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Only the default text is set at insert; the client-specific text is added by the update
        ' later.
        Dim typHelp As New cls_HelpText With {.ControlName = "frmInvoice.txtDueDate", .icsDefault = "The date payment is due."}

        Assert.True(clsHelpText.InsertHelpText(typHelp, typConnection))
        Assert.True(clsHelpText.IsExist_HelpText("frmInvoice.txtDueDate", typConnection))
        ' The help text is read back by control name to pick up the database ID the update needs.
        typHelp = clsHelpText.GetHelpText(" WHERE [ControlName] = " & typConnection.dbcConnector.Str2SQL("frmInvoice.txtDueDate"), typConnection)
        typHelp.icsClientSpecific = "Our terms are 30 days."
        Assert.True(clsHelpText.UpdateHelpText(typHelp, typConnection))
        Dim typRead As cls_HelpText = clsHelpText.GetHelpText(typHelp.ID, typConnection)
        ' The update must keep the default text while it stores the client-specific text next to
        ' it.
        Assert.Equal("The date payment is due.", typRead.icsDefault)
        Assert.Equal("Our terms are 30 days.", typRead.icsClientSpecific)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DangerousGoodsUnNumberIsSavedFoundByItsNumberAndDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The ID is given explicitly as 1203, and UNIDText is built from that number by MakeUNID.
        Dim typUNID As New cls_DG_UNIDInfo With {.ID = 1203, .UNIDText = clsDangerousGoodsUNID.MakeUNID(1203), .DGClassID = 3, .DGClassText = "3", .DGProperShippingDescription = "Petrol"}

        Assert.True(clsDangerousGoodsUNID.InsertDG_UNIDInfo(typUNID, typConnection))
        ' The row is found only if GetIDFromUNID turns the lower-case text "un1203" back into
        ' 1203, the ID given at insert.
        Dim typRead As cls_DG_UNIDInfo = clsDangerousGoodsUNID.GetDG_UNIDInfo(clsDangerousGoodsUNID.GetIDFromUNID("un1203"), typConnection)
        Assert.Equal("Petrol", typRead.DGProperShippingDescription)
        Assert.True(clsDangerousGoodsUNID.IsExist_DG_UNIDInfo(typUNID.UNIDText, 0, typConnection))
        Assert.True(clsDangerousGoodsUNID.DeleteDG_UNIDInfo(typRead.ID, typConnection))
        ' Once the row is deleted, the same existence check must report false.
        Assert.False(clsDangerousGoodsUNID.IsExist_DG_UNIDInfo(typUNID.UNIDText, 0, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ComPortCommandIsSavedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Port settings are held as strings, except BufferSize, which is numeric.
        Dim typCommand As New cls_ComPortCommands With {.Code = "SCALE", .Description = "Weigh bridge", .ComPort = "COM1", .BaudRate = "9600", .Databits = "8", .Parity = "None", .StopBits = "1", .BufferSize = 64, .ComMessage = "W"}

        Assert.True(clsComPortCommands.InsertComPortCommands(typCommand, typConnection))
        Dim typRead As cls_ComPortCommands = clsComPortCommands.GetComPortCommands(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL("SCALE"), typConnection)
        Assert.Equal("9600", typRead.BaudRate)
        typRead.ComPort = "COM2"
        Assert.True(clsComPortCommands.UpdateComPortCommands(typRead, typConnection))
        Assert.Equal("COM2", clsComPortCommands.GetComPortCommands(typRead.ID, typConnection).ComPort)
        Assert.True(clsComPortCommands.IsExist_ComPortCommands("SCALE", typConnection))
        ' Passing the record's own ID makes the check return false, so that row is left out of the
        ' check and a record being edited does not clash with its own code.
        Assert.False(clsComPortCommands.IsExist_ComPortCommands("SCALE", typConnection, typRead.ID))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UserPreferencesAreSavedWithThePrinterOfAReport()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The database's version, as the program reads it at start: preferences are kept from 1.65 on.
        sysInfo.SystemCurrentVersion = "1.65"
        ' The printer preference is nested inside the user preferences, so a single insert call
        ' has to store both.
        Dim typPreferences As New cls_UserPreferences With {.UserID = 5, .ColourString = "255,0,0", .UseMenuHoverDelay = DBConnector.YesNoType.Yes,
                                                            .UserPrinterPreferences = New List(Of cls_UserPrinterPreferences) From {New cls_UserPrinterPreferences With {.UserID = 5, .ReportItemID = 12, .Destination = enumICSFormsOutputDestination.DirectToPrinter, .PrinterName = "Dock printer"}}}

        Assert.True(clsUserPreferences.InsertUserPreferences(typPreferences, typConnection))
        ' Preferences are looked up by UserID 5, not by a row ID.
        Dim typRead As cls_UserPreferences = clsUserPreferences.GetUserPreferences(5, typConnection)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead.UseMenuHoverDelay)
        Assert.Equal("255,0,0", clsUserPreferences.GetColourRGBCode(5, typConnection))
        ' The printer row is read directly from its own table by report and user, which proves the
        ' insert saved the nested list.
        Assert.Equal("Dock printer", clsUserPrinterPreferences.GetUserPrinterPreferences(" WHERE [ReportItemID] = 12 AND [UserID] = 5", typConnection).PrinterName)
        typRead.ColourString = "0,0,255"
        Assert.True(clsUserPreferences.UpdateUserPreferences(typRead, typConnection))
        ' The colour read here must reflect the update, replacing the red value with the blue one.
        Assert.Equal("0,0,255", clsUserPreferences.GetColourRGBCode(5, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SelectionIsSavedWithItsFieldsAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typSelection As New cls_SelectionHeader With {.ProgramsReference = "frmDebtorListing", .Code = "NSW", .Description = "NSW customers"}
        ' The single detail is attached to the header before the insert, and Active is set to 1.
        typSelection.SelectionDetails.Add(New cls_SelectionDetail With {.ProgramsFieldName = "StateCode", .FieldDescription = "State", .SelectionType = "=", .Active = 1})

        Assert.True(clsSelectionHeader.InsertSelectionHeader(typSelection, typConnection))
        ' With True as the third argument, the details come back too, as the checks that follow
        ' require.
        Dim typRead As cls_SelectionHeader = clsSelectionHeader.GetSelectionHeader(typSelection.ID, typConnection, True)
        Assert.Equal("NSW customers", typRead.Description)
        Assert.Equal("StateCode", typRead.SelectionDetails.Single().ProgramsFieldName)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PrintRequestIsQueuedMovedToAnotherAreaAndDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The request starts in printer area 1 and is moved to area 7 further on.
        Dim typRequest As New cls_PrintRequest With {.DocumentID = 42, .DocumentType = EnumPrintRequestDocumentType.SalesOrderDespatch, .RequestDate = #2026-05-01 09:00#, .PrinterAreaID = 1, .Copies = 2}

        Assert.True(clsPrintRequest.InsertPrintRequest(typRequest, typConnection))
        Dim typRead As cls_PrintRequest = clsPrintRequest.GetPrintRequest(" WHERE [DocumentID] = 42", typConnection)
        Assert.Equal(2, typRead.Copies)
        ' Only the printer area is changed here, and the record is reread by ID to confirm the
        ' change.
        Assert.True(clsPrintRequest.ChangePrintingRequest_PrinterArea(typRead.ID, 7, typConnection))
        Assert.Equal(7L, clsPrintRequest.GetPrintRequest(typRead.ID, typConnection).PrinterAreaID)
        Assert.True(clsPrintRequest.DeletePrintRequest(typRead.ID, typConnection))
        ' As with the other lookups, a deleted request comes back as a record whose ID is 0.
        Assert.Equal(0L, clsPrintRequest.GetPrintRequest(typRead.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub LoginIsAuditedAndItsLogoutStamped()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typLogin As New cls_LoginAudit With {.UserID = 3, .IPAddress = "127.0.0.1", .MachineName = "TILL1", .VersionNumber = "1.0", .LoginTime = #2026-05-01 08:00#}

        Assert.True(clsLoginAudit.InsertLoginAudit(typLogin, typConnection))
        ' The caller keeps the new row's ID for the logout.
        typLogin.ID = typConnection.dbcConnector.Identity
        ' LogOut needs only the row ID that was kept above.
        Assert.True(clsLoginAudit.LogOut(typLogin.ID, typConnection))
        Dim typRead As cls_LoginAudit = clsLoginAudit.GetLoginAudit(typLogin.ID, typConnection)
        Assert.Equal("TILL1", typRead.MachineName)
        ' Only that some logout time was stored is checked, not what its value is.
        Assert.NotEqual(Date.MinValue, typRead.LogoutTime)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SyncDatabaseJobAndScheduleAreSavedAndReadBack()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Database, job and schedule form a chain: the job points at the database through
        ' DBReferenceID, and the schedule points at the job through JobID.
        Dim typDatabase As New cls_SYN_Database With {.Code = "SITE1", .Name = "Site one", .DBServerAddress = "localhost", .DBServerPortNo = "1433", .DBName = "site1", .DBUserName = "sync", .DBUserPassword = "pw"}
        Assert.True(clsSYN_Database.InsertSYN_Database(typDatabase, typConnection))
        ' Each insert is followed by a read by code, so that the ID the next record refers to is
        ' the one stored.
        typDatabase = clsSYN_Database.GetSYN_Database(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL("SITE1"), typConnection)
        Dim typJob As New cls_SYN_Job With {.Code = "PRODUCTS", .Description = "Send products", .DBReferenceID = typDatabase.ID, .SQLStatement = "SELECT * FROM [Product]"}
        Assert.True(clsSYN_Job.InsertSYN_Job(typJob, typConnection))
        typJob = clsSYN_Job.GetSYN_Job(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL("PRODUCTS"), typConnection)
        Dim typSchedule As New cls_SYN_Schedule With {.Code = "NIGHTLY", .Name = "Every night", .JobID = typJob.ID, .StartDateTime = #2026-05-01 23:00#, .EndDateTime = #2026-12-31 23:00#, .Frequency = 1}
        Assert.True(clsSYN_Schedule.InsertSYN_Schedule(typSchedule, typConnection))

        Dim typRead As cls_SYN_Schedule = clsSYN_Schedule.GetSYN_Schedule(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL("NIGHTLY"), typConnection)
        Assert.Equal(typJob.ID, typRead.JobID)
        ' The links are followed back from the schedule to its job and then to the database,
        ' ending at the database name given at the start.
        Assert.Equal("site1", clsSYN_Database.GetSYN_Database(clsSYN_Job.GetSYN_Job(typRead.JobID, typConnection).DBReferenceID, typConnection).DBName)
        typRead.Name = "Every weeknight"
        Assert.True(clsSYN_Schedule.UpdateSYN_Schedule(typRead, typConnection))
        ' The renamed schedule is read again by its ID to confirm the update.
        Assert.Equal("Every weeknight", clsSYN_Schedule.GetSYN_Schedule(typRead.ID, typConnection).Name)
        ' The job and database existence checks are given only a code, with no ID.
        Assert.True(clsSYN_Job.IsExist_SYN_Job("PRODUCTS", typConnection))
        Assert.True(clsSYN_Database.IsExist_SYN_Database("SITE1", typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ImportMappingIsSavedAndFoundByItsTypeAndData()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' A mapping is keyed by the pair of its type and its data text, and ReferenceID is the
        ' value it maps to.
        Dim typMapping As New cls_ImportMapping With {.MappingType = eImportMappingType.EDI_SenderReceiver, .MappingData = "ACME-DC", .Description = "Acme DC", .ReferenceID = 42}

        Assert.True(clsImportMapping.InsertImportMapping(typMapping, typConnection))
        ' The lookup by type and data must find the row just inserted, carrying ReferenceID 42.
        Dim typRead As cls_ImportMapping = clsImportMapping.GetImportMapping(eImportMappingType.EDI_SenderReceiver, "ACME-DC", typConnection)
        Assert.Equal(42L, typRead.ReferenceID)
        Assert.True(clsImportMapping.IsExist_ImportMapping(eImportMappingType.EDI_SenderReceiver, "ACME-DC", typConnection))
        typRead.ReferenceID = 43
        Assert.True(clsImportMapping.UpdateImportMapping(typRead, typConnection))
        ' The reread by ID must show the new ReferenceID of 43.
        Assert.Equal(43L, clsImportMapping.GetImportMapping(typRead.ID, typConnection).ReferenceID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub DataMapDesignLayoutsAreSavedAndReadBackForTheirSelect()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both layouts share DataMapSelectID 9, so a single read by that ID should return both.
        Dim lstLayouts As New List(Of cls_DataMapDesignLayout) From {
            New cls_DataMapDesignLayout With {.DataMapSelectID = 9, .TableTypeEnum = 1, .TableName = "Debtor", .Attribute = "Left", .Value = "120"},
            New cls_DataMapDesignLayout With {.DataMapSelectID = 9, .TableTypeEnum = 1, .TableName = "Debtor", .Attribute = "Top", .Value = "40"}}

        ' The save returns nothing to check, so the read that follows is the only proof that it
        ' worked.
        clsDataMapDesignLayout.SaveDataMapDesignLayout(lstLayouts, typConnection)
        Dim lstRead As List(Of cls_DataMapDesignLayout) = clsDataMapDesignLayout.GetDataMapDesignLayouts(" WHERE [DataMapSelectID] = 9", typConnection)
        ' Each layout is turned into "Attribute=Value" and sorted, so the comparison does not
        ' depend on the order the rows come back in; "Left=120" sorts before "Top=40".
        Assert.Equal({"Left=120", "Top=40"}, lstRead.Select(Function(l) l.Attribute & "=" & l.Value).OrderBy(Function(s) s).ToArray)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
