''' <summary>
''' Links a production line to a product group; the constructor does nothing.
''' </summary>
Public Class cls_MFG_ProductionLineGroup
  Public ID As Integer
  Public ProductionLineID As Integer
  Public ProductGroupID As Integer

  Sub New()

  End Sub
End Class
