''' <summary>
''' Plain field record for one batch row of a stock movement. SerialBatch and ManualReason start as
''' empty strings, so they are not Nothing unless assigned. Unset DateTime fields hold
''' DateTime.MinValue.
''' </summary>
Public Class cls_StockMovementBatchDetail
    Public ID As Long
    Public StockMovementLineID As Long
    Public StockMovementID As Long
    Public ProductID As Long
    Public SerialBatch As String = ""
    Public GradeID As Long
    Public MfgDate As DateTime
    Public UseByDate As DateTime
    ''' <summary>
    ''' TransferQty and SOHQuantity are Double, so quantities may be fractional and sums can carry
    ''' floating-point rounding.
    ''' </summary>
    Public TransferQty As Double
    Public SOHQuantity As Double
    Public FromProdWHBatchBinID As Long     'Bin batch comes from
    Public ToBinLocationID As Long          'Bin to go to
    Public NewGradeID As Long    'Used with regrading a product
    Public RegradeReasonID As Long    'Used with regrading reasons
    Public ManualReason As String = ""    'Used with regrading reasons and in manual shortages.
    Public ToProductID As Long      'Used with repacking
    'SOHQtyPicked is released after Stock Order Picked
    Public FromSOHQtyPicked As Double
    'SOHQtyPutAway is released after quantity is captured in the ToBin
    Public ToSOHQtyPutAway As Double
    'ReceiptDate of batch is used to setting default batch in the BatchBinID for the Product. ie fifo on the palletreceiving date
    Public _LastReceiptDate As Date
    'BinID from which the batch is regraded
    Public _FromBinLocationID As Long
    Public _UOMID As Long
    Public _ProductCost As Double     'Product unit cost
    'R20171017 Reserving batch. Need to take this quantity out of the SOH before calculating available
    Public SOHQtyReserved As Double
End Class
