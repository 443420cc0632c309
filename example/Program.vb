''' <summary>
''' DBStructure's example: opens a database made from db/schema.sql on the SQL Server stand-in,
''' builds the connection as the suite's programs do, saves an address and reads it back.
''' Usage: Example [path of db/schema.sql] [path of the database file to create]
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim sSchema As String = If(args.Length > 0, args(0), Path.Combine("db", "schema.sql"))
        Dim sDatabase As String = If(args.Length > 1, args(1), Path.Combine(Path.GetTempPath, "DBStructureExample.db"))
        If File.Exists(sDatabase) Then File.Delete(sDatabase)

        ' The connector, handler, multilingual processor and parameters, joined as clsCommonFunctions.InitialiseConnectionVar joins them.
        Dim dbcConnector As New DBConnector.SQLServer
        If Not dbcConnector.OpenConnection("localhost", "", sDatabase, "", "") Then
            Console.WriteLine("Could not open the database: " & dbcConnector.GetErrorException.Message)
            Return 1
        End If
        For Each sBatch As String In Regex.Split(File.ReadAllText(sSchema), "^\s*GO\s*$", RegexOptions.Multiline)
            If sBatch.Trim <> "" Then dbcConnector.ExecSQL(sBatch)
        Next

        Dim chlHandler As New CentralHandlerLibrary.Handler("Example", True, 15000, False, Path.Combine(Path.GetTempPath, "DBStructureExample.log"), "1.0")
        chlHandler.DatabaseObject = dbcConnector
        Dim prmParameters As New ManageParameters.clsManageParameters
        prmParameters.CentralHandler = chlHandler
        Dim typConnection As clsConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, dbcConnector, New Multilingual.Processor, prmParameters)
        Mod_GlobalVariables.Initialise(typConnection)

        ' This machine has no geocoder: the ADDRESS preference that saves addresses without one.
        Dim lGroupID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, "ADDRESS").ID
        dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) VALUES (@GroupID, 'DO_NOT_AUTOMATICALLY_GEOCODE', @YesID)",
                             New Hashtable From {{"@GroupID", lGroupID}, {"@YesID", clsYesNoVar.Yes(typConnection)}})

        ' The job: save an address, then read it back by its ID.
        Dim typAddress As New cls_Address With {.Address = "1 Main Street", .Suburb = "Springfield", .Postcode = "2000"}
        Dim lAddressID As Long = clsAddress.SaveAddress(typAddress, typConnection)
        Dim typRead As New cls_Address
        clsAddress.GetAddress(typConnection, lAddressID, typRead)
        Console.WriteLine("Saved address " & lAddressID & ": " & clsAddress.GetAddressPrintFormat(typRead, typConnection).Replace(vbCrLf, ", "))

        Dim sErrors As String = chlHandler.GetMessageHistory
        If sErrors <> "" Then
            Console.WriteLine("Errors kept by the handler:" & vbCrLf & sErrors)
            Return 1
        End If
        Console.WriteLine("No error kept by the handler.")
        Return 0
    End Function

End Module
