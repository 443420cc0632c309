Imports CentralHandlerLibrary
Imports ICS_Security
Imports DBConnector

Public Class cls_StockOrder
    Public ID As Long 'SO_ID           ,Numeric
    Public OrderNo As String = "" 'SO_ORDERNO       ,VC=20
    Public BackOrderNo As String = "" 'SO_BACKORDERNO   ,VC=20
    Public PrincipalID As Long 'SO_PRINID        ,Numeric
    Public PrincipalManFlag As YesNoType = 0 'SO_PRINMANFLAG   ,Numeric
    Public PrincipalSenderID As Long 'SO_PRINSENDERID   ,Numeric
    Public PrincipalName As String = "" 'SO_PRINNAME     ,VC=40
    Public PrincipalAddressID As Long 'SO_PRINADDRESSID ,Numeric
    Public PrincipalContact As String = "" 'SO_PRINCONTACT  ,VC=40
    Public PrincipalTelephone As String = "" 'SO_PRINTELEPHONE,VC=20
    Public PrincipalFax As String = "" 'SO_PRINFAX      ,VC=20
    Public SupplierID As Long 'SO_SUPPID        ,Numeric
    Public SupplierManFlag As YesNoType = 0 'SO_SUPPMANFLAG   ,Numeric
    Public SupplierName As String = "" 'SO_SUPPNAME     ,VC=40
    Public SupplierAddressID As Long 'SO_SUPPADDRESSID ,Numeric
    Public SupplierContact As String = "" 'SO_SUPPCONTACT  ,VC=40
    Public SupplierTelephone As String = "" 'SO_SUPPTELEPHONE,VC=20
    Public SupplierFax As String = "" 'SO_SUPPFAX,VC=20
    Public WarehouseID As Long 'SO_WHID          ,Numeric
    Public ReceiverManFlag As YesNoType = 0 'SO_RECMANFLAG   ,Numeric
    Public ReceiverName As String = "" 'SO_RECNAME      ,VC=40
    Public ReceiverAddressID As Long 'SO_RECADDRESSID  ,Numeric
    Public ReceiverContact As String = "" 'SO_RECCONTACT   ,VC=40
    Public ReceiverTelephone As String = "" 'SO_RECTELEPHONE ,VC=20
    Public OrderDate As Date 'SO_ORDDATE       ,ShortDate
    Public DateWanted As Date 'SO_WANTDATE      ,ShortDate
    ''' <summary>
    ''' New orders allow early delivery and partial receipt by default, while the other Yes/No flags
    ''' here start at No.
    ''' </summary>
    Public AllowEarlyFlag As YesNoType = YesNoType.Yes 'SO_EARLYFLAG     ,Number, Integer
    Public AllowPartialFlag As YesNoType = YesNoType.Yes 'SO_PARTIALFLAG   ,Number, Integer
    Public ShipVia As String = "" 'SO_SHIPVIA       ,VC=20
    Public CustomerOrderID As Long 'SO_CUSTOMORDERID ,Numeric
    Public Reference As String = "" 'SO_REFERENCE     ,VC=30
    Public OrderTypeID As Long 'SO_ORDERTYPEID   ,Numeric
    Public EnteredByID As Long 'SO_ENTEREDBYID   ,Numeric
    Public PrintedFlag As YesNoType = 0 'SO_PRINTEDFLAG  ,Numeric
    Public CurrencyID As Long 'SO_CURRENCYID    ,Numeric
    Public BuyExchangeRate As Double 'SO_BUYEXCHANGERATE ,FP (Sage Format)
    Public SellExchangeRate As Double 'SO_SELLEXCHANGERATE,FP
    Public StatusID As Long 'SO_STATUSID      ,Numeric
    Public FinancialStatusID As Long 'SO_FINSTATUSID   ,Numeric
    Public ETADate As Date 'SO_ETA           ,ShortDate
    Public Instructions As String = "" 'SO_INSTRUCTIONS ,VC=255
    Public OrderNotes As String = "" 'SO_NOTES        ,LVC
    Public DeliveryDocketNo As String = "" 'SO_DELDOCKETNO  ,VC=20
    Public ReceiptDate As Date 'SO_RECEIPTDATE  ,ShortDate
    Public ReceiptedByID As Long 'SO_RECEIPTEDBYID ,Numeric
    Public ReceiptNotes As String = "" 'SO_RECEIPTNOTES  ,LVC
    Public SubTotal As Double 'SO_SUBTOTAL      ,FP
    Public TotalExtraCharges As Double
    Public Tax As Double 'SO_TAX           ,FP
    Public TotalAmount As Double 'SO_TOTALAMOUNT  ,FP
    Public ChargeZoneID As Long 'SO_CHGZONEID     ,Numeric
    Public LastUpdated As Date 'SO_LASTUPDATED  ,TimeStamp
    Public LastUserID As Long 'SO_LASTUSERID   ,Numeric
    Public DateEntered As Date
    Public OverseasOrder As YesNoType = 0 'SO_OVSEASFLAG    ,Numeric
    Public AssignedToID As Long 'SO_ASSIGNEDTOID  ,Numeric
    Public ImportedFlag As YesNoType = 0
    Public SupplierInvoiceNo As String = "" 'SO_SUPPINVOICENO
    Public JobReference As String = "" 'SO_JOBREFERENCE
    Public RequiresPickup As YesNoType = 0 'SO_REQUIRESPICKUP
    Public ConsignmentID As Long 'SO_CONSIGNMENTID
    Public CustomerReference As String = "" 'SO_CUSTOMERREFERENCE
    Public ChargeTypeID As Long 'SO_CHARGETYPEID
    Public AllItemsScanned As YesNoType = 0 'SO_ALLITEMSSCANNED
    Public CustomerDocRef As String = "" 'SO_CUSTDOCREF
    Public IsStockReturn As YesNoType = 0 'SO_ISSTOCKRETURN
    Public ReleaseForReceipt As YesNoType = 0 'SO_READYFORRECEIPT
    Public CreatedFromCustomerOrder As YesNoType = 0 'SO_CREATEDFROMCO
    Public PickupNotificationSent As YesNoType = 0 'SO_PICKUPNOTSENT
    Public ExternalOrderType As String = "" 'SO_EXTERNALORDERTYPE
    Public PrincipalWHCode As String = "" 'SO_PRINWHCODE
    Public PickupDate As Date 'SO_PICKUPDATE
    Public ExternalInvoiceStatus As String = "" 'SO_EXTERNALINVSTATUS
    Public StockOrderLines() As cls_StockOrderLine
    Public StockOrderExtraCharges() As cls_StockOrderExtraCharges
    Public PrincipalAddress As New cls_Address ' added here for convenience for when mapping from Order to Delivery
    Public ReceiverAddress As New cls_Address ' added here for convenience for when mapping from Order to Delivery
    Public StockOrderImportExceptions As New List(Of cls_StockOrderImportException) 'so that we can return these back to client if we have errors when importing
    Public Customer As New cls_Debtor ' we can assume a default object in case of linking objects that makes referencing easier
    ''' <summary>
    ''' Unlike Customer, this is not created up front and stays Nothing until it is set, so check it
    ''' before use.
    ''' </summary>
    Public Principal As cls_WMS_Principal


    Public _IsReceipt As Boolean
    Public _CreateBackOrder As Boolean
    Public _DebtorID As Long
    Public _ParentWarehouseID As Long
    Public _WarehouseInStocktake As Boolean = False
    Public _NewConsignment As cls_TMS_Consignment
    Public _ReceiptDetailsChanged As Boolean
    Public _OrigStatusID As Long

    Public _ChargeTypePricingCodeID As Long

    ''' <summary>
    ''' Copies the order shallowly: the line and extra-charge arrays are new arrays, but Array.Clone
    ''' copies only the references, so both orders share the same cls_StockOrderLine and
    ''' cls_StockOrderExtraCharges objects. The addresses, Customer, Principal, the import exception
    ''' list and _NewConsignment are shared outright, so changing them on the clone changes the
    ''' source too.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_StockOrder

        Dim clone_Obj As cls_StockOrder = Me.MemberwiseClone

        ' Each array is copied only when present, so a Nothing array on the source stays Nothing
        ' on the clone.
        If Not Me.StockOrderLines Is Nothing Then clone_Obj.StockOrderLines = Me.StockOrderLines.Clone
        If Not Me.StockOrderExtraCharges Is Nothing Then clone_Obj.StockOrderExtraCharges = Me.StockOrderExtraCharges.Clone

        Return clone_Obj

    End Function

    Public Function GetTotalCubic(typConnection As clsConnectionVars) As Decimal

        Dim decTotalCubic As Decimal = 0

        Try

            ' StockOrderLines stays Nothing until it is assigned, so each total checks for it and
            ' returns 0 for a missing or empty array.
            If Not StockOrderLines Is Nothing AndAlso StockOrderLines.Count > 0 Then

                For Each thisSOL In StockOrderLines

                    With thisSOL
                        ' Lines whose service unit is cubic already carry their volume in
                        ' ServiceQuantity. Other lines multiply the per-unit volume by the
                        ' quantity, so a volume of 0.5 with a ServiceQuantity of 4 adds 2.
                        Select Case ._ServiceUOMType
                            Case eUOMType.Cubic
                                decTotalCubic += .ServiceQuantity
                            Case Else
                                ' Decimal times Double is worked out in Double, then narrowed back
                                ' into the Decimal total.
                                decTotalCubic += (._ProductVolume * .ServiceQuantity)
                        End Select

                    End With

                Next

            End If

        Catch ex As Exception
            ' Errors are reported and not rethrown, so the caller gets whatever total was reached
            ' before the failing line.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decTotalCubic

    End Function

    Public Function GetTotalWeight(typConnection As clsConnectionVars) As Decimal

        Dim decTotalWeight As Decimal = 0

        Try

            If Not StockOrderLines Is Nothing AndAlso StockOrderLines.Count > 0 Then

                ' Unlike GetTotalCubic, this does not look at the service unit type: every line
                ' adds weight times ServiceQuantity. A weight of 2.5 with a quantity of 4 adds 10.
                ' Sum runs in Double and is converted to Decimal when assigned.
                decTotalWeight = StockOrderLines.AsEnumerable().Sum(Function(x) x._ProductWeight * x.ServiceQuantity)

            End If

        Catch ex As Exception
            ' Because the sum is assigned only at the end, any error leaves the total at 0, not a
            ' partial figure.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decTotalWeight

    End Function

    Public Function GetTotalItems(typConnection As clsConnectionVars) As Integer

        ' Inferred as Integer from the literal 0.
        Dim intTotalItems = 0

        Try

            If Not StockOrderLines Is Nothing AndAlso StockOrderLines.Count > 0 Then

                ' This compares against the literal "QtyOrdered", so it must stay in step with the
                ' strings StatusQuantity returns.
                If StatusQuantity(typConnection, -1) = "QtyOrdered" Then

                    ' The Double sum is narrowed to Integer with banker's rounding, so 2.5 gives 2
                    ' and 3.5 gives 4. A sum beyond the Integer range throws OverflowException,
                    ' which is caught, and 0 is returned.
                    intTotalItems = StockOrderLines.AsEnumerable().Sum(Function(x) x.QtyOrdered)

                Else

                    intTotalItems = StockOrderLines.AsEnumerable().Sum(Function(x) x.QtyReceived)

                End If



            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return intTotalItems

    End Function

    ''' <summary>
    ''' Returns the name of the quantity field that counts for a status: only Receipted gives
    ''' "QtyReceived". Entered, PartReceived, OnHold and any other or unknown status give
    ''' "QtyOrdered". Passing -1, the default, uses this order's own StatusID; any other value is
    ''' looked up instead.
    ''' </summary>
    Public Function StatusQuantity(typConnection As clsConnectionVars, Optional lOperationalStatusID As Long = -1) As String
        Dim strReturn As String = ""
        Try

            Dim eStockOrderStatus As StockOrderStatus

            ' Both branches make the same lookup. Only the status ID passed in differs.
            If lOperationalStatusID = -1 Then
                eStockOrderStatus = clsParamVar.GetEnum(typConnection, "STOCK_ORDER_STATUS", StatusID, ManageParameters.ReturnTypes.NumField1, False) ' operational code to get the qty to use
            Else
                eStockOrderStatus = clsParamVar.GetEnum(typConnection, "STOCK_ORDER_STATUS", lOperationalStatusID, ManageParameters.ReturnTypes.NumField1, False) ' operational code to get the qty to use
            End If

            Select Case eStockOrderStatus

                Case StockOrderStatus.Entered, StockOrderStatus.PartReceived, StockOrderStatus.OnHold
                    strReturn = "QtyOrdered"
                Case StockOrderStatus.Receipted
                    strReturn = "QtyReceived"
                Case Else
                    strReturn = "QtyOrdered"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Stays empty if the lookup throws. GetTotalItems then takes the QtyReceived branch,
        ' because it only checks for "QtyOrdered".
        Return strReturn

    End Function

