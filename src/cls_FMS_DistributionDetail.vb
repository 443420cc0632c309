''' <summary>
''' Holds one distribution detail row and its child lines; the insert builder skips it when Amount
''' is zero. Clone starts from MemberwiseClone, then gives the copy a new list filled with each
''' line's Clone, so the copy's lines can be changed without affecting the original. If the source
''' list is Nothing, the copy gets an empty list. On error, Clone reports to the connection handler
''' and returns Nothing.
''' </summary>
Public Class cls_FMS_DistributionDetail
    ' Primary key
    Public ID As Long

    ' Table Fields
    Public GL_LocationID As Long
    Public GL_AccountID As Long
    Public Amount As Decimal
    Public DocumentRefID As Long
    Public DocumentTypeID As Long
    Public DocumentDate As DateTime
    Public GL_PeriodID As Long
    Public JournalHeaderID As Long
    Public JournalLineID As Long
    Public ExchangeRate As Decimal
    Public CurrencyID As Long

    Public DistributionDetailLines As New List(Of DBStructure.cls_FMS_DistributionDetailLine)

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_DistributionDetail
        Dim ocClone As New cls_FMS_DistributionDetail
        Dim ocLine As cls_FMS_DistributionDetailLine

        Try
            ocClone = MyBase.MemberwiseClone()

            ocClone.DistributionDetailLines = New List(Of DBStructure.cls_FMS_DistributionDetailLine)

            If IsNothing(Me.DistributionDetailLines) = False Then
                For Each ocLine In Me.DistributionDetailLines
                    ocClone.DistributionDetailLines.Add(ocLine.Clone)
                Next
            End If

            Return ocClone

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
End Class
