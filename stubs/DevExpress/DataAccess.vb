' Stands in for the DevExpress suite (DevExpress.DataAccess): a report's SQL data source and its
' connection settings, only the members DBStructure calls. The data source runs its queries through
' ADO.NET's DbProviderFactories (provider: appSettings "SqlServerProvider", default System.Data.SqlClient).
Namespace DataAccess.ConnectionParameters
    Public Class DataConnectionParametersBase
    End Class

    ''' <summary>Where a SQL Server data source connects.</summary>
    Public Class MsSqlConnectionParameters
        Inherits DataConnectionParametersBase
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property AuthorizationType As MsSqlAuthorizationType
    End Class

    Public Enum MsSqlAuthorizationType
        Windows
        SqlServer
    End Enum
End Namespace

Namespace DataAccess.Sql
    ''' <summary>A query given as SQL text.</summary>
    Public Class CustomSqlQuery
        Public Property Name As String = ""
        Public Property Sql As String = ""
    End Class

    Public Class QueryCollection
        Inherits System.Collections.ObjectModel.Collection(Of CustomSqlQuery)
        Public Function ContainsName(name As String) As Boolean
            Return Me.Any(Function(q) String.Equals(q.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class ConnectionOptions
        ''' <summary>Seconds a query may run; 0 leaves the provider's default.</summary>
        Public Property DbCommandTimeout As Integer
    End Class

    ''' <summary>The open connection of a data source.</summary>
    Public Class SqlDataConnection
        Friend Property DbConnection As Common.DbConnection
        Public Sub Close()
            If DbConnection IsNot Nothing Then DbConnection.Close()
        End Sub
    End Class

    ''' <summary>A report's data: named queries over one connection; Fill runs them into Result.</summary>
    Public Class SqlDataSource
        Inherits System.ComponentModel.Component
        ''' <summary>When set, queries are run as given, not checked to be single SELECTs first.</summary>
        Public Shared Property DisableCustomQueryValidation As Boolean
        Public Property Name As String = ""
        Public Property ConnectionParameters As ConnectionParameters.DataConnectionParametersBase
        Public ReadOnly Property Queries As New QueryCollection
        Public ReadOnly Property ConnectionOptions As New ConnectionOptions
        Public ReadOnly Property Connection As New SqlDataConnection
        ''' <summary>One table a query, named after it.</summary>
        Public ReadOnly Property Result As New DataSet
        ''' <summary>Raised before connecting, so the caller can give the connection parameters.</summary>
        Public Event ConfigureDataConnection As EventHandler(Of ConfigureDataConnectionEventArgs)

        Public Sub Fill()
            Dim e As New ConfigureDataConnectionEventArgs With {.ConnectionParameters = ConnectionParameters}
            RaiseEvent ConfigureDataConnection(Me, e)
            Dim prm = TryCast(e.ConnectionParameters, Global.DevExpress.DataAccess.ConnectionParameters.MsSqlConnectionParameters)
            If prm Is Nothing Then Throw New InvalidOperationException("The data source '" & Name & "' has no connection parameters.")
            For Each q In Queries
                If Not DisableCustomQueryValidation AndAlso Not q.Sql.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException("The query '" & q.Name & "' is not a SELECT statement.")
                End If
            Next
            Dim sProvider = Configuration.ConfigurationManager.AppSettings("SqlServerProvider")
            Dim fac = Common.DbProviderFactories.GetFactory(If(String.IsNullOrEmpty(sProvider), "System.Data.SqlClient", sProvider))
            Dim csb As New Common.DbConnectionStringBuilder
            csb("Data Source") = prm.ServerName
            csb("Initial Catalog") = prm.DatabaseName
            If prm.AuthorizationType = Global.DevExpress.DataAccess.ConnectionParameters.MsSqlAuthorizationType.SqlServer Then
                csb("User ID") = prm.UserName
                csb("Password") = prm.Password
            Else
                csb("Integrated Security") = "SSPI"
            End If
            Connection.Close()
            Connection.DbConnection = fac.CreateConnection()
            Connection.DbConnection.ConnectionString = csb.ConnectionString
            Connection.DbConnection.Open()
            Result.Tables.Clear()
            For Each q In Queries
                Using cmd = Connection.DbConnection.CreateCommand()
                    cmd.CommandText = q.Sql
                    If ConnectionOptions.DbCommandTimeout > 0 Then cmd.CommandTimeout = ConnectionOptions.DbCommandTimeout
                    Dim tbl As New DataTable(If(q.Name = "", "Table" & Result.Tables.Count, q.Name))
                    Using rdr = cmd.ExecuteReader()
                        tbl.Load(rdr)
                    End Using
                    Result.Tables.Add(tbl)
                End Using
            Next
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Connection.Close()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class ConfigureDataConnectionEventArgs
        Inherits EventArgs
        Public Property ConnectionParameters As ConnectionParameters.DataConnectionParametersBase
    End Class
End Namespace
