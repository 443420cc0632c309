''' <summary>
''' Holds one debtor's account record: identity, addresses, credit and pricing terms, invoicing,
''' despatch and printing options. Each field is marked for the inherited icsSync framework. Fields
''' marked with GUIDLookup name a lookup table and a dependant class, so their numeric IDs refer to
''' rows in Address, Branch, PARAM, Debtor, FMS_GL_CostCentre or DWZ_Form. Loaded child objects,
''' collections and underscore-prefixed working flags are all marked Sync:=False. Clone makes a
''' shallow copy and then replaces the addresses and collections with copies of their own.
''' </summary>
<icsSync.cls_Sync.Table("Debtor", IsSync:=True, SyncType:="icsSync.cls_Sync")>
<Serializable()>
Public Class cls_Debtor : Inherits icsSync.cls_Sync

    '#####################################################################################################################################################################
    '##################################################################### PROPERTIES ####################################################################################
    '##################################################################### PROPERTIES ####################################################################################
    <icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
    ''' <summary>
    ''' The Debtor_ML insert and update builders refuse to produce SQL while this is empty, which is
    ''' also its default.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public DebtorNo As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public DebtorName As String = ""
    ''' <summary>
    ''' The synced address link is this numeric ID, while the loaded PostalAddress object further
    ''' down is marked Sync:=False.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Address", GUIDLookup:=True, GUIDLookupTable:="Address")> Public PostalAddressID As Long
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Branch", GUIDLookup:=True, GUIDLookupTable:="Branch")> Public PostalBranchID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public PostalContactPerson As String = ""
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Address", GUIDLookup:=True, GUIDLookupTable:="Address")> Public OperationalAddressID As Long
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Branch", GUIDLookup:=True, GUIDLookupTable:="Branch")> Public OperationalBranchID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public OperationalContactPerson As String = ""
    ''' <summary>
    ''' Defaults to No, like most YesNoType flags here.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public OperationalSame As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public Notes As String = ""
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TRADING_TERMS")> Public TermsID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CREDIT_TYPE")> Public CreditTypeID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public CreditLimit As Double
    <icsSync.cls_Sync.Field(Sync:=True)> Public GroupCreditLimit As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DEBTOR_ACCOUNT_STATUS")> Public AccountStatusID As Long
    ''' <summary>
    ''' Held as an Integer, not as the YesNoType used by most other flags.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public CreditorAppicationlOnFile As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public TaxExemptFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' This text, not TaxExemptFlag, is the tax value copied into [Debtor_ML].
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public TaxExempt As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public SalesDiscountPercentage As Double
    <icsSync.cls_Sync.Field(Sync:=True)> Public SettlementDiscountPercentage As Double
    <icsSync.cls_Sync.Field(Sync:=True)> Public IsParent As Integer
    ''' <summary>
    ''' Looks up the Debtor table and dependant class cls_Debtor, so a debtor can point at another
    ''' row of its own table.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")> Public ParentID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public CreditCheck As Integer
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DEBTOR_PRICING")> Public PricingCodeID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ProofOfDelivery As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public MinimumOrderValue As Double
    <icsSync.cls_Sync.Field(Sync:=True)> Public OrderNoRequired As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public Partial_BackOrder As Integer
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.INVOICE_TYPE")> Public InvoiceTypeID As Long
    ''' <summary>
    ''' PrintInvoice and StatementPrint default to Yes, unlike the other YesNoType flags, which
    ''' default to No.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public PrintInvoice As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.INVOICE_METHOD")> Public InvoiceMethodID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PAYMENT_DETAIL")> Public PaymentDetailID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public StatementPrint As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALES_GROUP")> Public SalesGroupID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALESMAN")> Public SalesManID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALES_AREA")> Public SalesAreaID As Long
    ''' <summary>
    ''' CustomGroupID and AltCustomerGroupID both look up the CUSTOMER_GROUP parameter.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CUSTOMER_GROUP")> Public CustomGroupID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public DateOpened As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public DateClosed As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public DateReceivership As Date
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CURRENCY_TYPE")> Public CurrencyID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef1 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef2 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef3 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef4 As String = ""
    ''' <summary>
    ''' A new debtor starts with Active set to 1.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public Active As Integer = 1
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public CurrentBalance As Double
    <icsSync.cls_Sync.Field(Sync:=True)> Public InsuranceFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public InsuranceChargeType As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ApplyDGRateFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public ApplyDGRateChargeType As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DEBTOR_PRICING_METHOD")> Public DebtorPricingMethod As Long
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_CostCentre", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_CostCentre")> Public CostCentreID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public DefaultBank As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public DefaultBSB As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public ABN As String = ""
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TAX_TYPE")> Public TaxTypeID As Long
    ''' <summary>
    ''' Marked Sync:=False, unlike the other plain settings around it.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public FranchiseID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public DaysLateAllowed As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public DaysEarlyAllowed As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public PercUnderAllowed As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public PercOverAllowed As Decimal
    <icsSync.cls_Sync.Field(Sync:=True)> Public CN_Line_CubicMandatory As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public CN_Line_WeightMandatory As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public AutoPrintEDIConsignment As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public AttachConnoteListToInvoiceEmail As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public OverseasDebtor As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.INTERVAL")> Public InvoiceIntervalID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ConsignmentPricingMethod As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public WeightBasicChargeMethod As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public UseLogoOnDespatchDoc As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' Held as an Image object reference rather than a value type. _LogoHasChanged is kept as a
    ''' separate working flag.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public Logo As System.Drawing.Image
    <icsSync.cls_Sync.Field(Sync:=True)> Public UseLogoDangerousGoodsDoc As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public UseCustomMessageDG As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public CustomMessageDG As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public OverrideDefaultDespatchCopyNames As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public DespatchCopyNames As String = ""
    ''' <summary>
    ''' CompBranch is also one of the columns copied into [Debtor_ML].
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public CompBranch As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public DeliveryRunID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CUSTOMER_GROUP")> Public AltCustomerGroupID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public AutoPrintConsignment As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public ConsignPrinterName As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public AutoPrintConsignLabel As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public LabelPrinterName As String = ""
    ''' <summary>
    ''' ItemCommodityID and PalletCommodityID both look up the COMMODITY parameter.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.COMMODITY")> Public ItemCommodityID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.COMMODITY")> Public PalletCommodityID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public FixedPricingDate As Date
    <icsSync.cls_Sync.Field(Sync:=True)> Public DeliverySequenceInRun As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public DocumentCopies As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public TradingName As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public StockReturnOnHold As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public DelivDocPrintPickFees As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public DelivDocPrintFreightCharges As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public DelivDocPrintProductSell As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public MinShelfLifePerc As Integer
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CONSIGNMENT_BARCODE_FORMATS")> Public ConsignBarcodeFmtID As Long = 0
    <icsSync.cls_Sync.Field(Sync:=True)> Public PromptAddConsignments As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public ShowSKUInInvoiceAttachment As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' Both WMS invoice format IDs refer to rows in DWZ_Form.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Form", GUIDLookup:=True, GUIDLookupTable:="DWZ_Form")> Public WMSInvoicePrintingFormatID As Long
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Form", GUIDLookup:=True, GUIDLookupTable:="DWZ_Form")> Public WMSInvoiceEmailFormatID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CONSIGNMENT_PICKUP_OPTION")> Public ConsignmentPickupOptionID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public AttachInvoiceSummary As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public StatementOutstandingInvOnly As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public InvoiceParent As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public FreeStorageDays As Integer
    ''' <summary>
    ''' Both addresses are created with each debtor, so they start out non-Nothing.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public PostalAddress As New cls_Address
    <icsSync.cls_Sync.Field(Sync:=False)> Public OperationalAddress As New cls_Address
    ''' <summary>
    ''' The (-1) bound makes these zero-length arrays rather than Nothing. Clone's Nothing checks
    ''' therefore pass, and the arrays are copied even when empty.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public TelephoneNumbers(-1) As cls_Telephone
    <icsSync.cls_Sync.Field(Sync:=False)> Public EmailAddresses(-1) As cls_Email
    <icsSync.cls_Sync.Field(Sync:=False)> Public DebtorCommsDetails(-1) As cls_DebtorCommsDetails
    <icsSync.cls_Sync.Field(Sync:=False)> Public DebtorGLAccounts(-1) As cls_DebtorGLAccount
    <icsSync.cls_Sync.Field(Sync:=False)> Public _TradingTerms As ManageParameters.cls_Param
    ''' <summary>
    ''' Working flags prefixed with an underscore are all excluded from sync.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public _AutoNumber As Boolean = False
    <icsSync.cls_Sync.Field(Sync:=False)> Public _CreateSenderReceiver As Boolean
    <icsSync.cls_Sync.Field(Sync:=False)> Public _LogoHasChanged As Boolean
    ''' <summary>
    ''' Created fresh for each instance, so each new debtor has its own empty list.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public _typDeliveryChargeAccounts As New List(Of cls_DeliveryChargeAccount)

