''' <summary>
''' Holds one revision of a production line cycle, with its lines in a list created with each
''' instance.
''' </summary>
Public Class cls_MFG_ProductionLineCycle
  Public ID As Integer
  Public ProductLineID As Integer
  Public Revision As Integer
  Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
  Public EnteredDate As DateTime
  Public EnteredByID As Long
  Public ProductionLineCycleLines As New List(Of cls_MFG_ProductionLineCycleLine)
End Class
