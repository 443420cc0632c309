' Exports one financial journal to a CSV file in one of two layouts, chosen by a client
' preference. Export runs Initialise to load shared lookups, then passes the journal ID to either
' GreenTree.ExportJournal or GreatPlains.ExportJournal. Both first get a target path from
' GetExportFilePathAndName and stop when it returns an empty string. GreatPlains builds all the
' CSV text itself from a journal-detail query. GreenTree runs a stored SQL statement, checks that
' every row is mapped, drops helper columns whose names start with an underscore and writes the
' table through DataTable2CSV. Every method reports its errors through the connection's handler
' and returns False or an empty value instead of rethrowing.
Imports System.Collections.Generic
Imports System.IO
Imports ManageParameters
Imports DBConnector

Public Class clsJournalExport

#Region "Local Variable"
    ''' <summary>
    ''' Client preference lookup for the SALES_JOURNAL_EXPORT group. It stays Nothing until
    ''' Initialise succeeds, so Export must call Initialise before reading preferences.
    ''' </summary>
    Private Shared _typClientPref As clsDefaultValueVar
    ''' <summary>
    ''' True only when the PROMPT_SAVE_DIALOG default equals the Yes ID. It decides whether
    ''' GetExportFilePathAndName shows a save dialog or uses the computed path directly.
    ''' </summary>
    Private Shared _bPromptSave As Boolean = False

    ''' <summary>
    ''' ID of the GL_MAPPING_TYPE parameter that Export compares with the EXTERNAL_SYSTEM_TYPE
    ''' preference to pick the GreenTree layout.
    ''' </summary>
    Private Shared _lExternalSystemTypeID_GreenTree As Long = 0
    ''' <summary>
    ''' Set only after all lookups have loaded, so a failed first attempt is retried on the next
    ''' Export call.
    ''' </summary>
    Private Shared _bInitialised As Boolean = False

