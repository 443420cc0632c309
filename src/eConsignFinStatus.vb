Public Enum eConsignFinStatus
    ''' <summary>
    ''' Cancelled is -1, below Entered; the others rise from 0 to Completed at 6.
    ''' </summary>
    Cancelled = -1
    Entered = 0
    Priced = 1
    Quoted = 2
    Ready = 3
    PreInvoice = 4
    Invoiced = 5
    Completed = 6
    Creditted = 7
    Final_Rated = 8
    ''' <summary>UpdateConsigmmentStatus leaves the financial status as it is at 99.</summary>
    NoChange = 99
    Statemented = 9
End Enum
