''' <summary>A function of the suite that users may be given: one row of the [Function] table.</summary>
Public Class cls_Function
    Public Description As String = ""
End Class

''' <summary>Reads [Function] rows through the signed-in session's database (clsSecurity.Current).</summary>
Public Class clsFunction

    ''' <summary>
    ''' The first function that sWhereClause (a WHERE clause, given whole) selects; an empty
    ''' cls_Function when none does or the read failed (reported to the session's handler).
    ''' </summary>
    Public Shared Function GetFunction(ByVal sWhereClause As String) As cls_Function
        Dim typFunction As New cls_Function
        Dim chlHandler As CentralHandlerLibrary.Handler = clsSecurity.CurrentHandler
        Try
            Dim dbc As DBConnector.iDatabaseInterface = chlHandler.DatabaseObject
            Dim dtsFunction As DataSet = dbc.GetDataSet("SELECT [ID], [Code], [Description] FROM [Function] " & sWhereClause & " ORDER BY [ID]")
            If dbc.DatasetIsEmpty(dtsFunction) = DBConnector.TrueFalseErrorType.Error Then Throw dbc.GetErrorException
            If dtsFunction.Tables(0).Rows.Count > 0 Then
                Dim oDescription As Object = dtsFunction.Tables(0).Rows(0)("Description")
                If Not IsDBNull(oDescription) Then typFunction.Description = oDescription.ToString
            End If
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFunction
    End Function

End Class
