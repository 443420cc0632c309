''' <summary>
''' What a class offers a lookup box: find one record by ID, code or description (eSearch), narrowed
''' by up to two extra values, and fill lID, sCode and sDescription. True only for exactly one match.
''' </summary>
Public Interface iGetDetails
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean
End Interface
