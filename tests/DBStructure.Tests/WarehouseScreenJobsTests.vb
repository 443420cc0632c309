' Tests three jobs that fill a control or ask the user, each run on the test database: the product
' units grid, the schedule's hour and shift captions, and the bin capacity check. Each test opens
' a connection, seeds rows through ExecSQL or TestDatabase.AddParam, runs the job, then checks the
' result and that the handler logged only the expected messages. The grid test swaps the shared
' display formats and puts them back in a Finally. The bin test answers the dialog from an
' Application.Idle handler, which it removes again in a Finally.
Imports System.Windows.Forms

''' <summary>Warehouse jobs that fill a control or ask the user, on the stand-in database: a product's units grid, the production schedule's shift headers and the bin capacity warning.</summary>
Public Class WarehouseScreenJobsTests

    <Fact>
    Public Sub AProductsUnitsGridIsFilledWithItsUnitsAndTheColumnsOfTheSystemAndPreferences()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The unit IDs are kept because the grid shows UOMID, and the expected rows are built from
        ' them.
        Dim lEachID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "EA", 0)
        Dim lBoxID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "BOX", 0)
        With typConnection.dbcConnector
            ' A client preference row with group 0, set to Yes, is what the test relies on to add
            ' the IsAltSalesUOM column checked below.
            Assert.True(.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (0, 'USE_ALT_SALES_UOM', @YesID)", New Hashtable From {{"@YesID", clsYesNoVar.Yes(typConnection)}}))
            ' Principal 4's hinge in eaches and boxes of 12; another product's unit stays out.
            For Each oUnit As Object() In {New Object() {7, lEachID, 1D, "9300000000011"}, New Object() {7, lBoxID, 12D, "9300000000028"}, New Object() {8, lEachID, 1D, "9300000000035"}}
                ' Each array is {ProductID, UOMID, ConversionQty, GTIN}. The third row, for
                ' product 8, must not appear in product 7's grid.
                Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([PrincipalID], [ProductID], [UOMID], [ConversionQty], [GTINBarcode]) VALUES (4, @ProductID, @UOMID, @Qty, @GTIN)",
                                     New Hashtable From {{"@ProductID", oUnit(0)}, {"@UOMID", oUnit(1)}, {"@Qty", oUnit(2)}, {"@GTIN", oUnit(3)}}))
            Next
        End With
        ' The display formats the program loads at start (one table for the process, put back after).
        Dim hstFormats As Hashtable = typConnection.chlHandler.Language.Formats
        ' Only the "Decimal" key is supplied, and the grid is filled while this table is in place.
        ' The saved table goes back in the Finally, so later tests see the original formats even
        ' if SetGrid throws.
        typConnection.chlHandler.Language.Formats = New Hashtable From {{"Decimal", "#,##0.00"}}
        ' A grid with no parent form has no binding context to inherit, so it is given one for its
        ' data binding.
        Dim grdUnits As New ICSGrid.StdGrid With {.BindingContext = New BindingContext}
        Try
            ' Principal 4, product 7 and the IMS system type choose which rows and columns are
            ' loaded.
            clsProdAltUOM.SetGrid(grdUnits, 4, 7, WMS_CommonFunction.e_SystemType.IMS, typConnection)
        Finally
            typConnection.chlHandler.Language.Formats = hstFormats
        End Try

        ' Rows are expected in insert order, EA then BOX. "0.##" turns the decimals 1.00 and 12.00
        ' into "1" and "12", so the check does not depend on the stored scale.
        Dim dtvUnits As DataView = CType(grdUnits.DataSource, DataView)
        Assert.Equal({lEachID & " 1 9300000000011", lBoxID & " 12 9300000000028"},
                     dtvUnits.Cast(Of DataRowView).Select(Function(r) r("UOMID").ToString & " " & CDec(r("ConversionQty")).ToString("0.##") & " " & r("GTINBarcode").ToString).ToArray())
        ' IMS shows Saleable, and the preference adds the alternative sales unit column.
        Assert.Equal({"UOM_Description", "Description", "ConversionQty", "PrincipalBarcode", "GTINBarcode", "SKU", "Saleable", "Active", "UOMID", "IsAltSalesUOM"},
                     grdUnits.TableStyles(0).GridColumnStyles.Cast(Of DataGridColumnStyle).Select(Function(c) c.MappingName).ToArray())
        ' An empty history means the fill logged no error or notice.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheScheduleHeadsEachHourWithTheShiftsWorkingThenAndEachShiftColumnWithItsName()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Two Monday shifts meeting at 2 pm, and an inactive one the headers leave out.
        For Each sShift As String In {"'B', 'Late', '2000-01-01 14:00', '2000-01-01 22:00', 1", "'A', 'Early', '2000-01-01 06:00', '2000-01-01 14:00', 1", "'N', 'Old', '2000-01-01 06:00', '2000-01-01 22:00', 0"}
            ' Each string supplies Code, Name, StartTime, EndTime and Active, and the trailing 1
            ' sets MondayFlag. Only the time of day can matter, because the captions are asked for
            ' on other dates.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Shift] ([Code], [Name], [StartTime], [EndTime], [Active], [MondayFlag]) VALUES (" & sShift & ", 1)"))
        Next
        Dim schSchedule As New DevExpress.XtraScheduler.SchedulerControl
        ' The holiday falls on a Monday, so the caption for that day can carry both the holiday
        ' name and the Monday shifts.
        schSchedule.WorkDays.Add(New DevExpress.Schedule.Holiday(#1/4/2027#, "Bank holiday"))
        ' The scheduler is handed over through _XtraScheduler so the service can see the holiday
        ' list.
        Dim objCaptions As New clsProdSchedule_Services.CustomHeaderCaptionService(Nothing, typConnection) With {._XtraScheduler = schSchedule}
        ' Builds a one-hour TimeScaleHeader that starts at the given time and returns the caption
        ' the service writes for it.
        Dim fnHour = Function(datStart As Date) objCaptions.GetTimeScaleHeaderCaption(New DevExpress.XtraScheduler.Drawing.TimeScaleHeader With {
                                                                                          .Scale = New DevExpress.XtraScheduler.TimeScaleHour, .Interval = New DevExpress.XtraScheduler.TimeInterval(datStart, datStart.AddHours(1))})

        ' At 2 pm Early ends and Late begins, and both are listed as "A/B", with A first even
        ' though B was inserted first.
        Assert.Equal("Bank holiday 2:00 pm A/B", fnHour(#1/4/2027 2:00:00 PM#))
        ' A week later, with no holiday, 9 am falls only in Early. The inactive shift 'N' also
        ' spans 9 am but is left out.
        Assert.Equal("9:00 am A", fnHour(#1/11/2027 9:00:00 AM#))
        ' No active shift covers 11 pm, so the shift list is empty and only the trailing space is
        ' left.
        Assert.Equal("11:00 pm ", fnHour(#1/11/2027 11:00:00 PM#))
        ' Each active shift gets a column of its own length, headed with its name.
        Dim scaLate As New clsProdSchedule_TimeScale.MyShiftsTimeScale(clsShift.GetAllShifts(typConnection).Values.First(Function(s) s.Code = "B"), typConnection)
        ' The scale's length is EndTime minus StartTime: 22:00 − 14:00 = 8 hours.
        Assert.Equal(TimeSpan.FromHours(8), scaLate.Value)
        Assert.Equal("Late", scaLate.MenuCaption)
        ' The caption takes the weekday name from the start date and the shift name, set between
        ' the arrow marks.
        Assert.Equal("◄ Monday Late ►", scaLate.FormatCaption(#1/11/2027 2:00:00 PM#, #1/11/2027 10:00:00 PM#))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PuttingStockPastABinsRoomIsRefusedByDefaultAndGoesAheadWhenTheUserSaysOK()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lEachID As Long = TestDatabase.AddParam(typConnection, "UNIT_OF_MEASURE", "EA", 0)
        Dim lBinID, lProductID As Long
        With typConnection.dbcConnector
            ' A bin of 2 x 1.5 x 1 with 2 of its 3 already used and no bin class: the warning level is the whole bin.
            Assert.True(.ExecSQL("INSERT INTO [WMS_BinLocation] ([WarehouseID], [Code], [Width], [Length], [HeightDim], [VolumeUse]) VALUES (1, 'A-01', 2, 1.5, 1, 2)"))
            lBinID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [PrincipalID], [SOH_UOMID]) VALUES ('HINGE', 4, @UOMID)", New Hashtable From {{"@UOMID", lEachID}}))
            lProductID = .Identity
            ' Each unit of the product takes 0.5 of volume.
            Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([PrincipalID], [ProductID], [UOMID], [Volume]) VALUES (4, @ProductID, @UOMID, 0.5)", New Hashtable From {{"@ProductID", lProductID}, {"@UOMID", lEachID}}))
        End With
        ' Four hinges take 2 more, 4 in a bin of 3.
        Dim typUsage As New cls_BinUsage With {.BinLocationID = lBinID, .PrincipalID = 4, .ProductID = lProductID, .Quantity = 4}

        ' Without a user the question takes its default button, Cancel.
        Assert.False(clsBinUsage.Check(typUsage, typConnection))
        ' The first two tokens are the log's timestamp. The rest carries the bin code, the new use
        ' (2 + 4 × 0.5 = 4), the room 3, and 100, which matches the whole-bin warning level.
        Assert.Matches("^\S+ \S+ clsBinUsage_1: A-01, 4, 3, 100$", typConnection.chlHandler.GetMessageHistory().Trim())

        ' The user answers OK.
        Dim sAsked As String = Nothing
        ' The handler runs once the modal dialog's message loop goes idle. It records the button
        ' captions of the first open form and sets that form's DialogResult to OK, which closes
        ' the modal dialog. Because sAsked is checked first, only one form is ever answered.
        Dim hdlUser As EventHandler = Sub()
                                          ' The open forms are copied into a list before looping,
                                          ' so the loop does not walk the live collection while a
                                          ' form is being closed.
                                          For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList()
                                              If sAsked Is Nothing Then
                                                  sAsked = String.Join("/", frmOpen.Controls.OfType(Of Button).Select(Function(b) b.Text))
                                                  frmOpen.DialogResult = DialogResult.OK
                                              End If
                                          Next
                                      End Sub
        AddHandler Application.Idle, hdlUser
        ' Messages are let through so that the question is really shown as a dialog. The Finally
        ' suppresses them again and unhooks the handler, so no later test gets a dialog or an
        ' automatic answer.
        typConnection.chlHandler.SuppressMessages = False
        Dim bGoesAhead As Boolean
        Try
            bGoesAhead = clsBinUsage.Check(typUsage, typConnection)
        Finally
            typConnection.chlHandler.SuppressMessages = True
            RemoveHandler Application.Idle, hdlUser
        End Try

        Assert.True(bGoesAhead)
        ' The dialog offered a Cancel button, so OK was a deliberate answer rather than the
        ' default.
        Assert.Contains("Cancel", sAsked)
        ' Two log lines are expected: one from the refused check and one from this check.
        Assert.Equal(2, typConnection.chlHandler.GetMessageHistory().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

End Class
