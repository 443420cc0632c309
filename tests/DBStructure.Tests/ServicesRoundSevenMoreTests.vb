''' <summary>
''' The services' jobs of round 7 (second half of the todo list) on the stand-in database: grid printing's result,
''' document mail options and the records their screens save.
''' </summary>
Public Class ServicesRoundSevenMoreTests

    ''' <summary>A grid printed through the report tool (bUseDevExpress) answers True once its preview has been shown, as the listing path does.</summary>
    <Fact>
    Public Sub AGridPrintedThroughTheReportToolReportsSuccessAfterItsPreview()
        Dim typConnection As clsConnectionVars = ServicesPrintTests.ConnectAsSuperUser()
        Dim grdList As New ICSGrid.XtraDBGrid
        CType(grdList.MainView, ICSGrid.XtraDBGridView).Columns.AddVisible("Code").Width = 120
        Dim tblList As New DataTable("List")
        tblList.Columns.Add("Code")
        tblList.Rows.Add("P7")
        grdList.DataSource = New DataView(tblList)

        Dim iPreviews As Integer
        Dim bPrinted As Boolean
        ServicesPrintTests.PreviewMarkups(Sub() bPrinted = New clsPrintObject().PrintXtraGrid(New Windows.Forms.Form With {.Text = "Products (1)"}, grdList, ICS_Enums.enumPaperLayoutType.PL_Landscape, typConnection, "", bUseDevExpress:=True), iPreviews)

        Assert.True(bPrinted)
        Assert.Equal(1, iPreviews)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
