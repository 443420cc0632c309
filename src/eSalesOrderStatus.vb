''' <summary>
''' Stages of a sales order on its way to despatch, as SALES_ORDER_PHYSICAL_STATUS NumField1
''' holds them. Orders up to Picking_On_Hold are current; from Despatch_In_Process on they are
''' being despatched or done.
''' </summary>
Public Enum eSalesOrderStatus
    Order_Entry = 1
    Picking_Active = 2
    Part_Despatch = 3
    Picking_On_Hold = 4
    Despatch_In_Process = 5
    Invoiced = 6
End Enum
