''' <summary>
''' Cost apportioning methods numbered 1 to 4, from Manual to Cubic.
''' </summary>
Public Enum eCostUpdateApportionMethod
    Manual = 1
    Value = 2
    Weight = 3
    Cubic = 4
End Enum
