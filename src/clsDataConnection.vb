Namespace Global.DBConnector

    ''' <summary>
    ''' A database connector together with the handler that reports its failures, for code that
    ''' takes both as one object.
    ''' </summary>
    Public Class clsDataConnection

        Public dbcConnector As iDatabaseInterface
        Public chlHandler As CentralHandlerLibrary.Handler

        ''' <summary>
        ''' The connector's class name (for example "SQLServer"), which callers put in front of
        ''' their error messages.
        ''' </summary>
        Public ReadOnly Property strClassType As String
            Get
                Return TypeName(dbcConnector)
            End Get
        End Property

        ''' <summary>
        ''' The query's result sets, or Nothing when it fails (GetErrorMessage tells why).
        ''' </summary>
        Public Function GetDataSet(ByVal sSQL As String) As DataSet
            Return dbcConnector.GetDataSet(sSQL)
        End Function

        ''' <summary>
        ''' The message of the connector's kept error, or "" when there is none.
        ''' </summary>
        Public Function GetErrorMessage() As String
            Dim exError As Exception = dbcConnector.GetErrorException()
            If exError Is Nothing Then Return ""
            Return exError.Message
        End Function

    End Class

End Namespace
