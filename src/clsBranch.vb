' Builds SQL text for branch records and runs their reads and writes, with text columns taken from
' a joined Branch_ML translation table for the current language. Reads go from GetBranch through
' GetSQL_Branch and GetDataSet into Populate_Branch, and then the branch's address is loaded by
' its AddressID. InsertBranch and UpdateBranch open a transaction and save the address first. They
' then join the branch SQL with the email and telephone SQL into one batch for ExecTransaction,
' and commit or roll back depending on the result. GetDetails serves the
' AdvancedTextBox.iGetDetails lookup by ID, code or name. Failures are passed to
' chlHandler.Err_Handler and not rethrown, so callers see an empty object, an empty string, an
' "EXEC LogCriticalError" statement or False instead.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA_Security

''' <summary>
''' GetDetails is the only instance member, since the interface requires one; every other member is
''' Shared and takes the connection bundle as a parameter.
''' </summary>
Public Class clsBranch
    Implements AdvancedTextBox.iGetDetails

#Region "BranchFieldProcedures"

    ''' <summary>
    ''' Returns a new cls_Branch filled from row lRow of the first table, or left unfilled when the
    ''' dataset is empty or in error. If lRow is past the last row, Rows(lRow) throws before any
    ''' field is set, and the caller gets the unfilled object after the error is logged.
    ''' </summary>
    Public Shared Function Populate_Branch(ByVal typConnection As clsConnectionVars, ByVal dstDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_Branch
        Populate_Branch = New cls_Branch
        Try
            With typConnection

                Dim datResultTable As DataTable
                Dim datResultRow As DataRow

                ' DatasetIsEmpty gives -1 on error, 1 for no rows and 0 when rows exist; only case
                ' 0 touches the row.
                Select Case .dbcConnector.DatasetIsEmpty(dstDataset)
                    Case -1	' error
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .dbcConnector.GetErrorException, vbCritical)
                    Case 1	' is empty
                        'Nothing to do
                    Case 0

                        'Get the first row result table from our DB call
                        datResultTable = dstDataset.Tables(0)
                        datResultRow = datResultTable.Rows(lRow)

                        ' now set the properties for each field in the table
                        Populate_Branch.ID = datResultRow("ID")
                        Populate_Branch.Code = datResultRow("Code").ToString
                        Populate_Branch.Name = datResultRow("Name").ToString
                        Populate_Branch.ContactPerson = datResultRow("ContactPerson").ToString
                        Populate_Branch.AddressID = datResultRow("AddressID")
                        Populate_Branch.Active = datResultRow("Active")
                        Populate_Branch.Notes = datResultRow("Notes").ToString
                        ' LastUpdated keeps its default value when the column is null, because
                        ' assigning DBNull to a date would throw.
                        If Not IsDBNull(datResultRow("LastUpdated")) Then Populate_Branch.LastUpdated = datResultRow("LastUpdated")
                        Populate_Branch.UserDef1 = datResultRow("UserDef1").ToString
                        Populate_Branch.UserDef2 = datResultRow("UserDef2").ToString
                        Populate_Branch.UserDef3 = datResultRow("UserDef3").ToString
                        Populate_Branch.UserDef4 = datResultRow("UserDef4").ToString

                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that writes every column, text columns included, keyed by ID. An empty Code
    ''' is reported and yields "", so the caller's batch gets no update statement. Text goes through
    ''' Str2SQL and dates through Date2SQL; AddressID and Active are joined using VB's own string
    ''' conversion.
    ''' </summary>
    Public Shared Function GetSQL_Update_Branch(ByVal typBranch As cls_Branch, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typBranch
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", vbCritical)
                    Return sSQL
                End If

                ' update table SQL
                sSQL = " UPDATE [Branch] "
                sSQL += " SET "
                sSQL += " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                sSQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
                sSQL += " [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson) & ", "
                sSQL += " [AddressID] = " & .AddressID & ", "
                sSQL += " [Active] = " & .Active & ", "
                sSQL += " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
                sSQL += " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & ", "
                sSQL += " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", "
                sSQL += " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", "
                sSQL += " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", "
                sSQL += " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & " "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' The key is appended without quoting; for ID 7 the statement ends " WHERE  [ID]
                ' =  7".
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' On an exception, the returned text is replaced by a logging call naming this method,
            ' so a batch that joins this string runs that call in place of the update.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Insert_Branch(ByVal typBranch As cls_Branch, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typBranch
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", vbCritical)
                    Return sSQL
                End If

                'Construct insert command
                sSQL = " INSERT INTO [Branch] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Name] "
                sSQL += ", [ContactPerson] "
                sSQL += ", [AddressID] "
                sSQL += ", [Active] "
                sSQL += ", [Notes] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [UserDef1] "
                sSQL += ", [UserDef2] "
                sSQL += ", [UserDef3] "
                sSQL += ", [UserDef4] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' The VALUES order must match the column list above one for one; adding a column
                ' means adding it in both places.
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL += ", " & .AddressID
                sSQL += ", " & .Active
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL += " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Writes only the columns that do not depend on language (AddressID, Active and LastUpdated).
    ''' UpdateBranch uses this when the user edits in a non-default language, so the base row's text
    ''' columns keep the default-language text while clsBranch_ML.Update_Branch_ML saves the
    ''' translation.
    ''' </summary>
    Public Shared Function GetSQL_Update_Branch_NonML(ByVal typBranch As cls_Branch, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typBranch
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", vbCritical)
                    Return sSQL
                End If

                ' update table SQL
                sSQL = " UPDATE [Branch] "
                sSQL += " SET "
                sSQL += " [AddressID] = " & .AddressID & ", "
                sSQL += " [Active] = " & .Active & ", "
                sSQL += " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function


#End Region
#Region "Shared Functions"

    ''' <summary>
    ''' Wraps the SELECT in a derived table aliased [Branch], so sCondition can filter on the merged
    ''' column names such as [Code] rather than on Branch or Branch_ML columns.
    ''' </summary>
    Public Shared Function GetSQL_Branch(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_Branch = ""
        Try
            With typConnection
                GetSQL_Branch = " SELECT * FROM ( "
                GetSQL_Branch += " SELECT "
                GetSQL_Branch += "  [Branch].[ID], "
                ' GenerateMLFieldStatement is called once for each text field. The four-character
                ' trim below relies on the text this call appends last; if a plain entry such as "
                ' [LastUpdated], " came last instead, the trim would remove its "d" as well as the
                ' comma.
                GetSQL_Branch += typConnection.chlHandler.GenerateMLFieldStatement("Code", "Branch", "Branch_ML")
                GetSQL_Branch += typConnection.chlHandler.GenerateMLFieldStatement("Name", "Branch", "Branch_ML")
                GetSQL_Branch += typConnection.chlHandler.GenerateMLFieldStatement("ContactPerson", "Branch", "Branch_ML")
                GetSQL_Branch += " [AddressID], "
                GetSQL_Branch += " [Active], "
                GetSQL_Branch += typConnection.chlHandler.GenerateMLFieldStatement("Notes", "Branch", "Branch_ML")
                GetSQL_Branch += " [LastUpdated], "
                GetSQL_Branch += typConnection.chlHandler.GenerateMLFieldStatement("UserDef1", "Branch", "Branch_ML")
                GetSQL_Branch += typConnection.chlHandler.GenerateMLFieldStatement("UserDef2", "Branch", "Branch_ML")
                GetSQL_Branch += typConnection.chlHandler.GenerateMLFieldStatement("UserDef3", "Branch", "Branch_ML")
                GetSQL_Branch += typConnection.chlHandler.GenerateMLFieldStatement("UserDef4", "Branch", "Branch_ML")
                GetSQL_Branch = GetSQL_Branch.Substring(0, GetSQL_Branch.Length - 4) ' remove the last comma
                GetSQL_Branch += " FROM [Branch] "
                GetSQL_Branch += " LEFT JOIN [Branch_ML] "
                GetSQL_Branch += " ON [Branch_ML].[BranchID] = [Branch].[ID]"
                ' On SQL Server the language filter sits in the ON clause, so branches with no
                ' translation row still come back through the LEFT JOIN. The other path filters in
                ' WHERE and keeps rows with no ML match; a branch whose ML rows exist only for
                ' other languages passes neither test on that path.
                If .dbcConnector.GetDatabaseType = "SQL Server" Then
                    GetSQL_Branch += " AND [Branch_ML].[LanguageID] = " & .chlHandler.Language.CurrentLanguageID & " " & vbNewLine
                Else
                    GetSQL_Branch += " WHERE [Branch_ML].[ID] IS NULL OR [Branch_ML].[LanguageID] = " & .chlHandler.Language.CurrentLanguageID & " " & vbNewLine
                End If
                GetSQL_Branch += ") AS [Branch] "

                ' The condition is appended as given after the closing alias, so it must be a
                ' whole clause; GetBranch(Long) passes, for example, " WHERE [ID] = 42".
                GetSQL_Branch += sCondition
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Looks for another branch with the same Code, leaving out the row with ID lExceptID. When
    ''' branch 12 is edited, passing 12 keeps it from matching itself. Existence means a loaded ID
    ''' above 0, and errors give False.
    ''' </summary>
    Public Shared Function IsExist_Branch(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        IsExist_Branch = False
        Try
            Dim typBranch As cls_Branch
            typBranch = GetBranch(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection)
            If typBranch.ID > 0 Then
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Order matters: the transaction opens first, so the address save, the batch and the
    ''' translation update all share it. The batch holds the email and telephone SQL followed by the
    ''' branch update. Everything is committed only if each step succeeded; otherwise it is rolled
    ''' back and the connector's last error is reported.
    ''' </summary>
    Public Shared Function UpdateBranch(ByVal typBranch As cls_Branch, ByVal typConnection As clsConnectionVars, Optional ByVal eMode As ICS_Enums.enumFormOpeningMode = ICS_Enums.enumFormOpeningMode.AddMode) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            With typConnection
                ' begin oun transaction
                .dbcConnector.BeginTransaction()

                'Save the Address
                typBranch.AddressID = clsAddress.SaveAddress(typBranch.Address, typConnection)
                ' SaveAddress returns the new or existing address ID, and the code treats -1 as
                ' failure; on failure the batch is never built.
                If typBranch.AddressID > -1 Then
                    blnReturn = True
                End If

                If blnReturn Then
                    sSQL += SaveEmails(typBranch, typConnection, eMode) & vbNewLine
                    sSQL += SaveTelephoneNumbers(typBranch, typConnection, eMode) & vbNewLine
                    'Save the Branch
                    If (sysInfo.MultiLingualDisplayOnly) Or (.chlHandler.Language.DefaultLanguageID = .chlHandler.Language.CurrentLanguageID) Then
                        sSQL += GetSQL_Update_Branch(typBranch, typConnection)
                    Else
                        sSQL += GetSQL_Update_Branch_NonML(typBranch, typConnection)
                    End If

                    blnReturn = .dbcConnector.ExecTransaction(sSQL)
                End If

                'If Address And Branch insertions are successful insert the _ML record
                If blnReturn Then
                    ' This is the same test as above, negated, so the translation update runs
                    ' exactly when the NonML update was chosen.
                    If (Not sysInfo.MultiLingualDisplayOnly) And (Not (.chlHandler.Language.DefaultLanguageID = .chlHandler.Language.CurrentLanguageID)) Then
                        blnReturn = clsBranch_ML.Update_Branch_ML(typBranch, typConnection)
                    End If
                End If

                ' check is all transactions were ok
                If blnReturn Then
                    .dbcConnector.CommitTransaction()
                    Return True
                Else
                    .dbcConnector.RollbackTransaction()
                    .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .dbcConnector.GetErrorException, vbCritical)
                    Return False
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return blnReturn
    End Function

    Public Shared Function InsertBranch(ByVal typBranch As cls_Branch, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            typBranch.ID = 0
            With typConnection
                ' begin oun transaction
                .dbcConnector.BeginTransaction()

                'Save the Address
                typBranch.AddressID = clsAddress.SaveAddress(typBranch.Address, typConnection)
                If typBranch.AddressID > -1 Then
                    blnReturn = True
                End If

                If blnReturn Then
                    'Save the Branch
                    sSQL += "DECLARE @BranchID as BigInt " & vbNewLine
                    sSQL += GetSQL_Insert_Branch(typBranch, typConnection)
                    ' This must come right after the branch INSERT, because @@IDENTITY holds the
                    ' session's latest identity value and the child inserts that follow would
                    ' change it.
                    sSQL += "SET @BranchID = @@IDENTITY " & vbNewLine
                    sSQL += SaveEmails(typBranch, typConnection, ICS_Enums.enumFormOpeningMode.AddMode) & vbNewLine
                    sSQL += SaveTelephoneNumbers(typBranch, typConnection, ICS_Enums.enumFormOpeningMode.AddMode) & vbNewLine

                    blnReturn = .dbcConnector.ExecTransaction(sSQL)
                End If

                ' check is all transactions were ok
                If blnReturn Then
                    .dbcConnector.CommitTransaction()
                    Return True
                Else
                    .dbcConnector.RollbackTransaction()
                    .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .dbcConnector.GetErrorException, vbCritical)
                    Return False
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Stamps each email in place with the branch reference and joins each email's save SQL. An
    ''' empty array returns "", because the loop runs from 0 to -1. If Email is Nothing, reading
    ''' Length throws and the logging statement is returned instead.
    ''' </summary>
    Public Shared Function SaveEmails(ByVal typBranch As cls_Branch, ByVal typConnection As clsConnectionVars, Optional ByVal eMode As ICS_Enums.enumFormOpeningMode = ICS_Enums.enumFormOpeningMode.AddMode) As String
        Dim i As Integer
        SaveEmails = ""
        Try
            For i = 0 To typBranch.Email.Length - 1
                With typBranch.Email(i)
                    .ReferenceType = ReferenceType.BRANCH
                    .ReferenceID = typBranch.ID
                    ' In AddMode the generated SQL refers to the @BranchID batch variable instead
                    ' of a literal ID, because the branch row does not yet have a known key.
                    If eMode = ICS_Enums.enumFormOpeningMode.AddMode Then
                        ._SQL_ReferenceID = "@BranchID"
                    End If
                    ' Clearing the child IDs for a new branch makes GetSQL_SaveEmail treat every
                    ' email as a new row, even one copied from an existing branch.
                    If typBranch.ID = 0 Then
                        .ID = 0
                    End If
                End With
                SaveEmails += clsEmail.GetSQL_SaveEmail(typBranch.Email(i), typConnection)
            Next
        Catch ex As Exception
            SaveEmails = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Works like SaveEmails but for the Telephone array; the same AddMode and ID-0 rules apply,
    ''' and the SQL comes from clsTelephone.GetSQL_SaveTelephone.
    ''' </summary>
    Public Shared Function SaveTelephoneNumbers(ByVal typBranch As cls_Branch, ByVal typConnection As clsConnectionVars, Optional ByVal eMode As ICS_Enums.enumFormOpeningMode = ICS_Enums.enumFormOpeningMode.AddMode) As String
        Dim i As Integer
        SaveTelephoneNumbers = ""
        Try
            For i = 0 To typBranch.Telephone.Length - 1
                With typBranch.Telephone(i)
                    .ReferenceType = ReferenceType.BRANCH
                    .ReferenceID = typBranch.ID
                    If eMode = ICS_Enums.enumFormOpeningMode.AddMode Then
                        ._SQL_ReferenceID = "@BranchID"
                    End If
                    If typBranch.ID = 0 Then
                        .ID = 0
                    End If
                End With

                SaveTelephoneNumbers += clsTelephone.GetSQL_SaveTelephone(typBranch.Telephone(i), typConnection)

            Next
        Catch ex As Exception
            SaveTelephoneNumbers = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

#Region "Select Branch Procedures"

    ''' <summary>
    ''' Turns the key into a search clause; for 42 it passes " WHERE [ID] = 42" to the string
    ''' overload.
    ''' </summary>
    Public Shared Function GetBranch(ByVal lBranchID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As cls_Branch
        GetBranch = New cls_Branch
        Try
            GetBranch = GetBranch(" WHERE [ID] = " & lBranchID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a new empty branch when nothing matches, which IsExist_Branch reads as an ID not
    ''' above 0. When several rows match, only the first is used, because Populate_Branch defaults
    ''' to row 0.
    ''' </summary>
    Public Shared Function GetBranch(ByVal sSearchClause As String, ByVal typConnection As DBStructure.clsConnectionVars) As cls_Branch
        GetBranch = New cls_Branch
        Try
            Dim dstDataset As DataSet
            Dim sSQL As String = ""
            ' get the dataset
            sSQL = GetSQL_Branch(typConnection, sSearchClause)

            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            'Population
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case -1	' error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case 1	' is empty
                    Exit Function
                Case 0

                    ' The address can only be loaded after population, because it needs the
                    ' AddressID read from the row.
                    GetBranch = Populate_Branch(typConnection, dstDataset)

                    'Populate the address field
                    clsAddress.GetAddress(typConnection, GetBranch.AddressID, GetBranch.Address)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Finds one branch by ID, code or name and writes its Code, Name and ID back through the ByRef
    ''' parameters. It returns True only when exactly one row matches, and on False the parameters
    ''' are left as they were. Queries go through chlHandler.DatabaseObject, because no connection
    ''' bundle is passed in.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            ' For code or name searches, the derived table lets the WHERE clause use the merged
            ' [Code] and [Name] aliases, which SQL does not allow in the WHERE of the same SELECT.
            ' TOP 2 is enough to tell one match from several.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL += " SELECT TOP 2 * FROM ("
            End If

            sSQL += " SELECT "
            sSQL += "  [Branch].[ID], "
            sSQL += chlHandler.GenerateMLFieldStatement("Code", "Branch", "Branch_ML")
            sSQL += chlHandler.GenerateMLFieldStatement("Name", "Branch", "Branch_ML")
            sSQL = sSQL.Substring(0, sSQL.Length - 4) ' remove the last comma
            sSQL += " FROM [Branch] "
            sSQL += " LEFT JOIN [Branch_ML] "
            sSQL += " ON ([Branch_ML].[BranchID] = [Branch].[ID]"
            ' The language filter is in the ON clause, so a branch with no translation for this
            ' language still appears with its base text.
            sSQL += " AND [Branch_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & ") " & vbNewLine

            Dim dstData As DataSet

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL += " WHERE [Branch].[ID] = " & lID
            Else
                sSQL += " ) As [Branch] "
                sSQL += " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL += " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL += " [Name] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            dstData = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstData)
                Case -1	' error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, vbCritical)
                    Return False
                Case 1	' is empty
                    Return False
                Case 0
                    ' For example, if two branches share the name "North", two rows come back and
                    ' the lookup fails instead of picking one of them.
                    If dstData.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' These assignments do not use ToString, so a DBNull Code or Name throws;
                        ' the exception is caught below and the method returns False.
                        sCode = dstData.Tables(0).Rows(0)("Code")
                        sDescription = dstData.Tables(0).Rows(0)("Name")
                        lID = dstData.Tables(0).Rows(0)("ID")
                        Return True
                    End If

            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function

#End Region


#End Region

End Class
