' Tests the signed-in user's session and the user lookups that read through it, against a fresh
' test database. AddUsers seeds every test with users, functions and the chain of link rows that
' grants rights. A non-super user gets a function only through User_UserGroup, then
' UserGroup_FunctionGroup, then Function_FunctionGroup. The inserts assume identities start at 1,
' so the first user and first function get ID 1. Each test ends by checking the handler's message
' history, which must stay empty unless the test expects a failure to be reported.
Imports ICS_Security

''' <summary>
''' The signed-in user's session (ICS_Security.clsSecurity) and the user lookups that read through it,
''' on a fresh stand-in database.
''' </summary>
Public Class ICS_SecurityTests

    ''' <summary>ANNA (ID 1) is in group 7, which holds function group 3: mnuPOSManagerOverride. mnuQATouchScreenSupervisor exists but nobody holds it.</summary>
    Private Shared Sub AddUsers(ByVal dbc As DBConnector.iDatabaseInterface)
        ' The two users take identities 1 and 2 in insertion order. User 2 has no email, level or
        ' defaults but has SuperUser set, which the super-user test relies on.
        Assert.True(dbc.ExecSQL("INSERT INTO [User] ([Username], [Name], [Email], [AuthorisationLevelID], [DefaultWarehouseID], [DefaultDepotID], [SuperUser]) VALUES " &
                                "('ANNA', 'Anna Berg', 'anna@example.test', 12, 4, 5, 0), ('ROOT', 'Admin', NULL, NULL, NULL, NULL, 1)"))
        ' Function 1 is the manager override code and function 2 is the supervisor code. Only
        ' function 1 is linked below, so function 2 exists but is granted to nobody.
        Assert.True(dbc.ExecSQL("INSERT INTO [Function] ([Code], [Description]) VALUES ('mnuPOSManagerOverride', 'POS manager override'), ('mnuQATouchScreenSupervisor', 'QA supervisor')"))
        ' These three link rows are the whole path from user 1 to function 1: user 1 is in group
        ' 7, group 7 holds function group 3, and function group 3 holds function 1. Removing any
        ' one of them leaves user 1 with no rights.
        Assert.True(dbc.ExecSQL("INSERT INTO [Function_FunctionGroup] ([FunctionID], [FunctionGroupID]) VALUES (1, 3)"))
        Assert.True(dbc.ExecSQL("INSERT INTO [UserGroup_FunctionGroup] ([UserGroupID], [FunctionGroupID]) VALUES (7, 3)"))
        Assert.True(dbc.ExecSQL("INSERT INTO [User_UserGroup] ([UserID], [UserGroupID]) VALUES (1, 7)"))
    End Sub

    <Fact>
    Public Sub SignedInUserAndTheirRightsAreRead()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        AddUsers(dbc)

        ' The session is for user 1, who is not a super user, so each Permission answer below
        ' depends on group membership alone.
        Dim typSecurity As New clsSecurity(chlHandler, 1)
        Dim typUser As ICS_Security.cls_User = ICS_Security.clsUser.GetUser(1)

        Assert.Equal("ANNA", typUser.Username)
        Assert.Equal("Anna Berg", typUser.Name)
        Assert.Equal("anna@example.test", typUser.Email)
        Assert.Equal(12L, ICS_Security.clsUser.GetAuthorisationLevelID(1))
        Assert.Equal(4L, typUser.DefaultWarehouseID)
        Assert.False(typSecurity.IsSuperUser)
        ' The code is passed in upper case and is still granted, so the permission check is
        ' expected to ignore case.
        Assert.True(typSecurity.Permission("MNUPOSMANAGEROVERRIDE"))
        Assert.False(typSecurity.Permission("mnuQATouchScreenSupervisor"))
        ' FunctionExists answers whether a code is registered at all, apart from who holds it. The
        ' supervisor code is registered but not granted, and a code never inserted is neither.
        Assert.True(typSecurity.FunctionExists("mnuQATouchScreenSupervisor"))
        Assert.False(typSecurity.FunctionExists("mnupossyncstatus_listing"))
        ' GetFunction takes a raw WHERE clause, so the code value is quoted with Str2SQL before it
        ' is appended.
        Assert.Equal("QA supervisor", clsFunction.GetFunction(" WHERE Code = " & dbc.Str2SQL("mnuQATouchScreenSupervisor")).Description)
        ' An empty history means none of these reads reported an error.
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub SuperUserMayRunEveryFunction()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        AddUsers(dbc)

        ' User 2 is the super user and belongs to no group.
        Dim typSecurity As New clsSecurity(chlHandler, 2)

        Assert.True(typSecurity.IsSuperUser)
        ' This is granted even though no group links user 2 to the function, because super-user
        ' status stands in for the group chain.
        Assert.True(typSecurity.Permission("mnuQATouchScreenSupervisor"))
        ' A missing user is an empty one, not an error.
        Assert.Equal("", ICS_Security.clsUser.GetUser(99).Username)
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub GetDetailsFindsExactlyOneUser()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        AddUsers(dbc)
        ' GetDetails is an instance method, so the test needs a lookup object to call it.
        Dim typLookup As New ICS_Security.clsUser

        Dim lID As Long = 1, sCode As String = "", sName As String = ""
        ' A non-zero ID finds the row, and the code and name come back through the ByRef
        ' arguments.
        Assert.True(typLookup.GetDetails(lID, sCode, sName, "", "", 1, chlHandler))
        Assert.Equal("ANNA", sCode)
        Assert.Equal("Anna Berg", sName)

        ' With ID 0 and a username given, the row is found by code and its ID is written back into
        ' lID.
        lID = 0 : sCode = "ROOT" : sName = ""
        Assert.True(typLookup.GetDetails(lID, sCode, sName, "", "", 2, chlHandler))
        Assert.Equal(2L, lID)
        Assert.Equal("Admin", sName)

        ' Two users of one name: no single match, and the values stay as they were.
        dbc.ExecSQL("INSERT INTO [User] ([Username], [Name]) VALUES ('ANNA2', 'Anna Berg')")
        ' The values 5 and "x" are markers. They must come through the failed name lookup
        ' unchanged.
        lID = 5 : sCode = "x" : sName = "Anna Berg"
        Assert.False(typLookup.GetDetails(lID, sCode, sName, "", "", 3, chlHandler))
        Assert.Equal(5L, lID)
        Assert.Equal("x", sCode)
        ' An ambiguous match is an ordinary False result and is not reported as an error.
        Assert.Equal("", chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub FailedRightsLoadIsReportedAndGrantsNothing()
        Dim typConnection = TestDatabase.Connect()
        Dim dbc = typConnection.dbcConnector, chlHandler = typConnection.chlHandler
        AddUsers(dbc)
        ' The flag is set just before the DROP so the connector will run it. Dropping
        ' User_UserGroup breaks the first link of the chain that rights are read through.
        dbc.BypassSafetyChecks = True
        Assert.True(dbc.ExecSQL("DROP TABLE [User_UserGroup]"))

        ' Reading user 1's rights now fails because the table is missing.
        Dim typSecurity As New clsSecurity(chlHandler, 1)

        ' The failed load grants nothing, not even the function user 1 held through group 7, and
        ' the failure is written to the message history.
        Assert.False(typSecurity.Permission("mnuPOSManagerOverride"))
        Assert.False(typSecurity.IsSuperUser)
        Assert.NotEqual("", chlHandler.GetMessageHistory())
    End Sub

End Class
