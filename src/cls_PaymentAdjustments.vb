' Holds one payment adjustment: its reference, adjustment type, amount and an Additional flag. It
' also carries code and description fields that are filled when data is read, and can duplicate
' itself.
Imports DBConnector

Public Class cls_PaymentAdjustments
    Public ID As Long
    Public ReferenceType As ePaymentAdjustmentRefType
    Public ReferenceID As Long
    Public AdjustmentTypeID As Long
    Public Amount As Double
    Public Additional As YesNoType = YesNoType.No
    '========ADDED FROM APDB=========
    'Left Join (only needed when reading data)
    Public _AdjustmentTypeCode As String = ""
    Public _AdjustmentTypeDesc As String = ""

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy of every field. If it throws, the error is reported and
    ''' a new default instance is returned in place of the copy.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_PaymentAdjustments
        Dim cPaymentAdjustments As New cls_PaymentAdjustments
        Try
            cPaymentAdjustments = CType(MemberwiseClone(), cls_PaymentAdjustments)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cPaymentAdjustments
    End Function

End Class
