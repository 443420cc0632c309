''' <summary>
''' Holds one procedure of a formula together with its lines, finished products and cost-update
''' data. Clone starts from a member-by-member copy, then gives the copy its own ProcedureLines
''' array and a new list of cloned finished products. Formula and UpdateProductCost still refer to
''' the same objects as the original.
''' </summary>
Public Class cls_FML_Procedure
    Public ID As Long
    Public FormulaID As Long
    Public DefaultEntry As DBConnector.YesNoType
    Public IssueNo As Integer
    Public WarehouseID As Long
    Public FGWarehouseID As Long
    Public Notes As String = ""
    Public LastUpdated As Date
    Public LastUpdatedByID As Long
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public Hours As Double
    Public OverheadHours As Double
    Public Formula As cls_FML_Formula = New cls_FML_Formula
    ''' <summary>
    ''' May be Nothing; SaveProcedureLines and Clone both treat Nothing as having no lines.
    ''' </summary>
    Public ProcedureLines() As cls_FML_ProcedureLine
    Public ProcedureFinProducts As New List(Of cls_FML_ProcedureFinProduct)
    Public UpdateProductCost As New cls_UpdateProductCost
    Public _UsedInBatchCard As Boolean
    Public _OriginalID As Long
    Public _OriginalIssueNo As Integer
    Public _MakeOldInactive As Boolean
    Public _MakeNewVersion As Boolean
    Public _OrigHours As Double
    Public _OrigOverheadHours As Double

    ''' <summary>
    ''' Create a deep copy
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_FML_Procedure
        ' MemberwiseClone copies field values, so every reference field starts out shared with the
        ' original until it is replaced below.
        Dim typCopy As cls_FML_Procedure = DirectCast(Me.MemberwiseClone(), cls_FML_Procedure)

        Try
            With typCopy
                ' Array.Clone copies the array only, so both procedures hold the same line
                ' records. A Nothing array is left as Nothing in the copy.
                If Me.ProcedureLines IsNot Nothing Then
                    .ProcedureLines = DirectCast(Me.ProcedureLines.Clone(), cls_FML_ProcedureLine())
                End If
                ' A fresh list means that adding or removing finished products on the copy leaves
                ' the original's list unchanged.
                .ProcedureFinProducts = New List(Of cls_FML_ProcedureFinProduct)
                For Each typFinProduct As cls_FML_ProcedureFinProduct In Me.ProcedureFinProducts
                    .ProcedureFinProducts.Add(typFinProduct.Clone(typConnection))
                Next
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCopy
    End Function

End Class
