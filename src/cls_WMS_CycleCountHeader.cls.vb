' Header of one cycle count for a warehouse and principal, starting active, with its product lines
' kept in CycleCountLines.
Imports DBConnector

Public Class cls_WMS_CycleCountHeader

  Public ID As Long
  Public CountNumber As String = ""
  Public CountDate As Date
  Public WarehouseID As Long
  Public DateCreated As Date
  Public Active As YesNoType = YesNoType.Yes
  Public PrincipalID As Long
  Public UngradedOnlyFlag As YesNoType = YesNoType.No


  ''' <summary>
  ''' Starts as an empty list, never Nothing.
  ''' </summary>
  Public CycleCountLines As New List(Of cls_WMS_CycleCountLine)


End Class
