' Holds one extra-cost record; clsExtraCost_ML reads ID, Code and Description, and the flags
' default to Active Yes, others No.
Imports DBConnector

Public Class cls_TMS_ExtraCost
  Public ID As Long
  Public Code As String = ""
  Public Description As String = ""
  Public GLAccountID As Long
  Public LastUpdated As Date
  Public LastUpdatedUserID As Long
  Public Active As YesNoType = YesNoType.Yes
  Public NonEditable As YesNoType = YesNoType.No
  Public DefaultUOMID As Long
  Public PricingCodeID As Long
  Public ApplyFuelLevy As YesNoType = YesNoType.No
End Class
