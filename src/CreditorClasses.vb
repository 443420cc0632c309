' Holds the data shapes for creditor accounts, their GL account links, period movement totals,
' ledger transactions, invoice and journal distributions, and payment headers with their lines.
' Only cls_Creditor and cls_CreditorGLAccount carry cls_Sync attributes; those attributes mark
' which fields the sync layer copies and which long ID fields are resolved through a GUID lookup
' table and a dependant class. Each Clone method starts from MemberwiseClone and then gives the
' copy its own arrays or lists where that member is handled; fields left alone stay shared with
' the source. Any exception inside Clone goes to the connection's error handler and is not
' rethrown, so the caller always gets an object back.
Imports icsSync
Imports DBConnector
<cls_Sync.Table("Creditor", isSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_Creditor
    Inherits cls_Sync

    ''' <summary>
    ''' Marked Sync:=False, so the sync layer does not carry this key across; the synced fields
    ''' below identify the record instead.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long ' foreign key - Person.ID
    <cls_Sync.Field(Sync:=True)>
    Public Code As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Name As String = ""
    ''' <summary>
    ''' GUIDLookup fields store a local long ID, and the attribute names the table to look the GUID
    ''' up in and the dependant class, so the sync layer resolves the reference rather than copying
    ''' the raw number.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_Address", GUIDLookup:=True, GUIDLookupTable:="Address")>
    Public PostalAddressID As Long ' foreign key - Contact.ID (Prefered Address)
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_Branch", GUIDLookup:=True, GUIDLookupTable:="Branch")>
    Public PostalBranchID As Long
    <cls_Sync.Field(Sync:=True)>
    Public PostalContactPerson As String = ""     'The name of the contact person for postal correspondence
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_Address", GUIDLookup:=True, GUIDLookupTable:="Address")>
    Public OperationalAddressID As Long ' foreign key - Contact.ID (Operational Location)
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_Branch", GUIDLookup:=True, GUIDLookupTable:="Branch")>
    Public OperationalBranchID As Long
    <cls_Sync.Field(Sync:=True)>
    Public OperationalContactPerson As String = ""   'The name of the contact person at the operational location
    <cls_Sync.Field(Sync:=True)>
    Public OperationalSame As YesNoType = YesNoType.No      'Indicator that the Operational Contact & Location is the same
    <cls_Sync.Field(Sync:=True)>
    Public Notes As String = ""        'Any miscellaneous comment

    ''' <summary>
    ''' Lookups against the shared PARAM table use dependantClass to name the Param group, for
    ''' example TRADING_TERMS here, so each of these IDs points into one group of parameter rows.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.TRADING_TERMS")>
    Public TermsID As Long  'foreign key - Terms.ID
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.CREDITOR_GROUP")>
    Public CreditorGroupID As Long
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.CREDITOR_INVOICE_TYPE")>
    Public CreditorTypeID As Long
    <cls_Sync.Field(Sync:=True)>
    Public CreditLimit As Double
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.CREDITOR_ACCOUNT_STATUS")>
    Public AccountStatusID As Long
    <cls_Sync.Field(Sync:=True)>
    Public SalesDiscountPercentage As Double
    <cls_Sync.Field(Sync:=True)>
    Public SettlementDiscountPercentage As Double

    <cls_Sync.Field(Sync:=True)>
    Public IsParent As Integer
    ''' <summary>
    ''' Self-reference: the lookup table is Creditor itself, so a parent creditor row has to be
    ''' resolvable by GUID for this ID to map.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_Creditor", GUIDLookup:=True, GUIDLookupTable:="Creditor")>
    Public ParentID As Long         'For future expansions, to allow one creditor account to bill/pay multiple creditor profiles

    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.PAYMENT_TYPE")>
    Public PaymentTypeID As Long       'Normally from this account, a payment is made via Cheque, EFT, Cash etc.
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_FMS_GL_Account", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Account")>
    Public GLAccountID As Long      'ID of the GL Account linked to this Creditor account
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.TAX_TYPE")>
    Public TaxTypeID As Long        'Indicates if Tax applies to this creditor
    <cls_Sync.Field(Sync:=True)>
    Public ABN As String = ""          'Australian Business Number
    <cls_Sync.Field(Sync:=True)>
    Public IsOverseasCreditor As Integer
    <cls_Sync.Field(Sync:=True)>
    Public DateOpened As Date
    <cls_Sync.Field(Sync:=True)>
    Public DateClosed As Date
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.CURRENCY_TYPE")>
    Public CurrencyID As Long

    <cls_Sync.Field(Sync:=True)>
    Public UserDef1 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public UserDef2 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public UserDef3 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public UserDef4 As String = ""

    ''' <summary>
    ''' Defaults to 1, so a newly constructed creditor starts active unless a load or sync
    ''' overwrites it.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public Active As Integer = 1
    <cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date

    <cls_Sync.Field(Sync:=True)>
    Public BankName As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public BSB As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public AccountNo As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public AccountName As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public LodgementReference As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public CurrentBalance As Double      'Current Balance of the Creditor Account

    <cls_Sync.Field(Sync:=True)>
    Public HourlyRate As Decimal

    <cls_Sync.Field(Sync:=True)>
    Public IsMerchant As Integer            'Indicates if creditor provides services to the administration
    <cls_Sync.Field(Sync:=True)>
    Public IsSundry As Integer              'Indicates if this is a sundry creditor

    <cls_Sync.Field(Sync:=True)>
    Public DaysLateAllowed As Integer       'Maximum Days Late Allowed
    <cls_Sync.Field(Sync:=True)>
    Public DaysEarlyAllowed As Integer      'Maximum Days Early Allowed
    <cls_Sync.Field(Sync:=True)>
    Public PercUnderAllowed As Decimal      '% of Credit amount under Invoice Value allowed
    <cls_Sync.Field(Sync:=True)>
    Public PercOverAllowed As Decimal       '% of Credit amount over Invoice Value allowed

    <cls_Sync.Field(Sync:=True)>
    Public CompBranch As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public GSTExempt As Integer
    <cls_Sync.Field(Sync:=True)>
    Public TradingName As String = ""
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", dependantClass:="Param.PURCHASE_CATEGORY")>
    Public DefaultPurchaseCategoryID As Long = 0 ' Fk link to {Param group = PurchaseCategory

    ''' <summary>
    ''' The address objects are loaded copies kept beside PostalAddressID and OperationalAddressID;
    ''' only the IDs are synced, not these objects.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public PostalAddress As New cls_Address 'Postal Address
    <cls_Sync.Field(Sync:=False)>
    Public OperationalAddress As New cls_Address 'Operational Address
    ''' <summary>
    ''' Starting these arrays as empty rather than Nothing lets callers loop over them on a new
    ''' creditor; Clone still checks for Nothing because a load can assign Nothing.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public TelephoneNumbers() As cls_Telephone = {}
    <cls_Sync.Field(Sync:=False)>
    Public EmailAddresses() As cls_Email = {}
    <cls_Sync.Field(Sync:=False)>
    Public CreditorGLAccounts() As cls_CreditorGLAccount = {}
    <cls_Sync.Field(Sync:=False)>
    Public CreditorCommsDetails() As cls_CreditorCommsDetails = {}
    <cls_Sync.Field(Sync:=False)>
    Public _AttractsTax As YesNoType = YesNoType.No

    ''' <summary>
    ''' Returns a copy whose addresses come from the address class's own Clone and whose child
    ''' arrays are new arrays, while every scalar field is copied as is.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_Creditor
        ' This default instance is only what the caller gets if MemberwiseClone itself throws;
        ' otherwise it is replaced on the next line of the Try.
        Dim NewObject As New cls_Creditor

        Try
            ' MemberwiseClone copies every field by reference, so until the With block runs the
            ' copy still points at the source's address objects and arrays.
            NewObject = DirectCast(Me.MemberwiseClone, cls_Creditor)
            With NewObject
                If Not IsNothing(Me.PostalAddress) Then .PostalAddress = Me.PostalAddress.Clone(typConnection)
                If Not IsNothing(Me.OperationalAddress) Then .OperationalAddress = Me.OperationalAddress.Clone(typConnection)
                ' Array.Clone makes a new array holding the same element objects: replacing or
                ' resizing entries in the copy leaves the source alone, but editing a shared
                ' cls_Telephone changes both.
                If Not IsNothing(Me.TelephoneNumbers) Then .TelephoneNumbers = DirectCast(Me.TelephoneNumbers.Clone, cls_Telephone())
                If Not IsNothing(Me.EmailAddresses) Then .EmailAddresses = DirectCast(Me.EmailAddresses.Clone, cls_Email())
                If Not IsNothing(Me.CreditorGLAccounts) Then .CreditorGLAccounts = DirectCast(Me.CreditorGLAccounts.Clone, cls_CreditorGLAccount())
                If Not IsNothing(Me.CreditorCommsDetails) Then .CreditorCommsDetails = DirectCast(Me.CreditorCommsDetails.Clone, cls_CreditorCommsDetails())
            End With
        Catch ex As Exception
            ' The error is reported under this method's name and swallowed, so a failure part way
            ' through returns a partly copied object rather than raising to the caller.
            typConnection.chlHandler.err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return NewObject
    End Function
End Class
''' <summary>
''' Bundles one creditor with a GL calendar period and that creditor's movement totals; all three
''' start as new instances, so none is Nothing after construction.
''' </summary>
Public Class cls_CreditorAcctTxn
    Public Creditor As New cls_Creditor
    Public Period As New cls_FMS_GL_Calendar
    Public MonthlyMovements As New cls_CreditorMonthlyMovement
End Class
#Region "Creditor Ledger Structures"
''' <summary>
''' Links a creditor to a GL account and location; the three IDs are synced through GUID lookups,
''' while the underscore name and code strings are not synced.
''' </summary>
<cls_Sync.Table("CreditorGLAccount", isSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_CreditorGLAccount
    Inherits cls_Sync

    <cls_Sync.Field(Sync:=False)>
    Public ID As Long
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_Creditor", GUIDLookup:=True, GUIDLookupTable:="Creditor")>
    Public CreditorID As Long
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_FMS_GL_Account", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Account")>
    Public GLAccountID As Long
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_FMS_GL_Location", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Location")>
    Public GLLocationID As Long
    <cls_Sync.Field(Sync:=False)>
    Public _GLAccount As String = ""
    <cls_Sync.Field(Sync:=False)>
    Public _GLAccountName As String = ""
    <cls_Sync.Field(Sync:=False)>
    Public _GLLocation As String = ""
    <cls_Sync.Field(Sync:=False)>
    Public _GLLocationName As String = ""

    Public Function Clone(typConnection As clsConnectionVars) As cls_CreditorGLAccount
        Dim NewObject As New cls_CreditorGLAccount
        Try
            ' Every field is a value type or an immutable String, so the memberwise copy is
            ' already fully independent of the source.
            NewObject = DirectCast(Me.MemberwiseClone, cls_CreditorGLAccount)
        Catch ex As Exception
            typConnection.chlHandler.err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return NewObject
    End Function
End Class
''' <summary>
''' Month-to-date totals for one creditor in one GL period, split by kind of movement; CurrencyID
''' defaults to 0.
''' </summary>
Public Class cls_CreditorMonthlyMovement
    Public ID As Long
    Public CreditorID As Long
    Public GLPeriodID As Long
    Public MTDInvoices As Double
    Public MTDCredits As Double
    Public MTDPayments As Double
    Public MTDJournals As Double
    Public MTDWithholdingTax As Double
    Public MTDAdjustments As Double
    Public CurrencyID As Long = 0
End Class
''' <summary>
''' Year-to-date counterpart keyed by GLYearID, which also carries the running CurrentBalance for
''' that year.
''' </summary>
Public Class cls_CreditorYearlyMovement
    Public ID As Long
    Public CreditorID As Long
    Public GLYearID As Long
    Public YTDInvoices As Double
    Public YTDCredits As Double
    Public YTDReceipts As Double
    Public YTDJournals As Double
    Public YTDWithholdingTax As Double
    Public YTDAdjustments As Double
    Public CurrentBalance As Double
    Public CurrencyID As Long = 0
End Class

''' <summary>
''' One ledger entry for a creditor: OriginalAmount and the opening and closing balance amounts give
''' the document's value before and after this transaction.
''' </summary>
Public Class cls_CreditorTransaction
    Public ID As Long
    Public TransactionTypeID As Long
    Public DocumentTypeID As Long
    Public DocumentReferenceID As Long
    Public CreditorID As Long
    Public OriginalDate As Date
    Public RecordDate As Date
    Public TransactionDate As Date
    Public TransactionAmount As Double
    Public DueDate As Date
    Public GLPeriodID As Long
    Public OriginalAmount As Double
    Public OpeningBalanceAmount As Double
    Public ClosingBalanceAmount As Double
    Public PaymentTypeID As Long
    Public PaymentReferenceID As Long
    Public GLPeriodID_FullyPaid_Allocated As Long
    Public Notes As String = ""
    ''' <summary>
    ''' New transactions default to automatic allocation and to not being reversed until set
    ''' otherwise.
    ''' </summary>
    Public AutoAllocation As DBConnector.YesNoType = YesNoType.Yes
    Public IsReversed As DBConnector.YesNoType = YesNoType.No
    Public CurrencyID As Long = 0
End Class


#End Region
''' <summary>
''' One opening-balance item for a creditor with its reference, dates and amount; IsUpdated is an
''' Integer flag rather than YesNoType.
''' </summary>
Public Class cls_FMS_CreditorInitialLoad
    Public ID As Long
    Public CreditorID As Long
    Public Reference As String = ""
    Public Description As String = ""
    Public TranDate As Date
    Public DueDate As Date
    Public Amount As Double
    Public IsUpdated As Integer

    ''' <summary>
    ''' All fields are value types or strings, so MemberwiseClone alone gives an independent copy.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_CreditorInitialLoad
        Dim NewObject As New cls_FMS_CreditorInitialLoad
        Try
            ' create memberwise clone of the base object
            NewObject = DirectCast(Me.MemberwiseClone, cls_FMS_CreditorInitialLoad)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return NewObject
    End Function
End Class
''' <summary>
''' One GL distribution line of a creditor invoice, holding the local Amount, a ForeignAmount with
''' its CurrencyID, and a tax-inclusive figure for its TaxID.
''' </summary>
Public Class cls_FMS_CreditorInvoiceDist
    Public ID As Long
    Public CreditorInvoiceID As Long
    Public GL_AccountID As Long
    Public GL_LocationID As Long
    Public Description As String = ""
    Public Amount As Double
    Public ForeignAmount As Double
    Public TaxID As Long
    Public TaxInclAmount As Double
    Public CurrencyID As Long
    ''' <summary>
    ''' Underscore fields hold the GL location, account number and name and the tax code alongside
    ''' the IDs above.
    ''' </summary>
    Public _GLLocation As String = ""
    Public _GLAccountNo As String = ""
    Public _GLAccountName As String = ""
    Public _TaxCode As String = ""

    ''' <summary>
    ''' Only value types and strings here, so the memberwise copy shares nothing with the source.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_CreditorInvoiceDist
        Dim NewObject As New cls_FMS_CreditorInvoiceDist
        Try
            ' create memberwise clone of the base object
            NewObject = DirectCast(Me.MemberwiseClone, cls_FMS_CreditorInvoiceDist)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return NewObject
    End Function
End Class

#Region "Creditor Journals Structures"
''' <summary>
''' A creditor journal header whose GL split lives in JournalDistributions; StatusID, ReasonID and
''' CurrencyID are parameter IDs.
''' </summary>
Public Class cls_FMS_CreditorJournal
    Public ID As Long
    Public JournalNo As String = ""
    Public InvoiceID As Long
    Public ReasonID As Long      'ID of reason of why we have raised the Journal
    Public JournalUpdated As Integer
    Public IsDistributed As Integer
    Public CreditorID As Long
    Public Amount As Double
    Public JournalDate As Date   'When Created
    Public DueDate As Date       'When Payment is Due
    Public GLPeriodID As Long    'Date When it was applied
    Public StatusID As Long      'Param  JournalStatus {VERIFIED, APPROVED, APPLIED}

    Public CurrencyID As Long
    Public ExchangeRate As Double

    ''' <summary>
    ''' Not initialised, so this is Nothing until loaded, which is why Clone tests it before
    ''' copying.
    ''' </summary>
    Public JournalDistributions() As cls_FMS_CreditorJournalDist
    Public _Creditor As New cls_Creditor

    ''' <summary>
    ''' The distributions array is copied shallowly, and _Creditor is not replaced, so the clone
    ''' refers to the same cls_Creditor instance as the source.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_CreditorJournal
        Dim NewObject As New cls_FMS_CreditorJournal
        Try
            ' create memberwise clone of the base object
            NewObject = DirectCast(Me.MemberwiseClone, cls_FMS_CreditorJournal)
            With NewObject
                ' The new array holds the same cls_FMS_CreditorJournalDist objects; call each
                ' element's Clone if the copy's lines must be edited independently.
                If Not IsNothing(Me.JournalDistributions) Then .JournalDistributions = DirectCast(Me.JournalDistributions.Clone, cls_FMS_CreditorJournalDist())
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return NewObject
    End Function
End Class
''' <summary>
''' One GL split line of a journal, with local and foreign amounts; fields are all value types or
''' strings, so its Clone is a full copy.
''' </summary>
Public Class cls_FMS_CreditorJournalDist
    Public ID As Long
    Public CreditorJournalID As Long
    Public GL_AccountID As Long
    Public GL_LocationID As Long
    Public Description As String = ""
    Public Amount As Double
    Public ForeignAmount As Double
    Public CurrencyID As Long

    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_CreditorJournalDist
        Dim NewObject As New cls_FMS_CreditorJournalDist
        Try
            ' create memberwise clone of the base object
            NewObject = DirectCast(Me.MemberwiseClone, cls_FMS_CreditorJournalDist)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return NewObject
    End Function
End Class
#End Region
''' <summary>
''' A payment to one creditor: Details lists the documents paid, and WithholdingTax and Adjustments
''' hold the related deductions.
''' </summary>
Public Class cls_FMS_CreditorPaymentsHeader
    Public ID As Long
    Public PaymentNo As String = ""
    Public FolioNo As String = ""           'Used for the Remittance numbering
    Public PaymentDate As Date
    Public CreditorID As Long
    Public PaymentReference As String = ""
    Public PaymentMethodID As Long
    Public BankAccountID As Long
    Public TotalAmount As Decimal
    Public CreatedDate As Date
    Public IsDistributed As YesNoType = YesNoType.No
    Public UnAllocatedCash As Decimal
    Public UnAllocatedAdjustment As Decimal
    Public BatchReferenceNo As String
    Public GLPeriodID As Long   'for applying to the ledger
    Public ChequeID As Long
    Public ReconciliatedFlag As YesNoType = YesNoType.No
    Public StatusID As Long
    Public BulkPaymentID As Long = 0            'If greater than zero indicypates that the payment header form one of the bulk payments created.
    Public AutoCalculateFlag As YesNoType = YesNoType.No        'modulus flag has to be prefixed M otherwise R
    Public RemittancePrinted As YesNoType = YesNoType.No        'YES means remittance printed otherwise print off voucher and remittance
    Public VoucherPrinted As YesNoType = YesNoType.No           'If Remittance is printed the voucher is not printed again

    Public CurrencyID As Long = 0
    Public ExchangeRate As Decimal = 0

    ''' <summary>
    ''' Details starts as Nothing, while the two lists start empty, so code reading Details on a new
    ''' header must allow for Nothing.
    ''' </summary>
    Public Details() As cls_FMS_CreditorPaymentsLines
    Public WithholdingTaxForm As New cls_FMS_WithholdingTaxForm
    Public WithholdingTax As New List(Of cls_FMS_WithholdingTax)
    Public Adjustments As New List(Of cls_PaymentAdjustments)
    ''' <summary>
    ''' Underscore fields hold flags, running totals and a dictionary that sit alongside the
    ''' persisted header fields.
    ''' </summary>
    Public _IsWithholdingTax As YesNoType = YesNoType.No
    Public _WasWithholdingTax As YesNoType = YesNoType.No
    Public _TotalAdjustments As Decimal = 0
    Public _AdditionalAdjustments As Decimal = 0
    Public _NormalAdjustments As Decimal = 0
    Public _TotalWithholdingTax As Decimal = 0
    Public _ServiceInvoice As New Dictionary(Of Integer, Long)

    ''' <summary>
    ''' Unlike the other Clone methods, this one copies the WithholdingTax and Adjustments elements
    ''' themselves through their own Clone, while Details is copied only as a new array of the same
    ''' lines.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_CreditorPaymentsHeader
        Dim NewObject As New cls_FMS_CreditorPaymentsHeader
        Try
            ' create memberwise clone of the base object
            NewObject = DirectCast(Me.MemberwiseClone, cls_FMS_CreditorPaymentsHeader)

            ' MemberwiseClone left both lists pointing at the source's List objects; without fresh
            ' lists the Add calls below would append clones into the source's own lists.
            NewObject.WithholdingTax = New List(Of cls_FMS_WithholdingTax)
            NewObject.Adjustments = New List(Of cls_PaymentAdjustments)
            With NewObject
                ' Shallow array copy: the cls_FMS_CreditorPaymentsLines objects remain shared with
                ' the source header.
                If Not IsNothing(Me.Details) Then .Details = DirectCast(Me.Details.Clone, cls_FMS_CreditorPaymentsLines())
                ' The unqualified WithholdingTax and Adjustments here refer to Me, not the With
                ' target, so the loops read the source's lists and fill the copy's; a source with
                ' two withholding entries yields two cloned entries in the copy.
                For Each oWHT In WithholdingTax
                    .WithholdingTax.Add(oWHT.Clone(typConnection))
                Next
                For Each ojAdjustment In Adjustments
                    .Adjustments.Add(ojAdjustment.Clone(typConnection))
                Next
            End With
        Catch ex As Exception
            ' Any failure, including a Nothing list on the source, is reported and swallowed,
            ' leaving the copy with whatever was added before the error.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return NewObject
    End Function
End Class
''' <summary>
''' One payment line against a document identified by DocRefTypeID and DocRefID, splitting the
''' amount into cash paid, withholding tax and adjustments.
''' </summary>
Public Class cls_FMS_CreditorPaymentsLines
    Public ID As Long
    Public CreditorPaymentsHeaderID As Long
    Public DocRefTypeID As Long
    Public DocRefID As Long            'ID of the Invoice/journal/credit
    Public AmountPaid As Decimal
    Public WithholdingTaxAmount As Decimal
    Public Adjustments As Decimal
    Public PaymentReference As String = ""
    ''' <summary>
    ''' Underscore fields carry the paid document's original amount, opening and closing balances,
    ''' dates, reference and original exchange rate alongside the line.
    ''' </summary>
    Public _OriginalAmount As Double
    Public _OpeningBalance As Double
    Public _ClosingBalance As Double
    Public _OriginalDate As Date
    Public _DueDate As Date
    Public _Reference As String
    Public _OrigExchangeRate As Decimal

    ''' <summary>
    ''' All fields are value types or strings, so the memberwise copy is independent; the header's
    ''' Clone does not call this method for its Details.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_FMS_CreditorPaymentsLines
        Dim NewObject As New cls_FMS_CreditorPaymentsLines
        Try
            ' create memberwise clone of the base object
            NewObject = DirectCast(Me.MemberwiseClone, cls_FMS_CreditorPaymentsLines)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return NewObject
    End Function
End Class
