Imports ManageParameters
Imports DBConnector

''' <summary>
''' Service credit header. Members with a type note mirror a column of the same name; Customer,
''' ServiceCreditLines and _CreditScope carry related records.
''' </summary>
Public Class cls_WMS_ServiceCredit

    Public ID As Long '////Int, Primary Key, Identity Column
    Public ServiceCreditNo As String = "" '////NVarChar(20)
    Public PrincipalID As Long '////Int
    Public DebtorID As Long '////Int
    Public WarehouseID As Long '////Int
    Public CreditDate As Date '////DateTime
    Public CustomerReference As String = "" '////NVarChar(50)
    Public CreditScopeID As Long '////Int
    Public InvoiceRefID As Long '////Int
    Public DocumentRefTypeID As Long '////Int
    Public DocumentRefID As Long '////Int
    Public DocumentNo As String = "" '////NVarChar(50)
    Public CreditReasonID As Long '////Int
    Public SubTotal As Decimal '////Decimal(18,2)
    Public Tax As Double '////Float
    Public Total As Decimal '////Decimal(18,2)
    Public Notes As String = "" '////NVarChar(Max)
    Public StatusID As Long '////Int
    Public EnteredByUserID As Long '////Int
    Public LastUpdated As Date '////DateTime
    Public InvoiceID As Long '////Int
    Public ManualTaxFlag As YesNoType = YesNoType.No '////Int
    ''' <summary>
    ''' Nullable in the database but held as a Double, so a null can only be kept here as 0.
    ''' </summary>
    Public CalculatedTax As Double '////Float, Nullable

    Public Customer As New cls_Debtor
    Public ServiceCreditLines() As cls_WMS_ServiceCreditLine
    Public _CreditScope As New cls_Param
End Class
