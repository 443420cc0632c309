Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>A price level (a PriceLevel row): a list of product prices; DiscountLevel 0 is the standard list.</summary>
Public Class cls_PriceLevel
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public DiscountLevel As Decimal
End Class

Public Class clsPriceLevel
    ''' <summary>
    ''' The first price level (lowest ID) that the caller's clause ("WHERE ...") selects; an empty one
    ''' (ID 0) when none or on an error, which goes to the handler.
    ''' </summary>
    Public Shared Function GetPriceLevel(ByVal sWhereClause As String, ByVal chlHandler As Handler, ByVal dbc As iDatabaseInterface) As cls_PriceLevel
        Dim typLevel As New cls_PriceLevel
        Try
            Dim dtsData As DataSet = dbc.GetDataSet("SELECT TOP 1 * FROM [PriceLevel] " & sWhereClause & " ORDER BY [ID]")
            Select Case dbc.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.False
                    Dim drwRow As DataRow = dtsData.Tables(0).Rows(0)
                    typLevel.ID = CLng(drwRow("ID"))
                    typLevel.Code = If(IsDBNull(drwRow("Code")), "", CStr(drwRow("Code")))
                    typLevel.Description = If(IsDBNull(drwRow("Description")), "", CStr(drwRow("Description")))
                    typLevel.DiscountLevel = clsPricing.DecOf(drwRow("DiscountLevel"))
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbc.GetErrorException, MsgBoxStyle.Critical)
                    dbc.ClearErrorException()
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLevel
    End Function
End Class
