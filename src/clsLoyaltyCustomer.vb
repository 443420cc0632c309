' Maps the LoyaltyCustomer table to cls_LoyaltyCustomer objects and back. SQL builders produce
' SELECT, INSERT, UPDATE and DELETE text by string concatenation. Read methods send a SELECT to
' the connector's GetDataSet and turn the first table's rows into objects through
' Populate_LoyaltyCustomerList. Write methods run a built statement inside a transaction on the
' dbcConnector carried by typConnection: begin, execute, commit, and roll back and report on
' failure. Caught exceptions go to chlHandler.Err_Handler instead of propagating, so callers must
' check for an empty list, a blank object, an empty string or False.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Every member is Shared except GetDetails, which implements AdvancedTextBox.iGetDetails and uses
''' the handler's DatabaseObject instead of a clsConnectionVars bundle.
''' </summary>
Public Class clsLoyaltyCustomer
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Builds one object per row of Tables(0), reading columns by the names GetSQL_LoyaltyCustomer
    ''' selects. A connector error is reported and an empty dataset is not, and both give an empty
    ''' list. If a cell fails to convert, the Catch reports it, and the rows added before that row
    ''' are still returned.
    ''' </summary>
    Public Shared Function Populate_LoyaltyCustomerList(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As List(Of cls_LoyaltyCustomer)
        Dim lstReturn As New List(Of cls_LoyaltyCustomer)
        Try
            ' DatasetIsEmpty returns a three-state result, so an empty dataset (True) is kept
            ' apart from a failed query (Error).
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    For Each rowData As DataRow In dtsDataset.Tables(0).Rows
                        Dim typNew As New cls_LoyaltyCustomer
                        typNew.ID = rowData("ID")
                        typNew.Code = rowData("Code").ToString
                        typNew.FirstName = rowData("FirstName").ToString
                        typNew.Surname = rowData("Surname").ToString
                        typNew.AddressID = rowData("AddressID")
                        typNew.Points = rowData("Points")
                        typNew.PreferredStaffID = rowData("PreferredStaffID")
                        ' The three flag columns are cast to YesNoType, so they must hold values
                        ' that the enum accepts.
                        typNew.TaxExempt = CType(rowData("TaxExempt"), YesNoType)
                        typNew.Business = CType(rowData("Business"), YesNoType)
                        typNew.Notes = rowData("Notes").ToString
                        typNew.DebtorID = rowData("DebtorID")
                        typNew.Active = CType(rowData("Active"), YesNoType)
                        ' Only the two date columns are guarded against DBNull. When null they
                        ' keep the default Date value, while the other columns are assigned
                        ' directly.
                        If IsDBNull(rowData("DateCreated")) = False Then typNew.DateCreated = rowData("DateCreated")
                        typNew.CreatedByID = rowData("CreatedByID")
                        If IsDBNull(rowData("LastUpdated")) = False Then typNew.LastUpdated = rowData("LastUpdated")
                        typNew.UpdatedByID = rowData("UpdatedByID")
                        lstReturn.Add(typNew)
                    Next
                Case Else
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return lstReturn
    End Function

    ''' <summary>
    ''' The text in sAdditionalSQL is appended after a space into the same batch, so it commits or
    ''' rolls back together with the customer update.
    ''' </summary>
    Public Shared Function UpdateLoyaltyCustomer(typLoyaltyCustomer As cls_LoyaltyCustomer, typConnection As clsConnectionVars, sAdditionalSQL As String) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_LoyaltyCustomer(typLoyaltyCustomer, typConnection)

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL & " " & sAdditionalSQL)
            ' Commit is tried only after the statement succeeds, and its result becomes the return
            ' value, so a failed commit also returns False.
            If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction()

            ' This branch covers a failure in either the execute or the commit step: roll back
            ' first, then report the connector's stored exception.
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            ' An exception thrown between BeginTransaction and commit still rolls back, so the
            ' connector is not left with an open transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Same sequence as the overload above, but the update statement runs alone.
    ''' </summary>
    Public Shared Function UpdateLoyaltyCustomer(typLoyaltyCustomer As cls_LoyaltyCustomer, typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_LoyaltyCustomer(typLoyaltyCustomer, typConnection)

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction()

            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Inserts through the same begin, execute, commit and rollback sequence as the update methods.
    ''' </summary>
    Public Shared Function InsertLoyaltyCustomer(typLoyaltyCustomer As cls_LoyaltyCustomer, typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_LoyaltyCustomer(typLoyaltyCustomer, typConnection)

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction()

            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' Only the insert path clears the connector's stored error after reporting it. The
                ' update overloads leave it set.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns an empty string, after reporting, when Code is empty. In VB a Nothing string also
    ''' equals "", so an unset Code is rejected too. ID, LastUpdated and UpdatedByID are not in the
    ''' column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_LoyaltyCustomer(typLoyaltyCustomer As cls_LoyaltyCustomer, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typLoyaltyCustomer
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", vbCritical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [LoyaltyCustomer] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [FirstName] "
                sSQL += ", [Surname] "
                sSQL += ", [AddressID] "
                sSQL += ", [Points] "
                sSQL += ", [PreferredStaffID] "
                sSQL += ", [TaxExempt] "
                sSQL += ", [Business] "
                sSQL += ", [Notes] "
                sSQL += ", [DebtorID] "
                sSQL += ", [Active] "
                sSQL += ", [DateCreated] "
                sSQL += ", [CreatedByID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' The values must follow the same order as the column list above. Text fields go
                ' through Str2SQL, and numeric fields are concatenated as their plain text.
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.FirstName)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Surname)
                sSQL += ", " & .AddressID
                sSQL += ", " & .Points
                sSQL += ", " & .PreferredStaffID
                sSQL += ", " & .TaxExempt
                sSQL += ", " & .Business
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & .DebtorID
                sSQL += ", " & CInt(.Active)
                ' DateCreated comes from the database server clock, and CreatedByID comes from the
                ' handler's current UserID.
                sSQL += ", GETDATE() "
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On an exception, the returned text becomes a call to LogCriticalError with this
            ' method's name, so a caller that executes it runs that procedure instead of a
            ' half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites every editable column, Code included, and stamps LastUpdated and UpdatedByID.
    ''' DateCreated and CreatedByID are never changed. It has the same empty-Code rejection as the
    ''' insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_LoyaltyCustomer(typLoyaltyCustomer As cls_LoyaltyCustomer, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typLoyaltyCustomer
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", vbCritical)
                    Return sSQL
                End If

                sSQL = " UPDATE [LoyaltyCustomer] "
                sSQL += " SET "
                sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [FirstName] = " & typConnection.dbcConnector.Str2SQL(.FirstName)
                sSQL += ", [Surname] = " & typConnection.dbcConnector.Str2SQL(.Surname)
                sSQL += ", [AddressID] = " & .AddressID
                sSQL += ", [Points] = " & .Points
                sSQL += ", [PreferredStaffID] = " & .PreferredStaffID
                sSQL += ", [TaxExempt] = " & .TaxExempt
                sSQL += ", [Business] = " & .Business
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", [DebtorID] = " & .DebtorID
                sSQL += ", [Active] = " & CInt(.Active)
                sSQL += ", [LastUpdated] = GETDATE() "
                sSQL += ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' The row is chosen by the object's ID alone. For example, ID 42 ends the text
                ' with " WHERE  [ID]  = 42".
                sSQL += CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes by ID only, with no Code check and no transaction of its own. The caller decides how
    ''' to execute the text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_LoyaltyCustomer(typLoyaltyCustomer As cls_LoyaltyCustomer, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [LoyaltyCustomer] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typLoyaltyCustomer.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must carry its own keyword, for
    ''' example " WHERE [ID] = 5" or an ORDER BY. An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_LoyaltyCustomer(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Code] "
            sSQL += ", [FirstName] "
            sSQL += ", [Surname] "
            sSQL += ", [AddressID] "
            sSQL += ", [Points] "
            sSQL += ", [PreferredStaffID] "
            sSQL += ", [TaxExempt] "
            sSQL += ", [Business] "
            sSQL += ", [Notes] "
            sSQL += ", [DebtorID] "
            sSQL += ", [Active] "
            sSQL += ", [DateCreated] "
            sSQL += ", [CreatedByID] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [UpdatedByID] "
            sSQL += " FROM [LoyaltyCustomer] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID into a WHERE clause, so 17 becomes " WHERE [ID] = 17", and delegates to the
    ''' string overload. That overload supplies the blank-object result when nothing matches.
    ''' </summary>
    Public Shared Function GetLoyaltyCustomer(lLoyaltyCustomerID As Long, typConnection As clsConnectionVars) As cls_LoyaltyCustomer
        Dim typReturn As New cls_LoyaltyCustomer
        Try
            typReturn = GetLoyaltyCustomer(" WHERE [ID] = " & lLoyaltyCustomerID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Full load of a single customer: base row, then its address and its LoyaltyCustomerCard,
    ''' which is looked up by LoyaltyCustomerID. No match returns a new object with ID 0. An
    ''' exception before typReturn is assigned returns Nothing.
    ''' </summary>
    Public Shared Function GetLoyaltyCustomer(sSearchClause As String, typConnection As clsConnectionVars) As DBStructure.cls_LoyaltyCustomer
        Dim typReturn As cls_LoyaltyCustomer
        Dim lstLoyaltyCustomer As New List(Of cls_LoyaltyCustomer)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_LoyaltyCustomer(typConnection, sSearchClause)
            lstLoyaltyCustomer = Populate_LoyaltyCustomerList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            ' When the clause matches several rows, only the first is kept and enriched. Which row
            ' is first depends on any ORDER BY in sSearchClause.
            If lstLoyaltyCustomer.Count > 0 Then
                clsAddress.GetAddress(typConnection, lstLoyaltyCustomer(0).AddressID, lstLoyaltyCustomer(0).Address)
                lstLoyaltyCustomer(0).LoyaltyCustomerCard = clsLoyaltyCustomerCard.GetLoyaltyCustomerCard(" WHERE LoyaltyCustomerID = " & lstLoyaltyCustomer(0).ID, typConnection)
                typReturn = lstLoyaltyCustomer(0)
            Else
                typReturn = New cls_LoyaltyCustomer
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Returns every matching row, but unlike GetLoyaltyCustomer it does not load Address or
    ''' LoyaltyCustomerCard.
    ''' </summary>
    Public Shared Function GetLoyaltyCustomerList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of DBStructure.cls_LoyaltyCustomer)
        Dim lstReturn As New List(Of cls_LoyaltyCustomer)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_LoyaltyCustomer(typConnection, sSearchClause)
            lstReturn = Populate_LoyaltyCustomerList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return lstReturn
    End Function

    ''' <summary>
    ''' Resolves a lookup to exactly one customer. On success it fills lID, sCode and sDescription
    ''' (Surname) through ByRef and returns True. No match, several matches, empty input or an error
    ''' returns False and leaves the outputs as passed in.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            ' A Code search with no code returns before any query runs.
            If eSearch = AdvancedTextBox.eSearchField.Code And sCode = "" Then
                Return False
            End If

            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' Non-ID searches wrap the inner query in a derived table and take TOP 2. Two rows
                ' are enough to tell a unique match from an ambiguous one.
                sSQL += " SELECT TOP 2 * FROM ("
            End If

            sSQL += " SELECT "
            sSQL += "  [LoyaltyCustomer].[ID] "
            sSQL += ", [LoyaltyCustomer].[Code] "
            sSQL += ", [LoyaltyCustomer].[FirstName] "
            sSQL += ", [LoyaltyCustomer].[Surname] "
            sSQL += ", [DebtorID] "
            sSQL += " FROM [LoyaltyCustomer] "

            ' An ID search matches inactive customers as well, because the Active filter exists
            ' only in the non-ID branch.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL += " WHERE [LoyaltyCustomer].[ID] = " & lID
            Else
                If sCode = "" And sDescription = "" And sSearch1 = "" And sSearch2 = "" Then
                    Return False
                End If

                ' Closes the derived table of active customers. The outer WHERE that follows
                ' filters that table by the chosen search field.
                sSQL += " WHERE [LoyaltyCustomer].[Active] = " & 1 & " ) As [LoyaltyCustomer] "

                sSQL += " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL += " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        ' A Description search matches Surname exactly, not by prefix or pattern.
                        sSQL += " [Surname] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' sSearch1 is treated as a debtor ID when GetValue yields a value above zero. For
                ' example, "12" adds " AND ([DebtorID] = 12 OR [DebtorID] = 0)", which keeps
                ' customers tied to that debtor or to none.
                If gcmlFunction.GetValue(sSearch1, -1) > 0 Then
                    sSQL += " AND ([DebtorID] = " & CLng(gcmlFunction.GetValue(sSearch1, -1)) & " OR [DebtorID] = 0)"
                End If
            End If

            Dim dtsInfo As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsInfo)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the search was ambiguous, so False is returned without
                    ' touching the ByRef outputs.
                    If dtsInfo.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dtsInfo.Tables(0).Rows(0)("Code")
                    sDescription = dtsInfo.Tables(0).Rows(0)("Surname")
                    lID = dtsInfo.Tables(0).Rows(0)("ID")
                    Return True
            End Select
        Catch ex As Exception
            ' Exceptions here are reported with vbExclamation, not vbCritical, and fall through to
            ' return False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbExclamation)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True when another row already uses sCode. Pass the edited record's own ID as
    ''' lExceptID so that the record does not count against itself. The default of 0 excludes only a
    ''' row with ID 0. A query error returns False, the same result as no duplicate.
    ''' </summary>
    Public Shared Function IsExist_LoyaltyCustomer(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_LoyaltyCustomer(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsInfo As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsInfo)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Runs a single ExecSQL with no transaction. IDs of zero or less return False before any SQL
    ''' is built.
    ''' </summary>
    Public Shared Function SetActive(lLoyaltyCustomerID As Long, bActive As Boolean, typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = True
        Try
            Dim bytActive As Integer = 1
            If bActive = False Then bytActive = 0
            Dim sSQL As String = ""
            If lLoyaltyCustomerID <= 0 Then Return False
            sSQL = "UPDATE LoyaltyCustomer SET Active = " & bytActive
            sSQL += ", [LastUpdated] = GETDATE() "
            sSQL += ", [UpdatedByID] = " & typConnection.chlHandler.UserID
            ' "Active <> bytActive" makes the statement affect no row when the customer is already
            ' in the requested state, so LastUpdated and UpdatedByID stay unchanged in that case.
            sSQL += " WHERE ID = " & lLoyaltyCustomerID & " AND Active <> " & bytActive
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bResult
    End Function
End Class


''' <summary>
''' Row object for the LoyaltyCustomer table, marked for icsSync. Fields with Sync:=True take part
''' in synchronisation. The ID fields that refer to Debtor, Address and User rows name the
''' referenced class and table through DependantClass and GUIDLookupTable.
''' </summary>
<icsSync.cls_Sync.Table("LoyaltyCustomer", IsSync:=True, SyncType:="icsSync.cls_Sync")> Public Class cls_LoyaltyCustomer
    Inherits icsSync.cls_Sync
    ''' <summary>
    ''' ID is excluded from sync. It is set by Populate_LoyaltyCustomerList and used as the WHERE
    ''' key for update, delete and SetActive.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Code As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public FirstName As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public Surname As String = ""
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")> Public DebtorID As Long
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Address", GUIDLookup:=True, GUIDLookupTable:="Address")> Public AddressID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Points As Long
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public PreferredStaffID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public Active As DBConnector.YesNoType
    <icsSync.cls_Sync.Field(Sync:=True)> Public TaxExempt As DBConnector.YesNoType
    <icsSync.cls_Sync.Field(Sync:=True)> Public Business As DBConnector.YesNoType
    <icsSync.cls_Sync.Field(Sync:=True)> Public Notes As String = ""
    ''' <summary>
    ''' DateCreated and LastUpdated keep the default Date value when their columns are null.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public DateCreated As Date
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public CreatedByID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public UpdatedByID As Long

    ''' <summary>
    ''' Address and LoyaltyCustomerCard are excluded from sync. Only the single-record
    ''' GetLoyaltyCustomer path fills them.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public Address As New cls_Address
    <icsSync.cls_Sync.Field(Sync:=False)> Public LoyaltyCustomerCard As New cls_LoyaltyCustomerCard
    <icsSync.cls_Sync.Field(Sync:=False)> Public Telephone() As cls_Telephone
    <icsSync.cls_Sync.Field(Sync:=False)> Public EMail() As cls_Email
End Class
