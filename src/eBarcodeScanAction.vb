''' <summary>
''' Barcode scan actions, explicitly numbered 1 to 13. No member has the value 2.
''' </summary>
Public Enum eBarcodeScanAction
    OntoManifest = 1
    IntoDepot = 3
    AuditScan = 4
    InboundScan = 5
    Delivery = 6
    Remove = 7
    NotDelivered = 8
    PickedUp = 9
    NotPickedUp = 10
    OnBoardForDelivery = 11
    CustDespatch = 12
    Split_Tracking = 13
End Enum
