''' <summary>
''' Hands out one shared Pricing.Consignment, built from the connection's handler on the first call
''' and returned unchanged to every later caller whatever connection they pass.
''' </summary>
Public Class clsPricing
    Private Shared _typConsignment As Pricing.Consignment
    Private Shared _bInitialised_Consignment As Boolean = False

    Friend Shared Function Consignment(ByVal typConnection As clsConnectionVars) As Pricing.Consignment
        Try
            ' If construction throws, the flag stays False, the handler is told, and the next call
            ' tries again.
            If Not _bInitialised_Consignment Then
                _typConsignment = New Pricing.Consignment(typConnection.chlHandler)
                If IsNothing(_typConsignment) Then
                    _bInitialised_Consignment = False
                Else
                    _bInitialised_Consignment = True
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Consignment = _typConsignment
    End Function
End Class
