' Describes one purchase order line as a cls_Sync subclass mapped to the PurchaseOrderLine table.
' Each public field carries a Field attribute whose Sync flag marks it for synchronisation or not.
' Link fields also name a GUIDLookupTable and a DependantClass for the referenced record or
' parameter. Working fields whose names start with an underscore, along with the two child lists,
' are all marked Sync:=False. Clone gives a copy of a line that has its own batch detail list and
' lab test list.
Imports icsSync
Imports Pricing
Imports DBConnector
''' <summary>
''' SyncType names the sync class as a string rather than as a type reference.
''' </summary>
<cls_Sync.Table("PurchaseOrderLine", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_PurchaseOrderLine
    Inherits cls_Sync

    ''' <summary>
    ''' The local key is not synchronised. The link fields below are declared with a GUID lookup
    ''' instead.
    ''' </summary>
    <Field(Sync:=False)>
    Public ID As Long
    <Field(Sync:=True)>
    Public LineNumber As String = ""                'linked PURCHASE_REQUEST_LINE.LineNumber
    ''' <summary>
    ''' This is the only field in the class with UseParentFilter set, tying the line to its parent
    ''' purchase order.
    ''' </summary>
    <Field(Sync:=True, DependantClass:="DBStructure.cls_PurchaseOrder", GUIDLookup:=True, GUIDLookupTable:="PurchaseOrder", UseParentFilter:=True)>
    Public PurchaseOrderID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")>
    Public ProductID As Long
    <Field(Sync:=True)>
    Public QtyOrdered As Double
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="ProdAltUOM", DependantClass:="DBStructure.cls_ProdAltUOM")>
    Public ProductUOMID As Long
    <Field(Sync:=True)>
    Public SOHQtyOrdered As Double
    <Field(Sync:=True)>
    Public QtyConfirmed As Double
    <Field(Sync:=True)>
    Public SOHQtyConfirmed As Double
    <Field(Sync:=True)>
    Public QtyReceived As Double
    <Field(Sync:=True)>
    Public SOHQtyReceived As Double
    <Field(Sync:=True)>
    Public OriginalDate As Date
    <Field(Sync:=True)>
    Public ShippingDate As Date
    ''' <summary>
    ''' Parameter links such as status, category, tax, excise and package type all use the PARAM
    ''' lookup table. They are told apart only by the Param class named in DependantClass.
    ''' </summary>
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PURCHASE_ORDER_LINE_STATUS")>
    Public LineStatusID As Long
    <Field(Sync:=True)>
    Public ETADate As Date
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PURCHASE_CATEGORY")>
    Public PurchaseCategoryID As Long
    ''' <summary>
    ''' Points at the same SalesOrder lookup as SalesOrderID further down, but this field is not
    ''' synchronised while SalesOrderID is.
    ''' </summary>
    <Field(Sync:=False, DependantClass:="DBStructure.cls_SalesOrder", GUIDLookup:=True, GUIDLookupTable:="SalesOrder")>
    Public CustomerOrderID As Long                  'customer sales order related to this purchase order
    <Field(Sync:=False, DependantClass:="DBStructure.cls_MFG_Job", GUIDLookup:=True, GUIDLookupTable:="MFG_Job")>
    Public ManufactJobID As Long                    'manufacturing job related to this purchase order 
    <Field(Sync:=True)>
    Public UnitCost As Double
    <Field(Sync:=True)>
    Public OrigUnitCost As Double
    <Field(Sync:=True)>
    Public Notes As String = ""
    ''' <summary>
    ''' Self-reference to another row of this same class and table.
    ''' </summary>
    <Field(Sync:=True, DependantClass:="DBStructure.cls_PurchaseOrderLine", GUIDLookup:=True, GUIDLookupTable:="PurchaseOrderLine")>
    Public OrigPurchaseOrderLineID As Long
    <Field(Sync:=True)>
    Public LineExtendedCost As Double
    <Field(Sync:=True)>
    Public Tax As Double
    <Field(Sync:=True)>
    Public LineTotal As Double
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TAX")>
    Public TaxID As Long
    <Field(Sync:=True)>
    Public ProductDesc As String = ""
    <Field(Sync:=False, DependantClass:="DBStructure.cls_MFG_JobExtMovement", GUIDLookup:=True, GUIDLookupTable:="MFG_JobExtMovement")>
    Public JobExtMovementID As Long
    <Field(Sync:=True)>
    Public LocalUnitCost As Double
    <Field(Sync:=True)>
    Public LocalExtendedCost As Double
    <Field(Sync:=True)>
    Public QtyBackOrder As Double
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.EXCISE_DUTY")>
    Public ExciseID As Long
    <Field(Sync:=True)>
    Public ExciseUnit As Double
    <Field(Sync:=True)>
    Public ExciseRate As Double
    ''' <summary>
    ''' Set to 0 at creation, like SpecialPriceFlag, so a new line starts with the zero YesNoType
    ''' value.
    ''' </summary>
    <Field(Sync:=True)>
    Public ManualPrice As YesNoType = 0
    <Field(Sync:=False, DependantClass:="DBStructure.cls_FML_BatchCard", GUIDLookup:=True, GUIDLookupTable:="FML_BatchCard")>
    Public BatchCardID As Long
    <Field(Sync:=True, DependantClass:="Pricing.cls_PromotionPrice", GUIDLookup:=True, GUIDLookupTable:="PromotionPrice")>
    Public PromotionPriceID As Long
    <Field(Sync:=False, DependantClass:="DBStructure.cls_PurchaseRequestLine", GUIDLookup:=True, GUIDLookupTable:="PurchaseRequestLine")>
    Public PurchaseRequestLineID As Long
    <Field(Sync:=True)>
    Public PromoDiscValue As Double
    <Field(Sync:=True)>
    Public CurrentStockOnHand As Double
    <Field(Sync:=False, DependantClass:="DBStructure.cls_TMS_ServiceJob", GUIDLookup:=True, GUIDLookupTable:="TMS_ServiceJob")>
    Public ServiceJobID As Long
    ''' <summary>
    ''' Declared as Decimal, unlike the Double cost fields around it, so arithmetic that mixes them
    ''' needs conversions.
    ''' </summary>
    <Field(Sync:=True)>
    Public LocalLandedUnitCost As Decimal = 0
    <Field(Sync:=True, DependantClass:="DBStructure.cls_SalesOrder", GUIDLookup:=True, GUIDLookupTable:="SalesOrder")>
    Public SalesOrderID As Long                  'customer sales order related to this purchase order
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PACKAGE_TYPE")>
    Public PackageTypeID As Long                    'package type ID
    <Field(Sync:=True)>
    Public ImportDutyPct As Double = 0             'import duty percentage
    <Field(Sync:=True)>
    Public PurchaseFreightPct As Double = 0         'purchase freight percentage
    <Field(Sync:=True)>
    Public ImportDutyAmtLocal As Double = 0         'import duty amount in local currency
    <Field(Sync:=True)>
    Public PurchaseFreightAmtLocal As Double = 0    'purchase freight amount in local currency
    <Field(Sync:=True)>
    Public SpecialPriceFlag As YesNoType = 0        'Special Price flag
    <Field(Sync:=True)>
    Public DiscountAmount As Double = 0
    <Field(Sync:=True)>
    Public DiscountPerc As Double = 0
    <Field(Sync:=True)>
    Public DiscountedUnitCost As Double = 0
    <Field(Sync:=True)>
    Public WarehouseStockOnHand As Decimal
    ''' <summary>
    ''' Both child lists are created with every instance and are not synchronised with the line.
    ''' Clone replaces them so a copy does not share them with its source.
    ''' </summary>
    <Field(Sync:=False)>
    Public BatchDetailLines As New List(Of cls_PurchaseOrderBatchDetail)
    <Field(Sync:=False)>
    Public PurchaseOrderLabTest As New List(Of cls_PurchaseOrderLabTest)
    ''' <summary>
    ''' From here to the end of the field list, every field is marked Sync:=False and holds working
    ''' values that are kept only on the object.
    ''' </summary>
    <Field(Sync:=False)>
    Public _ProductCode As String
    <Field(Sync:=False)>
    Public _ProductDescription As String
    <Field(Sync:=False)>
    Public _TraceabilityID As Long
    <Field(Sync:=False)>
    Public _ProductGroupID As Long
    <Field(Sync:=False)>
    Public _TaxPercentage As Double
    <Field(Sync:=False)>
    Public _NonInventory As Integer
    <Field(Sync:=False)>
    Public _UOMID As Long
    <Field(Sync:=False)>
    Public _UOMConvQty As Decimal
    <Field(Sync:=False)>
    Public _ProductUOMCode As String = ""
    <Field(Sync:=False)>
    Public _BuyExchangeRate As Decimal
    <Field(Sync:=False)>
    Public _MinQtyOrdered As Double
    <Field(Sync:=False)>
    Public _OrderMultiple As Double
    <Field(Sync:=False)>
    Public _LeadtTime As Double
    <Field(Sync:=False)>
    Public _RequiredQty As Decimal
    <Field(Sync:=False)>
    Public _IsDeleted As Boolean
    <Field(Sync:=False)>
    Public _BinLocationID As Long
    <Field(Sync:=False)>
    Public _COARequired As YesNoType = 0
    <Field(Sync:=False)>
    Public _MandQARelease As YesNoType = 0
    <Field(Sync:=False)>
    Public _IsLabTestPurchaseOrder As Boolean
    <Field(Sync:=False)>
    Public _bIsCompleted As Boolean
    <Field(Sync:=False)>
    Public _TaxPct As Decimal
    <Field(Sync:=False)>
    Public _OrderTypeID As Long

    <Field(Sync:=False)>
    Public _OrigQtyReceived As Decimal
    ''' <summary>
    ''' MemberwiseClone copies each field as it is, so until the replacements below, the clone's two
    ''' list fields point to the very same lists as the original.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_PurchaseOrderLine
        Dim typClone As cls_PurchaseOrderLine
        Dim typBatchDetailLine As cls_PurchaseOrderBatchDetail

        typClone = DirectCast(Me.MemberwiseClone, cls_PurchaseOrderLine)
        'now clone each lower level object
        Try
            'batch detail lines
            With typClone
                ' The clone gets an empty list before the loop, so additions never reach the
                ' original's list.
                .BatchDetailLines = New List(Of cls_PurchaseOrderBatchDetail)
                ' Inside this nested With, .BatchDetailLines refers to the original's list. The
                ' loop therefore reads from the source while it fills the clone's new list.
                With Me
                    For Each typBatchDetailLine In .BatchDetailLines
                        ' Each batch detail line is copied through its own Clone, which receives
                        ' the same connection.
                        typClone.BatchDetailLines.Add(typBatchDetailLine.Clone(typConnection))
                    Next typBatchDetailLine
                End With
                'lab test lines
                .PurchaseOrderLabTest = New List(Of cls_PurchaseOrderLabTest)
                ' Lab test entries go into the new list through AddRange as they stand. Unlike
                ' batch detail lines, they are not passed through a Clone call.
                .PurchaseOrderLabTest.AddRange(Me.PurchaseOrderLabTest.ToArray())

            End With
        Catch ex As Exception
            ' After an error the clone is still returned, with whatever lists had been set up
            ' before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typClone
    End Function
End Class
'END clsPurchaseOrderLine
