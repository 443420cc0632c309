Imports DBConnector

''' <summary>
''' The invoicing subset of a manifest. Field names and types match those on cls_TMS_Manifest.
''' </summary>
Public Class cls_ManifestInvoicingInfo
    Public ID As Long                                   'ID as integer [primary key]
    Public ManifestNumber As String = ""                'ManifestNumber varchar(8) [index 1]
    Public DateEntered As Date                          'DateEntered smalldatetime
    Public FromDepotID As Long                          'FromDepotID as int
    Public SubcontractorID As Long                      'SubcontractorID as FullID
    Public SubcontractorRegNo As String = ""            'SubcontractorRegNo varchar(20)
    Public SubcontractorInvoiceRef As String = ""       'SubcontractorInvoiceRef varchar(50)
    Public SubcontractorCost As Double                  'SubcontractorCost Money
    ''' <summary>
    ''' decimal(18,4) keeps four places, so 12.34567 is stored as 12.3457.
    ''' </summary>
    Public SubcontractorAdminFeePercentage As Decimal = 0       'SubcontractorAdminFeePercentage decimal(18, 4)
End Class
