''' <summary>
''' What a QA answer set belongs to (its ReferenceType, the QA_REFERENCETYPE codes): the
''' manufacturing checks from Product on, then the transport ones from TMS_QAAnswer on.
''' Invalid (0) is a set with no reference.
''' </summary>
Public Enum eQA_ReferenceType
    Invalid = 0
    Product = 1
    BatchCardStart = 2
    BatchCardFinish = 3
    WorkCentreShiftStart = 4
    WorkCentreShiftFinish = 5
    ProductShiftStart = 6
    ProductShiftFinish = 7
    ProductBatchIssue = 8
    EquipmentProductionTests = 9
    ProductIntervalReadings = 10
    WorkCentreIntervalChecks = 11
    DownTime = 12
    PositiveRelease = 13
    TMS_QAAnswer = 14
    TripEventType = 15
    IncidentType = 16
    InjuryType = 17
    DamageType = 18
End Enum
