''' <summary>
''' Cost update methods: Average is 1, Standard 2 and LastCost 3.
''' </summary>
Public Enum eCostUpdateMethod
    Average = 1
    Standard = 2
    LastCost = 3
End Enum
