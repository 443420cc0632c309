''' <summary>
''' The RECORD_LOCK_TYPE parameter each lock belongs to: the value is the parameter's NumField1, as DBStructure looks them up by number (Consignment 1, Manifest 7, CustomerOrder 33, CreditorInvoice 40, PurchaseOrder 87, SalesOrder 91, Job_MFG 94, WorkCentreEdit 95, FML_BatchCard 105, FML_MasterBatch 155, WorkCentreBusyScheduling 177, TimeCard 189, MOVEMENTORDER 199). The others take unused numbers.
''' </summary>
Public Enum eRecordLockType
    Consignment = 1
    Manifest = 7
    CustomerOrder = 33
    CreditorInvoice = 40
    PurchaseOrder = 87
    SalesOrder = 91
    Job_MFG = 94
    WorkCentreEdit = 95
    FML_BatchCard = 105
    FML_MasterBatch = 155
    WorkCentreBusyScheduling = 177
    LockType_TimeCard = 189
    MOVEMENTORDER = 199
    DataWizardReport = 231
    Bulk_Pick_Slip_Creation = 232
    Fleet = 233
    BatchPickJob = 235
    Creditor = 236
    ReAllocateReservedStock = 241
    CRM = 243
End Enum