#Region "Copy and Clone"
    ''' <summary>
    ''' Returns a copy of this debtor. Value fields and strings come from the shallow copy, and the
    ''' addresses and collections are then replaced. If an exception is caught, it is reported and
    ''' whatever typClone holds is returned: a blank debtor if the shallow copy itself failed,
    ''' otherwise a partly replaced copy.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_Debtor
        ' WARNING ! IMPORTANT ! READ ME BEFORE CHANGING
        ' If ANY object Property is added, it MUST be set (cloned) explicitly below as the MemberWiseClone function will 
        ' copy the property by REFERENCE not VALUE.

        Dim typClone As New cls_Debtor
        Try
            ' MemberwiseClone copies every field as is, so at this point the reference members
            ' still point at this debtor's objects.
            typClone = CType(Me.MemberwiseClone, cls_Debtor)

            With typClone

                ' Explicitly set OBJECT properties to equal the CLONE of themselves.
                If Not IsNothing(Me.PostalAddress) Then
                    ' The addresses are copied through their own Clone with the same connection,
                    ' so editing the clone's address leaves the original's address unchanged.
                    .PostalAddress = Me.PostalAddress.Clone(typConnection)
                End If
                If Not IsNothing(Me.OperationalAddress) Then
                    .OperationalAddress = Me.OperationalAddress.Clone(typConnection)
                End If
                If Not IsNothing(Me.TelephoneNumbers) Then
                    ' Array.Clone gives a new array holding the same element objects. Adding or
                    ' removing entries on the clone leaves the original alone, but changing a
                    ' cls_Telephone inside it is seen by both debtors. The same holds for the
                    ' three arrays that follow.
                    .TelephoneNumbers = CType(Me.TelephoneNumbers.Clone, cls_Telephone())
                End If
                If Not IsNothing(Me.EmailAddresses) Then
                    .EmailAddresses = CType(Me.EmailAddresses.Clone, cls_Email())
                End If
                If Not IsNothing(Me.DebtorGLAccounts) Then
                    .DebtorGLAccounts = CType(Me.DebtorGLAccounts.Clone, cls_DebtorGLAccount())
                End If
                If Not IsNothing(Me.DebtorCommsDetails) Then
                    .DebtorCommsDetails = CType(Me.DebtorCommsDetails.Clone, cls_DebtorCommsDetails())
                End If
                If Not IsNothing(Me._typDeliveryChargeAccounts) Then
                    ' The List constructor copies the element references into a new list, so the
                    ' list itself is separate while its cls_DeliveryChargeAccount items are
                    ' shared.
                    ._typDeliveryChargeAccounts = New List(Of cls_DeliveryChargeAccount)(Me._typDeliveryChargeAccounts)
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typClone

    End Function 'Clone
#End Region 'Copy and Clone

End Class
