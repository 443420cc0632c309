''' <summary>Records kept about consignments, manifest lines and vehicles: the change log with the debtor's reason codes, the reasons a line was not delivered, a failed delivery's reattempt, the consignment fields a web user sees, and a vehicle's items for attention, on the stand-in database.</summary>
Public Class ConsignmentRecordsTests

    ''' <summary>A parameter row with its text and number fields; returns its ID.</summary>
    Private Shared Function AddRule(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal sCode As String, Optional ByVal dNum1 As Decimal = 0, Optional ByVal sText1 As String = "",
                                    Optional ByVal sText2 As String = "", Optional ByVal sText3 As String = "", Optional ByVal sText4 As String = "", Optional ByVal dNum3 As Decimal = 0) As Long
        ' The code is written into both Code and Description, and every row is added as active.
        ' NumField2 is never set, so only NumField1 and NumField3 carry numbers for the rules
        ' built here.
        Dim colParameters As New Hashtable From {{"@Param", sParam}, {"@Code", sCode}, {"@Num1", dNum1}, {"@Num3", dNum3}, {"@Text1", sText1}, {"@Text2", sText2}, {"@Text3", sText3}, {"@Text4", sText4}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField3], [TextField1], [TextField2], [TextField3], [TextField4], [Active]) VALUES (@Param, @Code, @Code, @Num1, @Num3, @Text1, @Text2, @Text3, @Text4, 1)", colParameters))
        ' Identity is read straight after the insert on the same connector, so it gives the Param
        ' row just added.
        Return typConnection.dbcConnector.Identity
    End Function

    <Fact>
    Public Sub ChangeLogTakesTheMostParticularReasonCode()
        ' Each test opens its own connection, and each ends by asserting that the handler's
        ' message history is empty, so an error logged during a call fails the test even when the
        ' call itself returned True.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim dbc As DBConnector.iDatabaseInterface = typConnection.dbcConnector
        ' This row's ID goes into NumField1 of each reason rule below, which ties the three rules
        ' to the Status field.
        Dim lFieldID As Long = AddRule(typConnection, "CONSIGNMENT_CHANGE_LOG_FIELD", "Status")
        ' Delivered is looked up by the number in its NumField1 rather than added, so the test
        ' relies on the database already holding that TRACKING_STATUS row.
        Dim lDeliveredID As Long = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Delivered, ManageParameters.ReturnTypes.NumField1)
        ' DMG is the PDA reason the log entry carries, and the PDA-specific rule below names the
        ' same code in its TextField2.
        Dim lDamagedID As Long = AddRule(typConnection, "PDA_NOT_DELIVERED_REASON", "DMG")
        ' The reason codes sent for a consignment's status: in general, for one PDA reason, and for one debtor.
        AddRule(typConnection, "CONSIGNMENT_CHANGE_LOG_REASON_FIELD", "ANY", lFieldID, "DELIVERED", "", "GEN", "E1")
        ' This rule has the same field and value as the general one, but its TextField2 names DMG,
        ' so it can only match while the log's PDA reason code is DMG.
        AddRule(typConnection, "CONSIGNMENT_CHANGE_LOG_REASON_FIELD", "PDA", lFieldID, "DELIVERED", "DMG", "PDA", "E2")
        ' The trailing 7 is NumField3, the debtor this rule belongs to. It matches the debtor of
        ' the consignment inserted next.
        AddRule(typConnection, "CONSIGNMENT_CHANGE_LOG_REASON_FIELD", "DEBTOR", lFieldID, "DELIVERED", "", "DBT", "E3", 7)
        ' The consignment carries debtor 7, so the log entry read back below is expected to show
        ' that debtor.
        Assert.True(dbc.ExecSQL("INSERT INTO [TMS_Consignment] ([Consignment_Number], [DebtorID]) VALUES ('CN000001', 7)"))
        Dim lConsignmentID As Long = dbc.Identity

        ' Only the consignment, date, status and reason are given here. The changed value, the PDA
        ' code and the debtor are not set, and the read below is expected to supply them.
        Assert.True(clsTMS_ConsignmentChangeLog.InsertTMS_ConsignmentChangeLog(New cls_TMS_ConsignmentChangeLog With {.ConsignmentID = lConsignmentID, .DateUpdated = #3/10/2026 2:30:00 PM#, .StatusID = lDeliveredID, .ReasonID = lDamagedID}, typConnection))

        ' The WHERE text is appended to the getter's own select, which names the log table CLG.
        Dim typLog As cls_TMS_ConsignmentChangeLog = clsTMS_ConsignmentChangeLog.GetTMS_ConsignmentChangeLog(" WHERE CLG.[ConsignmentID] = " & lConsignmentID, typConnection)
        ' None of these three were set on insert, so the read has to work them out from the
        ' status, the reason and the consignment.
        Assert.Equal("DELIVERED", typLog._ChangedFieldValue)
        Assert.Equal("DMG", typLog._PDAReasonCode)
        Assert.Equal(7L, typLog._DebtorID)
        ' The PDA's reason comes before the debtor's rule, and the debtor's before the general one.
        Assert.True(clsTMS_ConsignmentChangeLog.GetDebtorReasonCode(typLog, typConnection))
        ' Both the PDA rule and debtor 7's rule match here, and the PDA rule is expected to win.
        Assert.Equal("PDA", typLog._ReasonCode)
        ' Clearing the PDA code leaves the debtor rule and the general rule in play, and the
        ' debtor rule's event E3 is expected.
        typLog._PDAReasonCode = ""
        Assert.True(clsTMS_ConsignmentChangeLog.GetDebtorReasonCode(typLog, typConnection))
        Assert.Equal("E3", typLog._EventCode)
        ' With debtor 0, no debtor rule matches, so only the general rule's GEN reason remains.
        typLog._DebtorID = 0
        Assert.True(clsTMS_ConsignmentChangeLog.GetDebtorReasonCode(typLog, typConnection))
        Assert.Equal("GEN", typLog._ReasonCode)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ManifestLineKeepsWhyItWasNotDelivered()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Before any PDA_NOT_DELIVERED_REASON row is added, the check is expected to report false.
        Assert.False(clsTMSManifestLineNotDeliveredReason.ManifestLineNotDeliveredReason_IsUsed(typConnection))
        Dim lClosedID As Long = AddRule(typConnection, "PDA_NOT_DELIVERED_REASON", "CLOSED")
        ' Adding a single active reason row is enough to turn the check true.
        Assert.True(clsTMSManifestLineNotDeliveredReason.ManifestLineNotDeliveredReason_IsUsed(typConnection))

        ' The reason is stored by its Param ID, the value AddRule returned, along with a free-text
        ' note.
        Assert.True(clsTMSManifestLineNotDeliveredReason.InsertTMS_ManifestLineNotDeliveredReason(New cls_TMS_ManifestLineNotDeliveredReason With {.ManifestLineID = 12, .ReasonID = lClosedID, .ReasonNote = "Gate locked", .CreatedDateTime = #3/10/2026 4:00:00 PM#}, typConnection, False))

        Dim typReason As cls_TMS_ManifestLineNotDeliveredReason = clsTMSManifestLineNotDeliveredReason.GetTMS_ManifestLineNotDeliveredReason(" WHERE [ManifestLineID] = 12", typConnection)
        Assert.Equal(lClosedID, typReason.ReasonID)
        Assert.Equal("Gate locked", typReason.ReasonNote)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub VehiclesItemForAttentionIsCompletedByItsRepairJob()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Item statuses keep their number in NumField1 (0 open, 1 repaired); job status 5 is a finished repair.
        Dim lOpenID As Long = clsParamVar.GetID(typConnection, "REPAIRS_ITEM_STATUS", 0, ManageParameters.ReturnTypes.NumField1)
        Dim lRepairedID As Long = clsParamVar.GetID(typConnection, "REPAIRS_ITEM_STATUS", 1, ManageParameters.ReturnTypes.NumField1)
        Dim lFinishedID As Long = AddRule(typConnection, "REPAIRS_JOB_STATUS", "FINISHED", 5)
        ' The item starts in the open status, with no job or completed date.
        Assert.True(clsTMS_ItemForAttention.InsertTMS_ItemForAttention(New cls_TMS_ItemForAttention With {.FleetID = 3, .EnteredDate = #3/2/2026#, .RequiredDate = #3/9/2026#, .ItemDesc = "Brake light", .StatusID = lOpenID}, typConnection))
        Dim typItem As cls_TMS_ItemForAttention = clsTMS_ItemForAttention.GetTMS_ItemForAttention(" WHERE [FleetID] = 3", typConnection)
        Assert.Equal("Brake light", typItem.ItemDesc)

        ' The arguments are the item, job 41, the finished job status and the completion date.
        ' Because the job status carries 5, the item is expected to move to the repaired status.
        Assert.True(clsTMS_ItemForAttention.UpdateServiceJob(typItem.ID, 41, lFinishedID, #3/5/2026#, typConnection))

        ' Here the item is read back through the overload that takes an ID, not a WHERE string.
        typItem = clsTMS_ItemForAttention.GetTMS_ItemForAttention(typItem.ID, typConnection)
        Assert.Equal(41L, typItem.JobID)
        Assert.Equal(lRepairedID, typItem.StatusID)
        Assert.Equal(#3/5/2026#, typItem.CompletedDate)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FailedDeliveryKeepsItsReattemptAndCharge()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lClosedID As Long = AddRule(typConnection, "PDA_NOT_DELIVERED_REASON", "CLOSED")
        ' The option is a reattempt without a futile charge and the charge starts at 0. The reason
        ' is the CLOSED row's Param ID.
        Dim typReattempt As New cls_TMS_CNReattempts With {.ConsignmentID = 21, .ReattemptOption = eCNReattemptOption.Reattempt_NoFutileCharge, .ReattemptDate = "2026-03-11", .ReasonID = lClosedID, .ChargeAmount = 0}

        Assert.True(clsCNReattempts.InsertTMS_CNReattempts(typReattempt, typConnection))

        Dim typRead As cls_TMS_CNReattempts = clsCNReattempts.GetTMS_CNReattempts(" WHERE [ConsignmentID] = 21", typConnection)
        Assert.Equal(eCNReattemptOption.Reattempt_NoFutileCharge, typRead.ReattemptOption)
        Assert.Equal(lClosedID, typRead.ReasonID)
        ' Charged after all: the reattempt is kept with its charge.
        typRead.ChargeAmount = 45
        ' The update changes only the charge, and the read-back below compares it as the Double
        ' 45.0.
        Assert.True(clsCNReattempts.UpdateTMS_CNReattempts(typRead, typConnection))
        Assert.Equal(45.0, clsCNReattempts.GetTMS_CNReattempts(typRead.ID, typConnection).ChargeAmount)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ReattemptKeepsItsDateWhenSavedWhereDatesAreWrittenDayFirst()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' No date is given at insert. The date and time are then set through a parameterised
        ' UPDATE, so they are stored as a date value.
        Assert.True(clsCNReattempts.InsertTMS_CNReattempts(New cls_TMS_CNReattempts With {.ConsignmentID = 21, .ReattemptOption = eCNReattemptOption.Reattempt_NoFutileCharge}, typConnection))
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [TMS_CNReattempts] SET [ReattemptDate] = @Date", New Hashtable From {{"@Date", #3/11/2026 10:00:00 AM#}}))
        ' The thread's culture is saved here so the Finally block can put it back, which keeps
        ' later code on this thread out of en-AU.
        Dim cltSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' en-AU writes short dates day first. If the update turned the read date into text and
        ' back, a day of 12 or less could come back with day and month swapped, and the final
        ' check would catch it.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-AU")
        Try
            Dim typRead As cls_TMS_CNReattempts = clsCNReattempts.GetTMS_CNReattempts(" WHERE [ConsignmentID] = 21", typConnection)
            typRead.ChargeAmount = 45
            ' Both the read and the update run under en-AU, and only the charge is changed.
            Assert.True(clsCNReattempts.UpdateTMS_CNReattempts(typRead, typConnection))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cltSaved
        End Try

        ' The stored value is checked after the culture is restored, and it must match exactly,
        ' time of day included.
        Assert.Equal(#3/11/2026 10:00:00 AM#, CDate(typConnection.dbcConnector.GetDataSet("SELECT [ReattemptDate] FROM [TMS_CNReattempts]").Tables(0).Rows(0)(0)))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub WebUsersConsignmentFieldsAreKeptAndCleared()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' User 15 gets two fields and user 16 gets one, so clearing one user can be checked
        ' against the other.
        For Each lFieldID As Long In {3, 8}
            Assert.True(clsWebConsignmentField.InsertWebConsignmentField(New cls_WebConsignmentField With {.WebUserID = 15, .ConsignmentFieldID = lFieldID}, typConnection))
        Next
        Assert.True(clsWebConsignmentField.InsertWebConsignmentField(New cls_WebConsignmentField With {.WebUserID = 16, .ConsignmentFieldID = 3}, typConnection))

        ' The field IDs are sorted before comparing, so the getter's row order does not matter.
        Assert.Equal({3L, 8L}, clsWebConsignmentField.GetWebConsignmentFields(15, typConnection).Select(Function(f) f.ConsignmentFieldID).OrderBy(Function(l) l).ToArray())
        Dim typField As cls_WebConsignmentField = clsWebConsignmentField.GetWebConsignmentField(" WHERE [WebUserID] = 16", typConnection)
        ' The ID overload must find the same row as the WHERE-string overload.
        Assert.Equal(typField.ID, clsWebConsignmentField.GetWebConsignmentField(typField.ID, typConnection).ID)
        ' Cleared for one user, the other's stay.
        Assert.True(typConnection.dbcConnector.ExecSQL(clsWebConsignmentField.GetSQL_Delete_WebConsignmentField(15L, typConnection)))
        Assert.Empty(clsWebConsignmentField.GetWebConsignmentFields(15, typConnection))
        Assert.Single(clsWebConsignmentField.GetWebConsignmentFields(16, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
