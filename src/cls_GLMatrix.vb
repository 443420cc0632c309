''' <summary>
''' Pairs a matrix-name parameter record with its matrix header. Clone copies both through their own
''' Clone methods, and the header's Clone in turn copies its single detail.
''' </summary>
Public Class cls_GLMatrix
    Public GLMatrixNameInfo As New ManageParameters.cls_Param
    Public GLMatrix As New cls_GLMatrixHeader

    Function Clone(ByVal typConnection As clsConnectionVars) As cls_GLMatrix
        Clone = Nothing
        Dim objClone As New cls_GLMatrix
        Try
            objClone = DirectCast(Me.MemberwiseClone, cls_GLMatrix)
            With objClone
                If Not IsNothing(Me.GLMatrix) Then .GLMatrix = Me.GLMatrix.Clone(typConnection)
                If Not IsNothing(Me.GLMatrixNameInfo) Then .GLMatrixNameInfo = DirectCast(Me.GLMatrixNameInfo.Clone, ManageParameters.cls_Param)
            End With
        Catch ex As Exception
            ' There is no Return here, so after a failure the copy built so far is still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            Clone = objClone
        End Try
    End Function

End Class
