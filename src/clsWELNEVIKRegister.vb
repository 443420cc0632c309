' Creates export registers for selected debtor invoices and handles reloading, re-saving and
' cancelling them. Insert_WELNEVIKRegister reads the consignments of the chosen invoices through
' Build_WELNEVIKFile_Lines. It then writes the header, detail lines and exported flags in one
' transaction, builds the file text and stores it in the database before committing.
' LoadWELNEVIKTxnToGrid fills the selection grid with invoices whose exported flag is still 0.
' CancelWELNEVIKFile resets that flag so the invoices appear again, and ExportWELNEVIKFile writes
' a stored file to disk again. Two shared fields cache lookups across calls for the life of the
' process.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICSGrid
Imports ICS_Enums

Public Class clsWELNEVIKRegister

    ''' <summary>
    ''' Selects what LoadWELNEVIKTxnToGrid puts in the grid: a debtor's exportable invoices, or an
    ''' empty layout for register lines.
    ''' </summary>
    Public Enum eSearchWELNEVIKTxnType
        Debtor_Invoice_Txn = 1
        WELNEVIK_Register_Lines = 2
    End Enum

    ''' <summary>
    ''' Created on first use in CancelWELNEVIKFile and then shared by every later call.
    ''' </summary>
    Public Shared typWELNEVIKRegisterStatusVar As clsWELNEVIKRegisterStatusVar
    ''' <summary>
    ''' Cached invoice record type ID, looked up only while the value is still 0.
    ''' </summary>
    Public Shared lInvCredType_Invoice As Long

    ''' <summary>
    ''' Returns True only when the register rows, detail rows, flag updates and stored file are all
    ''' written and the transaction commits. The save dialog that follows does not change the
    ''' result.
    ''' </summary>
    Public Shared Function Insert_WELNEVIKRegister(ByRef typWELNEVIKRegisterHeader As cls_WELNEVIKRegisterHeader, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim saveFileDialogBox As New SaveFileDialog
            Dim lWELNEVIK_RegisterID As Long = 0
            Dim sRegisterNo As String = ""
            Dim sRegisterParam As String = " @RegisterNo "

            'Creates invoice lines
            If Not Build_WELNEVIKFile_Lines(typWELNEVIKRegisterHeader, typConnection) Then
                Return False
            End If

            'Prepares insert statement for the header, and then gets registerID
            sSQL = sSQL & " DECLARE " & sRegisterParam & " AS Nvarchar(50)" & vbNewLine
            ' GenerateNumber's result is placed inside parentheses in a SET, so it is a SQL
            ' expression that is evaluated on the server within this batch.
            sSQL = sSQL & " SET " & sRegisterParam & " = (" & clsCommonFunctions.GenerateNumber(typConnection, "WELNEVIK_REGISTER", "", "", False, "", 0, False) & " ) " & vbNewLine
            sSQL = sSQL & clsWELNEVIKRegisterHeader.GetSQL_Insert_WELNEVIKRegisterHeader(typWELNEVIKRegisterHeader, typConnection, sRegisterParam) & vbNewLine

            typConnection.dbcConnector.BeginTransaction()
            If typConnection.dbcConnector.ExecTransaction(sSQL) Then

                ' Reads the identity produced by the header insert. The detail rows and the file
                ' need this ID.
                lWELNEVIK_RegisterID = typConnection.dbcConnector.Identity()
                typWELNEVIKRegisterHeader.ID = lWELNEVIK_RegisterID

                With typWELNEVIKRegisterHeader
                    'Insert detail
                    sSQL = ""
                    ' Each detail row gets two statements: its insert and the update that marks
                    ' its invoice as exported. That update removes the invoice from the selection
                    ' query.
                    For intC = 0 To .Detail.Length - 1
                        .Detail(intC).WELNEVIKRegisterHeaderID = lWELNEVIK_RegisterID
                        sSQL = sSQL & clsWELNEVIKRegisterDetail.GetSQL_Insert_WELNEVIKRegisterDetail(.Detail(intC), typConnection) & vbNewLine

                        'Updates that the invoice has been exported
                        sSQL = sSQL & clsInvoiceHeader.GetSQL_UpdateExportedFlag(.Detail(intC).InvoiceID, 1, typConnection)
                    Next
                End With

                If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                    With typWELNEVIKRegisterHeader

                        'Then generates the file
                        sRegisterNo = clsWELNEVIKRegisterHeader.GetRegisterNo(lWELNEVIK_RegisterID, typConnection)
                        .RegisterNo = sRegisterNo
                        If clsWELNEVIK.GenerateWELNEVIKFile(.WELNEVIK, sRegisterNo, typConnection) Then
                            ' The file is generated and stored before the commit. A failure here
                            ' leaves bSuccess False, and the rollback below undoes the header, the
                            ' details and the exported flags.
                            bSuccess = clsWELNEVIKRegisterHeader.SaveWELNEVIKFileToDatabase(.WELNEVIK.FileContent, .WELNEVIK.Filename_ForExport, lWELNEVIK_RegisterID, typConnection)
                        End If
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                bSuccess = False
            End If

            If bSuccess Then
                ' bSuccess now reflects the commit itself, so a failed commit skips the save
                ' dialog.
                bSuccess = typConnection.dbcConnector.CommitTransaction()
                If bSuccess Then
                    With typWELNEVIKRegisterHeader
                        saveFileDialogBox.Filter = "ABA Files (*.ABA)|*.ABA"
                        saveFileDialogBox.FileName = .WELNEVIK.Filename_ForExport
                        ' Cancelling this dialog does not undo the register. The file is
                        ' already stored and the transaction has already committed, so the file
                        ' can be saved later through ExportWELNEVIKFile.
                        If (saveFileDialogBox.ShowDialog(typConnection.chlHandler.ApplicationObject) = DialogResult.OK) Then
                            Try
                                Using myStream As New System.IO.StreamWriter(saveFileDialogBox.FileName, False)
                                    myStream.Write(.WELNEVIK.FileContent.ToString)
                                End Using
                            Catch ex As Exception
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
                            End Try
                        End If
                    End With
                End If
            Else
                ' Reached when any step from the header insert to the file storage fails. The
                ' header insert failure is already reported above.
                typConnection.dbcConnector.RollbackTransaction()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception at any point rolls back. This includes exceptions raised before
            ' BeginTransaction.
            typConnection.dbcConnector.RollbackTransaction()
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Fills WELNEVIK.Detail with one line per consignment of the selected invoices. Returns True only
    ''' when at least one consignment is found.
    ''' </summary>
    Public Shared Function Build_WELNEVIKFile_Lines(ByRef typWELNEVIKRegisterHeader As cls_WELNEVIKRegisterHeader, ByVal typConnection As clsConnectionVars) As Boolean
        ' Reads the consignments for the header's Detail invoices and builds the file lines in
        ' WELNEVIK.Detail. That is a different array from the register detail that is inserted
        ' later.
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_GetConsignmentIDs(typWELNEVIKRegisterHeader, typConnection)

            Dim dsResult As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Error means the query failed. False means at least one row came back. Any other
            ' result leaves bSuccess False without a message.
            Dim tfeTrueFalseError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsResult)
            If tfeTrueFalseError = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf tfeTrueFalseError = TrueFalseErrorType.False Then
                ' Starts from an empty array so that lines from a previous call are discarded.
                typWELNEVIKRegisterHeader.WELNEVIK.Detail = New cls_WELNEVIK_Detail() {}

                For intC = 0 To dsResult.Tables(0).Rows.Count - 1
                    ' Grows the array by one slot for each row, so index intC is always the newly
                    ' added last slot.
                    ReDim Preserve typWELNEVIKRegisterHeader.WELNEVIK.Detail(typWELNEVIKRegisterHeader.WELNEVIK.Detail.Length)
                    With dsResult.Tables(0).Rows(intC)
                        typWELNEVIKRegisterHeader.WELNEVIK.Detail(intC) = New cls_WELNEVIK_Detail()
                        typWELNEVIKRegisterHeader.WELNEVIK.Detail(intC).ConsignmentNo = .Item("Consignment_Number")
                        ' The net amount adds extra charges to the subtotal. For example, a
                        ' subtotal of 100 with 15 in extras gives 115. Tax and gross amount are
                        ' copied unchanged.
                        typWELNEVIKRegisterHeader.WELNEVIK.Detail(intC).NetAmount = .Item("SubTotal") + .Item("ExtraCharges")
                        typWELNEVIKRegisterHeader.WELNEVIK.Detail(intC).TaxAmount = .Item("Tax")
                        typWELNEVIKRegisterHeader.WELNEVIK.Detail(intC).GrossAmount = .Item("Total")

                        typWELNEVIKRegisterHeader.WELNEVIK.Detail(intC)._InvoiceID = .Item("InvoiceID")

                    End With
                Next

                bSuccess = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds a query that lists every consignment linked to any invoice in the header's Detail
    ''' array.
    ''' </summary>
    Public Shared Function GetSQL_GetConsignmentIDs(ByVal typWELNEVIKRegisterHeader As cls_WELNEVIKRegisterHeader, ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = ""

        Try

            Dim sInvoiceIDs As String = ""
            For intC = 0 To typWELNEVIKRegisterHeader.Detail.Length - 1
                With typWELNEVIKRegisterHeader.Detail(intC)

                    ' Puts a separator before every ID except the first. For example, invoices 12
                    ' and 40 give "12, 40".
                    If sInvoiceIDs <> "" Then sInvoiceIDs = sInvoiceIDs & ", "
                    sInvoiceIDs = sInvoiceIDs & .InvoiceID

                End With
            Next

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "   ID "
            sSQL = sSQL & " , Consignment_Number "
            sSQL = sSQL & " , InvoiceID "
            sSQL = sSQL & " , SubTotal "
            sSQL = sSQL & " , ExtraCharges "
            sSQL = sSQL & " , Tax "
            sSQL = sSQL & " , Total "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "   TMS_Consignment "
            sSQL = sSQL & " WHERE InvoiceID IN ( " & sInvoiceIDs & " ) "

        Catch ex As Exception
            ' On an exception, the caller receives a logging statement instead of the select, so
            ' running it returns no consignment rows.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns True only when the user confirms the dialog and the text is written. Cancelling
    ''' returns False.
    ''' </summary>
    Private Shared Function SaveWELNEVIKFile(ByRef stbFileContent As String, ByVal sDefaultFilename As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try

            Dim sfdSaveFileDialog As New SaveFileDialog

            sfdSaveFileDialog.Filter = "WELNEVIK Files (*.WELNEVIK)|*.WELNEVIK"
            sfdSaveFileDialog.FileName = sDefaultFilename
            If (sfdSaveFileDialog.ShowDialog(typConnection.chlHandler.ApplicationObject) = DialogResult.OK) Then
                ' Passing False as the second argument overwrites any existing file at the chosen
                ' path instead of appending to it.
                Using sOutputStream As New System.IO.StreamWriter(sfdSaveFileDialog.FileName, False)
                    sOutputStream.Write(stbFileContent.ToString)
                End Using
                bSuccess = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Builds an empty table with the same column names the grid expects, so the grid keeps its
    ''' layout when there is nothing to list.
    ''' </summary>
    Friend Shared Function GetInitialisedDataview(ByVal typConnection As clsConnectionVars) As DataView
        Dim dsDataSet As New DataSet
        Try
            If dsDataSet.Tables("Table") Is Nothing Then dsDataSet.Tables.Add("Table")


            With dsDataSet.Tables("Table").Columns
                .Add("InvoiceNo", GetType(String))
                .Add("InvoiceDate", GetType(DateTime))
                .Add("DebtorNo", GetType(String))
                .Add("DebtorName", GetType(String))
                ' The three total columns are typed as strings here, unlike the numeric values the
                ' invoice query returns.
                .Add("TotalNetAmount", GetType(String))
                .Add("TotalTaxAmount", GetType(String))
                .Add("TotalGrossAmount", GetType(String))

                .Add("Select", GetType(Integer))

                .Add("DebtorID", GetType(Long))
                .Add("InvoiceID", GetType(Long))
                .Add("ID", GetType(Long))
            End With


            ' The table is passed to SetDefault before it is wrapped in a view.
            gcmlFunction.SetDefault(dsDataSet, "Table")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' A view is returned even after an exception, holding whatever columns were added before
        ' it.
        Return New DataView(dsDataSet.Tables(0))
    End Function

    ''' <summary>
    ''' Returns True once a data source is set and the grid is resized. A failed query does not make
    ''' it False unless it throws.
    ''' </summary>
    Public Shared Function LoadWELNEVIKTxnToGrid(ByVal eType As eSearchWELNEVIKTxnType, ByRef grdGrid As StdGrid, ByVal lWELNEVIKRegisterID As Long, ByVal lDebtorID As Long, ByVal dtDateFrom As DateTime, ByVal dtDateTo As DateTime, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""

            Select Case eType

                Case eSearchWELNEVIKTxnType.Debtor_Invoice_Txn
                    ' A debtor ID of 0 or below means no debtor is chosen, so an empty layout is
                    ' shown instead of running a query.
                    If lDebtorID < 1 Then
                        grdGrid.DataSource = GetInitialisedDataview(typConnection)
                    Else
                        sSQL = GetSQL_LoadInvoiceTxnToGrid(lDebtorID, dtDateFrom, dtDateTo, typConnection)

                        grdGrid.DataSource = typConnection.dbcConnector.GetDataView(sSQL)
                    End If
                Case eSearchWELNEVIKTxnType.WELNEVIK_Register_Lines
                    grdGrid.DataSource = GetInitialisedDataview(typConnection)

            End Select

            ' Runs for both cases, so either data source must provide a DebtorName column.
            gcmlFunction.ResizeGrid(grdGrid, grdGrid.ColIndex("DebtorName"), 300)

            bSuccess = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds the invoice selection query for one debtor: invoice-type records of the consignment
    ''' invoice type, dated within the inclusive range, not yet exported, and not in Entered or
    ''' Cancelled status.
    ''' </summary>
    Private Shared Function GetSQL_LoadInvoiceTxnToGrid(ByVal lDebtorID As Long, ByVal dtDateFrom As DateTime, ByVal dtDateTo As DateTime, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Loads the debtor settings that supply lInvoiceTypeID_Consignment, which is used in
            ' the WHERE clause below.
            clsDebtorBAS_Variables.LoadData(typConnection)

            ' After the first successful lookup, later calls reuse the shared value without going
            ' back to the parameters.
            If lInvCredType_Invoice = 0 Then
                lInvCredType_Invoice = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, 1, 6)
            End If

            sSQL = sSQL & " SELECT * "
            sSQL = sSQL & " FROM ( " & vbNewLine
            sSQL = sSQL & " SELECT " & vbNewLine
            sSQL = sSQL & "   [FMS_InvoiceHeader].ID AS [InvoiceID] " & vbNewLine
            sSQL = sSQL & " , [FMS_InvoiceHeader].CustID " & vbNewLine
            sSQL = sSQL & " , [FMS_InvoiceHeader].InvoiceNo " & vbNewLine
            sSQL = sSQL & " , [FMS_InvoiceHeader].DateField1 AS [InvoiceDate] " & vbNewLine
            sSQL = sSQL & " , SubTotal + TotalExtras AS [TotalNetAmount] " & vbNewLine
            sSQL = sSQL & " , TotalTax               AS [TotalTaxAmount] " & vbNewLine
            sSQL = sSQL & " , TotalAmount            AS [TotalGrossAmount] " & vbNewLine
            ' Debtor number and name are fetched through the multilingual helper, using the
            ' Debtor_ML rows joined below for the current language.
            sSQL = sSQL & " , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo") & vbNewLine
            sSQL = sSQL & " , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "DebtorName") & vbNewLine

            ' Every row starts unticked. The grid's Select column relies on this 0.
            sSQL = sSQL & " , 0 AS [Select] " & vbCrLf
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "   [FMS_InvoiceHeader] " & vbCrLf
            sSQL = sSQL & "   LEFT JOIN [Debtor] ON [Debtor].[ID] = [FMS_InvoiceHeader].CustID " & vbCrLf
            sSQL = sSQL & "   LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] "
            ' The language filter sits in the join condition, so debtors without a row in this
            ' language still appear.
            sSQL = sSQL & "         AND [Debtor_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbCrLf
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & "       [FMS_InvoiceHeader].[CustID] = " & lDebtorID & vbCrLf
            ' Both date bounds are inclusive. An invoice dated exactly on dtDateTo is included.
            sSQL = sSQL & "   AND [FMS_InvoiceHeader].[DateField1] >= " & typConnection.dbcConnector.Date2SQL(dtDateFrom) & vbCrLf
            sSQL = sSQL & "   AND [FMS_InvoiceHeader].[DateField1] <= " & typConnection.dbcConnector.Date2SQL(dtDateTo) & vbCrLf
            sSQL = sSQL & "   AND [FMS_InvoiceHeader].[Type_InvCred] = " & lInvCredType_Invoice & vbCrLf
            sSQL = sSQL & "   AND [FMS_InvoiceHeader].[Numfield10] = " & clsDebtorBAS_Variables.lInvoiceTypeID_Consignment
            ' Only invoices not yet exported are listed. CancelWELNEVIKFile sets this flag back to 0 to
            ' make them selectable again.
            sSQL = sSQL & "   AND [FMS_InvoiceHeader].[FlagField3] = " & 0 & vbCrLf

            sSQL = sSQL & "   AND [FMS_InvoiceHeader].[StatusID] NOT IN ( "
            sSQL = sSQL & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection) & " , "
            sSQL = sSQL & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection) & " ) " & vbCrLf

            ' The select is wrapped in a derived table so that ORDER BY can use the InvoiceNo
            ' alias.
            sSQL = sSQL & " ) AS [Invoices] " & vbCrLf
            sSQL = sSQL & " ORDER BY [InvoiceNo] "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns False when the lookup fails, when no register has this ID, or when the user cancels
    ''' the save dialog.
    ''' </summary>
    Public Shared Function ExportWELNEVIKFile(ByVal lWELNEVIKRegisterID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try

            Dim sSQL As String = ""
            Dim dsData As DataSet
            Dim sFilename As String = ""
            Dim sFile As String = ""

            sSQL = "SELECT [WELNEVIK_File], [WELNEVIK_Filename] FROM [WELNEVIKRegisterHeader] WHERE [ID] = " & lWELNEVIKRegisterID
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim tfeTrueFalseError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dsData)
            If tfeTrueFalseError = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            ElseIf tfeTrueFalseError = TrueFalseErrorType.False Then
                ' Only the first row is used, since the lookup is by a single register ID.
                sFilename = dsData.Tables(0).Rows(0).Item("WELNEVIK_Filename").ToString
                sFile = dsData.Tables(0).Rows(0).Item("WELNEVIK_File").ToString

                bSuccess = SaveWELNEVIKFile(sFile, sFilename, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Marks a register as cancelled and releases its invoices for export. Both updates are sent as
    ''' a single batch.
    ''' </summary>
    Public Shared Function CancelWELNEVIKFile(ByVal lWELNEVIKRegisterID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try

            Dim sSQL As String = ""

            If typWELNEVIKRegisterStatusVar Is Nothing Then typWELNEVIKRegisterStatusVar = New clsWELNEVIKRegisterStatusVar(typConnection)
            ' The status value is converted with Val, so a non-numeric result becomes 0 rather
            ' than raising an error.
            Dim lWELNEVIKRegisterStateID_Cancel As Long = CLng(Val(typWELNEVIKRegisterStatusVar.GetValue(eWELNEVIKRegisterStatus.Cancelled, 6, typConnection)))

            ' A negative ID stops the cancel with a message, and nothing is updated.
            If lWELNEVIKRegisterStateID_Cancel < 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsWELNEVIKRegister_1", MsgBoxStyle.Critical)
                Return bSuccess
            End If

            ' Resets the exported flag on every invoice in the register's detail rows, so they
            ' appear in the selection query again.
            sSQL = " UPDATE Invoice "
            sSQL = sSQL & "   SET [FlagField3] = " & 0 'Makes the other invoice available for export again
            sSQL = sSQL & " FROM "
            sSQL = sSQL & " [WELNEVIKRegisterHeader] AS FCMH "
            sSQL = sSQL & " INNER JOIN [WELNEVIKRegisterDetail] AS FCMD ON FCMH.ID = FCMD.WELNEVIKRegisterHeaderID "
            sSQL = sSQL & " INNER JOIN [FMS_InvoiceHeader] AS Invoice ON Invoice.ID = FCMD.InvoiceID "
            sSQL = sSQL & " WHERE FCMH.[ID] = " & lWELNEVIKRegisterID
            ' Excludes a register that is already cancelled. This statement must run before the
            ' header update, because once the status changes this filter would match nothing.
            sSQL = sSQL & " AND   FCMH.[StatusID] <> " & lWELNEVIKRegisterStateID_Cancel

            ' The header update has no status filter, so cancelling an already cancelled register
            ' simply sets the same status again.
            sSQL = sSQL & " UPDATE [WELNEVIKRegisterHeader] "
            sSQL = sSQL & "     SET [StatusID] = " & lWELNEVIKRegisterStateID_Cancel
            sSQL = sSQL & " WHERE [ID] = " & lWELNEVIKRegisterID

            ' Returns whatever ExecSQL reports for the two-statement batch.
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

End Class
