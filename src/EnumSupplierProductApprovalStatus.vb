''' <summary>
''' Approval states from 1: Approved is 1, NotApproved 2 and Conditional 3.
''' </summary>
Public Enum EnumSupplierProductApprovalStatus
    Approved = 1
    NotApproved
    Conditional
End Enum
