''' <summary>
''' Emailing kinds, implicitly numbered from WebConsignment at 1 to SMSFailureEmail at 8.
''' </summary>
Public Enum eEmailingType
    WebConsignment = 1
    SupportEmail
    PURAuthorisationRequest
    MultiCompany
    PURNotificationRequest
    DepotNonDeliveryAlert
    DefaultEmailingType
    SMSFailureEmail
End Enum
