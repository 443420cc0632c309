''' <summary>
''' Looks up the text for a consignment credit status in the CONSIGNMENT_CREDIT_STATUS parameter
''' list, keeping the view in a shared field between calls.
''' </summary>
Public Class clsConsignCreditStatusVar

    'Dataviews
    Private Shared _dtvView As DataView

    'Misc
    Private Shared _lLastLanguageID As Long

    Public Shared Function GetData(ByVal eStatus As e_ConsignCreditStatus, _
                                ByVal typConnection As clsConnectionVars, _
                                Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Description) As String
        Dim strData As String = ""
        Try
            'Check Language
            If _lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                _dtvView = typConnection.prmParameters.GetParamDataView("CONSIGNMENT_CREDIT_STATUS", True, False)
                If _dtvView.Table Is Nothing Then Exit Try
            End If
            ' The status's number selects the row and eField's name picks the column, e.g.
            ' Description; any match count other than one returns an empty string.
            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count = 1 Then strData = _dtvView(0).Item(eField.ToString)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return strData
    End Function

End Class
