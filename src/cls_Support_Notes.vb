' Holds one support note as public fields: header details, charging and invoice figures, reminder
' and audit data, and its line items, follow-up and status histories, incident detail and tasks
' keyed by Long. The class only stores values and does no validation or calculation. Clone returns
' a memberwise copy. Value fields in the copy are independent, but the arrays, the dictionary and
' the incident detail are shared with the original.
Imports CentralHandlerLibrary
Imports CommonLibrary


Public Class cls_Support_Notes

    'Header Table
    Public ID As Long
    ''' <summary>
    ''' String fields start as "" so a new note never holds Nothing in them, unlike the
    ''' reference-typed members further down.
    ''' </summary>
    Public TxnNo As String = ""
    Public TxnDate As Date
    Public TxnTime As Date
    Public EnteredDate As Date
    ''' <summary>
    ''' Date fields that are never assigned keep the Date default of 1/1/0001, which is not Nothing.
    ''' </summary>
    Public EstCompDate As Date
    Public CompletedDate As Date
    Public DebtorID As Long
    Public AllocatedToID As Long
    Public FollowUpByID As Long
    Public Contact As String = ""
    Public SupplierContact As String = ""
    Public ReportedBy As String = ""
    Public CustReference As String = ""
    Public ModDescription As String = ""
    Public ModDetailDescription As String = ""
    Public NoteDescription As String = "" ' Summary Field
    Public FollowUpDescription As String = "" ' detailed explanation of working
    Public CategoryID As Long
    Public PriorityID As Long
    Public ClassID As Long
    Public Detail As String = ""
    Public FixDetail As String = ""
    Public StatusID As Long
    Public FinStatusID As Long
    Public SpecificationDoc As String = ""

    'Charging
    Public TotalHrs As Decimal
    Public ChargeableFlag As Integer = 0
    Public EmailedToLP As Integer = 0
    Public ChargeByFlag As Integer
    Public SingleUnitChargeFlag As Integer = 0
    Public EffectPeriodicSupportFlag As Integer = 0
    Public ChargeHrs As Double
    Public ChargeRate As Decimal
    Public ChargeSub As Decimal
    Public ChargeGST As Decimal
    Public ChargeAmt As Decimal
    Public SupportIncAmount As Decimal
    Public InvoiceDesc As String = ""
    Public InvoiceID As Long
    Public InvoiceTotal As Decimal
    Public InvoiceDate As Date

    ' follow up date
    Public FollowupDate As Date

    'Admin For LastUpdated
    Public CreatedDateTime As Date
    Public LastUpdated As Date
    Public CreatedByUserID As Long
    Public LastUpdatedByUserID As Long

    Public NumRemindersSent As Long
    Public LastReminderSent As Date

    Public ExternalSysLink As String = ""
    Public ExternalSysEmailLink As String = ""

    Public StatusNote As String = ""
    Public EmailedToTRL As Integer = 0

    Public _OldEstCompDate As Date
    Public _OldFollowupDate As Date

    ' support line structure
    Public SupportLines() As cls_SupportLine
    ' history collections
    Public SupportFollowUpHistory() As cls_SupportFollowUpHistory
    ''' <summary>
    ''' SupportLines and both history arrays start as Nothing rather than empty, so code must check
    ''' them before looping.
    ''' </summary>
    Public SupportStatusHistory() As cls_SupportStatusHistory
    ' incident detail structure
    Public IncidentDetail As cls_SupportIncidentDetail = New cls_SupportIncidentDetail()

    ' New support task
    Public SupportTasks As Dictionary(Of Long, cls_SupportTask) = New Dictionary(Of Long, cls_SupportTask)


    ''' <summary>
    ''' Creates the copy with MemberwiseClone alone and does not use the connection argument to
    ''' build it.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_Support_Notes
        Dim typCopy As cls_Support_Notes

        ' MemberwiseClone copies each field's value, so the copy and the original point to the
        ' same SupportLines, history arrays, IncidentDetail and SupportTasks objects, and a change
        ' made through one shows in the other.
        typCopy = DirectCast(MemberwiseClone(), cls_Support_Notes)
        ' Assigning to the function name sets the value that Clone returns.
        Clone = typCopy

    End Function
End Class
