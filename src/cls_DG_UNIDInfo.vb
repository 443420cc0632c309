''' <summary>
''' Holds one DG_UNIDInfo row; the text fields start empty, Active starts as Yes, and an unfilled
''' instance has ID 0.
''' </summary>
Public Class cls_DG_UNIDInfo
    Public ID As Integer    ' *** PRIMARY KEY ***
    Public UNIDText As String = ""
    Public DGClassID As Integer
    Public DGClassText As String = ""
    Public DGProperShippingDescription As String = ""
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public LastUpdated As Date
    Public LastUserID As Long

End Class
