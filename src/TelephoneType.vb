''' <summary>
''' Phone kinds, implicitly Telephone at 0 and Fax at 1, both written bracketed.
''' </summary>
Public Enum TelephoneType
    [Telephone]
    [Fax]
End Enum
