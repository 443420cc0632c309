' Declares the ExtraCharge record on top of cls_Sync with Table and Field attributes. ID is marked
' Sync:=False, and every other field is marked Sync:=True.
Option Strict On

Imports DBConnector
Imports icsSync
Imports icsSync.cls_Sync
<Table("ExtraCharge", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_ExtraCharge

Inherits cls_Sync

<Field(Sync:=False)> _
Public ID As Long
<Field(Sync:=True)> _
Public Code As String = ""
<Field(Sync:=True)> _
Public Description As String = ""
<Field(Sync:=True)> _
Public GLAccountID As Long
<Field(Sync:=True)> _
Public TypeID As Long
<Field(Sync:=True)> _
Public LastUpdated As Date
<Field(Sync:=True)> _
Public LastUpdatedUserID As Long
<Field(Sync:=True)> _
Public Active As YesNoType = YesNoType.Yes
<Field(Sync:=True)> _
Public NonEditable As YesNoType = YesNoType.No
<Field(Sync:=True)> _
Public ApplyFuelLevy As YesNoType = YesNoType.No
<Field(Sync:=True)> _
Public ApplyToMinimum As YesNoType = YesNoType.No
''' <summary>
''' This is the only field with GUIDLookup settings, which name the PARAM table and
''' Param.PRICING_CODE as its dependant class.
''' </summary>
<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_CODE")> _
Public PricingCodePID As Long
<Field(Sync:=True)> _
Public UseCostCentreFlag As YesNoType = YesNoType.No
<Field(Sync:=True)> _
Public ManualServiceFlag As YesNoType = YesNoType.No

End Class
