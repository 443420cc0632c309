' Reads, writes and queries the general-ledger distribution lines of a creditor journal, stored in
' FMS_CreditorJournalDist. Save calls go through SaveJournalDistributions, which runs the delete
' statement and then one insert statement per line. Reads go through GetGLDistributions, which
' runs the select statement and returns a DataView. PopulateDistributions then copies that view's
' rows into the journal's array via Populate_FMS_CreditorJournalDist. The select can leave out
' trade-creditor, creditor-group and rounding lines, looked up through the general ledger client.
' Every method catches exceptions, reports them to the connection's handler and still returns a
' value.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA_Enums
Imports System.Reflection
Public Class clsCreditorJournalDistribution
    ''' <summary>
    ''' Creditor default values, created from the first connection that needs them and then shared
    ''' by all later calls and connections.
    ''' </summary>
    Private Shared _typCreditorDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Returns a new object even when nothing could be read: on an empty dataset or a reported
    ''' error, all fields keep their defaults.
    ''' </summary>
    Friend Shared Function Populate_FMS_CreditorJournalDist(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorJournalDist
        Dim typFMS_CreditorJournalDist As New cls_FMS_CreditorJournalDist

        Try

            ' The True case (empty dataset) falls through deliberately, so the default object is
            ' returned without an error message.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' Reads row lRow of the first table only, so callers must pass a dataset whose
                    ' first table holds the rows. A DBNull in any cast column throws, and the
                    ' object is returned with only the fields set before that column.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typFMS_CreditorJournalDist.ID = CType(.Item("ID"), Long)
                        typFMS_CreditorJournalDist.CreditorJournalID = CType(.Item("CreditorJournalID"), Long)
                        typFMS_CreditorJournalDist.GL_AccountID = CType(.Item("GL_AccountID"), Long)
                        typFMS_CreditorJournalDist.GL_LocationID = CType(.Item("GL_LocationID"), Long)
                        ' ToString turns a DBNull description into an empty string instead of
                        ' throwing.
                        typFMS_CreditorJournalDist.Description = CType(.Item("Description").ToString, String)
                        typFMS_CreditorJournalDist.Amount = CType(.Item("Amount"), Double)
                        typFMS_CreditorJournalDist.ForeignAmount = CType(.Item("ForeignAmount"), Double)
                        typFMS_CreditorJournalDist.CurrencyID = CType(.Item("CurrencyID"), Long)
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_CreditorJournalDist
    End Function
    ''' <summary>
    ''' Replaces a journal's lines wholesale: it deletes every stored line for the journal ID, then
    ''' inserts each line in the array. Returns False if the delete fails, at the first failed
    ''' insert, or on an exception.
    ''' </summary>
    Friend Shared Function SaveJournalDistributions(ByVal typCreditorJournal As cls_FMS_CreditorJournal, ByVal typConnection As clsConnectionVars) As Boolean
        Dim lJournalCtr As Integer
        Dim strSQL As String = ""
        Dim bolOK As Boolean
        Try


            ' The delete must run before the inserts; otherwise the saved lines would be added
            ' next to the old ones instead of replacing them.
            strSQL = GetSQL_Delete_FMS_CreditorJournalDist(typCreditorJournal.ID, typConnection)
            bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not bolOK Then
                Return False
            End If

            ' With an empty array the loop does not run and the result is the delete's True. A
            ' Nothing array throws on Length and is reported, which makes the result False.
            For lJournalCtr = 0 To typCreditorJournal.JournalDistributions.Length - 1
                With typCreditorJournal
                    ' Stamps each line with the parent journal's ID before building its insert, so
                    ' a line copied from another journal is saved under this one.
                    .JournalDistributions(lJournalCtr).CreditorJournalID = .ID
                End With
                strSQL = GetSQL_Insert_FMS_CreditorJournalDist(typCreditorJournal.JournalDistributions(lJournalCtr), typConnection) & vbNewLine
                ' Each insert is executed separately. The loop stops at the first failure and
                ' leaves the later lines unsent.
                bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)

                If Not bolOK Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bolOK = False
        End Try
        Return bolOK
    End Function
    ''' <summary>
    ''' ID is not inserted, so the database must supply it. Number fields are concatenated directly
    ''' into the SQL.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_FMS_CreditorJournalDist(ByVal typFMS_CreditorJournalDist As cls_FMS_CreditorJournalDist, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_CreditorJournalDist
                strSQL = " INSERT INTO [FMS_CreditorJournalDist] "
                strSQL &= " ( "
                strSQL &= "  [CreditorJournalID] "
                strSQL &= ", [GL_AccountID] "
                strSQL &= ", [GL_LocationID] "
                strSQL &= ", [Description] "
                strSQL &= ", [Amount] "
                strSQL &= ", [ForeignAmount] "
                strSQL &= ", [CurrencyID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .CreditorJournalID
                strSQL &= ", " & .GL_AccountID
                strSQL &= ", " & .GL_LocationID
                ' Description is the only text value and is the only one passed through Str2SQL.
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' Invariant culture keeps the decimal point fixed regardless of the user's locale:
                ' 1234.5 is written as 1234.5, never 1234,5, which would split into two SQL
                ' values.
                strSQL &= ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .ForeignAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .CurrencyID
                strSQL &= " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Overwrites every column, including CreditorJournalID, of the single row whose ID matches the
    ''' object's ID.
    ''' </summary>
    Friend Shared Function GetSQL_Update_FMS_CreditorJournalDist(ByVal typFMS_CreditorJournalDist As cls_FMS_CreditorJournalDist, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_CreditorJournalDist
                strSQL = " UPDATE [FMS_CreditorJournalDist] "
                strSQL &= " SET "
                strSQL &= "  [CreditorJournalID] = " & .CreditorJournalID
                strSQL &= ", [GL_AccountID] = " & .GL_AccountID
                strSQL &= ", [GL_LocationID] = " & .GL_LocationID
                strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [ForeignAmount] = " & .ForeignAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [CurrencyID] = " & .CurrencyID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Deletes by CreditorJournalID, so it removes all lines of one journal, not a single line.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_FMS_CreditorJournalDist(ByVal lCreditorJournalID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try

            strSQL = " DELETE [FMS_CreditorJournalDist] "
            strSQL &= " WHERE "
            strSQL &= " [CreditorJournalID] = " & lCreditorJournalID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Builds the select for one journal's lines, with display names in the current language. When
    ''' bExcludeTradeCreditor is set, it first finds the accounts to leave out. If any lookup or
    ''' check fails, it returns an empty string instead of SQL.
    ''' </summary>
    Friend Shared Function GetSQL_FMS_CreditorJournalDist(ByVal lCreditorJournalID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bExcludeTradeCreditor As Boolean = False, Optional ByVal lCurrencyID As Long = -1) As String
        Dim strSQL As String = ""
        Dim lCreditorsGLLocationID As Long
        Dim lCreditorsGLAccountID As Long
        Dim lCreditorsGLLocationID_ByCredGroup As Long
        Dim lCreditorsGLAccountID_ByCredGroup As Long
        Dim lCreditorsGLLocationID_Rounding As Long
        Dim lCreditorsGLAccountID_Rounding As Long
        Try
            If bExcludeTradeCreditor Then
                ' VB's And does not short-circuit, so the company info is fetched even when
                ' lCurrencyID is the default -1. A positive currency other than the operating
                ' currency selects the foreign trade-creditor account and the rounding account.
                If lCurrencyID > 0 And Not lCurrencyID = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then
                    If Not gcsiClient.GeneralLedger.SetForeignTradeCreditor_GLAccountID_GLLocationID(lCurrencyID, lCreditorsGLAccountID, lCreditorsGLLocationID) Then
                        Return strSQL
                    End If
                    If Not gcsiClient.GeneralLedger.SetForeignCurrencyRounding_GLAccountID_GLLocationID(lCreditorsGLAccountID_Rounding, lCreditorsGLLocationID_Rounding) Then
                        Return strSQL
                    End If
                Else
                    ' Home-currency path: only the trade-creditor account is looked up, so the
                    ' rounding IDs stay 0 and that exclusion is never added.
                    If Not gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(lCreditorsGLAccountID, lCreditorsGLLocationID) Then
                        Return strSQL
                    End If
                End If
                ' The location is checked before the account, so when both are missing, only the
                ' location message appears.
                If lCreditorsGLLocationID < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_1", MsgBoxStyle.Exclamation)
                    Return strSQL
                Else
                    If lCreditorsGLAccountID < 1 Then
                        typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_2", MsgBoxStyle.Exclamation)
                        Return strSQL
                    Else
                        ' The creditor-group account is looked up whenever the home trade creditor
                        ' account is used: the default -1, 0 or the operating currency.
                        If lCurrencyID <= 0 Or lCurrencyID = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then
                            If _typCreditorDefaults Is Nothing Then _typCreditorDefaults = New clsDefaultValueVar(typConnection, "CREDITOR")
                            ' The creditor-group lookup runs only when the CREDITOR default
                            ' TRADECREDITOR_BY_CREDGROUP equals the ID of the Yes value.
                            If Val(_typCreditorDefaults.GetValue("TRADECREDITOR_BY_CREDGROUP", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                                Dim lCreditorGroupID As Long
                                ' GetCreditorGroup is given the journal ID; it returns 0 when no
                                ' group is found.
                                lCreditorGroupID = GetCreditorGroup(lCreditorJournalID, typConnection)
                                ' The result of this lookup is not checked. Unset IDs stay 0, and
                                ' the condition further down then leaves this exclusion out.
                                gcsiClient.GeneralLedger.SetTradeCreditors_ByCreditorGroup(lCreditorGroupID, lCreditorsGLAccountID_ByCredGroup, lCreditorsGLLocationID_ByCredGroup)
                            End If
                        End If
                    End If
                End If
            End If
            ' Wrapping the joined select in a derived table lets the WHERE clause use the plain
            ' column names without table prefixes.
            strSQL = " SELECT * FROM ("
            strSQL &= " SELECT "
            strSQL &= "  [FMS_CreditorJournalDist].[ID] "
            strSQL &= ", [FMS_CreditorJournalDist].[CreditorJournalID] "
            strSQL &= ", [FMS_CreditorJournalDist].[GL_AccountID] "
            strSQL &= ", [FMS_CreditorJournalDist].[GL_LocationID] "
            strSQL &= ", [FMS_CreditorJournalDist].[Description] "
            strSQL &= ", [FMS_CreditorJournalDist].[Amount] "
            strSQL &= ", [FMS_CreditorJournalDist].[ForeignAmount] "
            strSQL &= ", [FMS_CreditorJournalDist].[CurrencyID] "
            strSQL &= ", [FMS_GL_Account].[GL_AccountNo] AS [GL_AcctNo] "
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "GL_AcctName")
            strSQL &= " FROM [FMS_CreditorJournalDist] "
            ' LEFT JOINs keep a line even when its location, account or translation row is
            ' missing; the name columns are then NULL.
            strSQL &= " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = "
            strSQL &= " [FMS_CreditorJournalDist].[GL_LocationID] "
            strSQL &= " LEFT JOIN [FMS_GL_Location_ML] ON [FMS_GL_Location_ML].[GL_LocationID] = "
            strSQL &= " [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            strSQL &= " LEFT JOIN [FMS_GL_Account] ON [FMS_GL_Account].[ID] = [FMS_CreditorJournalDist].[GL_AccountID] "
            strSQL &= " LEFT JOIN [FMS_Account] ON [FMS_Account].[ID] = [FMS_GL_Account].[AccountID] "
            strSQL &= " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] "
            strSQL &= " AND [FMS_Account_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            strSQL &= " ) AS [FMS_CreditorJournalDist] "
            ' Example: journal 42 with trade creditor location 3 and account 17 gives WHERE
            ' [CreditorJournalID] = 42 AND NOT ([GL_LocationID] = 3 AND [GL_AccountID] = 17).
            strSQL &= " WHERE [CreditorJournalID] = " & lCreditorJournalID & vbNewLine

            If bExcludeTradeCreditor Then
                strSQL &= "   AND NOT ( " & vbNewLine
                strSQL &= "       [GL_LocationID] = " & lCreditorsGLLocationID & vbNewLine
                strSQL &= "   AND [GL_AccountID] = " & lCreditorsGLAccountID & vbNewLine
                strSQL &= "   ) " & vbNewLine
                ' Each extra exclusion is added only when both its IDs are positive.
                If lCreditorsGLLocationID_ByCredGroup > 0 And lCreditorsGLAccountID_ByCredGroup > 0 Then
                    strSQL &= "   AND NOT ( " & vbNewLine
                    strSQL &= "       [GL_LocationID] = " & lCreditorsGLLocationID_ByCredGroup & vbNewLine
                    strSQL &= "   AND [GL_AccountID] = " & lCreditorsGLAccountID_ByCredGroup & vbNewLine
                    strSQL &= "   ) " & vbNewLine
                End If

                If lCreditorsGLAccountID_Rounding > 0 And lCreditorsGLLocationID_Rounding > 0 Then
                    strSQL &= "   AND NOT ( "
                    strSQL &= "       [GL_LocationID] = " & lCreditorsGLLocationID_Rounding
                    strSQL &= "   AND [GL_AccountID] = " & lCreditorsGLAccountID_Rounding
                    strSQL &= "   ) " & vbNewLine
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Reads the creditor group of the journal's creditor. Returns 0 when there is no row or an
    ''' error occurs. A NULL group, such as when no creditor matches the left join, throws on the
    ''' cast; it is reported and 0 is returned.
    ''' </summary>
    Public Shared Function GetCreditorGroup(ByVal lCreditorInvoiceID As Long, ByVal typConnection As clsConnectionVars) As Long
        Dim lCreditorGroupID As Long = 0
        Try
            Dim strSQL As String = ""
            strSQL &= " SELECT CreditorGroupID "
            ' vbTab only separates the table name from the following JOIN text.
            strSQL &= " FROM FMS_CreditorJournal" & vbTab
            strSQL &= " LEFT JOIN Creditor ON Creditor.ID = FMS_CreditorJournal.CreditorID "
            strSQL &= " WHERE FMS_CreditorJournal.ID = " & lCreditorInvoiceID
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    lCreditorGroupID = CType(dtsDataset.Tables(0).Rows(0).Item("CreditorGroupID"), Long)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lCreditorGroupID
    End Function

    ''' <summary>
    ''' Returns an empty view whose column names match the select's display and key columns, so
    ''' grids can bind to it when the query fails.
    ''' </summary>
    Public Shared Function GetDefaultGLDistribution(ByVal typConnection As clsConnectionVars) As DataView
        Dim dstDataSet As DataSet
        Dim dtvDataView As New DataView(New DataTable("Table"))

        Try
            'Set dtvDataview Schema
            With dtvDataView.Table.Columns
                .Add("GL_Location", Type.GetType("System.String"))
                .Add("GL_AcctNo", Type.GetType("System.String"))
                .Add("GL_AcctName", Type.GetType("System.String"))
                .Add("Description", Type.GetType("System.String"))
                .Add("Amount", Type.GetType("System.Decimal"))
                .Add("ForeignAmount", Type.GetType("System.Decimal"))
                .Add("GL_LocationID", Type.GetType("System.Int64"))
                .Add("GL_AccountID", Type.GetType("System.Int64"))
                .Add("CurrencyID", Type.GetType("System.Int64"))
            End With
            dstDataSet = New DataSet
            ' The table is added to a DataSet because SetDefault takes a DataSet.
            dstDataSet.Tables.Add(dtvDataView.Table)
            gcmlFunction.SetDefault(dstDataSet, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvDataView
    End Function

    ''' <summary>
    ''' Returns the journal's lines as a DataView, with trade-creditor lines left out when
    ''' requested. On an exception it returns the empty default view, not Nothing.
    ''' </summary>
    Public Shared Function GetGLDistributions(ByVal lCreditorJournalID As Long, ByVal bExcludeTradeCreditor As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal lCurrencyID As Long = -1) As DataView
        Dim strSQL As String = ""
        Try

            strSQL = GetSQL_FMS_CreditorJournalDist(lCreditorJournalID, typConnection, bExcludeTradeCreditor, lCurrencyID)
            Return typConnection.dbcConnector.GetDataView(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return GetDefaultGLDistribution(typConnection)
        End Try
    End Function

    ''' <summary>
    ''' Fills the journal's distribution array from a view returned by GetGLDistributions.
    ''' </summary>
    Friend Shared Sub PopulateDistributions(ByVal typJournal As cls_FMS_CreditorJournal, ByVal dtvDataView As DataView, ByVal typConnection As clsConnectionVars)
        Try
            Dim lCtr As Integer
            Dim typJournalDistribution As cls_FMS_CreditorJournalDist

            ' With a count of 0 this creates an empty array, so the save loop later runs no
            ' inserts.
            ReDim typJournal.JournalDistributions(dtvDataView.Count - 1)
            For lCtr = 0 To dtvDataView.Count - 1

                ' Reads by row index from the first table of the view's DataSet, not through the
                ' view. Any sort or filter on the view is therefore ignored, and the view's table
                ' must be that first table.
                typJournalDistribution = Populate_FMS_CreditorJournalDist(dtvDataView.Table.DataSet, typConnection, lCtr)

                typJournal.JournalDistributions(lCtr) = typJournalDistribution
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
