' Holds CRM note and prospect records as plain public fields, with no loading or saving logic of
' their own. The note class can copy itself and reports any failure through the error handler on
' the connection it is given. The prospect class owns its two address objects and holds arrays of
' telephone numbers and email addresses.
Imports Microsoft.VisualBasic
Imports CommonLibrary.clsGeneralFunctions
Imports DBConnector.clsDBConnetor
Imports CommonLibrary
Imports ICS_Enums
Imports DBConnector
Imports System
Public Class cls_CRM_Notes


    Public ID As Long
    Public IsProspect As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public TxnNo As String = ""


    ''' <summary>
    ''' Date fields start at Date.MinValue until assigned, and the string fields start empty rather
    ''' than Nothing.
    ''' </summary>
    Public TxnDate As Date
    Public DebtorID As Long
    Public CreditorID As Long
    Public ProspectID As Long
    Public Contact As String = ""

    Public Reference As String = ""
    Public DocReferenceType As ReferenceType
    Public DocReferenceID As Long

    Public CategoryID As Long
    Public CodeID As Long
    Public Detail As String = ""
    Public StatusID As Long
    Public ProgressionStatusID As Long
    Public FollowupDate As Date
    Public CreatedDateTime As Date
    Public LastUpdated As Date
    Public CreatedByUserID As Long
    Public LastUpdatedByUserID As Long
    Public AssignedToUserID As Long
    Public LastReminder As Date
    Public CompletionDate As Date
    Public RecurrenceFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public RecurrenceInterval As Integer
    Public RecurrenceIntervalID As Long
    Public NextDueDate As Date
    Public NotesTypeID As Long
    Public PreviousTaskID As Long
    Public ManagerID As Long

    ''' <summary>
    ''' MemberwiseClone copies each field value, so reference-typed fields end up shared with the
    ''' original. If the copy throws, the error goes to the connection's handler and a freshly
    ''' constructed, default-valued note is returned instead of Nothing.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_CRM_Notes
        Dim objClone As New cls_CRM_Notes

        Try
            objClone = DirectCast(Me.MemberwiseClone, cls_CRM_Notes)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return objClone
    End Function


End Class
Public Class cls_Prospect
    Public ID As Long
    Public ProspectNo As String = ""
    Public ProspectName As String = ""
    Public PostalAddressID As Long
    Public PostalBranchID As Long
    Public PostalContactPerson As String = ""

    Public OperationalAddressID As Long
    Public OperationalBranchID As Long
    Public OperationalContactPerson As String = ""
    Public OperationalSame As DBConnector.YesNoType = DBConnector.YesNoType.No

    Public Notes As String = ""
    Public Priority As Integer
    Public EstimatedSaleDate As Date
    Public EstimatedSaleValue As Decimal
    Public ConfidenceOfSale As Integer
    Public UserDef1 As String = ""
    Public UserDef2 As String = ""
    Public UserDef3 As String = ""
    Public UserDef4 As String = ""
    Public Active As Integer = 1
    Public LastUpdated As Date
    Public DebtorID As Long
    Public CreatedByUserID As Long

    Public CustomerGroupID As Long
    Public SalesmanID As Long
    Public SalesAreaID As Long
    Public SalesGroupID As Long

    ''' <summary>
    ''' Both addresses are created with the prospect, so they are never Nothing on a new instance.
    ''' The telephone and email arrays stay Nothing until they are assigned.
    ''' </summary>
    Public PostalAddress As New cls_Address
    Public OperationalAddress As New cls_Address
    Public TelephoneNumbers() As cls_Telephone
    Public EmailAddresses() As cls_Email

End Class
