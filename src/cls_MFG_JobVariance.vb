Public Class cls_MFG_JobVariance
    Public ID As Long
    Public JobID As Long
    'this is the required product ID
    Public ProductID As Long
    'this is the replacement or affiliate product
    Public NewProductID As Long
    Public DateChanged As Date
    Public Quantity As Double
    Public ReasonID As Long
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so it can be read before it is set.
    ''' </summary>
    Public ReasonDesc As String = ""
    Public NewQuantity As Double
    Public DateRequired As Date
    Public UserID As Long
    Public EmployeeID As Long
    Public PrintVersion As Integer
    'This flag indicates if we want to replace one product with another
    'or if we want to use another product instead of the one requested.
    Public VariationType As Integer

    Public AmountAllocated As Double
    ''' <summary>
    ''' The fields below come in parallel sets: plain ones beside ProductID, _New ones beside
    ''' NewProductID.
    ''' </summary>
    Public _ProductCode As String
    Public _ProductDesc As String
    Public _NewProductCode As String
    Public _NewProductDesc As String
    Public _UOMID As Long
    Public _UOMCode As String
    Public _UOMDesc As String
    Public _NewUOMID As Long
    Public _NewUOMCode As String
    Public _NewUOMDesc As String
    Public _MakeItem As Integer
    Public _NewMakeItem As Integer
    Public _NonInventoryItem As Integer
    Public _NewNonInventoryItem As Integer
End Class