End Class

Public Class cls_StockOrderBatch

End Class

Public Class cls_StockOrderBatchBin

    Public ID As Long       'SOBB_ID,
    Public StockOrderID As Long       'SOBB_SOID,
    Public StockOrderLineID As Long       'SOBB_SOLID,
    Public StockOrderBatchID As Long       'SOBB_STOCKORDERBATCHID,
    Public GradeID As Long       'SOBB_GRADEID,
    Public BinLocationID As Long       'SOBB_BINLOCATIONID,
    ''' <summary>
    ''' Both the received quantity and its SOH counterpart are kept for each bin and batch line, in
    ''' the same way the order line keeps each quantity alongside an SOH figure.
    ''' </summary>
    Public ReceivedQty As Double       'SOBB_RECEIVEDQTY,
    Public SOHReceivedQty As Double       'SOBB_SOHRECEIVEDQTY,
End Class

Public Class cls_StockOrderExtraCharges
    Public ID As Long           'col_SOX_LINENO,
    Public StockOrderID As Long           'col_SOX_SOID,
    Public ChargeID As Long           'col_SOX_CHARGEID,
    Public ChargePriority As Integer   'col_SOX_CHARGEPRIORITY,
    ''' <summary>
    ''' Decimal, while the tax and total on this charge are Double.
    ''' </summary>
    Public ChargeQuantity As Decimal        'col_SOX_CHARGEQTY,
    Public ChargeTaxID As Long           'col_SOX_CHARGETAXID,
    Public TaxRate As Double           'col_SOX_TAXRATE,
    Public Tax As Double           'col_SOX_TAX,
    Public ChargeTotal As Double           'col_SOX_CHARGETOTAL,
    Public Comment As String = "" 'col_SOX_COMMENT
    Public ManualOverride As YesNoType = 0 'col_SOX_MANUALOVERRIDE
    Public ChargeRate As Decimal 'col_SOX_CHARGERATE,
    Public ChargeUOMID As Long 'col_SOX_UOMID,
    Public ProductGroupID As Long 'col_SOX_PRODUCTGROUPID
    Public AutoPopulated As YesNoType = 0 'col_SOX_AUTOPOPULATED,
    Public AutoPopulatedByContext As Integer = 0 'col_SOX_AUTOPOPULATEDBYCONTEXT,
    Public AutoPopulatedLinkID As Long 'col_SOX_AUTOPOPULATEDLINKID,
    Public _ChargeCode As String = "" 'col_CHRED_CODE
    Public _ChargeDesc As String = "" 'col_CHRED_DESCRIPTION
    Public _ApplyFuelLevy As Boolean 'col_CHRED_APPLYFUELLEVY

End Class

Public Class cls_StockOrderLine

    Public ID As Long 'col_SOL_ID
    Public LineNumber As String = "" 'col_SOL_LINENO
    Public StockOrderID As Long 'col_SOL_SOID
    Public ProductID As Long 'col_SOL_PRODUCTID
    Public QtyOrdered As Double 'col_SOL_QTYORDERED
    Public ProductUOMID As Long 'col_SOL_PRODUCTUOMID
    Public SOHQtyOrdered As Double 'col_SOL_SOHQTYORDERED
    Public QtyConfirmed As Double 'col_SOL_QTYCONFIRMED
    Public SOHQtyConfirmed As Double 'col_SOL_SOHQTYCONFIRMED
    Public QtyReceived As Double 'col_SOL_QTYRECEIVED
    Public SOHQtyReceived As Double 'col_SOL_SOHQTYRECEIVED
    Public OriginalDate As Date 'col_SOL_ORIGINALDATE
    Public ShippingDate As Date 'col_SOL_SHIPPINGDATE
    Public LineStatusID As Long 'col_SOL_STATUSID
    Public ETADate As Date 'col_SOL_ETADATE
    Public CustomerOrderID As Long 'col_SOL_CUSTOMERORDERID
    Public UnitCost As Double 'col_SOL_UNITCOST
    Public JobNoID As Long 'col_SOL_JOBNOID
    Public Notes As String = "" 'col_SOL_NOTES
    Public OrigStockOrderLineID As Long 'col_SOL_ORIGSTOCKORDERLINEID
    Public ServiceQuantity As Double 'col_SOL_SERVICEQTY
    Public ServiceID As Long 'col_SOL_SERVICEID
    Public ServiceRate As Double 'col_SOL_SERVICERATE
    Public FixedServiceAmount As Double 'col_SOL_FIXEDSERVICEAMOUNT
    Public ServiceUOMID As Long 'col_SOL_SERVICEUOMID
    Public LineExtendedCost As Double 'col_SOL_LINEEXTENDEDCOST
    Public Tax As Double 'col_SOL_TAX
    Public LineTotal As Double 'col_SOL_LINETOTAL
    Public TaxID As Long 'col_SOL_TAXID
    Public ProductDesc As String = "" 'col_SOL_PRODUCTDESCRIPTION
    Public GMPurchaseOrderID As Long 'col_SOL_GMPURCHASEORDERID
    Public CustomerLineRef As String = "" 'col_SOL_CUSTOMERLINEREFERENCE
    ''' <summary>
    ''' Decimal, unlike QtyOrdered and the other line quantities, which are Double.
    ''' </summary>
    Public CustomerOrderedQty As Decimal = 0 'col_SOL_CUSTOMERORDEREDQTY
    Public CustomerOrderedProductCode As String = "" 'col_SOL_CUSTOMERORDEREDPRODUCTCODE
    Public ManualOverride As YesNoType = 0 'col_SOL_MANUALOVERRIDE
    Public UnitSell As Double 'col_SOL_UNITSELL
    Public CustomerPONumber As String = "" 'col_SOL_CUSTOMERPONUMBER
    Public CustomerProductCode As String = "" 'col_SOL_CUSTOMERPRODUCTCODE
    Public CustomerLineNo As String = "" 'col_SOL_CUSTOMERLINENO
    Public IsReceiveZero As YesNoType = 0 'col_SOL_ISRECEIVEZERO
    Public BatchDetailLines As New List(Of cls_StockOrderBatchDetail)
    Public PrePlanningLines As New List(Of cls_StockOrderPrePlanning)
    ''' <summary>
    ''' Starts as Unknown, which GetTotalCubic handles like any non-cubic unit: per-unit volume
    ''' times ServiceQuantity.
    ''' </summary>
    Public _ServiceUOMType As eUOMType = eUOMType.Unknown
    Public _QtyBackOrder As Double
    Public _TraceabilityID As Long
    Public _TaxPercentage As Double
    Public _ProductCode As String
    Public _ProductGroupID As Long
    Public _IsDeleted As Boolean
    ''' <summary>
    ''' Per-unit weight and volume held as Decimal, while ServiceQuantity is Double, so the totals
    ''' mix the two types.
    ''' </summary>
    Public _ProductWeight As Decimal
    Public _ProductVolume As Decimal

