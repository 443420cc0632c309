''' <summary>
''' User authentication levels: Normal is 0, then the special levels sit at 10, 11 and 12.
''' </summary>
Public Enum EnumUserAuthenticationLevel
    Normal = 0
    QualityAssuranceSupervisor = 10
    QualityAssuranceGeneral = 11
    POSManager = 12
End Enum
