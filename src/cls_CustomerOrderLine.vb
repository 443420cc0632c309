' Holds one customer order line: its stored columns, customer reference fields,
' underscore-prefixed display values and two lists of related batch objects. Clone is the one
' method. It produces a copy whose batch detail lines can be edited without touching the original.
Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Data.SqlClient

Public Class cls_CustomerOrderLine
    Public ID As Long
    Public CustomerOrderID As Long
    ''' <summary>
    ''' String fields start as an empty string rather than Nothing, so they can be concatenated or
    ''' compared without a null check.
    ''' </summary>
    Public LineNumber As String = ""
    Public LineTypeID As Long
    Public ProductID As Long
    Public ProductUOMID As Long
    Public QtyOrdered As Double
    Public QtyShipped As Double
    Public BackOrderQty As Double
    Public LineCompleted As Integer
    Public ChargeQuantity As Double
    Public ChargingMethodID As Long
    Public ChargeRate As Double
    Public FixedChargeAmount As Double
    Public ChargingUOMID As Long
    Public UnitCost As Double
    Public TaxID As Long
    Public TaxRate As Double
    Public Discount As Double
    Public Tax As Double
    Public LineTotal As Double
    Public Comment As String = ""
    Public InvoiceLineID As Long
    Public ConsolidPickingSlipID As Long
    Public SOHQuantity As Double
    Public DiscPercentage As Double
    Public DiscountAmount As Double
    Public TransactionRequestID As Long ' placeholder to store request created for sales order line
    Public OrderedBarcode As String = ""
    Public OrderedPackQty As Decimal = 0
    Public ShortStockFlag As YesNoType = YesNoType.No
    Public PickedByUserID As Long  '2D! Made this pseudo property 

    'Additioinal fields:
    Public CustomerLineRef As String = ""   '4D!, 6A!
    Public CustomerLineNo As String = ""   '4D!, 6A!
    Public CustomerPONumber As String = ""
    Public CustomerProductNumber As String = ""
    Public CustomerOrderedQty As Decimal = Decimal.Zero 'Total amount actually ordered by the customer regardles of products instock.
    Public SOHQtyAllocated As Decimal       'Total of allocated By Products (From Batches)
    Public DeliberateZeroPickFlag As Integer    'Flag If the line was selected WITHOUT not adding to batch picks.
    Public CustomerOrderedProductCode As String = ""
    Public ManualOverride As YesNoType = YesNoType.No 'Manual override for re-allocation
    Public OrigCustomerOrderLineID As Long  '8A!
    Public RequireSlipsheet As YesNoType = YesNoType.No '9A!

    ''' <summary>
    ''' Created with every instance, so it is never Nothing on a new line. Clone gives the copy its
    ''' own list of cloned details.
    ''' </summary>
    Public BatchDetailLines As New List(Of cls_CustomerOrderBatchDetail)
    ''' <summary>
    ''' Clone does not rebuild this list, so a clone and its source share the same list object and
    ''' the batches in it.
    ''' </summary>
    Public ProductBatches As New List(Of cls_WMS_ProductBatch) ' Used in ConvertToSOL

    'Display Parameters
    Public _OrigQtyOrdered As Decimal
    Public _OrigQtyShipped As Decimal
    Public _OrigSOHQtyAllocated As Decimal

    Public _OrigProductID As Long   '1A!-product id
    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _TraceabilityID As Long
    Public _ProductUOMCode As String = ""
    Public _ProductUOMDescription As String = ""
    Public _ProductUOMConvQty As Decimal
    Public _ProductWeight As Decimal
    Public _ProductVolume As Decimal
    Public _ChargingUOMCode As String = ""
    Public _TaxCode As String = ""
    Public _TaxDescription As String = ""

    Public _ChargingMethodCode As String = ""
    Public _ChargingMethodDesc As String = ""
    Public _ProductGroupID As Long
    Public _IsDeleted As Boolean
    Public _OrigLineID As Long
    Public _ChargeUOMType As eUOMType = eUOMType.Unknown
    Public _BatchesOverpicked As Boolean
    Public _IsKitProduct As Boolean
    Public _IsKitPick As Boolean

    Public _BatchGradedSOHQty As Decimal

    ''' <summary>
    ''' MemberwiseClone copies every field by value, which for lists means copying the reference.
    ''' BatchDetailLines is then swapped for a new list filled with each detail's own Clone, while
    ''' ProductBatches stays shared. If cloning a detail throws, the error is reported and the
    ''' partly built copy is returned.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_CustomerOrderLine
        ' This first instance is returned only if MemberwiseClone itself throws; otherwise the
        ' next line replaces it.
        Dim result As New cls_CustomerOrderLine
        Try
            result = DirectCast(Me.MemberwiseClone(), cls_CustomerOrderLine)

            result.BatchDetailLines = New List(Of cls_CustomerOrderBatchDetail)

            For i As Integer = 0 To Me.BatchDetailLines.Count - 1
                result.BatchDetailLines.Add(Me.BatchDetailLines(i).Clone(typConnection))
            Next
            Return (result)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (result)
    End Function


End Class
