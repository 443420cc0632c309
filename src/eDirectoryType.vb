''' <summary>
''' Directory Type linked to Directory tables 
''' </summary>
Public Enum eDirectoryType
    ''' <summary>
    ''' Values run explicitly from 1 to 15 with no gaps, one for each directory kind.
    ''' </summary>
    DocumentTemplate = 1
    DocumentMaster = 2
    DriverDocuments = 3
    EmailTemplate = 4
    ConsignmentInvoiceDocument = 5
    ConsignmentScanFile = 6
    DocumentStorage = 7
    CNBarcodeScanFile = 8
    ServiceJobFile = 9
    IssueDocument = 10
    TmsXmlFileGenerated = 11
    CustomerOrderConfirmationFilePath = 12
    RemoteSupportType = 13
    AutoTaskImportedFiles = 14
    ''' <summary>
    ''' ConsignmentPhoto, at 15, is the highest directory type value.
    ''' </summary>
    ConsignmentPhoto = 15
End Enum
