''' <summary>
''' Kinds of records-management transaction.
''' </summary>
Public Enum eRMS_TransactionType
    Added = 1
    Modified = 2
    ResEntry = 3
    ''' <summary>
    ''' Each Descendant value is its base value plus one, for example ResEntry 3 and
    ''' ResEntryDescendant 4, or PutAwayProcess 16 and 17.
    ''' </summary>
    ResEntryDescendant = 4
    TfrEntry = 5
    TfrEntryDescendant = 6
    TfrComplete = 7
    Pick = 8
    PickProcess = 9
    Signout = 10
    SignoutDescendant = 11
    Signin = 12
    SigninDescendant = 13
    PutAway = 14
    PutAwayDescendant = 15
    PutAwayProcess = 16
    PutAwayProcessDescendant = 17
End Enum
