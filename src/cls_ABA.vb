Imports System.Text

Public Class cls_ABA
    Public Header As New cls_ABA_Header
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so Length and For Each work before any
    ''' detail is added. A file with zero details is the default state.
    ''' </summary>
    Public Detail() As cls_ABA_Detail = {}
    Public Footer As New cls_ABA_Footer

    Public Filename_ForExport As String = ""
    Public FileContent As New StringBuilder

End Class

Public Class cls_ABA_Header

    ''' <summary>
    ''' Stays None until a bank is chosen.
    ''' </summary>
    Public BankType As eBankType = eBankType.None

    Public UserName As String = ""
    Public UserAccountNo_ElectronicDepositID As String = "" ''in the doc, this is Field no.4
    Public UserAccountNo As String = "" ''in the doc, this is Field no.9
    ''' <summary>
    ''' Has no default, so an unset value stays at Date.MinValue.
    ''' </summary>
    Public DateToBeProcessed As Date ''in the doc, this is Field no.2
    Public DescriptionOfEntries As String = "" ''in the doc, this is Field no.6
    Public _RegisterNo As String = "" ''in the doc, this is Field no.4
    ''Field No.3 : 1 ''can assign later when export
    ''Field No.5 : 18 ''can assign later when export


End Class

Public Class cls_ABA_Detail
    Public BSB As String = "" 'anz 012345       ''field no.2,                    length = 7
    Public AccountNo As String = "" '987654321  '' field no.4,                   length = 9
    Public Indicator As String = "" ''field no. 5,                             length = 1
    Public TransactionCode As Integer = 0 'ITEM 1                               length = 2
    Public Amount As Decimal = 0.0 'intAmount   '' field no.7                   length = 10
    Public TitleOfAccount As String = "" '"CREDIT INTEREST"     ''field no.8    length = 32
    Public LodgementReference As String = "" '"AC INTEREST"                     length = 18
    Public TraceBSB As String = ""      ''field no.10 copy from field no. 2
    Public TraceAccountNo As String = ""    ''field no.11 copy from field no. 4
    Public NameOfRemitter As String = ""    ''field no.12 Name of the remitter you account is debited                   length =16
    Public AmountOfWithodlingTax As Decimal = 0.0     ''consistin of only zeros if no tax withheld                        length = 8 
End Class

Public Class cls_ABA_Footer
    ''' <summary>
    ''' A constant, so it is shared by every footer and is not set per instance.
    ''' </summary>
    Public Const RecordType As String = "7"
    Public BSB As String = "" 'bsbNo                      ''field no.2, same as the header                       length = 7
    ''Filed no.3 - Filler                                 '7 spaces                  length with be 12
    Public TotalNetAmount As Decimal 'NetTotal      '' field no.4 total value for credit - values of debit field no.6                            length = 10
    ''' <summary>
    ''' TotalNetAmount is this total minus TotalDebitAmount. For example, credits of 150.00 and
    ''' debits of 50.00 give a net of 100.00.
    ''' </summary>
    Public TotalCreditAmount As Decimal   ''field no.5 total value of the credit transaction 50 Codes     length = 10
    Public TotalDebitAmount As Decimal  ''field no.6  total value of the Debit transaction 13 codes     length = 10
    ''field no.7 filler 24 spaces
    '' field no.8 count of detail 03 codes,   length = 6
End Class

''' <summary>
''' Codes for cls_ABA_Detail.Indicator, which is one character long.
''' </summary>
Public Class cls_IndicatorType
    Public Const N As String = "N"
    Public Const W As String = "W"
    Public Const X As String = "X"
    Public Const Y As String = "Y"
End Class


<icsSync.cls_Sync.Table("FMS_Account", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_FMS_Account
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' Fields marked Sync:=False, including the underscore flags below, are kept out of
    ''' synchronisation.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.ACCOUNT_CLASSIFICATION")>
    Public ClassificationID As Long
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.GL_ACCOUNT_TYPE")>
    Public AccountTypeID As Long
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public IsDetailAccount As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public AccountNo As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public AccountName As String = ""
    ''' <summary>
    ''' ParentID points at another row of this same FMS_Account table, so accounts form a tree.
    ''' It is marked for GUID lookup against FMS_Account, so the parent row is the dependency to
    ''' resolve first.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_Account", GUIDLookup:=True, GUIDLookupTable:="FMS_Account")>
    Public ParentID As Long
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Position As Integer
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Level As Integer
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public ParentCompanyID As Long
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public RequiresApproval As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DEBIT_CREDIT")>
    Public DebitCreditID As Long
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _IsNew As Boolean
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _IsDeleted As Boolean
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _OrigIsDetailAccount As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _OrigRequiresApproval As DBConnector.YesNoType = DBConnector.YesNoType.No
End Class
