''' <summary>
''' The columns behind the members of SearchParam_Types and SearchParam_SortByTypes: each member
''' names its column.
''' </summary>
Friend Module ParamColumns
    ''' <summary>The column a search type searches; None or a number that names no member searches the enum value, NumField1.</summary>
    Friend Function SearchColumn(ByVal eType As SearchParam_Types) As String
        If eType = SearchParam_Types.None OrElse Not [Enum].IsDefined(GetType(SearchParam_Types), eType) Then Return "NumField1"
        Return eType.ToString()
    End Function
    ''' <summary>The column GetParamID returns for a sort type: Description or TextField2 for those, the ID otherwise.</summary>
    Friend Function ReturnColumn(ByVal eType As SearchParam_SortByTypes) As String
        Select Case eType
            Case SearchParam_SortByTypes.Description, SearchParam_SortByTypes.TextField2 : Return eType.ToString()
        End Select
        Return "ID"
    End Function
    ''' <summary>The column GetParamID orders matching rows by; the ID for None or a number that names no member.</summary>
    Friend Function SortColumn(ByVal eType As SearchParam_SortByTypes) As String
        If eType = SearchParam_SortByTypes.None OrElse Not [Enum].IsDefined(GetType(SearchParam_SortByTypes), eType) Then Return "ID"
        Return eType.ToString()
    End Function
    ''' <summary>The column GetParamClass searches for a sort type; the ID for None or a number that names no member.</summary>
    Friend Function SearchColumn(ByVal eType As SearchParam_SortByTypes) As String
        If eType = SearchParam_SortByTypes.None OrElse Not [Enum].IsDefined(GetType(SearchParam_SortByTypes), eType) Then Return "ID"
        Return eType.ToString()
    End Function
End Module
