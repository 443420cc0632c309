' Holds one mapping of a child company's cost centre, given by ID, code and description, to a
' CostCentreID here, with last-change audit fields.
Imports System.Reflection

Public Class cls_ChildCostCentreMapping
    Public ID                               As Long
    Public CompanyChildID                   As Long
    Public ChildCostCentreID                As Long
    Public ChildCostCentreCode              As String = ""
    Public ChildCostCentreDesc              As String = ""
    Public CostCentreID                     As Long
    Public LastUserID                       As Long
    Public LastUpdated                      As DateTime

    Public _OrigCostCentreID                As Long

    ''' <summary>
    ''' MemberwiseClone copies all fields, and since they are numbers, dates and strings, the copy
    ''' shares nothing mutable. On failure a blank mapping is returned.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_ChildCostCentreMapping
        Clone = New cls_ChildCostCentreMapping
        Try
            Clone = MemberwiseClone()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
