''' <summary>
''' A party on a withholding tax form: a company rather than an individual
''' (Company has the value of eWTWithheldType.Other_than_Individual).
''' </summary>
Public Enum eWTParticipantType
    Company = 2
End Enum
