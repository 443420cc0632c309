''' <summary>What a listing calls to print the grid it shows.</summary>
Public Interface iPrintInterface
    Function Print(ByVal frmParentForm As Form, ByVal dgrDataGrid As ICSGrid.StdGrid, ByVal paperLayout As ICS_Enums.enumPaperLayoutType, ByVal chlHandler As CentralHandlerLibrary.Handler, Optional ByVal sHeaderText As String = "") As Boolean
End Interface
