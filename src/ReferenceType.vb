''' <summary>
''' Reference kinds numbered implicitly from CONSIGNMENT at 1 to SALESORDER at 19. Inserting a
''' member mid-list would shift every later value.
''' </summary>
Public Enum ReferenceType
    CONSIGNMENT = 1
    PICKUPDELIVERYAREA
    DEPOT
    SENDERRECEIVER
    BRANCH
    DEBTOR
    CREDITOR
    WAREHOUSE
    PROSPECT
    WEBUSER
    EMPLOYEE
    USER
    MANIFEST
    CUSTOMERORDER
    STOCKORDER
    STOCKRETURN
    PURCHASEORDER
    LOYALTYCUSTOMER
    SALESORDER
End Enum
