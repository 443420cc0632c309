''' <summary>
''' The data types DBKnownNullData turns a column's value into.
''' </summary>
Public Enum Types
    DataTypeString = 0
    DataTypeInteger = 1
    DataTypeLong = 2
End Enum

''' <summary>
''' The result sets of a data set by position: First is Tables(0).
''' </summary>
Public Enum TablesEnumeration
    First = 0
End Enum

''' <summary>
''' Helpers for reading column values and the zero constants that calculations start from.
''' </summary>
Public Module DataFunctions

    Public Const DecimalZero As Decimal = 0D
    Public Const DblZero As Double = 0.0R

    ''' <summary>
    ''' A column's value as eType, with a NULL (DBNull or Nothing) read as that type's empty value:
    ''' 0 for the number types, "" for a string.
    ''' </summary>
    Public Function DBKnownNullData(ByVal oValue As Object, ByVal eType As Types) As Object
        Dim bIsNull As Boolean = oValue Is Nothing OrElse IsDBNull(oValue)
        Select Case eType
            Case Types.DataTypeLong
                Return If(bIsNull, 0L, CLng(oValue))
            Case Types.DataTypeInteger
                Return If(bIsNull, 0, CInt(oValue))
            Case Else
                Return If(bIsNull, "", CStr(oValue))
        End Select
    End Function

    ''' <summary>A flag as the database stores it in a bit column: 1 for True, 0 for False.</summary>
    Public Function BoolToInt(ByVal bValue As Boolean) As Integer
        Return If(bValue, 1, 0)
    End Function

End Module
