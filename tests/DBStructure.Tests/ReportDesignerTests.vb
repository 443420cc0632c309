''' <summary>The report designer (DWZ): builders over the database's views, reports with their criteria, on the stand-in database.</summary>
Public Class ReportDesignerTests

    ''' <summary>
    ''' Saves a builder first so its new ID can become the report's DWZBuilderID, then expects the
    ''' read-back report to bring the builder's one view and one field with it, along with its one
    ''' criterion; each Assert.Single fails on none or more than one.
    ''' </summary>
    <Fact>
    Public Sub ReportIsSavedOverItsBuilderAndReadBackWithViewsFieldsAndCriteria()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "Sales", .ViewAlias = "S", .ViewOrder = 1})
        typBuilder.Fields.Add(New cls_DWZ_Builder_Field With {.Name = "OrderNo", .FieldAlias = "Order", .FieldOrder = 1, .IncludeInSearch = DBConnector.YesNoType.Yes})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        ' The report gets its own new task schedule of type DataWizardReport, with no name or
        ' frequency set in this test.
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Open orders", .Description = "Orders not yet shipped", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        ' The criterion refers to the field by its alias "Order", the same alias the builder's
        ' field was given, and asks for values starting with "SO".
        typReport.ReportCriteria.Add(New cls_DWZ_Report_Criteria(typConnection) With {.FieldAlias = "Order", .SearchTypeEnum = cls_DWZ_Report_Criteria.enumSearchType.StartsWith, .SearchString = "SO", .IsMainCriteria = DBConnector.YesNoType.Yes})

        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))
        ' Reading back by typReport.ID relies on InsertDWZReport having set the new ID on the
        ' object it was given.
        Dim typRead As cls_DWZ_Report = clsDWZ_Report.GetDWZReport(typReport.ID, typConnection)

        Assert.Equal("Orders not yet shipped", typRead.Description)
        Assert.Equal("S", Assert.Single(typRead._DWZBuilder.Views).ViewAlias)
        Assert.Equal("Order", Assert.Single(typRead._DWZBuilder.Fields).FieldAlias)
        Assert.Equal("SO", Assert.Single(typRead.ReportCriteria).SearchString)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Fills the schedule's name, task type and run-manually frequency before the report is first
    ''' saved, and expects the name back with the schedule enabled, though Enabled is never set
    ''' here.
    ''' </summary>
    <Fact>
    Public Sub NewReportIsSavedWithTheScheduleSetBeforeItsFirstSave()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "Sales", .ViewAlias = "S", .ViewOrder = 1})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Open orders", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport)}
        ' TaskType is set again to the value the schedule's constructor was already given.
        With typReport._TaskSchedule
            .TaskType = eTaskType.DataWizardReport
            .ScheduleName = "Open orders"
            .TaskFrequency.ScheduleType = eTaskScheduleType.RunManuallyOnRequest
        End With

        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))

        Dim typRead As cls_DWZ_Report = clsDWZ_Report.GetDWZReport(typReport.ID, typConnection)
        Assert.Equal("Open orders", typRead._TaskSchedule.ScheduleName)
        Assert.Equal(DBConnector.YesNoType.Yes, typRead._TaskSchedule.Enabled)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Sets the schedule name inside the nested initializer and the frequency afterwards, then
    ''' expects the name to be found again through the reloaded report.
    ''' </summary>
    <Fact>
    Public Sub AReportsScheduleMadeForDataWizardReportsIsFoundAgainWithTheReport()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typBuilder As New cls_DWZ_Builder With {.Name = "Sales", .Description = "Sales orders"}
        typBuilder.Views.Add(New cls_DWZ_Builder_View With {.Name = "Sales", .ViewAlias = "S", .ViewOrder = 1})
        Assert.True(clsDWZ_Builder.InsertDWZBuilder(typBuilder, typConnection))
        Dim typReport As New cls_DWZ_Report(typConnection) With {.Name = "Open orders", .DWZBuilderID = typBuilder.ID, ._TaskSchedule = New cls_TaskSchedule(typConnection, eTaskType.DataWizardReport) With {.ScheduleName = "Open orders"}}
        typReport._TaskSchedule.TaskFrequency.ScheduleType = eTaskScheduleType.RunManuallyOnRequest

        Assert.True(clsDWZ_Report.InsertDWZReport(typReport, typConnection))
        Assert.Equal("Open orders", clsDWZ_Report.GetDWZReport(typReport.ID, typConnection)._TaskSchedule.ScheduleName)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
