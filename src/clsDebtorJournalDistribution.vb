' Moves debtor journal distribution lines between the database and cls_FMS_DebtorJournalDist
' objects, and builds the SQL text used for them. Loading starts in GetGLDistributions, which gets
' the query and its parameters from GetSQL_FMS_DebtorJournalDist and fetches a DataView.
' PopulateDistributions then turns the view's visible rows into the journal's JournalDistributions
' array through Populate_FMS_DebtorJournalDist. SaveJournalDistributions deletes every stored line
' of the journal and then inserts each array element again, so the array replaces what was stored.
' Errors go to typConnection.chlHandler and end in a default return value rather than being
' thrown.
Imports ICS_Constants
Imports ICS_Enums


Partial Public Class clsDebtorJournalDistribution
    ''' <summary>
    ''' Debtor default values, created by GetSQL_FMS_DebtorJournalDist the first time it builds a
    ''' home-currency exclusion. After that they are kept for the life of the process and reused for
    ''' every later call, whatever connection that call passes.
    ''' </summary>
    Private Shared _typDebtorDefaults As clsDefaultValueVar
  
    ''' <summary>
    ''' Fills one distribution object from row lRow (default 0) of the dataset's first table. On an
    ''' empty dataset the object keeps its initial values. If DatasetIsEmpty reports an error, or an
    ''' exception occurs (for example an lRow past the last row), the handler is called. The object
    ''' is still returned, filled only as far as the code got.
    ''' </summary>
    Public Shared Function Populate_FMS_DebtorJournalDist(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_DebtorJournalDist
        Dim typList As New cls_FMS_DebtorJournalDist
        
        Try
            Dim lResult As DBConnector.TrueFalseErrorType
            
            lResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If lResult <> DBConnector.TrueFalseErrorType.Error Then ' No error
                If lResult = DBConnector.TrueFalseErrorType.[False] Then ' Not empty dataset
                    
                    Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    
                    With typList
                        ' Description goes through ToString so that a DBNull becomes an empty
                        ' string. The other columns are assigned as stored.
                        .ID = dtrRow("ID")
                        .DebtorJournalID = dtrRow("DebtorJournalID")
                        .GL_AccountID = dtrRow("GL_AccountID")
                        .GL_LocationID = dtrRow("GL_LocationID")
                        .Description = dtrRow("Description").ToString
                        .Amount = dtrRow("Amount")
                        .ForeignAmount = dtrRow("ForeignAmount")
                        .CurrencyID = dtrRow("CurrencyID")
                    End With
                    
                    dtrRow = Nothing
                   
                End If ' Not empty dataset
                
            Else ' Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        
        Return typList
    End Function
    
    ''' <summary>
    ''' Returns False if the delete fails, if an insert fails or if an exception occurs. The loop
    ''' stops at the first failed insert, so later elements are not sent. An empty array runs no
    ''' inserts, and the result is then the delete's result.
    ''' </summary>
    Public Shared Function SaveJournalDistributions(ByVal typDebtorJournal As cls_FMS_DebtorJournal, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        
        Try
            Dim strSQL As String = ""
            
            ' Delete existing journal distributions from database
            strSQL = GetSQL_Delete_FMS_DebtorJournalDist(typDebtorJournal.ID, typConnection)
            ' The delete must come first. The insert lists no [ID] column, so saving the same
            ' journal twice without clearing would add its lines again beside the old ones.
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            
            If bResult = False Then
                SaveJournalDistributions = False
                Exit Function
            End If
            
            ' Insert new/updated journal distributions to the database
            Dim i As Integer
            For i = 0 To typDebtorJournal.JournalDistributions.Length - 1
                With typDebtorJournal
                    ' Each line is stamped with this journal's ID before its insert is built.
                    ' Lines that are new or that came from another journal are therefore stored
                    ' under this one.
                    .JournalDistributions(i).DebtorJournalID = .ID
                    strSQL = GetSQL_Insert_FMS_DebtorJournalDist(.JournalDistributions(i), typConnection) & vbNewLine
                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                End With
                If bResult = False Then
                    Exit For
                End If
            Next
            
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        SaveJournalDistributions = bResult
    End Function
    
    ''' <summary>
    ''' Builds an INSERT for one line with every column but ID. IDs are concatenated as plain
    ''' numbers, and Description is passed through Str2SQL. The amounts use the invariant culture,
    ''' so 1234.5 is written as 1234.5 even where the user's culture shows 1234,5. Written with the
    ''' comma, it would split into two SQL values.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_DebtorJournalDist(ByVal typFMS_DebtorJournalDist As cls_FMS_DebtorJournalDist, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        
        Try
            Dim typList As cls_FMS_DebtorJournalDist = typFMS_DebtorJournalDist
            
            strSQL = " INSERT INTO [FMS_DebtorJournalDist] "
            strSQL += " ( "
            strSQL += "  [DebtorJournalID] "
            strSQL += ", [GL_AccountID] "
            strSQL += ", [GL_LocationID] "
            strSQL += ", [Description] "
            strSQL += ", [Amount] "
            strSQL += ", [ForeignAmount] "
            strSQL += ", [CurrencyID] "
         
            strSQL += " ) "
            strSQL += " VALUES "
            strSQL += " ( "
            strSQL += "  " & typList.DebtorJournalID
            strSQL += ", " & typList.GL_AccountID
            strSQL += ", " & typList.GL_LocationID
            strSQL += ", " & typConnection.dbcConnector.Str2SQL(typList.Description)
            strSQL += ", " & typList.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", " & typList.ForeignAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", " & typList.CurrencyID
            strSQL += " ) "
            
            typList = Nothing
            
        Catch ex As Exception
            ' On an exception the text becomes a call to LogCriticalError naming this method. A
            ' caller that executes the result then runs that call instead of a half-built
            ' statement. The other builders in this file use the same pattern.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        
        Return strSQL
    End Function
    
    ''' <summary>
    ''' Rewrites every column of the row whose ID equals typList.ID, DebtorJournalID included, so an
    ''' update can move a line to another journal. Amounts are formatted as in the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_DebtorJournalDist(ByVal typFMS_DebtorJournalDist As cls_FMS_DebtorJournalDist, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        
        Try
            Dim typList As cls_FMS_DebtorJournalDist = typFMS_DebtorJournalDist
            
            strSQL = " UPDATE [FMS_DebtorJournalDist] "
            strSQL += " SET "
            strSQL += " [DebtorJournalID] = " & typList.DebtorJournalID
            strSQL += ", [GL_AccountID] = " & typList.GL_AccountID
            strSQL += ", [GL_LocationID] = " & typList.GL_LocationID
            strSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(typList.Description)
            strSQL += ", [Amount] = " & typList.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", [ForeignAmount] = " & typList.ForeignAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", [CurrencyID] = " & typList.CurrencyID
            strSQL += " WHERE "
            strSQL += " [ID] "
            strSQL += " = "
            strSQL &= typList.ID
            
            typList = Nothing
            
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        
        Return strSQL
    End Function
    
    ''' <summary>
    ''' Removes every line carrying the given journal ID. SaveJournalDistributions uses it to clear
    ''' a journal before reinserting its lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_DebtorJournalDist(ByVal lDebtorJournalID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        
        Try
            strSQL = " DELETE [FMS_DebtorJournalDist] "
            strSQL += " WHERE "
            strSQL += " [DebtorJournalID] = " & lDebtorJournalID
            
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        
        Return strSQL
    End Function
    
    ''' <summary>
    ''' Returns the CustomGroupID of the debtor the journal belongs to. It returns 0 when the
    ''' journal is not found, when the group is null or when an error occurs. Only the first
    ''' returned row is read.
    ''' </summary>
    Public Shared Function GetCustomerGroup(ByVal lDebtorJournalID As Long, ByVal typConnection As clsConnectionVars) As Long
        Dim lResult As Long = 0
        
        Try
            Dim strSQL As String = ""
            Dim dtsDataset As DataSet
            Dim lErr As DBConnector.TrueFalseErrorType

            strSQL += " SELECT CustomGroupID "
            strSQL += " FROM FMS_DebtorJournal "
            ' The LEFT JOIN keeps the journal row even with no matching debtor. CustomGroupID
            ' is then DBNull, and 0 is returned.
            strSQL += " LEFT JOIN Debtor ON Debtor.ID = FMS_DebtorJournal.DebtorID "
            strSQL += " WHERE FMS_DebtorJournal.ID = " & lDebtorJournalID

            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            lErr = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case lErr
                Case DBConnector.TrueFalseErrorType.Error ' Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.[False] ' Not empty dataset
                    If Not IsDBNull(dtsDataset.Tables(0).Rows(0)("CustomGroupID")) Then lResult = dtsDataset.Tables(0).Rows(0)("CustomGroupID")
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        
        Return lResult
    End Function
    
    ''' <summary>
    ''' Builds an empty view whose table has the grid's columns: the display text columns first,
    ''' then Amount and ForeignAmount, then the three ID columns. GetGLDistributions returns it when
    ''' its query fails, so callers still receive a view with a schema.
    ''' </summary>
    Public Shared Function GetDefaultGLDistribution(ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvDataView As New DataView(New DataTable("Table"))
        
        Try
            With dtvDataView.Table.Columns
                .Add("GL_Location", GetType(String))
                .Add("GL_AcctNo", GetType(String))
                .Add("GL_AcctName", GetType(String))
                .Add("Description", GetType(String))
                .Add("Amount", GetType(Decimal))
                .Add("ForeignAmount", GetType(Decimal))
                .Add("GL_LocationID", GetType(Long))
                .Add("GL_AccountID", GetType(Long))
                .Add("CurrencyID", GetType(Long))
            End With
            
            ' The table is placed in a DataSet because SetDefault takes a DataSet. The returned
            ' view still points at that same table.
            Dim dtsDataset As New DataSet
            dtsDataset.Tables.Add(dtvDataView.Table)
            
            gcmlFunction.SetDefault(dtsDataset, "\GridData_GLEntry.xml")
            
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        
        Return dtvDataView
    End Function
    
    ''' <summary>
    ''' Builds the list query of one journal's distribution lines, with the location code and the
    ''' account number and name for display. With bExcludeTradeDebtor set, the lines on the trade
    ''' debtors account (the foreign one and the rounding account for a foreign currency, else the
    ''' home one and, when the DEBTOR default TRADEDEBTOR_BY_CUSTGROUP is Yes, the customer group's)
    ''' are left out; the accounts come from the client's general ledger (gcsiClient). If a lookup
    ''' fails or gives an ID below 1, "" is returned instead of SQL. The values go into hshParameters.
    ''' </summary>
    Public Shared Function GetSQL_FMS_DebtorJournalDist(ByVal typDebtorJournal As cls_FMS_DebtorJournal, ByVal bExcludeTradeDebtor As Boolean, ByVal gcsiClient As Object, ByVal typConnection As clsConnectionVars, ByVal hshParameters As Hashtable) As String
        Dim strSQL As String = ""
        Dim lDebtorsGLLocationID As Long
        Dim lDebtorsGLAccountID As Long
        Dim lDebtorsGLLocationID_ByCustGroup As Long
        Dim lDebtorsGLAccountID_ByCustGroup As Long
        Dim lDebtorsGLLocationID_Rounding As Long
        Dim lDebtorsGLAccountID_Rounding As Long
        Try
            If bExcludeTradeDebtor Then
                ' The operating currency decides the branch. For example, with operating currency
                ' 1, a journal in currency 3 takes the foreign branch, while a journal in currency
                ' 1 or 0 takes the home branch.
                Dim lOperCurrencyID As Long = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID
                If typDebtorJournal.CurrencyID > 0 And typDebtorJournal.CurrencyID <> lOperCurrencyID Then
                    If Not gcsiClient.GeneralLedger.SetForeignTradeDebtors_GLAccountID_GLLocationID(typDebtorJournal.CurrencyID, lDebtorsGLAccountID, lDebtorsGLLocationID) Then
                        Return strSQL
                    End If
                    If Not gcsiClient.GeneralLedger.SetForeignCurrencyRounding_GLAccountID_GLLocationID(lDebtorsGLAccountID_Rounding, lDebtorsGLLocationID_Rounding) Then
                        Return strSQL
                    End If
                Else
                    If Not gcsiClient.GeneralLedger.SetTradeDebtors_GLAccountID_GLLocationID(lDebtorsGLAccountID, lDebtorsGLLocationID) Then
                        Return strSQL
                    End If
                End If
                ' These checks cover only the main trade pair. The rounding and customer-group
                ' pairs are not checked here; later they add a clause only when both of their IDs
                ' are above 0.
                If lDebtorsGLLocationID < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("TradeDebtorAccount_1", MsgBoxStyle.Exclamation)
                    Return strSQL
                End If
                If lDebtorsGLAccountID < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("TradeDebtorAccount_2", MsgBoxStyle.Exclamation)
                    Return strSQL
                End If
                ' The default is compared as a number against the ID of the Yes value, so Val
                ' turns a non-numeric default into 0. The result of SetTradeDebtors_ByCustGroup is
                ' not checked; the group pair only counts later if both IDs end above 0.
                If typDebtorJournal.CurrencyID < 1 Or typDebtorJournal.CurrencyID = lOperCurrencyID Then
                    If _typDebtorDefaults Is Nothing Then _typDebtorDefaults = New clsDefaultValueVar(typConnection, "DEBTOR")
                    If Val(_typDebtorDefaults.GetValue("TRADEDEBTOR_BY_CUSTGROUP", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                        gcsiClient.GeneralLedger.SetTradeDebtors_ByCustGroup(GetCustomerGroup(typDebtorJournal.ID, typConnection), lDebtorsGLAccountID_ByCustGroup, lDebtorsGLLocationID_ByCustGroup)
                    End If
                End If
            End If

            ' The select is wrapped in a derived table aliased like the base table, so the outer
            ' WHERE can name [DebtorJournalID], [GL_LocationID] and [GL_AccountID] without
            ' qualifiers. The LEFT JOINs keep lines whose location or account is missing. The
            ' language test sits in each ON clause, so a missing translation leaves the row in
            ' place rather than dropping it.
            strSQL = " SELECT * FROM ("
            strSQL &= " SELECT "
            strSQL &= "  [FMS_DebtorJournalDist].[ID] "
            strSQL &= ", [FMS_DebtorJournalDist].[DebtorJournalID] "
            strSQL &= ", [FMS_DebtorJournalDist].[GL_AccountID] "
            strSQL &= ", [FMS_DebtorJournalDist].[GL_LocationID] "
            strSQL &= ", [FMS_DebtorJournalDist].[Description] "
            strSQL &= ", [FMS_DebtorJournalDist].[Amount] "
            strSQL &= ", [FMS_DebtorJournalDist].[ForeignAmount] "
            strSQL &= ", [FMS_DebtorJournalDist].[CurrencyID] "
            strSQL &= ", [FMS_GL_Account].[GL_AccountNo] AS [GL_AcctNo] "
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "GL_AcctName")
            strSQL &= " FROM [FMS_DebtorJournalDist] "
            strSQL &= " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = [FMS_DebtorJournalDist].[GL_LocationID] "
            strSQL &= " LEFT JOIN [FMS_GL_Location_ML] ON [FMS_GL_Location_ML].[GL_LocationID] = [FMS_GL_Location].[ID] "
            strSQL &= " AND [FMS_GL_Location_ML].[LanguageID] = @LanguageID "
            strSQL &= " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [FMS_DebtorJournalDist].[GL_AccountID] "
            strSQL &= " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] "
            strSQL &= " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] "
            strSQL &= " AND [FMS_Account_ML].[LanguageID] = @LanguageID "
            strSQL &= " ) AS [FMS_DebtorJournalDist] "
            strSQL &= " WHERE [DebtorJournalID] = @DebtorJournalID " & vbNewLine
            ' The values are written into the caller's hashtable, so that same table must travel
            ' with the query text, as GetGLDistributions does. The early returns above leave it
            ' untouched.
            hshParameters("@LanguageID") = sysInfo.CurrentLanguageID
            hshParameters("@DebtorJournalID") = typDebtorJournal.ID

            If bExcludeTradeDebtor Then
                ' Each exclusion drops a line only when both its location and account match. For
                ' example, a trade pair of location 2 and account 40 drops a line at (2, 40) but
                ' keeps lines at (2, 41) and (3, 40).
                strSQL &= "   AND NOT ([GL_LocationID] = @TradeLocationID AND [GL_AccountID] = @TradeAccountID) " & vbNewLine
                hshParameters("@TradeLocationID") = lDebtorsGLLocationID
                hshParameters("@TradeAccountID") = lDebtorsGLAccountID
                If lDebtorsGLLocationID_ByCustGroup > 0 And lDebtorsGLAccountID_ByCustGroup > 0 Then
                    strSQL &= "   AND NOT ([GL_LocationID] = @GroupLocationID AND [GL_AccountID] = @GroupAccountID) " & vbNewLine
                    hshParameters("@GroupLocationID") = lDebtorsGLLocationID_ByCustGroup
                    hshParameters("@GroupAccountID") = lDebtorsGLAccountID_ByCustGroup
                End If
                If lDebtorsGLLocationID_Rounding > 0 And lDebtorsGLAccountID_Rounding > 0 Then
                    strSQL &= "   AND NOT ([GL_LocationID] = @RoundingLocationID AND [GL_AccountID] = @RoundingAccountID) " & vbNewLine
                    hshParameters("@RoundingLocationID") = lDebtorsGLLocationID_Rounding
                    hshParameters("@RoundingAccountID") = lDebtorsGLAccountID_Rounding
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the query with a fresh parameter table and fetches the rows as a view. If an
    ''' exception occurs, it reports the error and returns the empty view from
    ''' GetDefaultGLDistribution instead.
    ''' </summary>
    Public Shared Function GetGLDistributions(ByVal typDebtorJournal As cls_FMS_DebtorJournal, ByVal bExcludeTradeDebtor As Boolean, ByVal gcsiClient As Object, ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvDataView As DataView
        
        Try
            Dim strSQL As String = ""
            Dim hshParameters As New Hashtable
            
            strSQL = GetSQL_FMS_DebtorJournalDist(typDebtorJournal, bExcludeTradeDebtor, gcsiClient, typConnection, hshParameters)
            dtvDataView = typConnection.dbcConnector.GetDataView(strSQL, hshParameters)
            
            GetGLDistributions = dtvDataView
            
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            dtvDataView = GetDefaultGLDistribution(typConnection)
        End Try
        
        GetGLDistributions = dtvDataView
    End Function
    
    ''' <summary>
    ''' Resizes the journal's array to the view's row count and fills each slot from the matching
    ''' visible row. Because rows are read by column name, the view must carry ID, DebtorJournalID,
    ''' GL_AccountID, GL_LocationID, Description, Amount, ForeignAmount and CurrencyID. Each row's
    ''' call repeats the DatasetIsEmpty check on the copied table.
    ''' </summary>
    Public Shared Sub PopulateDistributions(ByVal typJournal As cls_FMS_DebtorJournal, ByVal dtvDataView As DataView, ByVal typConnection As clsConnectionVars)
        Try
           
            ' For an empty view, Count - 1 is -1, which gives a zero-length array. A following
            ' SaveJournalDistributions then only deletes the journal's lines.
            ReDim typJournal.JournalDistributions(dtvDataView.Count - 1)
            Dim dtsVisible As New DataSet
            dtsVisible.Tables.Add(dtvDataView.ToTable())
            Dim i As Integer
            For i = 0 To dtvDataView.Count - 1
                ' Rows are read by index from a copy of the view's visible rows. They therefore
                ' follow the view's sort and filter, and deleted rows are left out.
                Dim typFMS_DebtorJournalDist As cls_FMS_DebtorJournalDist = Populate_FMS_DebtorJournalDist(dtsVisible, typConnection, i)
                typJournal.JournalDistributions(i) = typFMS_DebtorJournalDist
            Next
            
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    
End Class
