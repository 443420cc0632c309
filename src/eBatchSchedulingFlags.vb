''' <summary>
''' Long bit flags with values 1, 4 and 8 (from 2 ^ 0, 2 ^ 2 and 2 ^ 3), combinable with Or.
''' </summary>
<Flags()> Public Enum eBatchSchedulingFlags As Long
    Undefined = 0
    ConsecutiveSchedules = 2 ^ 0
    MoveSourceBack = 2 ^ 2
    HonourPreferredShifts = 2 ^ 3
End Enum
