''' <summary>
''' Links a sales order to a package by ID, with a flag that defaults to No. Clone returns a shallow
''' copy, or a fresh default instance if copying fails.
''' </summary>
Public Class cls_SalesOrderPackage

    Public ID As Long
    Public SalesOrderID As Long
    Public PackageID As Long
    Public CreatedAfterDespatch As DBConnector.YesNoType = DBConnector.YesNoType.No

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_SalesOrderPackage
        Dim NewO As New cls_SalesOrderPackage
        Try
            NewO = CType(Me.MemberwiseClone(), cls_SalesOrderPackage)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return NewO
    End Function

End Class
