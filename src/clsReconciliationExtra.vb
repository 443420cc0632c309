' Maps rows of the FMS_ReconciliationExtra table to and from cls_FMS_ReconciliationExtra objects
' by building SQL text and running it through the connector held in the clsConnectionVars
' argument. Reads by ID go to the search-clause overload, which builds a SELECT with
' GetSQL_FMS_ReconciliationExtra, fetches a DataSet and hands row 0 to
' Populate_FMS_ReconciliationExtra. Insert and Update call their GetSQL_ builders and then
' ExecSQL, and the insert copies the new identity back into the object. The delete and status
' builders only return SQL for the caller to run. Every method reports exceptions to
' chlHandler.Err_Handler and returns a default (False, an empty string or a new object) rather
' than throwing.
Imports CentralHandlerLibrary
Imports DBConnector
Public Class clsReconciliationExtra
#Region "Data Structure Helper Functions"
    ''' <summary>
    ''' Fills an object from row lRow of the first table. The object is created before the Try, so
    ''' the caller always gets a non-null result. It keeps its defaults when the dataset is empty or
    ''' the emptiness check fails, and it is only partly filled if an assignment throws midway.
    ''' </summary>
    Friend Shared Function Populate_FMS_ReconciliationExtra(ByVal dtsDataset As DataSet, _
        ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_ReconciliationExtra
        Dim typFMS_ReconciliationExtra As New cls_FMS_ReconciliationExtra
        'Takes a dataset.  If any errors occur, passes them to the error handler.
        Try
            ' DatasetIsEmpty returns a three-way value, so a failure during the check is kept
            ' apart from a genuinely empty result. Both cases leave the returned object untouched.
            Dim eDatasetState As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eDatasetState
                Case TrueFalseErrorType.Error
                    'Error Encountered
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'No records found.

                Case TrueFalseErrorType.False
                    'Records found. Assume success - return values anyway.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        'As long as there are Rows, there is data (if no values have been set, the values are equal to 0). 
                        ' Therefore return values.

                        typFMS_ReconciliationExtra.ID = .Item("ID")
                        typFMS_ReconciliationExtra.BankAccountID = .Item("BankAccountID")
                        typFMS_ReconciliationExtra.TypeID = .Item("TypeID")
                        ' TranDate is the only non-text column tested for DBNull here. A null date
                        ' leaves the property at the value the new object already holds.
                        If Not IsDBNull(.Item("TranDate")) Then typFMS_ReconciliationExtra.TranDate = .Item("TranDate")
                        typFMS_ReconciliationExtra.ReconciliatedFlag = .Item("ReconciliatedFlag")
                        typFMS_ReconciliationExtra.GLAccountID = .Item("GLAccountID")
                        typFMS_ReconciliationExtra.GLLocationID = .Item("GLLocationID")
                        typFMS_ReconciliationExtra.Amount = .Item("Amount")
                        typFMS_ReconciliationExtra.TaxAmount = .Item("TaxAmount")
                        typFMS_ReconciliationExtra.TaxRate = .Item("TaxRate")
                        ' ToString turns a DBNull text column into an empty string, so the text
                        ' properties never receive DBNull.
                        typFMS_ReconciliationExtra.Description = .Item("Description").ToString
                        typFMS_ReconciliationExtra.StatusID = .Item("StatusID")
                        typFMS_ReconciliationExtra.GLPeriodID = .Item("GLPeriodID")
                        typFMS_ReconciliationExtra.DocNumber = .Item("DocNumber").ToString
                        typFMS_ReconciliationExtra.RefCode = .Item("RefCode").ToString
                        typFMS_ReconciliationExtra.RefName = .Item("RefName").ToString
                        typFMS_ReconciliationExtra.ABN = .Item("ABN").ToString
                        typFMS_ReconciliationExtra.CompBranch = .Item("CompBranch").ToString
                        typFMS_ReconciliationExtra.BAS_CategoryID = .Item("BAS_CategoryID")
                        typFMS_ReconciliationExtra.BasGSTFreeAmount = .Item("BasGSTFreeAmount")
                        typFMS_ReconciliationExtra.BankReconciliationID = .Item("BankReconciliationID")
                    End With
            End Select
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        ' Returned even after an error, so the result alone does not tell a failed read from an
        ' empty one.
        Return typFMS_ReconciliationExtra
    End Function
#End Region

#Region "Database Functions"
    ''' <summary>
    ''' Builds the UPDATE with GetSQL_Update_FMS_ReconciliationExtra and runs it. It returns True
    ''' only when ExecSQL reports success. The row targeted is the one whose ID equals the object's
    ''' ID, so the object needs a key from an earlier insert or read.
    ''' </summary>
    Friend Shared Function UpdateFMS_ReconciliationExtra(ByVal typFMS_ReconciliationExtra As cls_FMS_ReconciliationExtra, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateFMS_ReconciliationExtra = False
        Try
            Dim sSQL As String = ""
            'Update record in Database
            sSQL = GetSQL_Update_FMS_ReconciliationExtra(typFMS_ReconciliationExtra, typConnection)
            ' On a False return, the connector's stored error exception is fetched and passed to
            ' the handler, and the function keeps its initial False.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdateFMS_ReconciliationExtra = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Runs the INSERT without the optional bank reconciliation override, so BankReconciliationID
    ''' comes from the object itself.
    ''' </summary>
    Friend Shared Function InsertFMS_ReconciliationExtra(ByVal typFMS_ReconciliationExtra As cls_FMS_ReconciliationExtra, ByVal typConnection As clsConnectionVars) As Boolean
        InsertFMS_ReconciliationExtra = False
        Try
            Dim sSQL As String = ""
            'Insert record into Database
            sSQL = GetSQL_Insert_FMS_ReconciliationExtra(typFMS_ReconciliationExtra, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                ' The connector's Identity is written into the object only after a successful
                ' execute. The caller then holds the key that a later Update uses in its WHERE
                ' clause.
                typFMS_ReconciliationExtra.ID = typConnection.dbcConnector.Identity
                InsertFMS_ReconciliationExtra = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "SQL Functions"
    ''' <summary>
    ''' Produces INSERT text for every column except ID, which is left to the database to assign.
    ''' The column list and the VALUES list are built in the same order, so adding or moving a
    ''' column means editing both in step. Text values pass through Str2SQL and the date through
    ''' Date2SQL, while numeric and flag values are joined in as their string form.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_FMS_ReconciliationExtra(ByVal typFMS_ReconciliationExtra As cls_FMS_ReconciliationExtra, ByVal typConnection As clsConnectionVars, Optional sSQL_BankRecID As String = "") As String
        GetSQL_Insert_FMS_ReconciliationExtra = ""
        Try
            With typFMS_ReconciliationExtra
                GetSQL_Insert_FMS_ReconciliationExtra = " INSERT INTO [FMS_ReconciliationExtra] "
                GetSQL_Insert_FMS_ReconciliationExtra += " ( "
                GetSQL_Insert_FMS_ReconciliationExtra += "  [BankAccountID] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [TypeID] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [TranDate] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [ReconciliatedFlag] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [GLAccountID] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [GLLocationID] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [Amount] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [TaxAmount] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [TaxRate] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [Description] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [StatusID] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [GLPeriodID] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [DocNumber] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [RefCode] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [RefName] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [ABN] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [CompBranch] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [BAS_CategoryID] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [BasGSTFreeAmount] "
                GetSQL_Insert_FMS_ReconciliationExtra += ", [BankReconciliationID] "
                GetSQL_Insert_FMS_ReconciliationExtra += " ) "
                GetSQL_Insert_FMS_ReconciliationExtra += " VALUES "
                GetSQL_Insert_FMS_ReconciliationExtra += " ( "
                GetSQL_Insert_FMS_ReconciliationExtra += "  " & .BankAccountID
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .TypeID
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & typConnection.dbcConnector.Date2SQL(.TranDate)
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .ReconciliatedFlag
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .GLAccountID
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .GLLocationID
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .Amount
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .TaxAmount
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .TaxRate
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .StatusID
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .GLPeriodID
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & typConnection.dbcConnector.Str2SQL(.DocNumber)
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & typConnection.dbcConnector.Str2SQL(.RefCode)
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & typConnection.dbcConnector.Str2SQL(.RefName)
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & typConnection.dbcConnector.Str2SQL(.ABN)
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .BAS_CategoryID
                GetSQL_Insert_FMS_ReconciliationExtra += ", " & .BasGSTFreeAmount
                ' A non-empty sSQL_BankRecID is appended as it stands, unquoted, in place of the
                ' object's BankReconciliationID. This lets a caller supply an SQL expression for
                ' that column: passing "@NewRecID" ends the values list with ", @NewRecID )". An
                ' empty string falls back to the property.
                If sSQL_BankRecID <> "" Then
                    GetSQL_Insert_FMS_ReconciliationExtra += ", " & sSQL_BankRecID
                Else
                    GetSQL_Insert_FMS_ReconciliationExtra += ", " & .BankReconciliationID
                End If

                GetSQL_Insert_FMS_ReconciliationExtra += " ) "
            End With
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Sets every column except ID from the object and limits the statement to the row whose ID
    ''' equals the object's ID. For ID 7 the text ends in " WHERE  [ID]  = 7".
    ''' </summary>
    Friend Shared Function GetSQL_Update_FMS_ReconciliationExtra(ByVal typFMS_ReconciliationExtra As cls_FMS_ReconciliationExtra, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_FMS_ReconciliationExtra = ""
        Try
            With typFMS_ReconciliationExtra
                GetSQL_Update_FMS_ReconciliationExtra = " UPDATE [FMS_ReconciliationExtra] "
                GetSQL_Update_FMS_ReconciliationExtra += " SET "
                GetSQL_Update_FMS_ReconciliationExtra += "  [BankAccountID] = " & .BankAccountID
                GetSQL_Update_FMS_ReconciliationExtra += ", [TypeID] = " & .TypeID
                GetSQL_Update_FMS_ReconciliationExtra += ", [TranDate] = " & typConnection.dbcConnector.Date2SQL(.TranDate)
                GetSQL_Update_FMS_ReconciliationExtra += ", [ReconciliatedFlag] = " & .ReconciliatedFlag
                GetSQL_Update_FMS_ReconciliationExtra += ", [GLAccountID] = " & .GLAccountID
                GetSQL_Update_FMS_ReconciliationExtra += ", [GLLocationID] = " & .GLLocationID
                GetSQL_Update_FMS_ReconciliationExtra += ", [Amount] = " & .Amount
                GetSQL_Update_FMS_ReconciliationExtra += ", [TaxAmount] = " & .TaxAmount
                GetSQL_Update_FMS_ReconciliationExtra += ", [TaxRate] = " & .TaxRate
                GetSQL_Update_FMS_ReconciliationExtra += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_FMS_ReconciliationExtra += ", [StatusID] = " & .StatusID
                GetSQL_Update_FMS_ReconciliationExtra += ", [GLPeriodID] = " & .GLPeriodID
                GetSQL_Update_FMS_ReconciliationExtra += ", [DocNumber] = " & typConnection.dbcConnector.Str2SQL(.DocNumber)
                GetSQL_Update_FMS_ReconciliationExtra += ", [RefCode] = " & typConnection.dbcConnector.Str2SQL(.RefCode)
                GetSQL_Update_FMS_ReconciliationExtra += ", [RefName] = " & typConnection.dbcConnector.Str2SQL(.RefName)
                GetSQL_Update_FMS_ReconciliationExtra += ", [ABN] = " & typConnection.dbcConnector.Str2SQL(.ABN)
                GetSQL_Update_FMS_ReconciliationExtra += ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                GetSQL_Update_FMS_ReconciliationExtra += ", [BAS_CategoryID] = " & .BAS_CategoryID
                GetSQL_Update_FMS_ReconciliationExtra += ", [BasGSTFreeAmount] = " & .BasGSTFreeAmount
                GetSQL_Update_FMS_ReconciliationExtra += ", [BankReconciliationID] = " & .BankReconciliationID
                GetSQL_Update_FMS_ReconciliationExtra += " WHERE "
                GetSQL_Update_FMS_ReconciliationExtra += " [ID] "
                GetSQL_Update_FMS_ReconciliationExtra += " = "
                ' The numeric ID is joined with &= rather than +=. With a String and a number, +
                ' can attempt numeric addition, whereas & always concatenates. The earlier lines
                ' are safe with += because ", " & value is already a string.
                GetSQL_Update_FMS_ReconciliationExtra &= .ID
            End With
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns a SELECT of all columns in a fixed order, followed by sCondition appended as it
    ''' stands after the FROM clause, which already ends in a space. The condition must be a
    ''' complete clause such as " WHERE [ID] = 5". The default empty string selects the whole table.
    ''' Populate reads columns by name, so the order matters only to code that reads by position.
    ''' </summary>
    Friend Shared Function GetSQL_FMS_ReconciliationExtra(ByVal typConnection As clsConnectionVars, _
                                         Optional ByVal sCondition As String = "") As String
        GetSQL_FMS_ReconciliationExtra = ""
        Try
            'Returns the select statement for this table with the fields in the correct order.
            GetSQL_FMS_ReconciliationExtra = " SELECT "
            GetSQL_FMS_ReconciliationExtra += "  [ID] "
            GetSQL_FMS_ReconciliationExtra += ", [BankAccountID] "
            GetSQL_FMS_ReconciliationExtra += ", [TypeID] "
            GetSQL_FMS_ReconciliationExtra += ", [TranDate] "
            GetSQL_FMS_ReconciliationExtra += ", [ReconciliatedFlag] "
            GetSQL_FMS_ReconciliationExtra += ", [GLAccountID] "
            GetSQL_FMS_ReconciliationExtra += ", [GLLocationID] "
            GetSQL_FMS_ReconciliationExtra += ", [Amount] "
            GetSQL_FMS_ReconciliationExtra += ", [TaxAmount] "
            GetSQL_FMS_ReconciliationExtra += ", [TaxRate] "
            GetSQL_FMS_ReconciliationExtra += ", [Description] "
            GetSQL_FMS_ReconciliationExtra += ", [StatusID] "
            GetSQL_FMS_ReconciliationExtra += ", [GLPeriodID] "
            GetSQL_FMS_ReconciliationExtra += ", [DocNumber] "
            GetSQL_FMS_ReconciliationExtra += ", [RefCode] "
            GetSQL_FMS_ReconciliationExtra += ", [RefName] "
            GetSQL_FMS_ReconciliationExtra += ", [ABN] "
            GetSQL_FMS_ReconciliationExtra += ", [CompBranch] "
            GetSQL_FMS_ReconciliationExtra += ", [BAS_CategoryID] "
            GetSQL_FMS_ReconciliationExtra += ", [BasGSTFreeAmount] "
            GetSQL_FMS_ReconciliationExtra += ", [BankReconciliationID] "
            GetSQL_FMS_ReconciliationExtra += " FROM [FMS_ReconciliationExtra] "
            GetSQL_FMS_ReconciliationExtra += sCondition
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds, but does not run, a DELETE that removes only the FMS_ReconciliationExtra rows linked
    ''' to one bank reconciliation. The link runs through FMS_BankReconciliation_Detail: a detail
    ''' row with a matching BankReconciliationID and the reconciliation-extra reference type points
    ''' at the extra row through ReferenceID. The detail rows themselves are not deleted. If they
    ''' are removed first, this join finds nothing to delete.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_FMS_ReconciliationExtra(lBankReconciliationID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_FMS_ReconciliationExtra = ""

        Try
            'Returns the SQL to delete the extra entries of a bank reconciliation
            clsBankRecVariables.Initialise(typConnection)

            ' Initialise runs before the text is built because the reference type ID used in the
            ' ON clause is read from clsBankRecVariables.
            GetSQL_Delete_FMS_ReconciliationExtra = "DELETE [RE] "
            GetSQL_Delete_FMS_ReconciliationExtra += " FROM "
            GetSQL_Delete_FMS_ReconciliationExtra += " FMS_BankReconciliation_Detail AS [BRD] "
            GetSQL_Delete_FMS_ReconciliationExtra += " INNER JOIN "
            GetSQL_Delete_FMS_ReconciliationExtra += " FMS_ReconciliationExtra AS [RE]"
            ' The appended vbCrLf only separates the ON part from the WHERE part and counts as
            ' whitespace in the statement.
            GetSQL_Delete_FMS_ReconciliationExtra += " ON ( BRD.ReferenceID = RE.ID AND BRD.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID & ") " & vbCrLf
            GetSQL_Delete_FMS_ReconciliationExtra += " WHERE BRD.BankReconciliationID = " & lBankReconciliationID

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Custom Functions"
    ''' <summary>
    ''' Returns SQL that sets StatusID on a single row without executing it, so the caller decides
    ''' when it runs and alongside which other statements. For ID 12 and status 3 the text is "
    ''' UPDATE FMS_ReconciliationExtra  SET StatusID = 3 WHERE ID = 12".
    ''' </summary>
    Public Shared Function GetSQL_UpdateStatus(lReconciliationExtraID As Long, lStatusID As Long, typConnection As clsConnectionVars) As String
        GetSQL_UpdateStatus = ""
        Try
            GetSQL_UpdateStatus = " UPDATE FMS_ReconciliationExtra "
            GetSQL_UpdateStatus += " SET StatusID = " & lStatusID
            GetSQL_UpdateStatus += " WHERE ID = " & lReconciliationExtraID
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function


#End Region

#Region "Get Data Functions"
    ''' <summary>
    ''' Looks up one row by primary key by delegating to the search-clause overload; a Long argument
    ''' selects this overload rather than the String one. If no row has that ID, the result is a
    ''' fresh object with default values, not Nothing.
    ''' </summary>
    Public Shared Function GetFMS_ReconciliationExtra(lFMS_ReconciliationExtraID As Long, typConnection As clsConnectionVars) As cls_FMS_ReconciliationExtra
        GetFMS_ReconciliationExtra = New cls_FMS_ReconciliationExtra
        Try
            ' For ID 42 the clause is " WHERE [ID] = 42", so the final statement ends in "FROM
            ' [FMS_ReconciliationExtra]  WHERE [ID] = 42".
            GetFMS_ReconciliationExtra = GetFMS_ReconciliationExtra(" WHERE [ID] = " & lFMS_ReconciliationExtraID, typConnection)
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the SELECT for any search clause but converts only row 0 of the result. When the clause
    ''' matches several rows the others are ignored, so code that needs every match would have to
    ''' read the DataSet itself.
    ''' </summary>
    Friend Shared Function GetFMS_ReconciliationExtra(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_ReconciliationExtra
        GetFMS_ReconciliationExtra = New cls_FMS_ReconciliationExtra
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_ReconciliationExtra(typConnection, sSearchClause)
            ' The DataSet goes straight to Populate, which performs the empty and error checks, so
            ' this method adds no row-count test of its own.
            GetFMS_ReconciliationExtra = Populate_FMS_ReconciliationExtra(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region
End Class
