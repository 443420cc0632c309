''' <summary>
''' Budget header and its per-period lines. Each Clone is a memberwise copy. The header's Clone also
''' gives the copy a new Lines array that still holds the same line objects.
''' </summary>
Public Class cls_FMS_Budget
    Public ID As Long
    Public GLYearID As Long
    Public ReferenceTypeEnum As EnumBudgetType = EnumBudgetType.Debtor
    Public ReferenceID As Long
    Public Amount As Double
    Public GrossProfitPC As Double
    Public SalesAreaID As Long = 0
    Public UserID As Long
    Public LastUpdated As Date
    ''' <summary>
    ''' Starts as an empty array, so code that loops over it needs no Nothing check.
    ''' </summary>
    Public Lines() As cls_FMS_BudgetLine = {}

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_Budget
        Clone = New cls_FMS_Budget
        Try
            Clone = DirectCast(MemberwiseClone, cls_FMS_Budget)
            With Clone
                ' To detach the lines as well, each element's own Clone must be called.
                If Not IsNothing(Lines) Then .Lines = DirectCast(Lines.Clone(), cls_FMS_BudgetLine())
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class

Public Class cls_FMS_BudgetLine
    Public ID As Long
    Public BudgetHeaderID As Long
    Public GLPeriodID As Long
    Public Amount As Double
    ''' <summary>
    ''' This is Decimal, while the header's GrossProfitPC is Double, so copying between them needs a
    ''' conversion.
    ''' </summary>
    Public GrossProfitPC As Decimal

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_BudgetLine
        Clone = New cls_FMS_BudgetLine
        Try
            Clone = DirectCast(MemberwiseClone, cls_FMS_BudgetLine)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
