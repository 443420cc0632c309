''' <summary>Reads single PARAM rows for callers that hold only a handler.</summary>
Public Class clsParam

    ''' <summary>
    ''' The first PARAM row (lowest ID, or first in the clause's own ORDER BY) that the caller's WHERE
    ''' clause (" WHERE Param = ... AND ...") selects; an empty cls_Param (ID 0) when none or on an
    ''' error, which goes to the handler.
    ''' </summary>
    Public Shared Function GetParam(ByVal sWhereClause As String, ByVal chlHandler As CentralHandlerLibrary.Handler) As cls_Param
        Try
            Dim tbl As DataTable = chlHandler.DatabaseObject.GetDataTable("SELECT * FROM [Param] " & sWhereClause & If(sWhereClause.IndexOf("ORDER BY", StringComparison.OrdinalIgnoreCase) >= 0, "", " ORDER BY [Param].[ID]"))
            If tbl Is Nothing Then
                chlHandler.Err_Handler("clsParam.GetParam", chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                Return New cls_Param
            End If
            If tbl.Rows.Count = 0 Then Return New cls_Param
            Dim ds As New DataSet
            ds.Tables.Add(tbl)
            Return New clsManageParameters With {.CentralHandler = chlHandler}.PopulateParam(ds, 0)
        Catch ex As Exception
            chlHandler.Err_Handler("clsParam.GetParam", ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_Param
    End Function

    ''' <summary>The row with this ID in list sParamName; an empty cls_Param (ID 0) when none.</summary>
    Public Shared Function GetParam(ByVal lParamID As Long, ByVal sParamName As String, ByVal chlHandler As CentralHandlerLibrary.Handler) As cls_Param
        Return New clsManageParameters With {.CentralHandler = chlHandler}.GetParamClass(sParamName, lParamID)
    End Function

End Class
