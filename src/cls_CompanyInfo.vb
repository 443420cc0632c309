''' <summary>
''' Maps the CompanyInfo table for icsSync synchronisation: the company's names, contacts, phone,
''' fax, email, ABN and web address. It also links to postal and operating addresses, a bank
''' account, a GST type and an operating currency. Those links are stored as numeric IDs flagged for
''' GUID lookup against their tables. The address and bank account objects held beside them are
''' flagged Sync:=False.
''' </summary>
<icsSync.cls_Sync.Table("CompanyInfo", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_CompanyInfo
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Name As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public TradingName As String = ""

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="Address", DependantClass:="DBStructure.cls_Address")>
    Public PostalAddressID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public PostalContact As String = ""

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="Address", DependantClass:="DBStructure.cls_Address")>
    Public OperationAddressID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public OperationContact As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public TelephoneNo As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public FaxNo As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public EmailAddress As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public ABN As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="User", DependantClass:="ICS_Security.cls_User")>
    Public UpdatedByID As Long

    ''' <summary>
    ''' GUIDLookupTable is PARAM both here and for OperCurrencyID. The DependantClass values,
    ''' GST_PAYMENT_METHOD and CURRENCY_TYPE, are what tell the two apart.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GST_PAYMENT_METHOD")>
    Public GSTTypeID As Long

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="FMS_BankAccount", DependantClass:="DBStructure.cls_FMS_BankAccount")>
    Public BankAccountID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public WebAddress As String = ""

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CURRENCY_TYPE")>
    Public OperCurrencyID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public CompBranch As String = ""

#Region "Extended Variables Added "

    ''' <summary>
    ''' Created empty with each instance, so it is never Nothing even before PostalAddressID is
    ''' resolved; nothing in this class links the two fields.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public PostalAddress As New cls_Address

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public OperationAddress As New cls_Address

#End Region

    ''' <summary>
    ''' Unlike the two address objects, this field has no initialiser and stays Nothing until
    ''' assigned.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _BankAccount As cls_FMS_BankAccount
 
End Class
