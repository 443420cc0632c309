' Maps one row of FMS_InvoiceDistribution, which ties an invoice header to a GL location and
' account with a description, an amount, a foreign amount and a currency. The invoice header's
' Clone calls Clone here once for each distribution element.
Imports icsSync

<cls_Sync.Table("FMS_InvoiceDistribution", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_FMS_InvoiceDistribution
	Inherits icsSync.cls_Sync
	<cls_Sync.Field(Sync:=False)> Public ID As Long
	''' <summary>
	''' Each of these three link fields names its class and a GUID lookup table: FMS_InvoiceHeader,
	''' FMS_GL_Location and FMS_GL_Account.
	''' </summary>
	<cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_FMS_InvoiceHeader", GuidLookup:=True, GuidLookupTable:="FMS_InvoiceHeader")> Public InvoiceHeaderID As Long
	<cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_FMS_GL_Location", GuidLookup:=True, GuidLookupTable:="FMS_GL_Location")> Public GL_LocationID As Long
	<cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_FMS_GL_Account", GuidLookup:=True, GuidLookupTable:="FMS_GL_Account")> Public GL_AccountID As Long
	<cls_Sync.Field(Sync:=True)> Public Description As String = ""
	<cls_Sync.Field(Sync:=True)> Public Amount As Double
	<cls_Sync.Field(Sync:=True)> Public ForeignAmount As Double
       <cls_Sync.Field(Sync:=True)> Public CurrencyID As Long
       ''' <summary>
       ''' Unlike CurrencyID above, this underscore copy is marked Sync:=False.
       ''' </summary>
       <cls_Sync.Field(Sync:=False)> Public _CurrencyID As Long
       Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceDistribution
           Clone = Nothing
           Dim typNewInfo As New cls_FMS_InvoiceDistribution
           Try
               typNewInfo = DirectCast(Me.MemberwiseClone, cls_FMS_InvoiceDistribution)
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
               Return Nothing
           Finally
               Clone = typNewInfo
           End Try
       End Function
End Class
