' Holds one subcontractor's settings as public fields, including a nested creditor object and
' Connote numbering defaults.
Option Strict Off
Option Explicit On

Imports DBConnector

Public Class cls_TMS_Subcontractor

    Public ID As Long
    Public CreditorID As Long
    Public Active As YesNoType = YesNoType.Yes
    Public AdminFeePercentage As Decimal
    ''' <summary>
    ''' String fields without an initialiser start as Nothing, unlike the fields below that are set
    ''' to an empty string.
    ''' </summary>
    Public Licence As String
    Public ExpiryDate As Date
    Public VehicleMake As String
    Public VehicleModel As String
    Public VehicleYear As String
    Public VehicleRegistration As String
    Public VehicleRadioSerialNo As String
    Public VehicleCom As String
    Public Incorporated As YesNoType = YesNoType.No
    ''' <summary>
    ''' Each new subcontractor gets its own creditor object rather than Nothing.
    ''' </summary>
    Public Creditor As New cls_Creditor
    Public CostCalculationMethodPID As Long
    Public WebAddress As String
    Public ConsignmentLabelFormatID As Long = 0
    Public RequiresFreightDimensions As YesNoType = YesNoType.No
    Public ConnotePrefix As String = ""
    Public ConnoteSuffix As String = ""
    ''' <summary>
    ''' The defaults give a length of 8 and a start value of 1, with an empty prefix and suffix.
    ''' </summary>
    Public ConnoteNumberLength As Integer = 8
    Public ConnoteNumberStartAt As Long = 1
    Public RequiresPackageWeight As YesNoType = YesNoType.No
    Public ServiceCode As String
    Public PostagePaid As YesNoType = YesNoType.No
    Public ServiceCodeID As Long = 0
    Public DoNotAutoPrintLabels As YesNoType = YesNoType.No
    Public LabelPrinterName As String = ""
    Public ImportConsignmentCost As YesNoType = YesNoType.No
    Public _CustomerIdentifier As String = ""


End Class
