''' <summary>
''' Holds two enums; the second repeats the three codes 0 to 2 of clsCNBarcodeScan.eMatchingType.
''' </summary>
Public Class clsConsignmentScanVerification

 Public Enum EnumSelectionType
  Cancelled = 0
  ALL = 1
  Matched = 2
  Unmatched = 3
 End Enum

 Public Enum EnumMatchingType
  NoBarcode = 0
  Matched = 1
  NoConsignment = 2
 End Enum

End Class
