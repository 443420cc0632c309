''' <summary>
''' Holds one record: its text fields, mostly ID links to other tables, an image, and arrays of its
''' contents and actions. ParentID links a record to another record. String fields start as "" and
''' ID fields start at 0.
''' </summary>
Public Class cls_RMS_Records


    Public ID As Long
    Public RecordNo As String = ""
    Public Title As String = ""
    Public Subject As String = ""
    Public Reference As String = ""
    Public ParentID As Long
    Public ActStatusID As Long
    Public CurStatusID As Long
    Public WarehouseID As Long
    Public LocationID As Long
    Public SignoutID As Long
    Public DueDate As Date
    Public RecordTypeID As Long
    Public ProjectID As Long
    Public CategoryID As Long
    Public ClassificationID As Long
    Public OwnerID As Long
    Public ProductID As Long
    Public DisposalID As Long
    Public LanguageID As Long
    Public SecurityLevelID As Long
    Public Creator As String = ""
    Public BarCode As String = ""
    Public RFID As String = ""
    Public Tab1ID As Long
    Public Tab2ID As Long
    Public Tab3ID As Long
    Public Tab4ID As Long
    Public Tab5ID As Long
    Public UserField1ID As Long
    Public UserField2ID As Long
    Public UserField3ID As Long
    Public UserField4ID As Long
    Public UserField5ID As Long
    Public Description As String = ""
    Public ReservationID As Long
    ''' <summary>
    ''' Has no initialiser, so RecordImage is Nothing until it is set.
    ''' </summary>
    Public RecordImage As Image
    '----------------------------------------------------------------------
    ' Normal Cross Reference fields
    '----------------------------------------------------------------------
    Public LastUpdated As Date

    ''' <summary>
    ''' Unlike the string fields, these arrays have no initialiser and stay Nothing until they are
    ''' assigned.
    ''' </summary>
    Public Contents() As cls_RMS_Contents
    Public Actions() As cls_RMS_Actions

    '----------------------------------------------------------------------
    'Code specific fields
    '----------------------------------------------------------------------
    Public _IsParent As Boolean
    Public _ManualRecordNo As Boolean
    ''' <summary>
    ''' RecordImage being Nothing is also its default state, so the image alone does not show
    ''' whether it was changed or removed. These two flags are kept separately from it.
    ''' </summary>
    Public _ImageHasChanged As Boolean
    Public _ImageIsCleared As Boolean

End Class
