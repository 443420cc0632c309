''' <summary>Which of a record's fields a lookup (iGetDetails.GetDetails) searches on.</summary>
Public Enum eSearchField
    ID = 1
    Code = 2
    Description = 3
End Enum
