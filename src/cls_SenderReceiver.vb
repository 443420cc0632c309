' Holds one sender/receiver's data as public fields with defaults, plus its address, phone and
' email arrays and related lists, and can copy itself. The ID field is the key that
' clsSenderReceiver_ML writes as SenderReceiverID.
Option Strict Off
Option Explicit On

Imports DBConnector

Public Class cls_SenderReceiver

    Public ID As Long
    Public Code As String = ""
    Public Name As String = ""
    Public ContactPerson As String = ""
    Public Notes As String = ""
    Public Active As YesNoType = YesNoType.Yes
    Public AddressID As Long
    Public DebtorID As Long
    Public DebtorDefault As YesNoType = YesNoType.No
    Public CreditorID As Long
    Public CreditorDefault As YesNoType = YesNoType.No
    Public PickupDeliveryAreaID As Long
    Public DateCreated As Date
    Public CreatedByID As Long
    Public LastUpdated As Date
    Public UpdatedByID As Long
    Public UserDef1 As String = ""
    Public UserDef2 As String = ""
    Public UserDef3 As String = ""
    Public UserDef4 As String = ""
    Public SalesmanID As Long = 0
    Public SalesAreaID As Long = 0
    Public DealerID As Long = 0
    Public DeliveryRunID As Long
    Public DropSequence As Integer = 0
    Public ChargeZoneID As Long
    Public FreightTypeID As Long
    Public PreDeliveryConfirmation As YesNoType = YesNoType.No
    Public SalesWarehouseID As Long = 0
    Public MergeBackOrdersFlag As YesNoType = YesNoType.No
    Public SubcontractorChargeAccountID As Long = 0
    Public SubContractorCalculationAccountID As Long = 0
    Public SenderReceiverGroupID As Long = 0
    Public DirectDeliveryFlag As YesNoType = YesNoType.No
    Public ConsignmentPickupOptionID As Long
    Public VendorNumber As String = ""
    Public ExciseDoesNotApply As YesNoType = YesNoType.No
    Public SpecialInstructions As String = ""
    Public HandUnloadFlag As YesNoType = YesNoType.No
    Public TailLiftFlag As YesNoType = YesNoType.No
    Public DangerousGoodsFlag As YesNoType = YesNoType.No

    Public Address As New cls_Address
    ''' <summary>
    ''' Telephone and Email are set to zero-length arrays in New, so on a fresh object they are
    ''' empty rather than Nothing.
    ''' </summary>
    Public Telephone() As cls_Telephone
    Public Email() As cls_Email
    Public SenderReceiverDepot As New List(Of cls_SenderReceiverDepot)

    Public _OrigDeliveryRunID As Long
    Public _typDeliveryChargeAccounts As New List(Of cls_DeliveryChargeAccount)

    ''' <summary>
    ''' MemberwiseClone copies every field by value or by reference. Address is then replaced by its
    ''' own Clone, and the two arrays by Array.Clone, which gives new arrays holding the same
    ''' element objects. SenderReceiverDepot and _typDeliveryChargeAccounts are not copied, so the
    ''' clone and the original share those lists.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_SenderReceiver
        Dim typSenderReceiver As cls_SenderReceiver = DirectCast(Me.MemberwiseClone(), cls_SenderReceiver)
        With typSenderReceiver
            If (Not IsNothing(Me.Address)) Then
                .Address = Me.Address.Clone(typConnection)
            End If
            If (Not IsNothing(Me.Telephone)) Then
                .Telephone = DirectCast(Me.Telephone.Clone(), cls_Telephone())
            End If
            If (Not IsNothing(Me.Email)) Then
                .Email = DirectCast(Me.Email.Clone(), cls_Email())
            End If
        End With
        Return typSenderReceiver
    End Function

    Sub New()
        ' ReDim to -1 creates arrays of length 0 (UBound -1), so loops over them run zero times.
        ReDim Telephone(-1)
        ReDim Email(-1)
    End Sub
End Class
