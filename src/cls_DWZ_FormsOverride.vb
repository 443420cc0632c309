' Holds an override record: IDs for a report item, override, reference type, reference and DWZ
' form, plus notes, audit fields and an active flag.
Imports DBConnector

Public Class cls_DWZ_FormsOverride
  Public ID As Long
  Public ReportItemID As Long
  Public OverrideID As Long
  Public RefTypeID As Long
  Public ReferenceID As Long
  Public DWZFormID As Long
  Public Notes As String = ""
  Public CreatedDate As Date
  Public CreatedByID As Long
  Public LastUpdatedDate As Date
  Public LastUpdatedByID As Long
  Public Active As YesNoType = YesNoType.Yes
End Class
