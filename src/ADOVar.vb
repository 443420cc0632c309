''' <summary>
''' Names of the tables, columns, default values and parameters that the purchase order code joins
''' into its SQL, row filters and look-ups.
''' </summary>
Public Module ADOVar
    ''' <summary>
    ''' These are Const values, so each is compiled into the code that uses it. Changing one means
    ''' rebuilding that code.
    ''' </summary>
    Public Const LANTAVIA_DB_SCHEMA_TABLE_PURCHASE_ORDER As String = "PurchaseOrder"
    Public Const LANTAVIA_DB_SCHEMA_TABLE_PURCHASE_ORDER_LINE As String = "PurchaseOrderLine"

    Public Const LANTAVIA_DB_Col_NonInventory As String = "NonInventory"
    Public Const LANTAVIA_DB_Col_PrintedFlag As String = "PrintedFlag"
    Public Const LANTAVIA_DB_Col_ProductID As String = "ProductID"
    Public Const LANTAVIA_DB_Col_PurchaseOrderLineID As String = "PurchaseOrderLineID"
    ''' <summary>
    ''' The PurchaseOrderBatchDetail part appears only in the constants' names. Each value is the
    ''' bare column name.
    ''' </summary>
    Public Const LANTAVIA_DB_Col_PurchaseOrderBatchDetail_BinLocationID As String = "BinLocationID"
    Public Const LANTAVIA_DB_Col_PurchaseOrderBatchDetail_GradeID As String = "GradeID"
    Public Const LANTAVIA_DB_Col_PurchaseOrderBatchDetail_MfgDate As String = "MfgDate"
    Public Const LANTAVIA_DB_Col_PurchaseOrderBatchDetail_QtyReceived As String = "QtyReceived"
    Public Const LANTAVIA_DB_Col_PurchaseOrderBatchDetail_SOHQtyReceived As String = "SOHQtyReceived"
    Public Const LANTAVIA_DB_Col_PurchaseOrderBatchDetail_SerialBatch As String = "SerialBatch"
    Public Const LANTAVIA_DB_Col_PurchaseOrderBatchDetail_UseByDate As String = "UseByDate"

    ''' <summary>
    ''' Each value here equals its constant's name without the sDefault_ prefix.
    ''' </summary>
    Public Const sDefault_PURCHASE_ORDER As String = "PURCHASE_ORDER"
    Public Const sDefault_ALLOW_NEGATIVE As String = "ALLOW_NEGATIVE"
    Public Const sDefault_BUY_COST_UPDATE_METHOD As String = "BUY_COST_UPDATE_METHOD"
    Public Const sDefault_LOCAL_INC_FREIGHT As String = "LOCAL_INC_FREIGHT"
    Public Const sDefault_OVERSEAS_INC_FREIGHT As String = "OVERSEAS_INC_FREIGHT"
    Public Const sDefault_PURCHASE_ORDER_IMPORT_DISCOUNT As String = "PURCHASE_ORDER_IMPORT_DISCOUNT"

    ''' <summary>
    ''' The value equals the constant's name without the sParameter_ prefix.
    ''' </summary>
    Public Const sParameter_PURCHASE_ORDER_TYPE As String = "PURCHASE_ORDER_TYPE"
End Module
