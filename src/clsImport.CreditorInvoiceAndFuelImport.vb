' Turns validated import rows into a creditor invoice object, and runs fuel card imports in three
' steps: add typed working columns, check and convert each row against the fleet list, then insert
' one fuel transaction per clean row. The steps share state on the class. _dtImportedData holds
' the rows, and the column named by _sErrDescColumnName holds each row's error text; empty text
' marks a row as usable. The fuel steps must run in order, because processing fills the working
' columns added by preparation and sets _lValidRows, which the write step uses as its progress
' maximum. Exceptions go to the connection's error handler and the function returns False.
Imports DBStructure.Mod_clsImport
Imports CommonLibrary
Imports ICS_Security
Imports DBStructure.Mod_DBStructure
Imports DBStructure.clsLandActivities
Imports DBStructure.clsJobs

Imports clsFuelTransaction = DBStructure.clsFuelTransaction
Imports ManageParameters.ManageParameters

Partial Public Class clsImport : Implements IDisposable

#Region "Creditor Invoices Imports"

    ''' <summary>
    ''' Builds one invoice from all imported rows and leaves it in ImportedClass. Header fields come
    ''' from the first row only. Each row becomes one distribution line when _bImportLines is set.
    ''' If any row carries error text, the function returns False at once and ImportedClass is not
    ''' assigned.
    ''' </summary>
    Private Function WriteCreditorInvoiceToClass() As Boolean
        ''----------------------------------------------------------------------------
        ''  Description:    From import data - create new creditor invoice class
        ''  Created:        24.04.2015
        ''  Modification:
        ''  By whom:
        ''----------------------------------------------------------------------------
        WriteCreditorInvoiceToClass = False
        Try

            ' Despite their names, dblTax collects the lines' ex-tax amounts and dblTaxInclusive
            ' collects their tax portions. Both are used only when the header gross is zero.
            Dim dblInvoiceGross As Decimal 'This is the total amount including all taxes
            Dim dblTaxInclusive As Decimal
            Dim dblTax As Decimal

            Dim newInvoice As New cls_FMS_CreditorInvoice
            ' Stays True until the first row has filled the header, so later rows only add
            ' distributions.
            Dim bHeadProcessed As Boolean = True
            Dim lValidDists As Integer = 0

            For Each dr As DataRow In _dtImportedData.Rows

                If dr.Item(_sErrDescColumnName) <> "" Then
                    'error is on the row, abort
                    WriteCreditorInvoiceToClass = False
                    Exit Function
                End If

                ' Every header value is taken from the first row, and the same fields on later
                ' rows are ignored.
                If bHeadProcessed = True Then 'create invoice class
                    newInvoice.CreditorID = dr.Item("_CreditorID_")

                    newInvoice.InvoiceDate = dr.Item("_InvoiceDate_")
                    newInvoice.GrossAmount = gcmlFunction.RoundNumber(dr.Item("_Gross_"))
                    newInvoice.NettAmount = gcmlFunction.RoundNumber(dr.Item("_Nett_"))
                    newInvoice.TaxAmount = gcmlFunction.RoundNumber(dr.Item("_Tax_"))
                    newInvoice.Discount = gcmlFunction.RoundNumber(dr.Item("_Discount_"))
                    ' The due date is read from the working column, but only when the "Due Date"
                    ' source column is present.
                    If _dtImportedData.Columns.Contains("Due Date") Then
                        newInvoice.DueDate = dr.Item("_DueDate_")
                    End If

                    ' For automatically numbered invoices, the imported number is stored as
                    ' InvoiceRef and InvoiceNo is left unset.
                    If _bAutoInvoice Then
                        newInvoice.InvoiceRef = dr.Item("Invoice No")
                    Else
                        newInvoice.InvoiceNo = dr.Item("Invoice No")
                        If dr.Table.Columns.Contains("Invoice Ref") Then
                            newInvoice.InvoiceRef = dr.Item("Invoice Ref")
                        End If
                    End If

                    If dr.Table.Columns.Contains("Reference") Then
                        newInvoice.Reference = dr.Item("Reference")
                    End If

                    If _dtImportedData.Columns.Contains("BAS Category") Then
                        newInvoice.BasCategoryID = dr.Item("_BASCategoryID_")
                    End If
                    newInvoice.Notes = "Imported by " & ICS_Security.clsUser.GetUser(_typConnection.chlHandler.UserID).Username
                    bHeadProcessed = False
                End If

                If _bImportLines Then
                    ' The array grows by one slot per row, and lValidDists always indexes the slot
                    ' being filled. After the loop it equals the number of lines.
                    ReDim Preserve newInvoice.InvoiceDistributions(lValidDists)
                    newInvoice.InvoiceDistributions(lValidDists) = New cls_FMS_CreditorInvoiceDist

                    With newInvoice.InvoiceDistributions(lValidDists)
                        .GL_LocationID = dr("_GLLocationID_")
                        ._GLLocation = dr("Location")
                        .GL_AccountID = dr("_GLAccountID_")
                        ._GLAccountNo = dr("Account No")
                        ._GLAccountName = dr("_AccountName_")

                        ' Tax-inclusive entry needs both the option and the "Tax Incl Amount"
                        ' column. Otherwise the plain line amount is used for both amounts.
                        If _bShowTaxInclusive And _dtImportedData.Columns.Contains("Tax Incl Amount") Then

                            .TaxID = dr("_TaxCodeID_")
                            .TaxInclAmount = gcmlFunction.RoundNumber(dr("_LineInclTaxAmt_"))
                            ._TaxCode = dr("Tax Code")

                            If dr("_TaxPerc_") = 0 Then
                                .Amount = gcmlFunction.RoundNumber(.TaxInclAmount, -1)
                            Else
                                ' The ex-tax amount is backed out of the inclusive amount. For
                                ' example, an inclusive amount of 110 at 10 percent gives 110 /
                                ' 1.1 = 100.00, leaving 10 as tax.
                                .Amount = gcmlFunction.RoundNumber(.TaxInclAmount / (1 + dr("_TaxPerc_") / 100), 2)
                            End If

                        Else
                            .Amount = gcmlFunction.RoundNumber(dr("_LineAmount_"))
                            ' With no tax split, the inclusive and ex-tax amounts are equal, so
                            ' the line adds zero to the tax total.
                            .TaxInclAmount = .Amount
                        End If

                        If _dtImportedData.Columns.Contains("Description") = True Then
                            .Description = dr("Description")
                        End If

                        'do the checks with adjustment value
                        dblInvoiceGross += .TaxInclAmount
                        ' This sum becomes NettAmount below, and the difference on the next line
                        ' becomes TaxAmount.
                        dblTax += (.Amount)
                        dblTaxInclusive += (.TaxInclAmount - .Amount)
                    End With

                    lValidDists += 1

                End If

            Next

            With newInvoice
                ' A zero header gross is replaced by the line totals. Lines of 110 and 55 at 10
                ' percent give gross 165, nett 150 and tax 15. When lines are not imported, all
                ' three totals are zero.
                If .GrossAmount = 0 Then
                    .GrossAmount = dblInvoiceGross
                    .TaxAmount = dblTaxInclusive
                    .NettAmount = dblTax
                End If
            End With

            'everything checked out okay
            ImportedClass = newInvoice

            WriteCreditorInvoiceToClass = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Fuel imports"
    ''' <summary>
    ''' Adds typed working columns that processing fills, and records working and essential column
    ''' names in the class lists. Calling it twice on the same table makes the column adds throw a
    ''' duplicate-name exception, which goes to the handler and the function returns False.
    ''' </summary>
    Private Function PrepareFuelTransactionColumns() As Boolean
        ''----------------------------------------------------------------------------
        ''  Description:    Adds additional  columns to datatable with proper data type
        ''                  and adds list of essential columns for processing
        ''  Created:        08.02.2016
        ''  Modification:
        ''  By whom:
        ''----------------------------------------------------------------------------
        PrepareFuelTransactionColumns = False

        Try

            _dtImportedData.Columns.Add(New System.Data.DataColumn("_VehID_", GetType(Long)))
            _dtImportedData.Columns.Add(New System.Data.DataColumn("_CPL_", GetType(String)))
            _dtImportedData.Columns.Add(New System.Data.DataColumn("_TranDate_", GetType(Date)))
            _dtImportedData.Columns.Add(New System.Data.DataColumn("_TranFee_", GetType(Decimal)))
            _dtImportedData.Columns.Add(New System.Data.DataColumn("_Total_", GetType(Decimal)))
            _dtImportedData.Columns.Add(New System.Data.DataColumn("_GST_", GetType(Decimal)))
            _dtImportedData.Columns.Add(New System.Data.DataColumn("_Litres_", GetType(Decimal)))
            _dtImportedData.Columns.Add(New System.Data.DataColumn("_GLAccountID_", GetType(Long)))
            _dtImportedData.Columns.Add(New System.Data.DataColumn("_GLCostCentreID_", GetType(Long)))
            _dtImportedData.Columns.Add(New System.Data.DataColumn("_GLLocationID_", GetType(Long)))

            ' These working column names are collected in _lstWorkingColumns.
            _lstWorkingColumns.Add("_VehReg_")
            _lstWorkingColumns.Add("_CPL_")
            _lstWorkingColumns.Add("_TranDate_")
            _lstWorkingColumns.Add("_Total_")
            _lstWorkingColumns.Add("_GST_")
            _lstWorkingColumns.Add("_Litres_")
            _lstWorkingColumns.Add("_GLAccountID_")
            _lstWorkingColumns.Add("_GLCostCentreID_")
            _lstWorkingColumns.Add("_GLLocationID_")

            ' These are the headers of the source fuel file, listed in _lstEssentialColumns.
            _lstEssentialColumns.Add("Vehicle Registration")
            _lstEssentialColumns.Add("Transaction Date")
            _lstEssentialColumns.Add("Transaction Time")
            _lstEssentialColumns.Add("Product Code")
            _lstEssentialColumns.Add("Odometer")
            _lstEssentialColumns.Add("CPL Price")
            _lstEssentialColumns.Add("Litres")
            _lstEssentialColumns.Add("Amount $ Incl. GST")
            _lstEssentialColumns.Add("Product GST")
            _lstEssentialColumns.Add("Site Name")
            _lstEssentialColumns.Add("Transaction Fee Incl. GST")

            PrepareFuelTransactionColumns = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Checks each fuel row, writes parsed values into the working columns and records every
    ''' problem in the row's error text. It counts valid and problem rows. It returns True only when
    ''' no row has a problem and at least one row is valid.
    ''' </summary>
    Private Function ProcessFuelTransactionImportData(Optional prgProgress As ProgressBar = Nothing) As Boolean
        ''----------------------------------------------------------------------------
        ''  Description:    Pre-processes data in imported data table
        ''                  Fills additional columns with working data
        ''  Created:        08.02.2016
        ''  Modification:
        ''  By whom:
        ''----------------------------------------------------------------------------
        ProcessFuelTransactionImportData = False
        Try

            ' The most cells a row can count is six: the vehicle, total, GST, litres, CPL and the
            ' fee. The fee counts only when its column exists, so a row without the fee column can
            ' still reach five.
            Dim lValidColumns As Integer = 5

            Dim strSQL As String = ""
            Dim bVehicleOnTheRoad As Boolean

            'Load data for fleet
            _lValidRows = 0
            _lProblemRows = 0

            ' Loads fleet records whose status parameter has NumField1 from 1 to 4 and FlagField1
            ' equal to 0. Registrations outside that set are reported as not matched.
            strSQL = "SELECT Fleet.ID, Fleet.RegistrationNo,fleet.GL_Location,fleet.GL_CostCentreID, fleet.GL_AccountID "
            strSQL &= " FROM [Fleet]"
            strSQL &= " JOIN PARAM AS StatusParam ON [StatusParam].[ID] = [Fleet].[FleetStatusID] "
            strSQL &= " where (StatusParam.NumField1 >= 1 and StatusParam.NumField1 <= 4) and StatusParam.FlagField1 = 0"

            ' The fleet view is loaded once and reused on later runs, so fleet changes made after
            ' the first run are not seen.
            If _dtvFleet Is Nothing Then _dtvFleet = _typConnection.dbcConnector.GetDataView(strSQL)

            If prgProgress IsNot Nothing Then
                ' The bar starts at 1 and rises by one per row, so it ends exactly at its maximum
                ' of rows + 1.
                prgProgress.Maximum = _dtImportedData.Rows.Count + 1
                prgProgress.Value = 1
            End If

            Dim dtTransDate As Date

            For Each rowFuel As DataRow In _dtImportedData.Rows
                Dim lValidCells As Integer = 0
                ' Clearing the error text first makes a rerun judge each row afresh. The validity
                ' test below depends on this text.
                rowFuel(_sErrDescColumnName) = ""

                Dim chosenTransDate As String = CStr(rowFuel.Item("Transaction Date"))
                Dim chosenTransTime As String = CStr(rowFuel.Item("Transaction Time"))

                ' Only a six-character yyMMdd date is accepted. Its parts are reversed, so
                ' "AABBCC" becomes "CC/BB/AA" to match the dd/MM/yy pattern.
                If chosenTransDate.Length = 6 Then
                    Dim sTransDateTime As String = ""

                    ' The time is padded to four digits, so "930" becomes "0930". Longer values
                    ' keep only their last four characters.
                    chosenTransTime = Right("0000" & chosenTransTime, 4)

                    'This needs to be yyMMdd order
                    sTransDateTime = chosenTransDate.Substring(4, 2) & "/" & chosenTransDate.Substring(2, 2) & "/" & chosenTransDate.Substring(0, 2)
                    'This needs to be HHmm order
                    sTransDateTime &= " " & chosenTransTime

                    If ParseDate(sTransDateTime, dtTransDate, {"dd/MM/yy HHmm"}) Then
                        rowFuel.Item("_TranDate_") = dtTransDate
                    Else
                        'Log error with description
                        AppendErrorDescColumn(rowFuel, "Transaction Date/Time '" & sTransDateTime & "' not parsed")
                    End If
                Else
                    'Log error with description
                    AppendErrorDescColumn(rowFuel, "Transaction Date '" & rowFuel.Item("Transaction Date") & "' not expected form")
                End If

                ' The row must match exactly one fleet record. No match, or several records with
                ' the same registration, logs a not-matched error.
                _dtvFleet.RowFilter = " [RegistrationNo] = " & _typConnection.dbcConnector.Str2RowFilter(CStr(rowFuel("Vehicle Registration")))
                bVehicleOnTheRoad = False

                If _dtvFleet.Count = 1 Then

                    bVehicleOnTheRoad = True

                    rowFuel.Item("_VehID_") = _dtvFleet.Item(0).Item("ID")
                    rowFuel.Item("_GLAccountID_") = _dtvFleet.Item(0).Item("GL_AccountID")
                    rowFuel.Item("_GLCostCentreID_") = _dtvFleet.Item(0).Item("GL_CostCentreID")
                    rowFuel.Item("_GLLocationID_") = _dtvFleet.Item(0).Item("GL_Location")

                    ' A zero ID means the vehicle lacks that GL setting. Each missing setting logs
                    ' its own error and stops the vehicle cell from counting.
                    If rowFuel.Item("_GLAccountID_") = 0 Then
                        AppendErrorDescColumn(rowFuel, "GL Account not configured for Vehicle")
                        bVehicleOnTheRoad = False
                    End If

                    If rowFuel.Item("_GLCostCentreID_") = 0 Then
                        AppendErrorDescColumn(rowFuel, "GL CostCentre not configured for Vehicle")
                        bVehicleOnTheRoad = False
                    End If

                    If rowFuel.Item("_GLLocationID_") = 0 Then
                        AppendErrorDescColumn(rowFuel, "GL Location not configured for Vehicle")
                        bVehicleOnTheRoad = False
                    End If

                    If bVehicleOnTheRoad Then
                        lValidCells += 1
                    End If

                Else

                    'Log error with description
                    AppendErrorDescColumn(rowFuel, "Vehicle Registration '" & rowFuel.Item("Vehicle Registration") & "' not matched")
                End If

                Dim dblDecimal As Decimal

                ' Each numeric cell is parsed with the current culture's format. A failure logs
                ' the raw text and leaves the working cell unset.
                If Decimal.TryParse(rowFuel.Item("Amount $ Incl. GST").ToString, dblDecimal) Then
                    rowFuel.Item("_Total_") = dblDecimal
                    lValidCells += 1
                Else
                    'Log error with description
                    AppendErrorDescColumn(rowFuel, "Total $ '" & rowFuel.Item("Amount $ Incl. GST") & "' not parsed")
                End If

                If Decimal.TryParse(rowFuel.Item("Product GST").ToString, dblDecimal) Then
                    rowFuel.Item("_GST_") = dblDecimal
                    lValidCells += 1
                Else
                    'Log error with description
                    AppendErrorDescColumn(rowFuel, "GST $ '" & rowFuel.Item("Product GST") & "' not parsed")
                End If

                If Decimal.TryParse(rowFuel.Item("Litres").ToString, dblDecimal) Then
                    rowFuel("_Litres_") = dblDecimal
                    lValidCells += 1
                Else
                    'Log error with description
                    AppendErrorDescColumn(rowFuel, "Litres '" & rowFuel.Item("Litres") & "' not parsed")
                End If

                If Decimal.TryParse(rowFuel.Item("CPL Price").ToString, dblDecimal) Then
                    ' _CPL_ is a string column, so the parsed number is stored as text and
                    ' converted back when the transaction is written.
                    rowFuel.Item("_CPL_") = dblDecimal
                    lValidCells += 1
                Else
                    'Log error with description
                    AppendErrorDescColumn(rowFuel, "CPL Price '" & rowFuel.Item("CPL Price") & "' not parsed")
                End If

                ' The fee column is optional. Without it the fee is 0 and no cell is counted,
                ' which the threshold of five allows.
                If rowFuel.Table.Columns.Contains("Transaction Fee Incl. GST") Then
                    If Decimal.TryParse(rowFuel.Item("Transaction Fee Incl. GST").ToString, dblDecimal) Then
                        rowFuel.Item("_TranFee_") = dblDecimal
                        lValidCells += 1
                    Else
                        ' The fee is set to 0 on a failed parse, but the logged error still makes
                        ' the row a problem.
                        rowFuel.Item("_TranFee_") = 0
                        'Log error with description
                        AppendErrorDescColumn(rowFuel, "Transaction fee $ '" & rowFuel.Item("Transaction Fee Incl. GST") & "' not parsed")
                    End If
                Else
                    rowFuel.Item("_TranFee_") = 0
                End If

                ' A row is valid only with enough parsed cells, a fully configured vehicle and no
                ' logged error. All other rows count as problems.
                If lValidCells >= lValidColumns And bVehicleOnTheRoad And rowFuel.Item(_sErrDescColumnName) = "" Then
                    _lValidRows += 1
                Else
                    _lProblemRows += 1
                    ' Only the first problem row seen while the index is -1 is recorded.
                    If _lFirstRowIndexWithError = -1 Then
                        _lFirstRowIndexWithError = _dtImportedData.Rows.IndexOf(rowFuel)
                    End If
                End If


                If prgProgress IsNot Nothing Then
                    prgProgress.Value += 1
                    prgProgress.Invalidate()
                End If

            Next

            ' Comparison binds tighter than And. The result is therefore (no problem rows) And (at
            ' least one valid row), so an empty file returns False.
            ProcessFuelTransactionImportData = _lProblemRows = 0 And _lValidRows > 0

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Inserts one fuel transaction for each row whose error text is empty, so processing must have
    ''' run first. The return value is the result of the last insert. It stays False when no row
    ''' qualifies. On the first failed insert the function stops, and it does not undo rows already
    ''' inserted.
    ''' </summary>
    Private Function WriteFuelTransactionsFromImport(Optional prgProgress As ProgressBar = Nothing) As Boolean
        ''----------------------------------------------------------------------------
        ''  Description:    Parse each row in imported data for valid fuel transaction
        ''                  and insert them into database
        ''  Created:        08.02.2016
        ''  Modification:
        ''  By whom:
        ''----------------------------------------------------------------------------
        WriteFuelTransactionsFromImport = False
        Try

            ' The three parameter IDs are looked up once before the loop and shared by every
            ' transaction.
            Dim lOdoReadTypeID As Long = _typConnection.prmParameters.GetParamID("ODOMETER_READ_TYPE", SearchParam_Types.NumField1, 3, SearchParam_SortByTypes.Numfield1)
            Dim lCancelledStatusID As Long = _typConnection.prmParameters.GetParamID("FUEL_TRANSACTION_STATUS", SearchParam_Types.NumField1, -1, SearchParam_SortByTypes.Numfield1)
            Dim lImportedStatusID As Long = _typConnection.prmParameters.GetParamID("FUEL_TRANSACTION_STATUS", SearchParam_Types.NumField1, 2, SearchParam_SortByTypes.Numfield1)

            If prgProgress IsNot Nothing Then
                prgProgress.Value = 0
                ' The maximum uses _lValidRows from the last processing run. Processing logs error
                ' text on every row it does not count as valid, so this matches the number of rows
                ' written here.
                prgProgress.Maximum = _lValidRows
                prgProgress.Invalidate()
            End If

            Dim fuelTransaction As cls_TMS_FuelTransaction

            For Each rowFuel As DataRow In _dtImportedData.Rows

                If rowFuel.Item(_sErrDescColumnName) = "" Then

                    fuelTransaction = New cls_TMS_FuelTransaction

                    With fuelTransaction
                        .TransDate = rowFuel.Item("_TranDate_")
                        .TypeID = 0
                        .DriverID = 0
                        .FleetID = rowFuel.Item("_VehID_")
                        ' Val reads only the leading numeric part of the odometer text, so text
                        ' that does not start with a number gives 0.
                        .IndicatedOdomKms = Val(rowFuel.Item("Odometer").ToString)
                        .FuelTypeID = 0
                        .Litres = rowFuel.Item("_Litres_")
                        ' The CPL text is divided by 100, so 189.9 becomes a price of 1.899.
                        .Price = rowFuel.Item("_CPL_") / 100.0
                        .TotalPrice = rowFuel.Item("_Total_")
                        .TransFee = rowFuel.Item("_TranFee_")
                        .PaymentTypeID = 0
                        .AccountCardID = 0
                        .LocationID = 0
                        If rowFuel.Table.Columns.Contains("Site Name") Then
                            .LocationDesc = rowFuel.Item("Site Name")
                        End If
                        .DepotID = 0
                        ' The lower-case column name still finds "Vehicle Registration", because
                        ' DataRow column lookup falls back to a case-insensitive match.
                        .Comment = "Imported for " & rowFuel.Item("Vehicle registration")
                        .StatusID = lImportedStatusID

                        .LastUpdated = Now

                        'import related
                        ._OdoReadingTypeID = lOdoReadTypeID
                        ._CancelledStatusID = lCancelledStatusID
                    End With

                    If prgProgress IsNot Nothing Then
                        prgProgress.Value += 1
                        prgProgress.Invalidate()
                    End If

                    ' Each insert's result overwrites the return value. A False stops the loop and
                    ' leaves later rows unwritten.
                    WriteFuelTransactionsFromImport = clsFuelTransaction.InsertTMS_FuelTransaction(fuelTransaction, _typConnection, 0, False)
                    If Not WriteFuelTransactionsFromImport Then
                        Exit Function
                    End If

                End If

            Next


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

End Class
