''' <summary>
''' Describes one scheduled production unit: its VIN, product and BOM, run number, online and
''' offline dates and sequence, line, status, sales order, and the cycle variant it refers to. The
''' recalculate and cancelled flags are held as integers.
''' </summary>
Public Class cls_MFG_ProductionSchedule
  Public ID As Long
  Public ScheduleDate As DateTime
  Public VIN As String = ""
  Public ProductID As Long
  Public BOMID As Long
  Public RunNumber As String = ""
  Public OnLineDate As DateTime
  Public OnLineSequence As Integer = 0
  Public OffLineDate As DateTime
  Public AssemblyOrder As Integer = 0
  Public ProductionLineID As Long
  Public StatusID As Long
  Public SalesOrderID As Long
  Public IsRecalculateDates As Integer
  Public IsCancelled As Integer
  Public ProductionLineCycleVariantID As Long
#Region "Generated"
  ''' <summary>
  ''' These fields hold product, group, series and BOM descriptions alongside the IDs above.
  ''' </summary>
  Public _ProductCode As String = ""
  Public _ProductDescription As String = ""
  Public _ProductGroupID As Long = 0
  Public _ProductGroupDescription As String = ""
  Public _ProductSeriesID As Long = 0
  Public _ProductSeriesDescription As String = ""
  Public _BOMName As String = ""
  Public _BOMVersion As Integer
  Public _RunQty As Integer = 0
  Public _AfterRunNumber As String = ""
#End Region
End Class
