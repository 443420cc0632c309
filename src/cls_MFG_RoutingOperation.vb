Public Class cls_MFG_RoutingOperation


    ''' <summary>
    ''' Long keys read 0 until assigned, so 0 marks a row with no saved record or no link.
    ''' </summary>
    Public ID As Long
    Public OperationNo As Integer
    Public WorkCentreID As Long
    ''' <summary>
    ''' String fields start as "" rather than Nothing, so they can be compared or concatenated
    ''' without a null check.
    ''' </summary>
    Public OperationDesc As String = ""
    Public SetupHours As Double
    Public FabricationHours As Double
    Public RoutingDetailID As Long  'used to link the Operation to the BOM header
    Public BOMNodeID As Long
    Public ProductID As Long
    Public Quantity As Double
    Public ProductDesc As String = ""
    Public ProcessUnitCost As Double
    Public ProcessTotalCost As Double
    Public OperationTypeID As Long      'Lookup to MFG_Operations 1 = Manufacture, 2 = Obsorb, 3 = Associate
    Public CommentID As Long        'Foreign key to MFG_Comments
    Public BlockText As String = ""     'Used to print Operation blocks
    Public DrawingReference As String = ""  'Used to store reference numbver to a job related drawing / document
    Public UnitLength As Decimal = 0        'Used to store calculated measures for widths and lengths of drawings parts
    Public UnitWidth As Decimal = 0
    Public UnitCount As Decimal = 0

    Public MoveTo As String = "" 'Used in Routing screen.  Holds a value between "", "U", "D".   This is used
    'to identify if a row is to be moved up or down in the grid when Routing operation lines are being updated.
    'The occurance of U or D causes the OperationNo to be changes (+, or -) and the grid sorted with the updated
    'OperationNo.

    'These fields are used to store values to the existing fields above BEFORE any calculations are performed.
    'to better adapt database fields holding named entities to their IDs.  For example, we are storing the names
    'of the ProductID, WorkCentreID and OperationTiypeID for the SAVED record, so in memory if the name is changed,  these items
    'can be used to determine referential updates in the database.
    Public _WorkCentreDirectHour As Decimal     ' Stores current DH as at time of being recalled
    Public _WorkCentreOverHead As Decimal       'Stores current OH as at time of being recalled
    Public _WorkCentreCode As String = ""
    Public _ProductCode As String = ""
    Public _OperationType As String = ""        'Stores the originating operationcode that this record was based on.
    Public _ReferenceCode As String = ""    'Stores the BOM reference number when this record was based on an Job or ESO BOM node
    Public _ProductWastagePercent As Decimal = 0    'Stores the wastage percent from the product record.

End Class
