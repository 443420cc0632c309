''' <summary>
''' The RECORD_LOCK_TYPE parameter each lock belongs to: the value is the parameter's NumField1, as the files look them up by number (Consignment 1, Manifest 7, SalesOrder 91, TimeCard 189). The ones with no number in the files take free numbers.
''' </summary>
Public Enum eRecordLockType
    Consignment = 1
    Manifest = 7
    SalesOrder = 91
    LockType_TimeCard = 189
    MOVEMENTORDER = 230
    DataWizardReport = 231
    Bulk_Pick_Slip_Creation = 232
    Fleet = 233
    Job_MFG = 234
    BatchPickJob = 235
    Creditor = 236
    FML_MasterBatch = 237
    FML_BatchCard = 238
    WorkCentreBusyScheduling = 239
    WorkCentreEdit = 240
    ReAllocateReservedStock = 241
    PurchaseOrder = 242
    CRM = 243
End Enum
