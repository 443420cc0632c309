Imports System.Configuration
Imports System.Data.Common
Imports System.Text.RegularExpressions

''' <summary>
''' Gives each test a fresh database made from db/schema.sql, through the ADO.NET provider that the
''' setting SqlServerProvider names (the SQL Server stand-in, on a SQLite file).
''' </summary>
Public Module TestDatabase

    ''' <summary>db/schema.sql, found from the test assembly's folder upwards.</summary>
    Public Function SchemaFile() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing
            Dim sFile As String = Path.Combine(dir.FullName, "db", "schema.sql")
            If File.Exists(sFile) Then Return sFile
            dir = dir.Parent
        End While
        Throw New FileNotFoundException("db/schema.sql not found above " & AppDomain.CurrentDomain.BaseDirectory)
    End Function

    ''' <summary>The provider named by the setting SqlServerProvider.</summary>
    Public Function Factory() As DbProviderFactory
        Return DbProviderFactories.GetFactory(ConfigurationManager.AppSettings("SqlServerProvider"))
    End Function

    ''' <summary>Makes a new database file from db/schema.sql, one GO-separated batch at a time, and returns its path.</summary>
    Public Function CreateDatabase() As String
        Dim sSchema As String = File.ReadAllText(SchemaFile())
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N") & ".db")
        Using cnn As DbConnection = Factory().CreateConnection()
            cnn.ConnectionString = "Data Source=localhost;Initial Catalog=" & sFile & ";Integrated Security=True"
            cnn.Open()
            For Each sBatch In Regex.Split(sSchema, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If sBatch.Trim() = "" Then Continue For
                Using cmd As DbCommand = cnn.CreateCommand()
                    cmd.CommandText = sBatch
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return sFile
    End Function

    ''' <summary>
    ''' Opens a fresh database (or the one given) and joins the connector, handler, multilingual
    ''' processor and parameters as the suite's programs do, with message boxes suppressed.
    ''' </summary>
    Public Function Connect(Optional ByVal sDatabaseFile As String = Nothing) As clsConnectionVars
        Dim dbcConnector As New DBConnector.SQLServer
        If Not dbcConnector.OpenConnection("localhost", "", If(sDatabaseFile, CreateDatabase()), "", "") Then Throw dbcConnector.GetErrorException()
        Dim chlHandler As New CentralHandlerLibrary.Handler("DBStructure.Tests", True, 15000, False, Path.Combine(Path.GetTempPath(), "DBStructure.Tests.log"), "1.0")
        chlHandler.DatabaseObject = dbcConnector
        Dim prmParameters As New ManageParameters.clsManageParameters
        prmParameters.CentralHandler = chlHandler
        Return clsCommonFunctions.InitialiseConnectionVar(chlHandler, dbcConnector, New Multilingual.Processor, prmParameters)
    End Function

End Module