#End Region
    ''' <summary>
    ''' Loads the shared lookups into the static fields. If any step throws, _bInitialised stays
    ''' False, and the next call repeats the whole load.
    ''' </summary>
    Private Shared Sub Initialise(typConnection As clsConnectionVars)

        Try
            'Only need to run once, because these are only lookups.
            If _bInitialised = True Then Exit Sub

            _typClientPref = New clsDefaultValueVar(typConnection, "SALES_JOURNAL_EXPORT")

            ' Val turns the returned ID text into a number. Text that is not numeric gives 0.
            _lExternalSystemTypeID_GreenTree = Val(typConnection.prmParameters.GetParamID("GL_MAPPING_TYPE", SearchParam_Types.NumField1, "1", CType(6, SearchParam_SortByTypes)))
            ' Compares the stored preference with the Yes ID, not with display text, so the result
            ' holds however Yes is labelled.
            _bPromptSave = _typClientPref.GetValue_DefaultValue("PROMPT_SAVE_DIALOG") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)

            _bInitialised = True 'Put before Exception handling to prevent infinite error recursion.
        Catch ex As Exception
            ' The error is reported, not rethrown, so Export continues with whatever fields were
            ' already set.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the full target path, or "" when no export directory is configured, the user cancels
    ''' the dialog, or an error occurs. Both ExportJournal methods treat "" as a signal to stop
    ''' without writing.
    ''' </summary>
    Private Shared Function GetExportFilePathAndName(lJournalID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sPath As String = ""

        Try

            Dim sfdSaveFile As New SaveFileDialog()
            Dim sFileName As String = ""
            Dim sPrefix As String = ""
            Dim sSuffix As String = ""
            Dim sInitialDirectory As String = ""

            Dim typJournalHeader As New cls_FMS_JournalHeader
            ' PREFIX, SUFFIX and DEFAULT_EXPORT_PATH come from TextField1 of JOURNAL_EXPORT
            ' parameters looked up by code.
            sPrefix = typConnection.prmParameters.GetParamClass("JOURNAL_EXPORT", SearchParam_SortByTypes.Code, "PREFIX").TextField1
            sSuffix = typConnection.prmParameters.GetParamClass("JOURNAL_EXPORT", SearchParam_SortByTypes.Code, "SUFFIX").TextField1
            sInitialDirectory = typConnection.prmParameters.GetParamClass("JOURNAL_EXPORT", SearchParam_SortByTypes.Code, "DEFAULT_EXPORT_PATH").TextField1

            typJournalHeader = clsJournalHeader.GetFMS_JournalHeader(lJournalID, typConnection)

            ' Example: prefix "SJ", journal number 1042 and suffix "_A" give "SJ1042_A.csv".
            sFileName = sPrefix & typJournalHeader.JournalNo & sSuffix & ".csv"

            ' With no default directory, a warning is shown and sPath stays empty, so the calling
            ' export stops.
            If sInitialDirectory = "" Then
                typConnection.chlHandler.MLMsg_Handler("frmGLExport_2", MsgBoxStyle.Exclamation, New String() {sPath})
            Else
                ' The directory and file name are joined with no separator added, so the directory
                ' parameter must already end with one. For example, "C:\Exports\" gives
                ' "C:\Exports\SJ1042_A.csv".
                sPath = sInitialDirectory & sFileName

                ' Without the prompt, the computed path is used as is, and both export writers
                ' replace any existing file there.
                If _bPromptSave = True Then
                    ' The computed path is both the dialog's starting value and the variable that
                    ' receives the choice. A False result counts as a cancel and clears the path.
                    If (gcmlFunction.GetSaveAsFilename(sfdSaveFile, sPath, sPath, "CSV (Comma Delimited) (*.csv)|*.csv") = False) Then
                        sPath = ""
                    End If
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sPath
    End Function

    ''' <summary>
    ''' Chooses which Export function to call according to the Client Preference's External System Type selection.
    ''' </summary>
    Public Shared Function Export(lJournalID As Long, typConnection As clsConnectionVars) As Boolean
        ' Stays False when the chosen exporter fails or anything here throws.
        Dim bSuccess As Boolean = False

        Try

            ' Must run before the preference read below. After the first success it returns at
            ' once.
            Initialise(typConnection)

            ' The preference's default value is converted with Val and compared with the ID loaded
            ' in Initialise. Example: preference "17" with ID 17 selects GreenTree. Any other
            ' value goes to the GreatPlains branch.
            If Val(_typClientPref.GetValue("EXTERNAL_SYSTEM_TYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue).ToString) = _lExternalSystemTypeID_GreenTree Then
                bSuccess = GreenTree.ExportJournal(lJournalID, typConnection)

            Else 'External System is Great Plains
                bSuccess = GreatPlains.ExportJournal(lJournalID, typConnection)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function


    ''' <summary>
    ''' Writes the journal in a fixed ten-column layout. The whole file text is built in memory
    ''' before the file is created.
    ''' </summary>
    Public Class GreatPlains

        ''' <summary>
        ''' The steps run in order: path, then content, then file. An empty path or empty content
        ''' returns False before any file is opened. The file is written as UTF-8 with a byte order
        ''' mark and replaces any existing file.
        ''' </summary>
        Public Shared Function ExportJournal(lJournalID As Long, ByVal typConnection As clsConnectionVars) As Boolean
            Dim bSuccess As Boolean = False

            Try

                Dim sPath As String = ""

                sPath = GetExportFilePathAndName(lJournalID, typConnection)

                ' Exit Function returns the initial False, so the caller sees a failed export when
                ' the user cancels.
                If sPath = "" Then Exit Function

                Dim sContent As String = GetExportFileContent(lJournalID, sPath, typConnection)
                ' GetExportFileContent returns "" when it catches an error, so a failed build
                ' leaves no partial file.
                If sContent = "" Then Exit Function

                Using outfile As New System.IO.StreamWriter(sPath, False, System.Text.Encoding.UTF8)
                    outfile.WriteLine(sContent)
                    outfile.Close()
                End Using

                bSuccess = True

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return bSuccess
        End Function

        ''' <summary>
        ''' Queries every detail line of the journal in line order and turns each line that is not
        ''' on the tax account into one CSV row. The tax line gets no row of its own. Its amount is
        ''' spread over the other lines as GST, in proportion to their size. Lines with no mapped
        ''' account get a placeholder in the account column, and the first ten of them are listed to
        ''' the user at the end. sFileName is used only in that message.
        ''' </summary>
        Private Shared Function GetExportFileContent(lJournalID As Long, ByVal sFileName As String, typConnection As clsConnectionVars) As String
            Dim sResult As String = ""
            Dim sMsg As String
            Dim dtvResult As DataView
            Dim sDebtors As String
            Dim sTax As String
            Dim lDebtorsID As Long
            Dim lTaxID As Long
            Dim sDailyCredit As String
            Dim sDailySales As String
            Dim sTaxCode As String
            Dim decAmount As Decimal
            Dim decGST As Decimal
            Dim lHeader As Long
            Dim decCredit As Decimal
            Dim decTotalDebit As Decimal
            Dim decDebit As Decimal
            Dim decNewDebit As Decimal
            Dim decNewGST As Decimal
            Dim iCount As Integer
            Dim sNoDataMatchCOAList As String

            Try
                sMsg = ""
                dtvResult = New DataView
                sDebtors = ""
                sTax = ""
                sDailyCredit = ""
                sDailySales = ""
                sTaxCode = ""
                iCount = 0
                sNoDataMatchCOAList = ""


                ' lDebtorsID and lTaxID start at 0 and are passed here. From this point the method
                ' treats them as the debtors and tax account IDs that each row's GL_AccountID is
                ' compared against.
                gcsiClient.GeneralLedger.SetTradeDebtors_GLAccountID_GLLocationID(lDebtorsID, 0)
                gcsiClient.GeneralLedger.SetTax_GLAccountID_GLLocationID(lTaxID, 0)

                ' The ICS_SALES and ICS_CREDIT_NOTE texts become reference prefixes, and
                ' Daily_Credit and Daily_Sales become distribution references. Each pair is chosen
                ' later by the sign of the debtors amount. SI_GSTTS is the tax detail code.
                sDebtors = typConnection.prmParameters.GetParamClass("JOURNAL_EXPORT", SearchParam_SortByTypes.Code, "ICS_SALES").TextField1
                sTax = typConnection.prmParameters.GetParamClass("JOURNAL_EXPORT", SearchParam_SortByTypes.Code, "ICS_CREDIT_NOTE").TextField1
                sDailyCredit = typConnection.prmParameters.GetParamClass("JOURNAL_EXPORT", SearchParam_SortByTypes.Code, "Daily_Credit").TextField1
                sDailySales = typConnection.prmParameters.GetParamClass("JOURNAL_EXPORT", SearchParam_SortByTypes.Code, "Daily_Sales").TextField1
                sTaxCode = typConnection.prmParameters.GetParamClass("JOURNAL_EXPORT", SearchParam_SortByTypes.Code, "SI_GSTTS").TextField1


                ' @TypeID is the mapping type whose code is GP. If no such parameter exists, it is
                ' NULL and the mapping-lines join accepts mappings of any type. The Debit and
                ' Credit columns split the signed Amount: 150 gives Debit 150 and Credit 0, -150
                ' gives Debit 0 and Credit 150, and 0 gives both 0.
                sMsg = "Declare @TypeID as bigint" & vbCrLf
                sMsg += " Set @TypeID = (Select id from Param where [Param].Param = 'GL_MAPPING_TYPE' and [Param].code = 'GP' )" & vbCrLf
                sMsg += " SELECT" & vbCrLf
                sMsg += " [JD].[ID]" & vbCrLf
                sMsg += " , [JD].[JournalHeaderID] " & vbCrLf
                sMsg += " , [JD].[JournalLineNo] " & vbCrLf
                sMsg += " , [JD].[GL_LocationID] " & vbCrLf
                sMsg += " , [JD].[GL_AccountID] As [GL_AccountID]" & vbCrLf
                sMsg += " , [FMS_GL_MAPPINGLINES].[Extrend_GL_Loc]" & vbCrLf
                sMsg += " , [FMS_GL_MAPPINGLINES].[Extrend_GL_Acct]" & vbCrLf
                sMsg += ", [FMS_GL_ACCOUNT].[GL_AccountNo] as [GL_AccountNo] " & vbCrLf
                sMsg += ", [FMS_GL_Location].[Code] as [GL_Location] " & vbCrLf
                sMsg += " , [JD].[Amount] AS [Amount]" & vbCrLf
                sMsg += " , [JD].[Description] " & vbCrLf
                sMsg += " , [FMS_JournalHeader].[JournalDate] AS [JournalDate]" & vbCrLf
                sMsg += " ,CASE WHEN [JD].[Amount] > 0 THEN [JD].[Amount] ELSE 0 END AS [Debit]   " & vbCrLf
                sMsg += " ,CASE WHEN [JD].[Amount] < 0 THEN ([JD].[Amount] * -1) ELSE 0 END AS [Credit]   " & vbCrLf
                sMsg += "   FROM" & vbCrLf
                sMsg += " [FMS_JournalDetail]  as [JD]" & vbCrLf
                sMsg += " LEFT JOIN [FMS_JournalHeader] ON [FMS_JournalHeader].[ID] = [JD].[JournalHeaderID]" & vbCrLf
                sMsg += " LEFT JOIN [FMS_GL_ACCOUNT] ON [FMS_GL_ACCOUNT].[ID] = [JD].[GL_AccountID]" & vbCrLf
                sMsg += " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = [JD].[GL_LocationID]" & vbCrLf
                sMsg += " LEFT JOIN [FMS_GL_MAPPINGLINES] ON (JD.[GL_LocationID] = [FMS_GL_MAPPINGLINES].[GL_LocationID] and JD.[GL_AccountID] = [FMS_GL_MAPPINGLINES].[GL_AccountID] and (@TypeID IS NULL OR [FMS_GL_MAPPINGLINES].[GL_MappingHeaderID] IN (SELECT [ID] FROM [FMS_GL_MAPPINGHEADER] WHERE [GLMappingTypeID] = @TypeID)))" & vbCrLf
                sMsg += " LEFT JOIN [FMS_GL_MAPPINGHEADER] ON ([FMS_GL_MAPPINGHEADER].[ID] = [FMS_GL_MAPPINGLINES].[GL_MappingHeaderID] and [FMS_GL_MAPPINGHEADER].[GLMappingTypeID] = @TypeID)" & vbCrLf
                sMsg += "            WHERE" & vbCrLf
                ' lJournalID is a Long, so only its digits are inserted into the SQL text.
                sMsg += " [JournalHeaderID] = " & lJournalID & vbCrLf
                sMsg += " ORDER BY JD.JournalHeaderID,JD.JournalLineNo " & vbCrLf


                ' The WHERE clause limits the result to one header, so every row carries the same
                ' JournalHeaderID.
                dtvResult = typConnection.dbcConnector.GetDataView(sMsg)
                'Grid Header 
                sResult &= "Account,Date,Reference,Tax Detail,GST Amount,Trx Type,Debit Amount,Credit Amount,Amount,Dist Reference" & vbCrLf

                With dtvResult
                    For i As Integer = 0 To .Count - 1

                        ' On the first row, a full pass over all rows gathers the totals.
                        ' decAmount is the debtors line's signed amount, decDebit its absolute
                        ' value, decGST the absolute tax amount, and decTotalDebit the sum of
                        ' absolute amounts of the other lines. Example: debtors 110, tax -10,
                        ' sales -60 and -40 give decAmount 110, decDebit 110, decGST 10 and
                        ' decTotalDebit 100.
                        If i = 0 Then
                            lHeader = dtvResult(i).Item("JournalHeaderID").ToString
                            decTotalDebit = 0
                            decAmount = 0
                            decCredit = 0

                            For no As Integer = 0 To dtvResult.Count - 1

                                'Total amt of Debtors
                                If lDebtorsID = dtvResult(no).Item("GL_AccountID").ToString And dtvResult(no).Item("JournalHeaderID").ToString = lHeader Then
                                    decAmount = CDec(dtvResult(no).Item("Amount"))
                                End If

                                If dtvResult(no).Item("GL_AccountID").ToString = lDebtorsID Or dtvResult(no).Item("GL_AccountID").ToString = lTaxID Then

                                    ' record the last obj as credit 
                                    If dtvResult(no).Item("GL_AccountID").ToString = lTaxID Then
                                        decGST = Math.Abs(dtvResult(no).Item("Amount"))
                                    Else
                                        decDebit = Math.Abs(dtvResult(no).Item("Amount"))
                                    End If
                                Else
                                    decTotalDebit += Math.Abs(dtvResult(no).Item("Amount"))
                                End If
                            Next
                            ' The net debtors amount and the GST become running balances. Each
                            ' earlier row subtracts its share, and the last row takes what is
                            ' left. In the example they start at 100 and 10.
                            decNewDebit = gcmlFunction.GetValue(decDebit - decGST, -1).ToString
                            decNewGST = gcmlFunction.GetValue(decGST, -1).ToString

                            ' GST rate relative to the net amount: 10 / (110 - 10) = 0.1. It stays
                            ' 0 when there is no tax line or no other lines, so no GST is added to
                            ' any row.
                            If decGST > 0 And decTotalDebit > 0 And decDebit > 0 Then
                                decCredit = decGST / (decDebit - decGST)
                            End If
                        Else
                            If lHeader <> dtvResult(i).Item("JournalHeaderID").ToString Then
                                lHeader = dtvResult(i).Item("JournalHeaderID").ToString
                                decTotalDebit = 0
                                decAmount = 0
                                decCredit = 0

                                For no As Integer = 0 To dtvResult.Count - 1
                                    'Total amt of Debtors
                                    If lDebtorsID = dtvResult(no).Item("GL_AccountID").ToString And dtvResult(no).Item("JournalHeaderID").ToString = lHeader Then
                                        decAmount = CDec(dtvResult(no).Item("Amount"))
                                    End If

                                    If Not (dtvResult(no).Item("GL_AccountID").ToString = lDebtorsID) Or Not (dtvResult(no).Item("GL_AccountID").ToString = lTaxID) Then
                                        decTotalDebit += Math.Abs(dtvResult(no).Item("Amount"))
                                    ElseIf dtvResult(no).Item("GL_AccountID").ToString = lTaxID Then
                                        decGST = Math.Abs(dtvResult(no).Item("Amount"))
                                    End If
                                Next

                                decNewDebit = gcmlFunction.GetValue(decDebit - decGST, -1).ToString
                                decNewGST = gcmlFunction.GetValue(decGST, -1).ToString

                                If decGST > 0 And decTotalDebit > 0 Then
                                    decCredit = decGST / decTotalDebit
                                End If

                            End If
                        End If

                        If dtvResult(i).Item("GL_AccountID").ToString <> lTaxID Then 'Tax case will be handled with the Debtors case, we skip it not to insert duplicated rows.

                            ' A row counts as unmapped when both mapped location and mapped
                            ' account are empty. NULL values read as empty through ToString. The
                            ' placeholder text takes the account column's place, and the rest of
                            ' the row is still written.
                            If Len(dtvResult(i).Item("Extrend_GL_Loc").ToString & dtvResult(i).Item("Extrend_GL_Acct").ToString) = 0 Then
                                sResult &= "No data match in the mapping list."
                                'If the GL_AccountID not found, store it in a list to display at the end of the function.
                                If iCount < 10 Then
                                    sNoDataMatchCOAList &= dtvResult(i).Item("GL_Location") & " " & dtvResult(i).Item("GL_AccountNo") & vbCrLf
                                End If
                                iCount = iCount + 1
                            Else
                                ' The mapped location and account are joined with no separator to
                                ' form the account column.
                                sResult &= dtvResult(i).Item("Extrend_GL_Loc").ToString & dtvResult(i).Item("Extrend_GL_Acct").ToString
                            End If

                            ' The date is written as day/month/year inside double quotes.
                            sResult &= ",""" & Format(dtvResult(i).Item("JournalDate"), "dd/MM/yyyy").ToString & """"

                            ' The reference is the chosen prefix, a space and the date, cut to 30
                            ' characters. A 25-character prefix would give 36 characters and lose
                            ' the last six.
                            If decAmount < 0 Then
                                sResult &= "," & Left(sTax & " " & Format(dtvResult(i).Item("JournalDate"), "dd/MM/yyyy"), 30)
                            Else
                                sResult &= "," & Left(sDebtors & " " & Format(dtvResult(i).Item("JournalDate"), "dd/MM/yyyy"), 30)
                            End If


                            ' The debtors row carries no tax: the tax detail is NA and the GST
                            ' amount is blank.
                            If lDebtorsID = dtvResult(i).Item("GL_AccountID").ToString Then
                                sResult &= ",NA"
                                sResult &= ","
                            Else
                                ' Each earlier non-debtors row gets the tax code, cut to 15
                                ' characters, and a GST share of rate times its absolute amount.
                                ' That amount and share are taken off the running balances.
                                ' Example: the -60 row writes GST 6, leaving net 40 and GST 4. The
                                ' last row writes the remaining GST, with NA when none remains.
                                If i = dtvResult.Count - 1 Then
                                    If decNewGST > 0 Then
                                        sResult &= "," & Left(sTaxCode, 15)
                                    Else
                                        sResult &= ",NA"
                                    End If
                                    sResult &= "," & gcmlFunction.GetValue(decNewGST, -1).ToString
                                Else
                                    sResult &= "," & Left(sTaxCode, 15)
                                    sResult &= "," & gcmlFunction.GetValue(decCredit * Math.Abs(dtvResult(i).Item("Amount")), -1).ToString
                                    decNewDebit = decNewDebit - Math.Abs(dtvResult(i).Item("Amount"))
                                    decNewGST = decNewGST - gcmlFunction.GetValue(decCredit * Math.Abs(dtvResult(i).Item("Amount")), -1).ToString
                                End If
                            End If


                            ' The transaction type follows the sign of Amount. Zero counts as
                            ' Debit.
                            If dtvResult(i).Item("Amount") < 0 Then
                                sResult &= ",Credit"
                            Else
                                sResult &= ",Debit"
                            End If

                            ' The debtors row puts its own amount in the debit or credit column
                            ' and again in Amount. The other column is left blank.
                            If lDebtorsID = dtvResult(i).Item("GL_AccountID").ToString Then
                                If dtvResult(i).Item("Debit") = 0 Then
                                    sResult &= ","
                                    sResult &= "," & gcmlFunction.GetValue(dtvResult(i).Item("Credit"), -1).ToString
                                    sResult &= "," & gcmlFunction.GetValue(dtvResult(i).Item("Credit"), -1).ToString
                                Else
                                    sResult &= "," & gcmlFunction.GetValue(dtvResult(i).Item("Debit"), -1).ToString
                                    sResult &= ","
                                    sResult &= "," & gcmlFunction.GetValue(dtvResult(i).Item("Debit"), -1).ToString
                                End If
                            Else
                                ' The last row writes the remaining net plus the remaining GST as
                                ' its gross. In the example that is 40 + 4 = 44.
                                If i = dtvResult.Count - 1 Then
                                    If dtvResult(i).Item("Debit") = 0 Then
                                        sResult &= ","
                                        sResult &= "," & gcmlFunction.GetValue(decNewDebit + decNewGST, -1).ToString
                                        sResult &= "," & gcmlFunction.GetValue(decNewDebit + decNewGST, -1).ToString
                                    Else
                                        sResult &= "," & gcmlFunction.GetValue(decNewDebit + decNewGST, -1).ToString
                                        sResult &= ","
                                        sResult &= "," & gcmlFunction.GetValue(decNewDebit + decNewGST, -1).ToString
                                    End If
                                Else
                                    ' Earlier rows write the amount grossed up by the rate. In the
                                    ' example, Credit 60 × 1.1 = 66, and 66 + 44 matches the
                                    ' debtors 110.
                                    If dtvResult(i).Item("Debit") = 0 Then
                                        sResult &= ","
                                        sResult &= "," & gcmlFunction.GetValue(dtvResult(i).Item("Credit") + dtvResult(i).Item("Credit") * decCredit, -1).ToString
                                        sResult &= "," & gcmlFunction.GetValue(dtvResult(i).Item("Credit") + dtvResult(i).Item("Credit") * decCredit, -1).ToString
                                    Else
                                        sResult &= "," & gcmlFunction.GetValue(dtvResult(i).Item("Debit") + dtvResult(i).Item("Debit") * decCredit, -1).ToString
                                        sResult &= ","
                                        sResult &= "," & gcmlFunction.GetValue(dtvResult(i).Item("Debit") + dtvResult(i).Item("Debit") * decCredit, -1).ToString
                                    End If
                                End If

                            End If
                            ' The distribution reference ends each row, together with its line
                            ' break.
                            If decAmount < 0 Then
                                sResult &= "," & sDailyCredit & vbCrLf
                            Else
                                sResult &= "," & sDailySales & vbCrLf
                            End If
                        End If

                    Next
                End With

                'If there are any GL_AccountID not found in the mapping list, display a list of them to the user.
                If iCount > 0 Then
                    ' The message receives the target file name and up to ten unmapped location
                    ' and account pairs.
                    typConnection.chlHandler.MLMsg_Handler("frmGLExport_1", MsgBoxStyle.Exclamation, New String() {sFileName, sNoDataMatchCOAList})
                End If


            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                ' Clearing the text on error makes ExportJournal stop without creating the file.
                sResult = ""
            End Try

            Return sResult
        End Function
    End Class

    ''' <summary>
    ''' Takes its layout from a stored SQL statement. Columns whose names start with an underscore
    ''' are helper columns used for the mapping check. They are removed before the file is written.
    ''' </summary>
    Public Class GreenTree

        ''' <summary>
        ''' Filters the caller's view, since it is passed ByRef, to rows with no mapped account that
        ''' are not marked to skip the check. Each distinct location and account pair is listed once
        ''' in a warning. Returns False when any pair is found, so the export stops. The filter is
        ''' cleared afterwards whether or not an error occurred.
        ''' </summary>
        Private Shared Function CheckMissingMapping(ByRef dtvDataView As DataView, typConnection As clsConnectionVars) As Boolean
            Dim bSuccess As Boolean = False

            Try

                With dtvDataView

                    .RowFilter = " ([_MappedAcct] = '' OR [_MappedAcct] IS NULL) AND [_IgnoreAccountMappingCheck] = 0 "

                    If .Count > 0 Then

                        Dim dic As New Dictionary(Of String, String)
                        Dim sKey As String = ""

                        For i As Integer = 0 To .Count - 1
                            ' Rows that pass the filter are checked again with the trimmed value.
                            ' Only rows that are still empty add a key.
                            If .Item(i).Item("_MappedAcct").ToString.Trim = "" Then
                                sKey = .Item(i).Item("_GLLocation").ToString & " " & .Item(i).Item("_GLAccount").ToString
                                ' The dictionary works as a set, so a location and account pair
                                ' used by several rows appears once in the message.
                                If dic.ContainsKey(sKey) = False Then
                                    dic.Item(sKey) = sKey
                                End If
                            End If
                        Next

                        If dic.Count > 0 Then
                            sKey = ""

                            For Each sKeys As String In dic.Keys
                                sKey &= sKeys & vbCrLf
                            Next

                            typConnection.chlHandler.MLMsg_Handler("frmGLExport_3", MsgBoxStyle.Exclamation, New String() {sKey})
                            ' Exit Try skips the line that sets success, so the function returns
                            ' False after showing the list.
                            Exit Try
                        End If

                    End If

                    bSuccess = True

                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            ' This runs outside the Try block, so the caller always gets the view back unfiltered,
            ' even after an error.
            dtvDataView.RowFilter = "" 'Clear filter.

            Return bSuccess
        End Function

        ''' <summary>
        ''' Removes the helper columns from the table under the view, so the change is seen through
        ''' every reference to that table. Returns False when the view has no table and reports the
        ''' connector's last error.
        ''' </summary>
        Private Shared Function RemoveColumnPrefixWithUnderscore(ByRef dtvDataview As DataView, typConnection As clsConnectionVars) As Boolean
            Dim bSuccess As Boolean = False

            Try

                With dtvDataview
                    If IsNothing(.Table) Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Dataview does not contains any table." & vbCrLf & vbCrLf & "Error:" & vbCrLf & typConnection.dbcConnector.GetErrorException.ToString, MsgBoxStyle.Critical)
                        Exit Function
                    End If

                    Dim dtbTable As DataTable = .Table
                    Dim lstColumns As New List(Of String)

                    ' Names are collected first and removed in a second loop, because removing
                    ' inside the index loop would shift the later columns' indexes.
                    For i As Integer = 0 To dtbTable.Columns.Count - 1
                        If dtbTable.Columns.Item(i).ColumnName.TrimStart.StartsWith("_") = True Then
                            lstColumns.Add(dtbTable.Columns.Item(i).ColumnName)
                        End If
                    Next

                    For Each sName As String In lstColumns
                        dtbTable.Columns.Remove(sName)
                    Next

                    bSuccess = True
                End With


            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return bSuccess
        End Function

        ''' <summary>
        ''' Order matters. The mapping check needs the underscore columns, so it must run before
        ''' they are removed, and both must run before the file is written. Any False result returns
        ''' without writing.
        ''' </summary>
        Public Shared Function ExportJournal(lJournalID As Long, ByVal typConnection As clsConnectionVars) As Boolean
            Dim bSuccess As Boolean = False

            Try

                Dim sPath As String = ""

                sPath = GetExportFilePathAndName(lJournalID, typConnection)

                If sPath = "" Then Exit Function

                Dim sSQL As String = ""
                ' The SQL text is read from a stored statement named
                ' GreenTree_Export_DebtorInvoice. Every %JournalID% placeholder in it is replaced
                ' with the journal ID's digits.
                sSQL = clsGridInfo.GetSQLStatement(" WHERE [Name] = 'GreenTree_Export_DebtorInvoice'", typConnection).SQL_Statement
                sSQL = Replace(sSQL, "%JournalID%", lJournalID)

                Dim dtvResult As DataView = typConnection.dbcConnector.GetDataView(sSQL)

                If CheckMissingMapping(dtvResult, typConnection) = False Then Exit Function

                If RemoveColumnPrefixWithUnderscore(dtvResult, typConnection) = False Then Exit Function

                With dtvResult

                    .RowFilter = ""

                    ' No header line is written, because the stored statement's columns are
                    ' treated as data only. Rows are written in the table's own order, not in any
                    ' view order.
                    bSuccess = DataTable2CSV(.Table, sPath, typConnection, False)
                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return bSuccess
        End Function

        ''' <summary>
        ''' Writes one line per row, joined with commas. A field is wrapped in double quotes only
        ''' when it contains a comma, a double quote or a line break, with embedded double quotes
        ''' doubled, and numeric column names are written blank in the header row.
        ''' </summary>
        Private Shared Function DataTable2CSV(dtbTable As DataTable, sPathAndFilename As String, typConnection As clsConnectionVars, Optional bFirstRowIsHeader As Boolean = True) As Boolean
            Dim bSuccess As Boolean = False
            Dim objWriter As System.IO.StreamWriter = Nothing

            Try

                ' Every value is preceded by the separator, and Substring(1) drops the first one.
                ' Example: values A and B build ",A,B", which is written as "A,B".
                Dim sJoin As String = ","
                Dim sLine As String = ""

                ' This constructor replaces any existing file and writes UTF-8 without a byte
                ' order mark.
                objWriter = New System.IO.StreamWriter(sPathAndFilename)

                'Build the header.
                sLine = ""

                If bFirstRowIsHeader = True Then
                    For Each col As DataColumn In dtbTable.Columns
                        sLine = String.Concat(sLine, sJoin, IIf(IsNumeric(col.ColumnName) = True, "", col.ColumnName))
                    Next

                    objWriter.WriteLine(sLine.Substring(1))
                End If

                'Build the contents.
                For Each row As DataRow In dtbTable.Rows
                    sLine = ""

                    For Each col As DataColumn In dtbTable.Columns
                        Dim sValue As String = row(col.ColumnName).ToString
                        ' Example: the value He said "hi", ok is written as "He said ""hi"", ok".
                        ' A DBNull value is written as an empty field.
                        If sValue.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) > -1 Then
                            sLine = String.Concat(sLine, sJoin & """" & sValue.Replace("""", """""") & """")
                        Else
                            sLine = String.Concat(sLine, sJoin & row(col.ColumnName))
                        End If
                    Next

                    objWriter.WriteLine(sLine.Substring(1))
                Next

                bSuccess = True

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            Finally
                ' The writer is closed even after an error, which releases the file. Lines written
                ' before the error stay in the file.
                If IsNothing(objWriter) = False Then
                    objWriter.Close()
                    objWriter.Dispose()
                End If

                objWriter = Nothing
            End Try

            Return bSuccess
        End Function
    End Class

End Class
