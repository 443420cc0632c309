''' <summary>
''' A column of the PARAM rows. The member's name is the column name that a row filter or a
''' DataRowView uses (callers read the column by the member's ToString).
''' </summary>
Public Enum ReturnTypes
    Description = 0
    Code = 1
    Param = 2
    Value = 3
    NumField1 = 4
    Active = 5
    ID = 6
    NumField2 = 7
    NumField3 = 8
    NumField4 = 9
    NumField5 = 10
    FlagField1 = 11
    FlagField2 = 12
    FlagField3 = 13
    FlagField4 = 14
    TextField1 = 15
    TextField2 = 16
    TextField3 = 17
    TextField4 = 18
    TextField5 = 19
    FlagField5 = 20
    NumField6 = 21
    NumField7 = 22
    NumField8 = 23
    NumField9 = 24
    NumField10 = 25
    SortOrder = 26
    TextField6 = 27
End Enum

''' <summary>
''' Which column clsManageParameters searches: the column of the member's name; None searches the
''' enum value, NumField1.
''' </summary>
Public Enum SearchParam_Types
    None = 0
    ID = 1
    Code = 2
    Description = 3
    TextField1 = 4
    NumField1 = 5
    TextField2 = 6
    NumField5 = 7
    Value = 8
End Enum

''' <summary>
''' Which column GetParamID orders the rows by and GetParamClass searches: the column of the
''' member's name (None: ID). GetParamID returns the Description or TextField2 column for those
''' members and the ID for the others; see ReturnColumn, SortColumn and SearchColumn.
''' </summary>
Public Enum SearchParam_SortByTypes
    None = 0
    Code = 1
    Description = 2
    SortOrder = 3
    ID = 4
    Value = 5
    NumField1 = 6
    TextField1 = 7
    TextField2 = 8
    NumField4 = 9
    NumField6 = 10
    FlagField1 = 11
End Enum
