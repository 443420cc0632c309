''' <summary>
''' Incident issue category, zero-based: RawMaterial is 0 and PackagingMaterial is 1.
''' </summary>
Public Enum EnumIncidentIssueRelatedTo
    RawMaterial = 0
    PackagingMaterial = 1
End Enum
