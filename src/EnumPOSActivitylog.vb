''' <summary>
''' Activity codes run 1 to 6 by implicit increment, and Debugging stands apart at 999.
''' </summary>
Public Enum EnumPOSActivityLog
    ExecuteFunction = 1
    OpenTill
    VoidOrder
    SwitchMode
    ExecuteTextboxFunction
    DiscountGiven

    Debugging = 999
End Enum
