''' <summary>
''' Reattempt choices. NoOptionSelected is 0, then three options follow implicitly as 1 to 3.
''' </summary>
Public Enum eCNReattemptOption
    NoOptionSelected = 0
    Reattempt_NoFutileCharge
    Reattempt_FutileCharge
    NoReattempt_FutileCharge
End Enum
