''' <summary>The mode a form or an edit call runs in. Names that mean the same mode share a value.</summary>
Public Enum enumFormOpeningMode
    NormalMode = 0
    Main = NormalMode
    AddMode = 1
    MODE_ADD = AddMode
    New_Mode = AddMode
    NewEntry = AddMode
    DT_INSERT = AddMode
    FormMode_ENTRY = AddMode
    MODE_EDIT = 2
    FormMode_EDIT = MODE_EDIT
    BrouseOnly_Mode = 3
    FormMode_VIEW = BrouseOnly_Mode
    SelectMode = 4
    Listbox = SelectMode
    MultipleRecordAmmend = 5
    StockCount = 6
End Enum

''' <summary>Page orientation of a printed grid; anything but PL_Landscape prints portrait.</summary>
Public Enum enumPaperLayoutType
    PL_Landscape = 1
End Enum

''' <summary>
''' A sub-licence mode: the NumField1 of an ICS_SUB_LICENSING parameter row (only rows above 0
''' are read). 0 is no mode.
''' </summary>
Public Enum ICSLicensingMode
    NotSet = 0
End Enum

''' <summary>The kind of a menu item (clsMenuStructure).</summary>
Public Enum enumICSMenuItemType
    NotSet = 0
End Enum

''' <summary>The kind of a support note.</summary>
Public Enum eSupportType
    SupportCall = 1
    Modification = 2
End Enum

''' <summary>
''' A support note's status: the Numfield1 of its SUPPORT status parameter row. Open has no row of
''' its own and is looked up as 0 (clsSupport_StatusVariables.GetStatus).
''' </summary>
Public Enum eSupportStatus
    Open = 0
    Received = 1
    Investigation = 2
    Specification = 3
    Estimation = 4
    Quoted = 5
    Accepted = 6
    Scheduled = 7
    Completed = 8
    QualityControl = 9
    Rework = 10
    InstalledTest = 11
    InstalledLive = 12
    OnHold = 13
    Cancelled = 14
    FollowUp = 15
    Closed = 16
End Enum

''' <summary>A support note's financial status: the Numfield1 of its parameter row.</summary>
Public Enum eSupportFinancialStatus
    Entered = 0
    Support = 1
    Priced = 2
    Ready_to_Invoice = 3
    Invoiced_Completed = 4
    Cancelled = 5
End Enum

''' <summary>SupportLine.LineType: 0 holds the estimated hours (clsSupport_Notes), 1 the actual ones.</summary>
Public Enum eSupportLineType
    ACTUAL = 1
End Enum

''' <summary>The Numfield1 of an INTERNAL_PRICING_CODE parameter row.</summary>
Public Enum eInternalPricingCodes
    FuelLevy = 1
    TransportConMin = 2
End Enum

''' <summary>Parameter names (the Param column of the PARAM table).</summary>
Public Class enumParameters
    Public Const CASH_RECEIPT_STATUS As String = "CASH_RECEIPT_STATUS"
    Public Const DOCUMENT_REF_TYPE As String = "DOCUMENT_REF_TYPE"
    Public Const INVOICE_RECORD_TYPE As String = "INVOICE_RECORD_TYPE"
    Public Const INVOICE_STATUS As String = "INVOICE_STATUS"
    Public Const SERVICE_CODE_TYPE As String = "SERVICE_CODE_TYPE"
    Public Const UNIT_OF_MEASURE As String = "UNIT_OF_MEASURE"
End Class

''' <summary>Client preference group codes that hold default values.</summary>
Public Class enumDefaultValues
    Public Const SERVICE_CHARGES As String = "SERVICE_CHARGES"
End Class

''' <summary>The Numfield1 of an MFG_JOB_STATUS parameter row, as DBStructure's clsMFGJob reads it: 3 scheduled, 5 in
''' production, 6 completed, -1 cancelled.</summary>
Public Enum MFG_JOB_STATUS
    Cancelled = -1
    Issued = 1
    On_Job = 2
    Scheduled = 3
    PART_ALLOCATED = 4
    STARTED = 5
    CLOSED = 6
    Forecast = 7
    PartialCompletion = 8
    UPDATED = 9
End Enum

''' <summary>A line index that means "no line": the chassis is unlinked from its sales order line.</summary>
Public Enum eMLConst
    Clear = -1
End Enum

''' <summary>Which checks clsCommonFunctions' text validation makes.</summary>
Public Enum eValStdText
    Length = 0
    EnforceEmpty = 1
    EnforceNotEmpty = 2
    EnforceEmptyAndExact = 3
End Enum

''' <summary>Which checks clsCommonFunctions.ValidateAdvText makes.</summary>
Public Enum eValAdvText
    EnforceEmpty = 1
    EnforceExact = 2
    EnforceEmptyAndExact = 3
End Enum

''' <summary>The kind of a menu item, under the library's earlier name.</summary>
Public Enum enumLANTAVIAMenuItemType
    DataWizard = 1
End Enum

''' <summary>Flag values of the warehouse stock distribution.</summary>
Public Class cls_ICS_Enums
    Public Const NO As Integer = 0
End Class
