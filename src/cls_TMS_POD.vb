Imports System.Drawing

''' <summary>Datahandler object for table </summary>
Public Class cls_TMS_POD

    'MAPPED DATA COLUMNS
    Public ID As Long
    Public DriverID As Long
    Public DateSigned As DateTime
    Public ReceivedBy As String
    Public ConditionID As Long
    ''' <summary>
    ''' Signature on the slip; PrintAPOD adds it to the image table as SIGNATURE_ followed by
    ''' the POD ID.
    ''' </summary>
    Public SignatureImage As Image
    Public ConditionNote As String
    Public Latitude As Double
    Public Longitude As Double
    Public DateArrived As Date

    'Unmapped Data
    Public ConsignmentID As Long
    Public ManifestID As Long

End Class
