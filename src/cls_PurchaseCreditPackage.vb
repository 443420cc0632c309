' Holds one link between a purchase credit and a warehouse package, as stored in the
' PurchaseCreditPackage table.
Imports DBConnector

Public Class cls_PurchaseCreditPackage
    Public ID As Long
    Public PurchaseCreditID As Long
    Public PackageID As Long
    Public CreatedAfterDespatch As YesNoType = YesNoType.No

    ''' <summary>
    ''' MemberwiseClone copies all four fields, which are value types, so the copy is independent;
    ''' if it fails, a blank instance is returned.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_PurchaseCreditPackage
        Dim cloned As New cls_PurchaseCreditPackage
        Try
            cloned = MemberwiseClone()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cloned
    End Function
End Class
