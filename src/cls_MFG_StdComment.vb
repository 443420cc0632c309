' Holds one standard comment record: its code, description, text block, category, audit fields and
' active flag.
Option Explicit On
Option Strict Off

Public Class cls_MFG_StdComment
  Public ID As Long
  Public Code As String = ""
  Public Description As String = ""
  Public BlockText As String = ""
  Public CategoryID As Long
  Public LastUpdated As Date
  Public LastUserID As Long
  Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
End Class