End Class

''' <summary>
''' 
'''A Stock Receipt Id is created when some item(s) move into the warehouse from outside
'''e.g. when a supplier sends a Purchase into a warehouse an SOR is created with  Id e.g. SOR5
'''
'''A Purchase Order might result in more than one Stock Receipt  in which case they will have Ids
'''SOR5.1 ,Sor5.2  etc . The number PO5 never appears
'''
'''If its not obvious the SOR is demanded at the time the SOI first leaves its source
'''There could be complexity such where a SOI was made up of N smaller SOIs. The latter do not appear but 
'''would rank as waypoints. Nevertheless the SOR would refernce all - there would be multiple SOR in this scenario
'''
''' </summary>
''' <remarks></remarks>
Public Class cls_StockReceipt
    Public ID As Long             'SOR_ID                Numeric
    Public StockReceiptNo As String = ""     'SOR_RECEIPTNO         VC=20
    Public StockReceiptDate As Date   'SOR_RECEIPTDATE       ShortDate
    Public ShippingDate As Date 'SOR_SHIPDATE         ShortDate
    Public ETA As Date            'SOR_ETA               ShortDate
    Public Reference As String = ""       'SOR_REFERENCE         VC=20
    Public SupplierID As Long
    Public PrincipalID As Long
    Public WarehouseID As Long
    Public Notes As String = ""    'SOR_NOTES         VB=LVC

    Public UserID As Long     'SOR_USERID           Numeric
    Public StockOrderID As Long 'SOR_SOID         Numeric

    Public CreatedDateTime As Date 'SOR_CREATEDDATETIME
    Public StockReceiptLines() As cls_WMS_StockTransaction

    Public _WarehouseCode As String = ""
    Public _WarehouseDescription As String = ""

    Public _PrincipalCode As String = ""
    Public _PrincipalDescription As String = ""

    Public _SupplierCode As String = ""
    Public _SupplierDescription As String = ""

    Public _StatusCode As String = ""
    Public _StatusDescription As String = ""

    Public _StockOrderCode As String = ""
    Public _SQL_StockReceiptNo As String = ""

End Class

Public Class cls_WMS_StockSnapshot

    Public ID As Long '    'GSH_ID          Numeric
    Public EffectiveDate As Date '    'GSH_DATE       ShortDate?
    Public DateGenerated As Date '    'GSH_GENERATEDDATE Timestamp
    Public UserID As Long '    'GSH_USERID    Numeric
    Public PrincipalID As Long '    'GSH_PRINCID       Numeric
    Public WarehouseID As Long '    'GSH_WHID         Numeric
    Public TotalDGPalletsCalc As Integer '    'GSH_TOTALDGPALLETSCALC    Integer
    Public TotalDGPalletsActual As Double '    'GSH_TOTALDGPALLETSACTUAL    Double
    Public TotalNonDGPalletsCalc As Integer '    'GSH_TOTALNONDGPALLETSCALC    Integer
    Public TotalNonDGPalletsActual As Double '    'GSH_TOTALNONDGPALLETSACTUAL    Double
    Public ServiceChargeID As Long '    'GSH_SERVICECHARGEID	Numeric        - 08/02/2013
    Public _OrigID As Long
    Public ManualChargeLines As New List(Of cls_WMS_StockSnapshotManualCharge)

End Class
