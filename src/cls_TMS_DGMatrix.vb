''' <summary>
''' Holds one TMS_DGMatrix row, plus an _IsDeleted flag that SaveDGMatrixEntries checks first.
''' </summary>
Public Class cls_TMS_DGMatrix

    Public ID As Long

    'Indexes
    Public DGClassID1 As Long
    Public DGClassID2 As Long

    'Fields
    Public DGUNIDNumber1 As String = ""
    Public DGUNIDNumber2 As String = ""

    '*** HELPER FIELDS ***
    Public _IsDeleted As Boolean
End Class
