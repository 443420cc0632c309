''' <summary>
''' Maps rows of the FMS_BankReconciliation table to cls_FMS_BankReconciliation objects, using
''' shared methods that build T-SQL text and pass it to the connection's dbcConnector. Reads build a
''' select with a GetSQL_ method, run it through GetDataSet and copy one row into a fresh object in
''' Populate_FMS_BankReconciliation. Writes build an insert or update with a GetSQL_ method and run
''' it through ExecSQL in the Insert and Update wrappers. Every method catches exceptions, passes
''' them to typConnection.chlHandler.Err_Handler and then returns its value so far: an empty or
''' partial string, False, or a default or partly filled object. Some builders return fragments that
''' end in a line break, such as DECLARE/SET prefixes and the status update, so they can be joined
''' with other statements in one batch.
''' </summary>
Public Class clsFMS_BankReconciliation
    ''' <summary>
    ''' Copies row lRow of the dataset's first table into a new object; lRow defaults to 0, the
    ''' first row. DatasetIsEmpty yields Error, False or True, and only False reads a row. On True
    ''' (no rows) no case matches, so the caller gets back an object with default values and no
    ''' error is reported.
    ''' </summary>
    Public Shared Function Populate_FMS_BankReconciliation(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_BankReconciliation
        Dim typFMS_BankReconciliation As New cls_FMS_BankReconciliation
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow is narrowed with CInt, so a value above Int32.MaxValue throws
                    ' OverflowException. An index past the last row also throws. Both land in the
                    ' Catch.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typFMS_BankReconciliation.ID = CLng(.Item("ID"))
                        ' ToString turns a DBNull text column into an empty string instead of
                        ' throwing.
                        typFMS_BankReconciliation.FolioNo = .Item("FolioNo").ToString
                        typFMS_BankReconciliation.ReconciliationNo = .Item("ReconciliationNo").ToString
                        typFMS_BankReconciliation.StatementNo = .Item("StatementNo").ToString

                        ' Only the four date columns are checked for DBNull. A NULL date leaves
                        ' that property at its default value.
                        If Not IsDBNull(.Item("StatementDate")) Then
                            typFMS_BankReconciliation.StatementDate = CDate(.Item("StatementDate"))
                        End If
                        ' Numeric and ID columns are converted directly, so a DBNull in any of
                        ' them throws. The Catch reports it, and the object is returned holding
                        ' only the fields assigned before that column.
                        typFMS_BankReconciliation.OpeningBalance = CDbl(.Item("OpeningBalance"))
                        typFMS_BankReconciliation.ClosingBalance = CDbl(.Item("ClosingBalance"))
                        typFMS_BankReconciliation.BankAccountID = CLng(.Item("BankAccountID"))

                        If Not IsDBNull(.Item("CreatedDate")) Then
                            typFMS_BankReconciliation.CreatedDate = CDate(.Item("CreatedDate"))
                        End If
                        typFMS_BankReconciliation.CreatedByUserID = CLng(.Item("CreatedByUserID"))

                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typFMS_BankReconciliation.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typFMS_BankReconciliation.LastUpdatedByUserID = CLng(.Item("LastUpdatedByUserID"))
                        typFMS_BankReconciliation.StatusID = CLng(.Item("StatusID"))

                        If Not IsDBNull(.Item("OpeningDate")) Then
                            typFMS_BankReconciliation.OpeningDate = CDate(.Item("OpeningDate"))
                        End If
                        typFMS_BankReconciliation.BankDeposits = CDbl(.Item("BankDeposits"))
                        typFMS_BankReconciliation.BankWithdrawals = CDbl(.Item("BankWithdrawals"))
                        typFMS_BankReconciliation.GLAccountID = CLng(.Item("GLAccountID"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_BankReconciliation
    End Function

    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_FMS_BankReconciliation and returns True only when
    ''' ExecSQL reports success. When ExecSQL returns False, the connector's stored exception is
    ''' reported, and either failure path leaves the result False.
    ''' </summary>
    Public Shared Function UpdateFMS_BankReconciliation(ByVal typFMS_BankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateFMS_BankReconciliation = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_BankReconciliation(typFMS_BankReconciliation, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                UpdateFMS_BankReconciliation = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the INSERT built by GetSQL_Insert_FMS_BankReconciliation, with the same True/False and
    ''' error-reporting rules as the update wrapper.
    ''' </summary>
    Public Shared Function InsertFMS_BankReconciliation(ByVal typFMS_BankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As clsConnectionVars) As Boolean
        InsertFMS_BankReconciliation = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_BankReconciliation(typFMS_BankReconciliation, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                InsertFMS_BankReconciliation = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_FMS_BankReconciliation(ByVal typFMS_BankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As clsConnectionVars) As String
        Dim sRecordset As String = ""
        Try
            With typFMS_BankReconciliation
                ' mandatory fields for insert
                Select Case ""
                    Case .StatementNo
                        typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, "[StatementNo] cannot be empty.", MsgBoxStyle.Critical)
                        Return sRecordset
                End Select
                sRecordset &= " DECLARE  @StatementNo  AS NVARCHAR(50) "
                ' The text from clsBankReconciliation.GetBankReconciliationNo is placed inside SET
                ' ... = ( ), so the server evaluates it as a SQL expression when the batch runs,
                ' not when this string is built.
                sRecordset &= " SET  @StatementNo  = (" & clsBankReconciliation.GetBankReconciliationNo(typConnection) & ") " & vbNewLine
                ' The sixteen column names below must stay in the same order as the sixteen
                ' entries after VALUES. Adding a column means adding its value at the matching
                ' position.
                sRecordset &= " INSERT INTO [FMS_BankReconciliation] "
                sRecordset &= " ( "
                sRecordset &= "  [FolioNo] "
                sRecordset &= ", [ReconciliationNo] "
                sRecordset &= ", [StatementNo] "
                sRecordset &= ", [StatementDate] "
                sRecordset &= ", [OpeningBalance] "
                sRecordset &= ", [ClosingBalance] "
                sRecordset &= ", [BankAccountID] "
                sRecordset &= ", [CreatedDate] "
                sRecordset &= ", [CreatedByUserID] "
                sRecordset &= ", [LastUpdated] "
                sRecordset &= ", [LastUpdatedByUserID] "
                sRecordset &= ", [StatusID] "
                sRecordset &= ", [OpeningDate] "
                sRecordset &= ", [BankDeposits] "
                sRecordset &= ", [BankWithdrawals] "
                sRecordset &= ", [GLAccountID] "
                sRecordset &= " ) "
                sRecordset &= " VALUES "
                sRecordset &= " ( "
                ' FolioNo is always inserted as an empty string. ReconciliationNo takes the
                ' @StatementNo variable declared above, while the StatementNo column receives the
                ' object's own StatementNo.
                sRecordset &= "  ''"
                sRecordset &= ",  @StatementNo "
                sRecordset &= ", " & typConnection.dbcConnector.Str2SQL(.StatementNo)
                sRecordset &= ", " & typConnection.dbcConnector.Date2SQL(.StatementDate)
                ' InvariantCulture keeps '.' as the decimal separator. For example, 1234.5 becomes
                ' "1234.5", whereas a comma culture would give "1234,5", which SQL would read as
                ' two values, throwing off the column count.
                sRecordset &= ", " & .OpeningBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sRecordset &= ", " & .ClosingBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sRecordset &= ", " & CStr(.BankAccountID)
                ' CreatedDate and LastUpdated both take the server clock through getdate(), and
                ' both user columns take chlHandler.UserID. The object's own CreatedDate,
                ' CreatedByUserID, LastUpdated and LastUpdatedByUserID values are not used.
                sRecordset &= ", getdate() "
                sRecordset &= ", " & CStr(typConnection.chlHandler.UserID)
                sRecordset &= ", getdate() "
                sRecordset &= ", " & CStr(typConnection.chlHandler.UserID)
                sRecordset &= ", " & CStr(.StatusID)
                sRecordset &= ", " & typConnection.dbcConnector.Date2SQL(.OpeningDate)
                sRecordset &= ", " & .BankDeposits.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sRecordset &= ", " & .BankWithdrawals.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sRecordset &= ", " & CStr(.GLAccountID)
                sRecordset &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRecordset
    End Function

    ''' <summary>
    ''' Produces a DECLARE/SET prefix followed by an UPDATE of the row whose ID matches the object's
    ''' ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_BankReconciliation(ByVal typFMS_BankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As clsConnectionVars) As String
        Dim sRecordset As String = ""
        Try
            sRecordset &= " DECLARE  @BankReconciliationNo  AS NVARCHAR(50) " & vbNewLine
            sRecordset &= " SET  @BankReconciliationNo  = (" & clsBankReconciliation.GetBankReconciliationNo(typConnection) & ") " & vbNewLine
            With typFMS_BankReconciliation
                Select Case ""
                    Case .StatementNo
                        typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, "[StatementNo] cannot be empty.", MsgBoxStyle.Critical)
                        ' Returns "" rather than sRecordset, so the DECLARE/SET prefix already
                        ' built is discarded as well.
                        Return ""
                End Select
                sRecordset &= " UPDATE [FMS_BankReconciliation] "
                sRecordset &= " SET "
                ' FolioNo, ReconciliationNo, CreatedDate and CreatedByUserID are not in the SET
                ' list, so this update never changes them. LastUpdated and LastUpdatedByUserID are
                ' stamped from getdate() and chlHandler.UserID, as on insert.
                sRecordset &= "  [StatementNo] = " & typConnection.dbcConnector.Str2SQL(.StatementNo)
                sRecordset &= ", [StatementDate] = " & typConnection.dbcConnector.Date2SQL(.StatementDate)
                sRecordset &= ", [OpeningBalance] = " & .OpeningBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sRecordset &= ", [ClosingBalance] = " & .ClosingBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sRecordset &= ", [BankAccountID] = " & CStr(.BankAccountID)
                sRecordset &= ", [LastUpdated] = getdate() "
                sRecordset &= ", [LastUpdatedByUserID] = " & CStr(typConnection.chlHandler.UserID)
                sRecordset &= ", [StatusID] = " & CStr(.StatusID)
                sRecordset &= ", [OpeningDate] = " & typConnection.dbcConnector.Date2SQL(.OpeningDate)
                sRecordset &= ", [BankDeposits] = " & .BankDeposits.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sRecordset &= ", [BankWithdrawals] = " & .BankWithdrawals.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sRecordset &= ", [GLAccountID] = " & CStr(.GLAccountID)
                ' mandatory fields for update
                sRecordset &= " WHERE "
                sRecordset &= " [ID] "
                sRecordset &= " = "
                sRecordset &= CStr(.ID)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRecordset
    End Function

    ''' <summary>
    ''' Builds the same DELETE text as the Long overload, taking the ID from the object. T-SQL
    ''' accepts DELETE without FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_BankReconciliation(ByVal typFMS_BankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_BankReconciliation] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & CStr(typFMS_BankReconciliation.ID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' For callers holding only the ID. For example, 42 gives " DELETE [FMS_BankReconciliation]
    ''' WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_BankReconciliation(ByVal lBankReconciliationID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_BankReconciliation] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & CStr(lBankReconciliationID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the trailing space of the FROM clause, so it must
    ''' start with its own keyword, such as " WHERE [ID] = 7"; an empty condition selects every row.
    ''' Populate_FMS_BankReconciliation reads these columns by name, so renaming one here needs the
    ''' same change there.
    ''' </summary>
    Public Shared Function GetSQL_FMS_BankReconciliation(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sRecordset As String = ""
        Try
            sRecordset = " SELECT "
            sRecordset &= "  [ID] "
            sRecordset &= ", [FolioNo] "
            sRecordset &= ", [ReconciliationNo] "
            sRecordset &= ", [StatementNo] "
            sRecordset &= ", [StatementDate] "
            sRecordset &= ", [OpeningBalance] "
            sRecordset &= ", [ClosingBalance] "
            sRecordset &= ", [BankAccountID] "
            sRecordset &= ", [CreatedDate] "
            sRecordset &= ", [CreatedByUserID] "
            sRecordset &= ", [LastUpdated] "
            sRecordset &= ", [LastUpdatedByUserID] "
            sRecordset &= ", [StatusID] "
            sRecordset &= ", [OpeningDate] "
            sRecordset &= ", [BankDeposits] "
            sRecordset &= ", [BankWithdrawals] "
            sRecordset &= ", [GLAccountID] "
            sRecordset &= " FROM [FMS_BankReconciliation] "
            sRecordset &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRecordset
    End Function

    ''' <summary>
    ''' Selects the newest row by StatementDate for the account, counting only rows with an empty
    ''' FolioNo and a status other than clsBankRecVariables.BankRecStatusID_Cancelled. Under DESC,
    ''' SQL Server sorts NULL StatementDates last. When two rows share a StatementDate, which one
    ''' TOP 1 returns is unspecified.
    ''' </summary>
    Public Shared Function GetSQL_FMS_BankReconciliationLastestForAccount(lBankAccountID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= " SELECT TOP 1 * "
            sSQL &= " FROM FMS_BankReconciliation "
            ' lBankAccountID is a Long, so only a number can be concatenated into the SQL here.
            sSQL &= " WHERE BankAccountID = " & lBankAccountID
            sSQL &= " AND   FMS_BankReconciliation.FolioNo = '' "
            sSQL &= " AND   FMS_BankReconciliation.StatusID <> " & CStr(clsBankRecVariables.BankRecStatusID_Cancelled)
            sSQL &= " ORDER BY StatementDate DESC "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_FMS_BankReconciliation_StatementNo(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sRecordset As String = ""
        Try
            sRecordset &= " DECLARE  @BankReconciliationStatementNo  AS NVARCHAR(50) "
            sRecordset &= "   SET  @BankReconciliationStatementNo  = ("
            sRecordset &= " SELECT [StatementNo] "
            sRecordset &= " FROM [FMS_BankReconciliation] "
            sRecordset &= sCondition & " )" & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRecordset
    End Function
    Public Shared Function GetSQL_FMS_BankReconciliation_FolioNo(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sRecordset As String = ""
        Try
            sRecordset &= " DECLARE  @BankReconciliationFolioNo  AS NVARCHAR(50) "
            sRecordset &= " SET  @BankReconciliationFolioNo  = ("
            sRecordset &= " SELECT [FolioNo] "
            sRecordset &= " FROM [FMS_BankReconciliation] "
            sRecordset &= sCondition & " )" & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRecordset
    End Function

    ''' <summary>
    ''' Changes only StatusID for one ID; unlike the full update, it leaves LastUpdated and
    ''' LastUpdatedByUserID untouched. The trailing line break lets it be appended to other
    ''' statements in one batch.
    ''' </summary>
    Public Shared Function GetSQL_UpdateStatus(lBankReconcilationID As Long, lStatusID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= " UPDATE [FMS_BankReconciliation] "
            sSQL &= "   SET StatusID = " & CStr(lStatusID)
            sSQL &= " WHERE ID = " & CStr(lBankReconcilationID) & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the search-clause overload. For example, ID
    ''' 15 becomes " WHERE [ID] = 15".
    ''' </summary>
    Public Shared Function GetFMS_BankReconciliation(ByVal lFMS_BankReconciliationID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_BankReconciliation
        Dim typFMS_BankReconciliation As New cls_FMS_BankReconciliation
        Try
            typFMS_BankReconciliation = GetFMS_BankReconciliation(" WHERE [ID] = " & CStr(lFMS_BankReconciliationID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_BankReconciliation
    End Function

    ''' <summary>
    ''' Runs the select with the given clause and populates from row 0. If the clause matches
    ''' several rows, only the first row returned is used, and with no ORDER BY that order is up to
    ''' the server. If nothing matches, the caller gets a default object.
    ''' </summary>
    Public Shared Function GetFMS_BankReconciliation(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_BankReconciliation
        Dim typFMS_BankReconciliation As New cls_FMS_BankReconciliation
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_BankReconciliation(typConnection, sSearchClause)
            typFMS_BankReconciliation = Populate_FMS_BankReconciliation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_BankReconciliation
    End Function

    ''' <summary>
    ''' Runs the latest-for-account query. Because of TOP 1, row 0 is the newest matching statement;
    ''' an account with no qualifying row yields a default object.
    ''' </summary>
    Public Shared Function Get_FMS_BankReconciliationLastestForAccount(lBankAccountID As Long, typConnection As clsConnectionVars) As cls_FMS_BankReconciliation
        Dim typFMS_BankReconciliation As New cls_FMS_BankReconciliation
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_BankReconciliationLastestForAccount(lBankAccountID, typConnection)
            typFMS_BankReconciliation = Populate_FMS_BankReconciliation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_BankReconciliation
    End Function

End Class
