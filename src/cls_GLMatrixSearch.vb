''' <summary>
''' Holds a matrix code, five table IDs and a date, plus a quantity and fixed and variable values.
''' </summary>
Public Class cls_GLMatrixSearch

    Public GLMatrixCodeID As Long, GLMatrixTableID_1 As Long, GLMatrixTableID_2 As Long, GLMatrixTableID_3 As Long, GLMatrixTableID_4 As Long, GLMatrixTableID_5 As Long
    Public SearchDate As Date

    Public SearchQuantity As Double
    Public FixedValue As Double
    Public VariableValue As Double
End Class
