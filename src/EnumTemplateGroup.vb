''' <summary>
''' Template groups from 1: Debtor is 1, Support 2, CompanyInfo 3 and Prospect 4.
''' </summary>
Public Enum EnumTemplateGroup
    Debtor = 1
    Support
    CompanyInfo
    Prospect
End Enum
