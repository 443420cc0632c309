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

    Private _sTemplateFile As String
    Private ReadOnly _lstFiles As New List(Of String)

    ''' <summary>A new database file made from db/schema.sql: a copy of the one built for the first test of the run. The run's files are deleted as it ends.</summary>
    Public Function CreateDatabase() As String
        If _sTemplateFile Is Nothing Then
            _sTemplateFile = BuildDatabase()
            _lstFiles.Add(_sTemplateFile)
            KeepAppConfig()
            AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf DeleteFiles
            AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf DeleteFiles
        End If
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "DBStructure.Tests-" & Guid.NewGuid().ToString("N") & ".db")
        File.Copy(_sTemplateFile, sFile)
        SyncLock _lstFiles
            _lstFiles.Add(sFile)
        End SyncLock
        Return sFile
    End Function

    Private Sub DeleteFiles(sender As Object, e As EventArgs)
        SyncLock _lstFiles
            For Each sFile In _lstFiles
                Try
                    File.Delete(sFile)
                Catch ex As IOException
                End Try
            Next
            _lstFiles.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Mono's System.Web, on its first use (the printouts' HttpUtility), puts its own configuration
    ''' system in place of the process's, which no longer reads this assembly's App.config, so the
    ''' provider setting would be lost for every later test. System.Web is made to switch here, once,
    ''' and the process's own configuration system is put back.
    ''' </summary>
    Private Sub KeepAppConfig()
        Dim fldSystem As Reflection.FieldInfo = GetType(ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        If fldSystem Is Nothing Then Return
        Dim objOwn As Object = fldSystem.GetValue(Nothing)
        System.Web.HttpUtility.HtmlEncode("")
        fldSystem.SetValue(Nothing, objOwn)
    End Sub

    ''' <summary>Makes a new database file from db/schema.sql, one GO-separated batch at a time, and returns its path.</summary>
    Private Function BuildDatabase() As String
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
    ''' Opens a fresh database (or the one given, on the port given) and joins the connector, handler, multilingual
    ''' processor and parameters as the suite's programs do, with message boxes suppressed.
    ''' </summary>
    Public Function Connect(Optional ByVal sDatabaseFile As String = Nothing, Optional ByVal sPortNo As String = "") As clsConnectionVars
        Dim dbcConnector As New DBConnector.SQLServer
        If Not dbcConnector.OpenConnection("localhost", sPortNo, If(sDatabaseFile, CreateDatabase()), "", "") Then Throw dbcConnector.GetErrorException()
        Dim chlHandler As New CentralHandlerLibrary.Handler("DBStructure.Tests", True, 15000, False, Path.Combine(Path.GetTempPath(), "DBStructure.Tests.log"), "1.0")
        chlHandler.DatabaseObject = dbcConnector
        Dim prmParameters As New ManageParameters.clsManageParameters
        prmParameters.CentralHandler = chlHandler
        Return clsCommonFunctions.InitialiseConnectionVar(chlHandler, dbcConnector, New Multilingual.Processor, prmParameters)
    End Function

    ''' <summary>Adds a Param row and returns its ID.</summary>
    Public Function AddParam(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal sCode As String, ByVal dNumField1 As Decimal, Optional ByVal iFlagField1 As Integer = 0) As Long
        Dim colParameters As New Hashtable From {{"@Param", sParam}, {"@Code", sCode}, {"@Num", dNumField1}, {"@Flag", iFlagField1}}
        Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1]) VALUES (@Param, @Code, @Code, @Num, @Flag)", colParameters))
        Return typConnection.dbcConnector.Identity()
    End Function

End Module
