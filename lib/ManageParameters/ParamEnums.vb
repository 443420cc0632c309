' Small enums the callers name under ManageParameters. Where a member names a PARAM column its
' number is that column's number in ReturnTypes.

''' <summary>The FREIGHT_TYPE flag that says an arrival is created: FlagField1.</summary>
Public Enum ParamFlag
    ArrivalCreated = ReturnTypes.FlagField1
End Enum

''' <summary>A PARAM column by number.</summary>
Public Enum lType
    NumField2 = ReturnTypes.NumField2
End Enum

''' <summary>A yes/no value as stored (0 no, 1 yes).</summary>
Public Enum enumYesNo
    enumNo = 0
    enumYes = 1
End Enum

''' <summary>Sort options: the default entry (FlagField1 set) first.</summary>
Public Enum enumSortOptionIDs
    SortOption_DefaultFirst = 1
End Enum

''' <summary>Document kinds (DOCUMENT_REF_TYPE enum value).</summary>
Public Enum DocumentType
    Invoice = 1
End Enum

''' <summary>The field a lookup returns.</summary>
Public Enum ParamSearchReturnTypes
    ID = ReturnTypes.ID
End Enum
