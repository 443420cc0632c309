''' <summary>
''' Holds one transfer of a record from an old warehouse and location to a new one, with its dates,
''' user and statuses. ParentTfrID links it to another transfer.
''' </summary>
Public Class cls_RMS_Transfers
    Public ID As Long
    Public RecordID As Long
    Public OldWarehouseID As Long
    Public NewWarehouseID As Long
    Public OldLocationID As Long
    Public NewLocationID As Long
    Public TransferDate As Date
    Public CompletionDate As Date
    Public UserID As Long
    ''' <summary>
    ''' Status is the enum value. CurStatusID and PrevStatusID hold the status IDs after and before
    ''' the transfer.
    ''' </summary>
    Public Status As eRMS_TransferStatus
    Public CurStatusID As Long
    Public PrevStatusID As Long
    Public Descendants As Integer
    Public ParentTfrID As Long
    Public EmployeeID As Long
    Public Details As String = ""

    '----------------------------------------------------------------------
    'Code specific fields
    '----------------------------------------------------------------------
    Public _TransactionType As eRMS_TransactionType
    Public _DescendentCompletion As Boolean

End Class
