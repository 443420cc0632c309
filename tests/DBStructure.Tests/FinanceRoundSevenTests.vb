''' <summary>Finance, round 7: adjustments ticked as additional on the payment screens; on the stand-in database.</summary>
Public Class FinanceRoundSevenTests

    <Fact>
    Public Sub AdjustmentTickedAsAdditionalIsTotalledAsAdditionalOnTheScreen()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lBankFeeID As Long = AddParam(typConnection, "PAYMENT_ADJUSTMENT_TYPE", "FEE", 1)
        Dim lRoundingID As Long = AddParam(typConnection, "PAYMENT_ADJUSTMENT_TYPE", "ROUND", 2)
        Dim lstAdjustments As New List(Of cls_PaymentAdjustments) From {New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Creditor_Payment, .AdjustmentTypeID = lBankFeeID, .Amount = 7},
                                                                         New cls_PaymentAdjustments With {.ReferenceType = ePaymentAdjustmentRefType.Creditor_Payment, .AdjustmentTypeID = lRoundingID, .Amount = 0.05, .Additional = DBConnector.YesNoType.Yes}}
        Assert.True(typConnection.dbcConnector.BeginTransaction())
        Assert.True(clsPaymentAdjustments.SaveAdjustments(4, ePaymentAdjustmentRefType.Creditor_Payment, lstAdjustments, typConnection))
        Assert.True(typConnection.dbcConnector.CommitTransaction())
        ' The payment screen's adjustments grid with the additional option: the ticked one counts as additional, as the saved totals say.
        Dim hstFormats As Hashtable = typConnection.chlHandler.Language.Formats
        typConnection.chlHandler.Language.Formats = New Hashtable From {{"Currency", "#,##0.00"}}
        Try
            Dim grdGrid As New ICSGrid.StdGrid With {.BindingContext = New System.Windows.Forms.BindingContext}
            Assert.True(New clsPaymentAdjustments().SetTableStyle_Adjustments(grdGrid, Nothing, Nothing, True, typConnection))
            Assert.True(clsPaymentAdjustments.LoadAdjustmentsToGrid(grdGrid, 4, ePaymentAdjustmentRefType.Creditor_Payment, typConnection))
            Dim decTotal, decAdditional, decNormal As Decimal
            Assert.True(clsPaymentAdjustments.GetTotalAdjustmentsAmount(grdGrid, decTotal, decAdditional, decNormal, typConnection))
            Assert.Equal({7.05D, 0.05D, 7D}, {decTotal, decAdditional, decNormal})
            Dim decSavedTotal, decSavedAdditional, decSavedNormal As Decimal
            clsPaymentAdjustments.GetTotalPaymentAdjustments(4, ePaymentAdjustmentRefType.Creditor_Payment, decSavedTotal, decSavedAdditional, decSavedNormal, typConnection)
            Assert.Equal({decSavedTotal, decSavedAdditional, decSavedNormal}, {decTotal, decAdditional, decNormal})
            Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Finally
            typConnection.chlHandler.Language.Formats = hstFormats
        End Try
    End Sub

End Class
