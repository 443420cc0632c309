''' <summary>
''' Budget row for one GL year, location and account, with its monthly movements. Clone copies the
''' fields, then gives the copy a new array of the same length that holds each movement's own Clone,
''' so the two objects share no movement objects. A Nothing element throws, is reported to the
''' handler, and makes Clone return Nothing.
''' </summary>
Public Class cls_FMS_GL_Budget
    ' Primary key
    Public ID As Long

    ' Fields
    Public GLYearID As Long
    Public GLLocationID As Long
    Public GLAccountID As Long
    Public UserID As Long
    Public LastUpdated As Date
    Public _GLMovements() As cls_FMS_GL_MonthlyMovement

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Budget
        Dim ocClone As New cls_FMS_GL_Budget

        Try
            ocClone = MemberwiseClone()

            With ocClone
                If IsNothing(Me._GLMovements) = False Then
                    ReDim ._GLMovements(Me._GLMovements.Length - 1)

                    For lLoop As Integer = 0 To Me._GLMovements.Length - 1
                        ._GLMovements(lLoop) = Me._GLMovements(lLoop).Clone(typConnection)
                    Next lLoop
                End If
            End With

            Return ocClone

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
End Class
