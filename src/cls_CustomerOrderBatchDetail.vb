' Holds one batch or serial line of a customer order, with its ordered, shipped, picked and
' stock-on-hand quantities, plus its warehouse bin, package and product references. All fields are
' public, and some have defaults such as zero picked quantity and unset picked and scanned flags.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class cls_CustomerOrderBatchDetail

    Public ID As Long
    Public CustomerOrderID As Long
    Public CustomerOrderLineID As Long
    Public ProductID As Long
    Public SerialBatchID As Long
    Public SerialBatch As String = ""
    Public QtyOrdered As Double
    Public QtyShipped As Double

    Public UseByDate As Date
    Public GradeID As Long
    Public MfgDate As Date

    'WMS FIELDS
    Public ProdWHBatchBinID As Long

    'SOH Qty
    Public SOHQtyOrdered As Double
    Public SOHQtyShipped As Double

    Public PackageID As Long

    Public ChargeQuantity As Decimal
    Public ChargingUOMID As Long

    Public QtyPicked As Double = 0
    Public PickedFlag As YesNoType = YesNoType.No
    Public ScannedFlag As YesNoType = YesNoType.No
    Public SOHQtyAllocated As Decimal

    Public _BinLocationID As Long
    Public _OrigProdWHBatchBinID As Long

    Public Product As cls_Product = New cls_Product

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy: value fields are copied, but Product still refers to
    ''' the same cls_Product object, so a change made through either copy shows in both. On
    ''' exception a new default object is returned.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_CustomerOrderBatchDetail
        Dim typCustomerOrderBatchDetail As New cls_CustomerOrderBatchDetail

        Try
            typCustomerOrderBatchDetail = MemberwiseClone()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCustomerOrderBatchDetail
    End Function

End Class
