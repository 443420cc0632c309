' Reads and writes rows of the GridLayouts table through the connector held in the
' clsConnectionVars given to the constructor, which must run first because every method uses the
' stored connection and handler. Public methods build SQL text and run it through the private
' ExecSQL and GetDataTable helpers, which report connector failures to the handler. Any thrown
' exception also goes to that handler, and the function then returns its type's default value.
Imports DBConnector
Partial Public Class clsGridLayouts
    Dim _gchlHandler As CentralHandlerLibrary.Handler
#Region "Required"
    Protected _ParamRow As CentralHandlerLibrary.ParamDataSet.PARAMRow
    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal chlHandler As CentralHandlerLibrary.Handler)
        InitializeProperties(typConnection, chlHandler)
    End Sub

    ''' <summary>
    ''' Creates a row in two steps. It inserts a placeholder with UniqueViewName 'NewRecord', then
    ''' reads the connector's Identity right after and selects the row with that ID, so the caller
    ''' gets the stored row with every column. If the insert fails, Nothing is returned.
    ''' </summary>
    Public Function New_row() As DataRow
        Dim strSQL As String
        Dim dtTable As New DataTable
        Dim rwRow As DataRow
        Dim lngID As Long
        Try
            strSQL = ("INSERT INTO [GridLayouts] ([UniqueViewName]) VALUES " _
            & "( 'NewRecord' )")
            If ExecSQL(strSQL) Then
                lngID = _typConnection.dbcConnector.Identity
                strSQL = "SELECT * FROM [GridLayouts] WHERE ID = " & lngID
                dtTable = GetDataTable(strSQL)
                ' An empty or missing result throws here, and the exception is passed to the
                ' handler below.
                rwRow = dtTable.Rows(0)
            End If
            Return rwRow
        Catch ex As Exception
            _gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Function Requery() As DataTable
        Dim strSQL As String
        Try
            strSQL = "SELECT * FROM [GridLayouts]"
            Requery = GetDataTable(strSQL)
        Catch ex As Exception
            _gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region
#Region "Updates"
    ''' <summary>
    ''' Overwrites all six editable columns of the row with the given ID. Text values are escaped
    ''' through Str2SQL, the ID is appended as a number, and the ExecSQL result is returned.
    ''' </summary>
    Public Function Update_row(ByVal ID As Long, ByVal Layout As String, ByVal UniqueViewName As String, ByVal UserCode As String, ByVal Department As String, ByVal FormName As String, ByVal GridName As String) As Boolean
        Dim strSQL As String
        Try
            strSQL = "UPDATE [GridLayouts] SET " _
            & "[Layout]  = " & Str2SQL(Layout) _
            & ",[UniqueViewName]  = " & Str2SQL(UniqueViewName) _
            & ",[UserCode]  = " & Str2SQL(UserCode) _
            & ",[Department]  = " & Str2SQL(Department) _
            & ",[FormName]  = " & Str2SQL(FormName) _
            & ",[GridName]  = " & Str2SQL(GridName) _
            & " WHERE ID = " & ID
            Return ExecSQL(strSQL)
        Catch ex As Exception
            _gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region "Standalone methods"
    Public Function Delete_GridLayouts_row(ByVal ID As Long) As Boolean
        Dim strSQL As String
        Try
            strSQL = "DELETE FROM GridLayouts WHERE " _
            & " ID = " & ID
            Return ExecSQL(strSQL)
        Catch ex As Exception
            _gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region
#Region "Helpers"
    Dim _typConnection As clsConnectionVars

    Private Sub InitializeProperties(ByVal typConnection As clsConnectionVars, ByVal chlHandler As CentralHandlerLibrary.Handler)
        _typConnection = typConnection
        _gchlHandler = chlHandler
    End Sub

    ''' <summary>
    ''' Returns the connector's success flag and, on False, reports the connector's last error
    ''' exception, so callers only need to check the Boolean.
    ''' </summary>
    Private Function ExecSQL(ByVal sSQL As String) As Boolean
        ExecSQL = _typConnection.dbcConnector.ExecSQL(sSQL)
        If Not ExecSQL Then _gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' A Nothing table from the connector is reported the same way and passed on to the caller as
    ''' Nothing.
    ''' </summary>
    Private Function GetDataTable(ByVal sSQL As String) As DataTable
        GetDataTable = _typConnection.dbcConnector.GetDataTable(sSQL)
        If GetDataTable Is Nothing Then _gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    End Function

    Private Function Str2SQL(ByVal sValue As String) As String
        Return _typConnection.dbcConnector.Str2SQL(sValue)
    End Function
#End Region
End Class
