' Reads, inserts and updates rows of the FMS_ChequeRegister table by building SQL text and mapping
' result rows into cls_ChequeRegister objects. A read goes from GetCheque to GetSQL_Cheque, then
' to the connector's GetDataSet, then to Populate_Cheque. A write pairs a GetSQL_ builder with
' either clsCommonFunctions.CompleteTransaction or the connector's BeginTransaction,
' ExecTransaction and CommitTransaction calls, and rolls back on errors. The GetSQL_ functions
' only return text, so a caller can combine several statements before running them. No method
' rethrows: failures go to the connection's chlHandler, and callers get a default object, False,
' or LogCriticalError text instead. GetDetails answers AdvancedTextBox lookups, and
' InitialiseAutoChequeDataView supplies an empty table layout.
#Region "Imports"
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports VB = Microsoft.VisualBasic
#End Region

''' <summary>
''' Every member except GetDetails is Shared and takes a clsConnectionVars, whose dbcConnector runs
''' SQL and whose chlHandler reports errors. GetDetails is an instance member reached through the
''' AdvancedTextBox.iGetDetails interface, and it uses the Handler passed to it instead.
''' </summary>
Public Class clsCheque
    Implements AdvancedTextBox.iGetDetails

#Region "Code"
    
#End Region

#Region "Data Definition"

    ''' <summary>
    ''' Looks up one cheque by key by turning the ID into a clause for the string overload. For
    ''' lChequeID 42 the clause is " WHERE [ID] = 42". When no row matches, the cls_ChequeRegister
    ''' created here comes back with its default field values, so a miss is not signalled by
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetCheque(ByVal lChequeID As Long, _
                                                    ByVal typConnection As clsConnectionVars) As DBStructure.cls_ChequeRegister
        Dim typCheque As New cls_ChequeRegister
        Try
            typCheque = GetCheque(" WHERE [ID] = " & lChequeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCheque
    End Function

    ''' <summary>
    ''' sSearchClause is appended verbatim after the FROM clause, which already ends in a space, so
    ''' the clause must itself start with WHERE or another clause keyword. Because GetSQL_Cheque
    ''' selects TOP 1, at most one row is mapped even when the clause matches several.
    ''' </summary>
    Public Shared Function GetCheque(ByVal sSearchClause As String, _
                                                    ByVal typConnection As clsConnectionVars) As DBStructure.cls_ChequeRegister

        Dim typCheque As New cls_ChequeRegister
        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""

            'Build the sql string
            sSQL = GetSQL_Cheque(sSearchClause, typConnection)

            'Fill the Dataset
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            With typConnection.dbcConnector
                ' DatasetIsEmpty gives a three-way answer. Error means the fetch failed, and the
                ' connector's last exception is reported. True means no rows. False means there is
                ' at least one row to map.
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                        'do nothing as no Cheque with matching condition has been found
                    Case TrueFalseErrorType.False
                        ' Populate_Cheque checks for emptiness again and maps row 0 of the first
                        ' table.
                        typCheque = clsCheque.Populate_Cheque(dtsDataset, typConnection)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCheque
    End Function

    ''' <summary>
    ''' Sends a single insert through CompleteTransaction and returns its result. On an exception
    ''' the connector's transaction is rolled back and False is returned, so callers need only test
    ''' the Boolean.
    ''' </summary>
    Public Shared Function InsertCheque(ByVal typCheque As cls_ChequeRegister, _
                                                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim bInsert As Boolean
        Try
            Dim sSQL As String
            sSQL = ""

            sSQL = clsCheque.GetSQL_Insert_Cheque(typCheque, typConnection) & VB.vbNewLine

            bInsert = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bInsert = False
        End Try
        Return bInsert
    End Function

    ''' <summary>
    ''' Follows the same pattern as InsertCheque, but uses the full-row UPDATE from
    ''' GetSQL_Update_Cheque.
    ''' </summary>
    Public Shared Function UpdateCheque(ByVal typCheque As cls_ChequeRegister, _
                                                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim bUpdate As Boolean
        Try
            Dim sSQL As String
            sSQL = ""
            sSQL = sSQL & clsCheque.GetSQL_Update_Cheque(typCheque, typConnection)
            bUpdate = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bUpdate = False
        End Try
        Return bUpdate
    End Function

    ''' <summary>
    ''' Inserts every cheque inside one connector transaction, so the rows are committed together or
    ''' not at all. With three cheques where the second ExecTransaction fails, the loop exits, the
    ''' third is never sent, the commit is skipped, and the rollback also undoes the first insert.
    ''' An empty array never enters the loop and leaves bInsert False, so it rolls back and reports
    ''' an error.
    ''' </summary>
    Public Shared Function InsertCheques(ByVal typCheques() As cls_ChequeRegister, _
                                                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim bInsert As Boolean
        Try
            Dim sSQL As String = ""
            Dim i As Integer

            With typConnection.dbcConnector
                .BeginTransaction()
                For i = 0 To typCheques.Length - 1
                    'Build the sql string
                    sSQL = clsCheque.GetSQL_Insert_Cheque(typCheques(i), typConnection)
                    bInsert = .ExecTransaction(sSQL)
                    If Not bInsert Then Exit For
                Next
                ' The commit runs only when every insert succeeded; a failed commit falls into the
                ' same rollback and error report below.
                If bInsert Then bInsert = .CommitTransaction()
                If Not bInsert Then
                    .RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End If
            End With

        Catch ex As Exception
            ' Covers exceptions thrown partway through the loop, after BeginTransaction has
            ' already run.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bInsert = False
        End Try
        Return bInsert
    End Function

    ''' <summary>
    ''' Maps one row of the first table into a new cls_ChequeRegister, with lRow choosing the row.
    ''' An lRow past the end throws inside the Try, so the error is reported and the default object
    ''' is returned.
    ''' </summary>
    Public Shared Function Populate_Cheque(ByVal dtsDataset As DataSet, _
                                                    ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As DBStructure.cls_ChequeRegister
        Dim typCheque As New cls_ChequeRegister
        Try
            Dim dtrRow As DataRow
            With typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                        'do nothing
                    Case TrueFalseErrorType.False

                        ' The column names read below must match those selected by GetSQL_Cheque.
                        dtrRow = dtsDataset.Tables(0).Rows(lRow)
                        typCheque.ID = dtrRow.Item("ID")
                        ' ToString turns a DBNull ChequeNo into an empty string rather than
                        ' failing.
                        typCheque.ChequeNo = dtrRow.Item("ChequeNo").ToString()
                        typCheque.BankAccountID = dtrRow.Item("BankAccountID")
                        typCheque.CreditorID = dtrRow.Item("CreditorID")
                        ' ChequeDate, WrittenTxnDate and CreatedDate are the only columns checked
                        ' for DBNull. When one is null, the field keeps whatever default
                        ' cls_ChequeRegister gives it. Every other column is assigned directly,
                        ' with no null check.
                        If Not IsDBNull(dtrRow.Item("ChequeDate")) Then
                            typCheque.ChequeDate = dtrRow.Item("ChequeDate")
                        End If
                        typCheque.StatusID = dtrRow.Item("StatusID")
                        typCheque.Amount = dtrRow.Item("Amount")
                        typCheque.StatusChangedBy = dtrRow.Item("StatusChangedBy")
                        typCheque.WrittenBy = dtrRow.Item("WrittenBy")
                        If Not IsDBNull(dtrRow.Item("WrittenTxnDate")) Then
                            typCheque.WrittenTxnDate = dtrRow.Item("WrittenTxnDate")
                        End If
                        If Not IsDBNull(dtrRow("CreatedDate")) Then
                            typCheque.CreatedDate = dtrRow("CreatedDate")
                        End If
                        typCheque.CreatedBy = dtrRow("CreatedBy")
                        typCheque.ChequeRunID = dtrRow("ChequeRunID")
                        typCheque.ChequeTypeID = dtrRow.Item("ChequeTypeID")
                        typCheque.PromptPaymentID = dtrRow.Item("PromptPaymentID")
                        typCheque.RemittanceNotPrint = dtrRow.Item("RemittanceNotPrint")
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCheque
    End Function

    ''' <summary>
    ''' Builds, but does not run, a full-row UPDATE keyed on .ID. ChequeNo goes through Str2SQL and
    ''' ChequeDate through Date2SQL, while the numeric fields are concatenated as bare literals.
    ''' WrittenTxnDate is set to the server's getdate() rather than the object's value. CreatedDate
    ''' and CreatedBy are left out, so the creation stamp is kept.
    ''' </summary>
    Public Shared Function GetSQL_Update_Cheque(ByVal typCheque As cls_ChequeRegister, _
                                                        ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typCheque

                sSQL = " UPDATE [FMS_ChequeRegister] " & VB.vbNewLine
                sSQL = sSQL & " SET " & VB.vbNewLine
                sSQL = sSQL & "  [ChequeNo] = " & typConnection.dbcConnector.Str2SQL(.ChequeNo) & VB.vbNewLine
                sSQL = sSQL & ", [BankAccountID] = " & .BankAccountID & VB.vbNewLine
                sSQL = sSQL & ", [CreditorID] = " & .CreditorID & VB.vbNewLine
                sSQL = sSQL & ", [ChequeDate] = " & typConnection.dbcConnector.Date2SQL(.ChequeDate) & VB.vbNewLine
                sSQL = sSQL & ", [StatusID] = " & .StatusID & VB.vbNewLine
                sSQL = sSQL & ", [Amount] = " & .Amount & VB.vbNewLine
                sSQL = sSQL & ", [StatusChangedBy] = " & .StatusChangedBy & VB.vbNewLine
                sSQL = sSQL & ", [WrittenBy] = " & .WrittenBy & VB.vbNewLine
                sSQL = sSQL & ", [WrittenTxnDate] = getdate() " & VB.vbNewLine
                sSQL = sSQL & ", [ChequeRunID] = " & .ChequeRunID
                sSQL = sSQL & ", [ChequeTypeID] = " & .ChequeTypeID
                sSQL = sSQL & ", [PromptPaymentID] = " & .PromptPaymentID
                sSQL = sSQL & ", [RemittanceNotPrint] = " & .RemittanceNotPrint
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            ' On failure the returned text becomes a call to the LogCriticalError procedure naming
            ' this method, so whatever executes the string records the failure instead of running
            ' a partial statement.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the INSERT text for one cheque. The column list and the VALUES list each hold fifteen
    ''' entries in the same order, so a column added to one must go at the same position in the
    ''' other. ID is in neither list. CreatedDate always comes from the server's getdate(), while
    ''' WrittenTxnDate, unlike in the full update, comes from the object through Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Cheque(ByVal typCheque As cls_ChequeRegister, _
                                                        ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typCheque
                sSQL = " INSERT INTO [FMS_ChequeRegister] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ChequeNo] "
                sSQL = sSQL & ", [BankAccountID] "
                sSQL = sSQL & ", [CreditorID] "
                sSQL = sSQL & ", [ChequeDate] "
                sSQL = sSQL & ", [StatusID] "
                sSQL = sSQL & ", [Amount] "
                sSQL = sSQL & ", [StatusChangedBy] "
                sSQL = sSQL & ", [WrittenBy] "
                sSQL = sSQL & ", [WrittenTxnDate] "
                sSQL = sSQL & ", [CreatedDate] "
                sSQL = sSQL & ", [CreatedBy] "
                sSQL = sSQL & ", [ChequeRunID] "
                sSQL = sSQL & ", [ChequeTypeID] "
                sSQL = sSQL & ", [PromptPaymentID] "
                sSQL = sSQL & ", [RemittanceNotPrint] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.ChequeNo)
                sSQL = sSQL & ", " & .BankAccountID
                sSQL = sSQL & ", " & .CreditorID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ChequeDate)
                sSQL = sSQL & ", " & .StatusID
                sSQL = sSQL & ", " & .Amount
                sSQL = sSQL & ", " & .StatusChangedBy
                sSQL = sSQL & ", " & .WrittenBy
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.WrittenTxnDate)
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .CreatedBy
                sSQL = sSQL & ", " & .ChequeRunID
                sSQL = sSQL & ", " & .ChequeTypeID
                sSQL = sSQL & ", " & .PromptPaymentID
                sSQL = sSQL & ", " & .RemittanceNotPrint
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT used by GetCheque. The sixteen columns listed are exactly those
    ''' Populate_Cheque reads by name, so dropping one here makes the mapping fail. TOP 1 caps the
    ''' result at one row.
    ''' </summary>
    Public Shared Function GetSQL_Cheque(ByVal sCondition As String, _
                                                ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            'Add the SELECT clause
            sSQL = sSQL & " SELECT TOP 1 "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ChequeNo] "
            sSQL = sSQL & ", [BankAccountID] "
            sSQL = sSQL & ", [CreditorID] "
            sSQL = sSQL & ", [ChequeDate] "
            sSQL = sSQL & ", [StatusID] "
            sSQL = sSQL & ", [Amount] "
            sSQL = sSQL & ", [StatusChangedBy] "
            sSQL = sSQL & ", [WrittenBy] "
            sSQL = sSQL & ", [WrittenTxnDate] "
            sSQL = sSQL & ", [CreatedDate] "
            sSQL = sSQL & ", [CreatedBy] "
            sSQL = sSQL & ", [ChequeRunID] "
            sSQL = sSQL & ", [ChequeTypeID] "
            sSQL = sSQL & ", [PromptPaymentID] "
            sSQL = sSQL & ", [RemittanceNotPrint] "

            'Add the FROM clause
            sSQL = sSQL & " FROM [FMS_ChequeRegister] "

            'Append the search condition
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns UPDATE text that rewrites status, creditor, cheque run, both dates, amount, prompt
    ''' payment and remittance flag for the cheque's ID. StatusChangedBy comes from the handler's
    ''' current UserID, not from the object. ChequeNo, BankAccountID, WrittenBy and ChequeTypeID are
    ''' not touched.
    ''' </summary>
    Public Shared Function GetSQL_UpdateChequeStatus(ByVal typCheque As cls_ChequeRegister, _
                                                                ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            'Set the update clause
            sSQL = "  UPDATE FMS_ChequeRegister "
            sSQL = sSQL & " SET StatusID = " & CStr(typCheque.StatusID)
            sSQL = sSQL & " , CreditorID = " & CStr(typCheque.CreditorID)
            sSQL = sSQL & " , StatusChangedBy = " & CStr(typConnection.chlHandler.UserID)
            sSQL = sSQL & " , ChequeRunID = " & CStr(typCheque.ChequeRunID)
            sSQL = sSQL & " , ChequeDate = " & typConnection.dbcConnector.Date2SQL(typCheque.ChequeDate)
            sSQL = sSQL & " , WrittenTxnDate = " & typConnection.dbcConnector.Date2SQL(typCheque.WrittenTxnDate)
            sSQL = sSQL & " , Amount = " & CStr(typCheque.Amount)
            sSQL = sSQL & " , PromptPaymentID = " & typCheque.PromptPaymentID
            sSQL = sSQL & ", RemittanceNotPrint = " & typCheque.RemittanceNotPrint
            sSQL = sSQL & " WHERE ID = " & CStr(typCheque.ID)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Returns UPDATE text built from separate values rather than a cls_ChequeRegister. The current
    ''' user is written to both StatusChangedBy and WrittenBy, and WrittenTxnDate takes the server
    ''' time. ChequeRunID, PromptPaymentID and RemittanceNotPrint keep their stored values.
    ''' </summary>
    Public Shared Function GetSQL_ReserveCheque(ByVal lChequeID As Long, ByVal lStatusID As Long, ByVal lCreditorID As Long, _
                                                ByVal dteChequeDate As Date, ByVal decAmount As Decimal, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            'Set the update clause
            sSQL = "  UPDATE FMS_ChequeRegister "
            sSQL = sSQL & " SET StatusID = " & lStatusID
            sSQL = sSQL & " , CreditorID = " & lCreditorID
            sSQL = sSQL & " , ChequeDate = " & typConnection.dbcConnector.Date2SQL(dteChequeDate)
            sSQL = sSQL & " , Amount = " & decAmount
            sSQL = sSQL & " , StatusChangedBy = " & typConnection.chlHandler.UserID
            sSQL = sSQL & " , WrittenBy = " & typConnection.chlHandler.UserID
            sSQL = sSQL & " , WrittenTxnDate = getdate() "
            sSQL = sSQL & " WHERE ID = " & lChequeID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region


    ' iGetDetails.GetDetails
    'PURPOSE: Returns the Cheque details from the database that match the search criteria
    'PARAMETERS: lID - returns the Cheque's unique ID, 'sCode' - returns the Cheque Number,
    '            sDescription (not used) sSearch1, sSearch2 (denotes the Bank Account ID and Status ID respectively
    '                                                        when called from the Cheque File),       
    '            sSearch(where applicable) sSearch1 is a string that specifies a search condition
    '            eSearch - specifies which field the search condition is to be applied to
    Private Function GetDetails(ByRef lID As Long, ByRef sCode As String, _
                                            ByRef sDescription As String, ByVal sSearch1 As String, _
                                            ByVal sSearch2 As String, _
                                            ByVal eSearch As AdvancedTextBox.eSearchField, _
                                            ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' Finds at most one cheque for the AdvancedTextBox control. The ByRef arguments carry the
        ' search value in and the found ID and number out, and they are written only when the
        ' lookup succeeds.
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            'Build the sql statement
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ChequeNo] "
            sSQL = sSQL & " FROM [FMS_ChequeRegister] as [Chq]" ' Note : Alias for Use in Parent File Multi-Currency Form
            'Append the where clause
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search uses only lID; sSearch1 and sSearch2 narrow only code and
                ' description searches.
                sSQL = sSQL & " WHERE [Chq].[ID] = " & lID
            Else
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL = sSQL & " [ChequeNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.description
                        ' A description search also compares against ChequeNo; only the argument
                        ' it reads differs.
                        sSQL = sSQL & " [ChequeNo] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                If sSearch1 <> "" Then
                    ' Each non-empty filter narrows the match with AND, and an empty string adds
                    ' nothing.
                    sSQL = sSQL & " AND BankAccountID = " & chlHandler.DatabaseObject.Str2SQL(sSearch1)
                End If
                If sSearch2 <> "" Then
                    sSQL = sSQL & " AND StatusID = " & chlHandler.DatabaseObject.Str2SQL(sSearch2)
                End If
            End If

            'Fill the Dataset 
            dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error 'an error occurred so the dataset's empty
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True 'the dataset's empty
                    Return False

                Case TrueFalseErrorType.False     'one row has been returned

                    ' When more than one row matches, for example two rows with ChequeNo 100 and
                    ' an empty sSearch1, the result counts as ambiguous. False is returned and the
                    ' ByRef arguments are left untouched.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = dtsDataset.Tables(0).Rows(0).Item("ChequeNo").ToString()
                        ' Both sCode and sDescription receive ChequeNo.
                        sDescription = dtsDataset.Tables(0).Rows(0).Item("ChequeNo").ToString()
                        lID = dtsDataset.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If

            End Select
        Catch ex As Exception        'an error has occurred so warn the user and exit
            ' Unexpected errors are reported with MsgBoxStyle.Exclamation rather than Critical,
            ' and the lookup returns no match.
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates an empty nine-column DataTable and returns a view over it for callers to fill; no
    ''' rows are added here. ChequeAmount is typed as String, and ChequeType and RemittanceNotPrint
    ''' as Integer, so values stored there must fit those types. If building fails, the DataView
    ''' created first is returned, and it has no table attached.
    ''' </summary>
    Public Shared Function InitialiseAutoChequeDataView(ByVal typConnection As clsConnectionVars) As DataView
        Dim dvList As New DataView
        Try
            Dim dtList As New DataTable

            With dtList
                .Columns.Add(New DataColumn("ChequeID", GetType(Long)))
                .Columns.Add(New DataColumn("ChequeNumber", GetType(String)))
                .Columns.Add(New DataColumn("CreditorCode", GetType(String)))
                .Columns.Add(New DataColumn("CreditorDesc", GetType(String)))
                .Columns.Add(New DataColumn("PaymentID", GetType(Long)))
                .Columns.Add(New DataColumn("PaymentNumber", GetType(String)))
                .Columns.Add(New DataColumn("ChequeAmount", GetType(String)))
                .Columns.Add(New DataColumn("ChequeType", GetType(Integer)))
                .Columns.Add(New DataColumn("RemittanceNotPrint", GetType(Integer)))

                dvList = New DataView(dtList)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dvList
    End Function

End Class
