''' <summary>
''' The services' records on the stand-in database: CRM categories with the function groups that
''' may use them, release notes and the work centres a user may work in.
''' </summary>
Public Class ServicesCrmAndUserRecordsTests

    ''' <summary>A category's function groups, as their callers read them.</summary>
    Private Shared Function ReadGroups(lCategoryID As Long, typConnection As clsConnectionVars) As Long()
        ' Builds the filter by joining the numeric ID into the WHERE text, and sorts by
        ' FunctionGroupID so the array keeps a fixed order. That lets Assert.Equal compare it with
        ' literals such as {3L, 4L}.
        Dim dtsGroups As DataSet = typConnection.dbcConnector.GetDataSet(clsCRM_Category_FunctionGroup.GetSQL_CRM_Category_FunctionGroup(typConnection, " WHERE [CRM_CategoryID] = " & lCategoryID & " ORDER BY [FunctionGroupID]"))
        ' Each index from 0 to the row count minus one goes to
        ' Populate_CRM_Category_FunctionGroup, which reads that row of table 0. When the category
        ' has no groups, the result is an empty array.
        Return Enumerable.Range(0, dtsGroups.Tables(0).Rows.Count).Select(Function(i) clsCRM_Category_FunctionGroup.Populate_CRM_Category_FunctionGroup(dtsGroups, typConnection, i).FunctionGroupID).ToArray
    End Function

    ''' <summary>
    ''' The category goes through an insert, duplicate-code checks, an update and a refused update.
    ''' After each step the groups are read back from the database with ReadGroups instead of being
    ''' taken from the object in memory.
    ''' </summary>
    <Fact>
    Public Sub CrmCategoryIsSavedWithItsFunctionGroups()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typCategory As New cls_CRM_Category With {.Code = "COMPLAINT", .Description = "Complaints"}
        typCategory.FunctionGroup.Add(New cls_CRM_Category_FunctionGroup With {.FunctionGroupID = 3})
        typCategory.FunctionGroup.Add(New cls_CRM_Category_FunctionGroup With {.FunctionGroupID = 4})

        ' The insert is expected to store both function-group rows and to set typCategory.ID,
        ' which every later lookup uses.
        Assert.True(clsCRM_Category.InsertCRM_Category(typCategory, typConnection))
        Assert.Equal({3L, 4L}, ReadGroups(typCategory.ID, typConnection))
        ' The second argument is an ID to leave out. With 0, the new row counts as a clash on
        ' COMPLAINT. With the row's own ID it does not, which is how an edit of the same record
        ' passes the check.
        Assert.True(clsCRM_Category.IsExist_CRM_Category("COMPLAINT", 0, typConnection))
        Assert.False(clsCRM_Category.IsExist_CRM_Category("COMPLAINT", typCategory.ID, typConnection))

        Dim typRead As cls_CRM_Category = clsCRM_Category.GetCRM_Category(typCategory.ID, typConnection)
        Assert.Equal("Complaints", typRead.Description)
        typRead.Description = "Customer complaints"
        ' The object read back gets group 5, and the check after the update expects group 5 alone
        ' to be stored. So groups 3 and 4 must not survive the update.
        typRead.FunctionGroup.Add(New cls_CRM_Category_FunctionGroup With {.FunctionGroupID = 5})
        Assert.True(clsCRM_Category.UpdateCRM_Category(typRead, typConnection))
        Assert.Equal("Customer complaints", clsCRM_Category.GetCRM_Category(typCategory.ID, typConnection).Description)
        Assert.Equal({5L}, ReadGroups(typCategory.ID, typConnection))
        ' An empty message history shows that no step above reported an error through the
        ' connection's handler.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())

        ' A category edited without a description is refused and keeps its function groups.
        Dim typBlank As cls_CRM_Category = clsCRM_Category.GetCRM_Category(typCategory.ID, typConnection)
        typBlank.Description = ""
        ' The assertion below requires the refused update to leave the stored group rows as they
        ' were.
        Assert.False(clsCRM_Category.UpdateCRM_Category(typBlank, typConnection))
        Assert.Equal({5L}, ReadGroups(typCategory.ID, typConnection))
    End Sub

    <Fact>
    Public Sub ReleaseNoteIsSavedReadBackAndDeleted()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The change-set ID 4512 is the key used to read the note back.
        Dim typNote As New cls_ReleaseNote With {.TFSChangeSetID = 4512, .ClientText = "Invoices show the due date.", .ChangeDate = #2026-04-20#, .VersionNo = "1.65", .ModuleName = "Finance"}

        Assert.True(clsReleaseNote.InsertReleaseNote(typNote, typConnection))
        ' GetReleaseNote takes a WHERE clause here and an ID below.
        Dim typRead As cls_ReleaseNote = clsReleaseNote.GetReleaseNote(" WHERE [TFSChangeSetID] = 4512", typConnection)
        Assert.Equal("Invoices show the due date.", typRead.ClientText)
        typRead.VersionNo = "1.66"
        Assert.True(clsReleaseNote.UpdateReleaseNote(typRead, typConnection))
        Assert.Equal("1.66", clsReleaseNote.GetReleaseNote(typRead.ID, typConnection).VersionNo)
        Assert.True(clsReleaseNote.DeleteReleaseNote(typRead.ID, typConnection))
        ' After the delete, reading by the old ID is expected to return an empty object whose ID
        ' is 0, not Nothing.
        Assert.Equal(0L, clsReleaseNote.GetReleaseNote(typRead.ID, typConnection).ID)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub UserIsGivenAWorkCentreOnce()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The job permission flags are Short values, so 1 here matches the 1S compared below.
        Dim typLink As New cls_UserWorkCentre With {.UserID = 7, .WorkCentreID = 2, .AllowViewJobs = 1}

        ' The arguments are work centre 2, user 7 and an ID to leave out. With 0 nothing is left
        ' out, so the call reports whether any link exists for that pair.
        Assert.False(clsUserWorkCentre.isExists(2, 7, 0, typConnection))
        Assert.True(clsUserWorkCentre.InsertUserWorkCentre(typLink, typConnection))
        Assert.True(clsUserWorkCentre.isExists(2, 7, 0, typConnection))
        Dim typRead As cls_UserWorkCentre = clsUserWorkCentre.GetUserWorkCentre(" WHERE [UserID] = 7", typConnection)
        ' Leaving out the link's own ID makes the check False. This is the form an edit uses, so a
        ' record does not clash with itself.
        Assert.False(clsUserWorkCentre.isExists(2, 7, typRead.ID, typConnection))
        typRead.AllowCompleteJobs = 1
        Assert.True(clsUserWorkCentre.UpdateUserWorkCentre(typRead, typConnection))
        Assert.Equal(1S, clsUserWorkCentre.GetUserWorkCentre(typRead.ID, typConnection).AllowCompleteJobs)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AnEditIsAuditedWithTheFieldsItChanged()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Both objects share ID and Code and differ only in Description.
        Dim typBefore As New cls_CRM_Category With {.ID = 8, .Code = "COMPLAINT", .Description = "Complaints"}
        Dim typAfter As New cls_CRM_Category With {.ID = 8, .Code = "COMPLAINT", .Description = "Customer complaints"}

        ' The comparison text must name the new description and leave out the unchanged Code.
        Dim sChanges As String = clsAuditLog.GetComparisonResult(typBefore, typAfter, typConnection)
        Assert.Contains("Customer complaints", sChanges)
        Assert.DoesNotContain("COMPLAINT", sChanges)
        ' COMPLAINT is passed as the reference code, which the read below filters on.
        clsAuditLog.AuditLog(EnumAuditLog_SourceName.Debtor, EnumAuditLog_Action.Edit, "COMPLAINT", sChanges, typConnection)

        Dim typRead As cls_AuditLog = clsAuditLog.GetAuditLog(" WHERE [ReferenceCode] = 'COMPLAINT'", typConnection)
        Assert.Equal(EnumAuditLog_Action.Edit, CType(typRead.ActionEnum, EnumAuditLog_Action))
        ' The comparison string is stored as the log's Description and must come back unchanged.
        Assert.Equal(sChanges, typRead.Description)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
