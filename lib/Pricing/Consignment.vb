Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' The consignment pricing engine: the rates a consignment's charges are worked from. The cubic
''' conversion (kilograms charged per cubic metre) is the price of the pricing code "CUBIC", keyed
''' by debtor and charge zone (a key of 0 is the rate for all).
''' </summary>
Public Class Consignment
    Protected _chlHandler As Handler

    Private Const CubicConversionPricingCode As String = "CUBIC"

    Public Sub New(ByVal chlHandler As Handler)
        _chlHandler = chlHandler
    End Sub

    ''' <summary>
    ''' The weight that decCubic cubic metres count as for the debtor and charge zone on dteDate
    ''' (with bRateOnly, the rate itself); 0 when no rate is set up or on an error, which goes to the
    ''' handler.
    ''' </summary>
    Public Function GetCubicConversion(ByVal lDebtorID As Long, ByVal dteDate As Date, ByVal decCubic As Decimal, ByVal lChargeZoneID As Long,
                                       ByVal bRateOnly As Boolean) As Decimal
        If _chlHandler Is Nothing Then Return 0
        Try
            Dim lCodeID As Long = CLng(Val(New PricingCodeInformation(_chlHandler, Nothing).GetData(CubicConversionPricingCode, ManageParameters.ReturnTypes.ID).ToString))
            Dim typCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lCodeID, _chlHandler, Nothing, True)
            If typCode Is Nothing Then Return 0
            typCode.SetPricingTableID(enumPricingTableType.Debtor, lDebtorID)
            typCode.SetPricingTableID(enumPricingTableType.Charge_Zone, lChargeZoneID)
            Dim typSearch As New cls_PricingSearch
            typCode.AssignToPricingSearch(typSearch, dteDate, enumPricingTableType.None)
            Select Case typCode.SearchPricingValues(typSearch, False, True, False)
                Case TrueFalseErrorType.True
                    If bRateOnly Then Return typSearch.FixedValue
                    Return decCubic * typSearch.FixedValue
                Case TrueFalseErrorType.Error
                    If _chlHandler.DatabaseObject.GetErrorException IsNot Nothing Then
                        _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                        _chlHandler.DatabaseObject.ClearErrorException()
                    End If
            End Select
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function
End Class
