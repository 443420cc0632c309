''' <summary>
''' This is the class defination, and its constant values
''' </summary>
Public Class clsClientPreferencesName

    ''' <summary>
    ''' Each nested class holds one GroupName string plus the key strings that sit under it; a
    ''' GroupName value has the shape cls_ClientPreferencesGroup expects for its group-name
    ''' argument.
    ''' </summary>
    Public Class Consignment
        Public Const GroupName As String = "CONSIGNMENT"
        Public Const Connote_Screen_Operational_Address As String = "CONNOTE_SCREEN_OPERATIONAL_ADDRESS"
        ''' <summary>
        ''' The stored key is "DEFAULT_DEPOT_TO_RECEIVER", without "USER", so searches by value must
        ''' use that text.
        ''' </summary>
        Public Const DefaultUserDepotToReceiver As String = "DEFAULT_DEPOT_TO_RECEIVER"
        Public Const FreightType As String = "FREIGHT_TYPE"
        Public Const TransportMode As String = "TRANSPORT_MODE"
        Public Const SenderCountry As String = "SENDER_COUNTRY"
        Public Const ReceiverCountry As String = "RECEIVER_COUNTRY"
        ''' <summary>
        ''' Unlike its siblings, this value carries a "CN_" prefix.
        ''' </summary>
        Public Const DefaultSender As String = "CN_DEFAULT_SENDER"
    End Class
    Public Class BankReconciliation
        Public Const GroupName As String = "BANK_RECONCILIATION"
        Public Const UseAutoNumberForStatementNo As String = "USE_AUTONO_FOR_STATEMENTNO"
    End Class
    Public Class ImportPricing
        Public Const GroupName As String = "IMPORT_PRICING"
        Public Const DefaultTemplate As String = "DEFAULT_TEMPLATE"
    End Class

End Class
