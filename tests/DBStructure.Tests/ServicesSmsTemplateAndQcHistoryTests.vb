''' <summary>
''' The services on the stand-in database: an SMS template box's lookup, and a QC interval record's history with its lines'
''' updates.
''' </summary>
Public Class ServicesSmsTemplateAndQcHistoryTests

    <Fact>
    Public Sub AnSmsTemplateBoxKeepsTheTemplateItsLookupFound()
        ' Each test opens its connection through TestDatabase.Connect and ends by checking that
        ' the connection's handler logged nothing.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The SYS_PREFERENCES parameters are reset before the lookup and again after the box is
        ' disposed, so the lookup runs between two reloads of those preferences.
        clsParamVar.Reset(typConnection, "SYS_PREFERENCES")
        ' The Add helper borrowed from TransportManifestJobsTests returns the new row's identity,
        ' so lID is the template's ID that the box should find.
        Dim lID As Long = TransportManifestJobsTests.Add(typConnection, "INSERT INTO [SMSTemplate] ([TemplateName], [Message]) VALUES ('Shipped', 'Order shipped')")
        ' The details object decides what LookupCode searches: with a clsSMSTemplate, the typed
        ' text is matched against SMS templates.
        Using box As New AdvancedTextBox.AdvancedTextBox With {.CentralHandler = typConnection.chlHandler, .DetailsObject = New clsSMSTemplate}
            box.Text = "Shipped"
            Assert.True(box.LookupCode())
            Assert.Equal(lID, box.ID)
        End Using
        clsParamVar.Reset(typConnection, "SYS_PREFERENCES")
        ' An empty history proves neither the lookup nor the resets raised a message.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AQcIntervalRecordsHistoryShowsItsLinesUpdates()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim objHeaderLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QC_IntervalHeader, typConnection)
        Assert.True(objHeaderLog.StampUserUpdate(eUserUpdateType.Created, 7))
        ' A line is stamped as clsQCIntervalRecordLine.UpdateFML_QCIntervalRecordLine stamps it.
        Assert.True(New clsUserUpdateLog(eUserUpdateReferenceType.FML_QC_IntervalLine, typConnection).StampUserUpdate(eUserUpdateType.UpdateSaved, 70))
        ' The header's Created stamp for ID 7 plus the line's UpdateSaved stamp for ID 70 give 2
        ' rows, so the header's history also takes in the entries of the line IDs passed in the
        ' list.
        Assert.Equal(2, objHeaderLog.LoadUpdateLogDataview(7, New List(Of Long) From {70}, 0).Count)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
