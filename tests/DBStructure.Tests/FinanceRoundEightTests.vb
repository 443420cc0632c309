''' <summary>Finance, round 8: slips that the comments of the finance files told of; on the stand-in database.</summary>
Public Class FinanceRoundEightTests

    <Fact>
    Public Sub DebtorLogoClearedWhileWorkingInAnotherLanguageIsRemoved()
        Dim typConnection As clsConnectionVars = FinanceTests.ConnectWithoutGeocoding()
        AddParam(typConnection, "SYS_PREFERENCES", "LANGCOMBO", 0, 1)
        Dim typDebtor As New cls_Debtor With {.DebtorNo = "D001", .DebtorName = "Acme Stores"}
        Using bmpLogo As New System.Drawing.Bitmap(3, 2)
            typDebtor.Logo = bmpLogo
            typDebtor._LogoHasChanged = True
            Assert.True(clsDebtor.InsertDebtor(typDebtor, typConnection))
        End Using
        Assert.NotNull(clsDebtor.GetDebtorLogo(CInt(typDebtor.ID), typConnection))

        ' The user works in the second language and takes the logo off.
        typConnection.chlHandler.Language.CurrentLanguageID = 2
        Dim typDebtorRead As cls_Debtor = clsDebtor.GetDebtor(typDebtor.ID, typConnection)
        typDebtorRead.Logo = Nothing
        typDebtorRead._LogoHasChanged = True
        Assert.True(clsDebtor.SaveDebtor(typDebtorRead, ICS_Enums.enumFormOpeningMode.MODE_EDIT, typConnection), typConnection.chlHandler.GetMessageHistory())

        Assert.Null(clsDebtor.GetDebtorLogo(CInt(typDebtor.ID), typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
