''' <summary>
''' Holds one debtor initial-load row with its reference, dates, amount and IsUpdated flag. Clone
''' returns a shallow MemberwiseClone; on error it reports through the connection's handler and
''' returns Nothing.
''' </summary>
Public Class cls_FMS_DebtorInitialLoad
    ' Primary key
    Public ID As Long

    ' Table Fields
    Public DebtorID As Long
    Public Reference As String = ""
    Public Description As String = ""
    Public TranDate As DateTime
    Public DueDate As DateTime
    Public Amount As Double
    Public IsUpdated As Integer

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_DebtorInitialLoad
        Dim ocClone As New cls_FMS_DebtorInitialLoad

        Try
            ocClone = MemberwiseClone()
            Return ocClone

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
End Class
