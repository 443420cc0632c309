' Maps one invoice header row of FMS_InvoiceHeader, with customer, sender, receiver, totals,
' status, cancellation, currency and spare fields. Its lines and distributions sit in two arrays
' that, like the underscore flags, are marked Sync:=False. Clone makes a memberwise copy, gives it
' new arrays, and fills each slot with the result of that element's own Clone, so the copy does
' not hold the original's line or distribution objects. Any exception is logged through the
' connection's handler, and the result is then Nothing.
Imports icsSync
Imports DBConnector

<cls_Sync.Table("FMS_InvoiceHeader", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_FMS_InvoiceHeader
    Inherits icsSync.cls_Sync
    ''' <summary>
    ''' These members are marked Sync:=False: ID, InvoiceRunID, SenderID, ReceiverID, LanguageID,
    ''' the two arrays and the underscore flags. All other members are synced.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public ID As Long
    <cls_Sync.Field(Sync:=True)> Public InvoiceNo As String = ""
    ''' <summary>
    ''' The run link keeps its GUID lookup settings even though the field itself is not synced.
    ''' </summary>
    <cls_Sync.Field(Sync:=False, dependantClass:="DBStructure.cls_FMS_InvoiceRun", GuidLookup:=True, GuidLookupTable:="FMS_InvoiceRun")> Public InvoiceRunID As Long
    <cls_Sync.Field(Sync:=True)> Public Type_InvCred As Long
    ''' <summary>
    ''' Points back into FMS_InvoiceHeader itself, so one header can reference another row of the
    ''' same table.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_FMS_InvoiceHeader", GuidLookup:=True, GuidLookupTable:="FMS_InvoiceHeader")> Public CreditNotesInvoiceID As Long
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_Debtor", GuidLookup:=True, GuidLookupTable:="Debtor")> Public CustID As Long
    <cls_Sync.Field(Sync:=True)> Public CustCode As String = ""
    <cls_Sync.Field(Sync:=True)> Public CustName As String = ""
    <cls_Sync.Field(Sync:=True)> Public CustContact As String = ""
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_Address", GuidLookup:=True, GuidLookupTable:="Address")> Public CustAddrID As Long
    ''' <summary>
    ''' The sender and receiver IDs are not synced, but their address IDs and codes are.
    ''' </summary>
    <cls_Sync.Field(Sync:=False, dependantClass:="DBStructure.cls_SenderReceiver", GuidLookup:=True, GuidLookupTable:="SenderReceiver")> Public SenderID As Long
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_Address", GuidLookup:=True, GuidLookupTable:="Address")> Public SenderAddrID As Long
    <cls_Sync.Field(Sync:=True)> Public SenderCode As String = ""
    <cls_Sync.Field(Sync:=False, dependantClass:="DBStructure.cls_SenderReceiver", GuidLookup:=True, GuidLookupTable:="SenderReceiver")> Public ReceiverID As Long
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_Address", GuidLookup:=True, GuidLookupTable:="Address")> Public ReceiverAddrID As Long
    <cls_Sync.Field(Sync:=True)> Public ReceiverCode As String = ""
    ''' <summary>
    ''' The four totals, TaxReported and InvoiceMinimum are Decimal, while the NumField values and
    ''' ExchangeRate are Double.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public TotalAmount As Decimal
    <cls_Sync.Field(Sync:=True)> Public TotalTax As Decimal
    <cls_Sync.Field(Sync:=True)> Public SubTotal As Decimal
    <cls_Sync.Field(Sync:=True)> Public TotalExtras As Decimal
    <cls_Sync.Field(Sync:=True)> Public ConsolidateInv As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True)> Public PrintingLayoutID As Long
    <cls_Sync.Field(Sync:=True)> Public Notes As String = ""
    <cls_Sync.Field(Sync:=False, dependantClass:="DBStructure.cls_Language", GuidLookup:=True, GuidLookupTable:="Language")> Public LanguageID As Long
    <cls_Sync.Field(Sync:=True)> Public InvoiceUpdated As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True)> Public IsDistributed As YesNoType = YesNoType.No
    ''' <summary>
    ''' Status, cancel reason and currency are each a GUID lookup into PARAM against its own Param
    ''' category.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, dependantClass:="Param.INVOICE_STATUS", GuidLookup:=True, GuidLookupTable:="PARAM")> Public StatusID As Long
    ''' <summary>
    ''' Fifteen TextField, ten NumField, three FlagField and three DateField columns follow here,
    ''' and all of them are synced.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public TextField1 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField2 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField3 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField4 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField5 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField6 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField7 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField8 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField9 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField10 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField11 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField12 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField13 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField14 As String = ""
    <cls_Sync.Field(Sync:=True)> Public TextField15 As String = ""
    <cls_Sync.Field(Sync:=True)> Public NumField1 As Double
    <cls_Sync.Field(Sync:=True)> Public NumField2 As Double
    <cls_Sync.Field(Sync:=True)> Public NumField3 As Double
    <cls_Sync.Field(Sync:=True)> Public NumField4 As Double
    <cls_Sync.Field(Sync:=True)> Public NumField5 As Double
    <cls_Sync.Field(Sync:=True)> Public NumField6 As Double
    <cls_Sync.Field(Sync:=True)> Public NumField7 As Double
    <cls_Sync.Field(Sync:=True)> Public NumField8 As Double
    <cls_Sync.Field(Sync:=True)> Public NumField9 As Double
    <cls_Sync.Field(Sync:=True)> Public NumField10 As Double
    <cls_Sync.Field(Sync:=True)> Public FlagField1 As YesNoType
    <cls_Sync.Field(Sync:=True)> Public FlagField2 As YesNoType
    <cls_Sync.Field(Sync:=True)> Public FlagField3 As YesNoType
    <cls_Sync.Field(Sync:=True)> Public DateField1 As Date
    <cls_Sync.Field(Sync:=True)> Public DateField2 As Date
    <cls_Sync.Field(Sync:=True)> Public DateField3 As Date
    <cls_Sync.Field(Sync:=True)> Public InvoicePrintedFlag As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True, dependantClass:="DBStructure.cls_FMS_GL_Calendar", GuidLookup:=True, GuidLookupTable:="FMS_GL_Calendar")> Public GLPeriodID As Long
    <cls_Sync.Field(Sync:=True)> Public TaxReported As Decimal
    <cls_Sync.Field(Sync:=True)> Public InvoiceMinimum As Decimal
    <cls_Sync.Field(Sync:=True)> Public WasExported As YesNoType = YesNoType.No
    ''' <summary>
    ''' The cancelling user is looked up in the User table through a class from the ICS_Security
    ''' namespace.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, dependantClass:="ICS_Security.cls_User", GuidLookup:=True, GuidLookupTable:="User")> Public CancelledUserID As Long
    <cls_Sync.Field(Sync:=True)> Public CancelledDate As Date
    <cls_Sync.Field(Sync:=True, dependantClass:="Param.INV_CANCEL_REASON", GuidLookup:=True, GuidLookupTable:="PARAM")> Public CancelReasonID As Long
    ''' <summary>
    ''' Like PrintingLayoutID, this ID is declared without any GUID lookup settings.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public ReplacementDetailID As Long
    <cls_Sync.Field(Sync:=True, dependantClass:="Param.CURRENCY_TYPE", GuidLookup:=True, GuidLookupTable:="PARAM")> Public CurrencyID As Long
    <cls_Sync.Field(Sync:=True)> Public ExchangeRate As Double
    ''' <summary>
    ''' Either child array may be Nothing, and Clone checks for that before copying it.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public InvoiceLines() As cls_FMS_InvoiceLines
    <cls_Sync.Field(Sync:=False)> Public InvoiceDistributions() As cls_FMS_InvoiceDistribution
    ''' <summary>
    ''' These four underscore members are marked Sync:=False and are copied by value in Clone.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public _IsCreditNotes As Boolean = False
    <cls_Sync.Field(Sync:=False)> Public _IsQuote As Boolean = False
    <cls_Sync.Field(Sync:=False)> Public _IsServiceInvoiceCreditNote As Boolean = False
    <cls_Sync.Field(Sync:=False)> Public _CreditNotesInvoiceCode As String = ""

    Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceHeader
        Clone = Nothing
        Dim typNewInfo As New cls_FMS_InvoiceHeader
        Try
            ' MemberwiseClone copies every field, so at this point the copy still shares the
            ' original's two arrays.
            typNewInfo = DirectCast(Me.MemberwiseClone, cls_FMS_InvoiceHeader)
            With typNewInfo
                If Not IsNothing(Me.InvoiceLines) Then
                    ' Array.Clone gives a new array that still holds the same element references.
                    ' The loop below then replaces each one with that element's own Clone, so the
                    ' copy's array no longer holds the original's line objects.
                    .InvoiceLines = DirectCast(Me.InvoiceLines.Clone, cls_FMS_InvoiceLines())
                    ' With three lines, i runs from 0 to 2; an empty array gives 0 To -1, so the
                    ' loop runs no pass.
                    For i = 0 To .InvoiceLines.Count - 1
                        ' A Nothing element throws here, and the Catch below logs the exception
                        ' before returning Nothing.
                        .InvoiceLines(i) = .InvoiceLines(i).Clone(typConnection)
                    Next
                End If
                If Not IsNothing(Me.InvoiceDistributions) Then
                    ' Distributions get the same two-step copy as the lines.
                    .InvoiceDistributions = DirectCast(Me.InvoiceDistributions.Clone, cls_FMS_InvoiceDistribution())
                    For i = 0 To .InvoiceDistributions.Count - 1
                        .InvoiceDistributions(i) = .InvoiceDistributions(i).Clone(typConnection)
                    Next
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Clearing typNewInfo stops the Finally assignment below from handing back a
            ' half-built copy.
            typNewInfo = Nothing
            Return Nothing
        Finally
            Clone = typNewInfo
        End Try
    End Function
End Class
