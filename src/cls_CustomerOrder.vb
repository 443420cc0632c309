' Holds a customer order header in public fields, together with its lines, extra charges, package
' lines and related objects, and provides copying and totals over the lines. Clone deep-copies the
' order lines and package lines but leaves most other references shared with the original.
' GetTotalCubic and GetTotalWeight add up per-line product measures times ChargeQuantity.
' GetTotalItems asks StatusQuantity whether the order's current OperationalStatusID should be
' counted by shipped or by ordered quantity. Every method catches its own exceptions, reports them
' through the connection's error handler and still returns a value.
Imports System.Reflection
Imports ManageParameters

Imports icsSync

Public Class cls_CustomerOrder

    Public ID As Long
    Public OrderNo As String = ""
    Public BackOrderNo As String = ""
    Public OrderDate As Date
    Public PrincipalID As Long
    Public CustomerID As Long
    Public CustomerReference As String = ""
    Public Reference As String = "" 'Not to be confused with customer reference!! This field is populated by the original CSV Import file.
    Public CustomerPickupFlag As Integer

    Public DestinationID As Long
    Public DestinationManAddress As Integer
    Public DestinationName As String = ""
    Public DestinationAddressID As Long
    Public DestinationContactName As String = ""
    Public DestinationTelephoneNo As String = ""
    Public DestinationAreaID As Long
    ''' <summary>
    ''' DeliveryFlag starts at 1, while every other YesNoType field in this class starts at 0.
    ''' </summary>
    Public DeliveryFlag As DBConnector.YesNoType = 1

    Public DeliveryDate As Date
    Public WarehouseID As Long
    Public DispatchBinID As Long
    Public OperationalStatusID As Long
    Public FinancialStatusID As Long
    Public Instructions As String = ""
    Public OrderPrinted As Integer
    Public DespatchDockedPrinted As Integer
    Public AllowPartialBackorders As Integer
    Public [Operator] As String = ""
    Public SubTotal As Double
    Public TotalExtraCharges As Double
    Public Tax As Double
    Public TotalAmount As Double
    Public Notes As String = ""
    Public UserDefined1 As String = ""
    Public UserDefined2 As String = ""
    Public UserDefined3 As String = ""
    Public UserDefined4 As String = ""

    Public LastUpdated As Date
    Public ChargeZoneID As Long
    Public DeliveryRunID As Long
    Public ConsignmentReference As String = ""
    Public EnteredByID As Long
    Public SalesmanID As Long
    Public SalesAreaID As Long
    Public AssignedToID As Long
    Public DespatchDate As Date
    Public LastUserID As Long
    Public DateEntered As Date
    Public OrderImported As Integer

    Public DeliveryRequired As DBConnector.YesNoType = 0
    Public IsImported As DBConnector.YesNoType = 0
    Public BulkPickSlipID As Long
    Public ExternalOrderType As String = ""
    Public ExternalInvoiceStatus As String = ""
    Public JobReference As String = ""
    Public ChargeTypeID As Long
    Public PickedByUserID As Long

    Public ConsignmentID As Long

    Public CustomerDocRef As String = ""
    Public ConfirmationFileTypeID As Long

    Public AllItemsScanned As DBConnector.YesNoType = 0
    Public ImportFileName As String = ""
    Public GradedStockOnly As DBConnector.YesNoType = 0
    Public GradeID As Long
    Public PickSlipPrintCount As Integer
    Public DespatchPrintCount As Integer

    Public EDIPODResponseRequired As DBConnector.YesNoType = 0
    Public EDIPODResponseSent As DBConnector.YesNoType = 0

    Public SpecialRequirements As DBConnector.YesNoType = 0

    Public ReleaseForPicking As DBConnector.YesNoType = 0
    Public WasPicked As DBConnector.YesNoType = 0
    Public OriginalDeliveryDate As Date

    Public SubcontractorID As Long
    Public SubcontractorChargeAccountID As Long
    Public SubcontractorCalcAccountID As Long

    Public ConsignmentDebtorID As Long

    Public OrderExportedFlag As DBConnector.YesNoType = 0

    Public NeedsReAllocationFlag As DBConnector.YesNoType = 0

    Public PrincipalWHCode As String = ""

    Public PickDateWanted As Date

    Public DriverID As Long
    Public CarrierID As Long
    Public TrackingNumber As String = ""

    ''' <summary>
    ''' Not saved to DB, populated in CentralHandler
    ''' </summary>
    Public Principal As New cls_WMS_Principal

    ''' <summary>
    ''' Not saved to DB, populated in CentralHandler
    ''' </summary>
    Public Customer As New cls_Debtor

    ''' <summary>
    ''' Not saved to DB, populated in CentralHandler.
    ''' </summary>
    Public DestinationAddress As New cls_Address

    ''' <summary>
    ''' Not saved to DB, populated in CentralHandler
    ''' </summary>
    Public CustomerOrderLines As New List(Of cls_CustomerOrderLine)

    ''' <summary>
    ''' Unlike the list fields, this array has no initializer and starts as Nothing; Clone replaces
    ''' a Nothing here with an empty array before copying.
    ''' </summary>
    Public CustomerOrderExtraCharges() As cls_CustomerOrderExtraCharges

    Public PackageLines As New List(Of cls_CustomerOrderPackage)

    Public CreateBackOrder As Boolean
    Public CustomerOrderImportExceptions As New List(Of cls_CustomerOrderImportExceptions)

    Public ConsignmentLines As New List(Of cls_TMS_ConsignmentLine)

    Public CustomerOrderShipmentDetails As New List(Of cls_CustomerOrderShipmentDetail)

    Public _WarehouseInStocktake As Boolean
    Public _WarehouseDespatchBinID As Long
    Public _OrigOperationalStatusID As Long
    Public _CreateConsignmentBeforeDespatch As Boolean
    Public _NewConsignment As cls_TMS_Consignment
    Public _ParentWarehouseID As Long
    Public _ChargeTypePricingCodeID As Long
    Public _OrigConsignmentIsSplit As Boolean
    Public _OrigDestinationAreaID As Long
    Public _SubcontractorZoneID As Long
    Public _CostCalculationMethodPID As Long
    Public _SubcontractorChargeAccountID As Long
    Public _Subcontractor As cls_TMS_Subcontractor
    Public _Receiver As cls_SenderReceiver

    Public _HasMergedLines As Boolean = False

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy, so any field not rebuilt below still points at the
    ''' same object as the original. That includes Principal, Customer, DestinationAddress, the
    ''' exception, consignment and shipment lists, and the underscore object fields. If an exception
    ''' occurs, it is reported and the partly rebuilt copy is returned.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_CustomerOrder
        Dim dblItem As cls_CustomerOrder = CType(MemberwiseClone(), cls_CustomerOrder)
        Try
            With dblItem
                Dim iCount As Integer
                .CustomerOrderLines = New List(Of cls_CustomerOrderLine)
                For iCount = 0 To CustomerOrderLines.Count - 1
                    .CustomerOrderLines.Add(CustomerOrderLines(iCount).Clone(typConnection))
                Next
                ' The ReDim acts on this instance, not on the copy. Cloning an order whose charges
                ' are Nothing therefore leaves the original holding an empty array, which lets the
                ' Clone call below succeed.
                If CustomerOrderExtraCharges Is Nothing Then
                    ReDim CustomerOrderExtraCharges(-1)
                End If
                ' Array.Clone copies only the array itself, so both orders share the same
                ' cls_CustomerOrderExtraCharges objects, and editing a charge through the copy
                ' changes it on the original too.
                .CustomerOrderExtraCharges = CType(CustomerOrderExtraCharges.Clone, cls_CustomerOrderExtraCharges())
                .PackageLines = New List(Of cls_CustomerOrderPackage)
                For Each typCustomerOrderPackage As cls_CustomerOrderPackage In PackageLines
                    .PackageLines.Add(typCustomerOrderPackage.Clone(typConnection))
                Next

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dblItem
    End Function

    ''' <summary>
    ''' A line whose charge unit of measure is cubic already holds a volume in ChargeQuantity; any
    ''' other line contributes its product volume times ChargeQuantity. For example, a cubic line
    ''' with ChargeQuantity 2.5 plus a line of volume 0.1 and ChargeQuantity 4 gives 2.5 + 0.4 =
    ''' 2.9. Returns 0 for a Nothing or empty list, and the running sum if an exception is caught
    ''' partway.
    ''' </summary>
    Public Function GetTotalCubic(typConnection As clsConnectionVars) As Decimal
        Dim dblTotalCubic As Decimal = 0

        Try
            If CustomerOrderLines IsNot Nothing AndAlso CustomerOrderLines.Count > 0 Then
                For Each typOrderLine As cls_CustomerOrderLine In CustomerOrderLines
                    Select Case typOrderLine._ChargeUOMType
                        Case eUOMType.Cubic
                            dblTotalCubic += typOrderLine.ChargeQuantity
                        Case Else
                            dblTotalCubic += (typOrderLine._ProductVolume * typOrderLine.ChargeQuantity)
                    End Select
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dblTotalCubic
    End Function


    ''' <summary>
    ''' Adds product weight times ChargeQuantity over every line, with none of the unit-of-measure
    ''' cases that GetTotalCubic has; weights 2 x 3 and 0.5 x 4 give 8. Returns 0 when an exception
    ''' is caught, because the result is assigned only after Sum completes.
    ''' </summary>
    Public Function GetTotalWeight(typConnection As clsConnectionVars) As Decimal
        Dim dblTotalWeight As Decimal = 0

        Try
            If CustomerOrderLines IsNot Nothing AndAlso CustomerOrderLines.Count > 0 Then

                dblTotalWeight = CustomerOrderLines.Sum(Function(x) (x._ProductWeight * x.ChargeQuantity))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dblTotalWeight
    End Function


    ''' <summary>
    ''' Uses QtyShipped when StatusQuantity says so and QtyOrdered otherwise, which includes the
    ''' empty string returned for an unmapped status. If the sum is fractional, CInt rounds it to
    ''' the nearest integer, with halves going to even. CInt throws on overflow; the error is then
    ''' reported and 0 is returned.
    ''' </summary>
    Public Function GetTotalItems(typConnection As clsConnectionVars) As Integer
        Dim iTotalItems As Integer = 0

        Try
            If CustomerOrderLines IsNot Nothing AndAlso CustomerOrderLines.Count > 0 Then
                If StatusQuantity(typConnection) = "QtyShipped" Then
                    iTotalItems = CInt(CustomerOrderLines.Sum(Function(x) x.QtyShipped))
                Else
                    iTotalItems = CInt(CustomerOrderLines.Sum(Function(x) x.QtyOrdered))
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return iTotalItems
    End Function

    ''' <summary>
    ''' With the default of -1, the order's own OperationalStatusID is resolved; a caller can
    ''' instead pass another status ID and get the answer for that status. The ID is turned into an
    ''' eCustOrdPhysicalStatus through clsParamVar.GetEnum under the CUSTOMER_ORDER_PHYSICAL_STATUS
    ''' key.
    ''' </summary>
    Public Function StatusQuantity(typConnection As clsConnectionVars, Optional ByVal lOperationalStatusID As Long = -1) As String
        Dim sStatusQuantity As String = ""

        Try
            Dim iCustOrdPhysicalStatusEnum As eCustOrdPhysicalStatus
            If lOperationalStatusID = -1 Then
                iCustOrdPhysicalStatusEnum = CType(clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", OperationalStatusID, CType(4, ReturnTypes), False), eCustOrdPhysicalStatus)
            Else
                iCustOrdPhysicalStatusEnum = CType(clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", lOperationalStatusID, CType(4, ReturnTypes), False), eCustOrdPhysicalStatus)
            End If

            ' Entered, Confirmed, Exception and Cancelled map to QtyOrdered, and the picking,
            ' despatch, delivery and in-transit statuses map to QtyShipped. Any other status, or
            ' an exception during the lookup, yields an empty string, which callers must handle.
            Select Case iCustOrdPhysicalStatusEnum
                Case eCustOrdPhysicalStatus.Entered,
                        eCustOrdPhysicalStatus.Confirmed,
                        eCustOrdPhysicalStatus.Exception
                    sStatusQuantity = "QtyOrdered"
                Case eCustOrdPhysicalStatus.PickJobGenerated,
                        eCustOrdPhysicalStatus.PartPicked,
                        eCustOrdPhysicalStatus.Picked,
                        eCustOrdPhysicalStatus.Despatched,
                        eCustOrdPhysicalStatus.Delivered,
                        eCustOrdPhysicalStatus.InTransit
                    sStatusQuantity = "QtyShipped"
                Case eCustOrdPhysicalStatus.Cancelled
                    sStatusQuantity = "QtyOrdered"
                Case Else
                    sStatusQuantity = ""
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sStatusQuantity
    End Function

End Class
