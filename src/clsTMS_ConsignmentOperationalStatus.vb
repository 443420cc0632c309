''' <summary>
''' A consignment's operational status, as the containers on a manifest see it.
''' </summary>
Public Class clsTMS_ConsignmentOperationalStatus
    ''' <summary>CONSIGN_OPER_STATUS codes (NumField1), continuing eConsignOperStatus.</summary>
    Public Enum eConsignmentOperationalStatus
        NonDeliv = 27
    End Enum
End Class
