' Holds one web user record as public fields with no behaviour of its own. Active and
' AllowAddressEdit default to Yes, and the other YesNoType flags default to No.
Imports DBConnector

Public Class cls_WebUser

#Region "Fields"

    Public ID As Long
    Public UserName As String = ""
    Public Password As String = ""
    Public DisplayName As String = ""
    Public DebtorID As Long
    Public LastUpdated As Date
    Public Active As YesNoType = YesNoType.Yes
    Public HidePricing As YesNoType = YesNoType.No
    Public ViewUserOwnConsignment As YesNoType = YesNoType.No
    Public ConsignPrefixID As Long
    Public ReadOnlyWMS As YesNoType = YesNoType.No
    Public ReadOnlyTMS As YesNoType = YesNoType.No
    Public ReadOnlyIMS As YesNoType = YesNoType.No
    Public AllowAddressEdit As YesNoType = YesNoType.Yes
    Public FunctionGroupID As Long
    Public FailedLoginAttempts As Integer
    Public ShowOnlyLinkedReceivers As YesNoType = YesNoType.No
    Public ShowChildRecords As YesNoType = YesNoType.No

    ''' <summary>
    ''' WebConsignmentField starts as an empty list that callers can add to directly. Email stays
    ''' Nothing until an array is assigned, so callers must check it before indexing or looping.
    ''' </summary>
    Public WebConsignmentField As New List(Of cls_WebConsignmentField)
    Public Email() As cls_Email
#End Region

End Class
