' Loads an import file (Excel workbook or comma/tab delimited text) into the in-memory table
' _dtImportedData, then validates it, shows it in a grid and saves it according to
' _eThisImportDestination. LoadInputFile picks a loader by extension. Each loader builds a
' SortedDictionary of row key to field array and hands it to TransferToDatatable, then
' InitializeDatatable. InitializeDatatable records the file's own column count and adds the error
' column plus destination-specific working columns. ProcessImportedTable and SaveImportedTable
' must follow loading, and DisplayInGrid binds whatever table is current. The table, the
' working-column list, the error column name and the progress bar are shared by every step.
Imports ICSGrid
Imports Microsoft.VisualBasic.FileIO

Imports DevExpress.Utils
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid

Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors


Partial Public Class clsImport
    Implements IDisposable



    'Data import specific variables

    Public WriteOnly Property ViewWorkingColumns(ByVal grdImportedData As DBGrid) As Boolean
        Set(ByVal value As Boolean)
            ' The flag is stored before the early return, so it is kept even when there are no
            ' working columns yet to show or hide.
            _bViewWorkingColumns = value
            Try
                ' _lstWorkingColumns is only created in InitialiseDataSpecificColumns, so before
                ' any file is loaded there is nothing to toggle.
                If _lstWorkingColumns Is Nothing Then Return

                If _bViewWorkingColumns Then
                    For Each sColumnName In _lstWorkingColumns
                        clsCommonFunctions.MakeColumnVisible(grdImportedData, sColumnName, _typConnection, 90, "")
                    Next
                Else
                    For Each sColumnName In _lstWorkingColumns
                        ' The error description column is never hidden, so row errors stay visible
                        ' whichever way the flag is set.
                        If sColumnName <> _sErrDescColumnName Then
                            clsCommonFunctions.HideColumn(grdImportedData, sColumnName, _typConnection, "")
                        End If
                    Next
                End If
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' ExtraID1, ExtraID2, ExtraText1 and ExtraText2 are only stored and returned here; nothing in
    ''' these methods reads them.
    ''' </summary>
    Public Property ExtraID1() As Long
        Get
            Return _lExtraID1
        End Get
        Set(ByVal value As Long)
            _lExtraID1 = value
        End Set
    End Property

    Public Property ExtraID2() As Long
        Get
            Return _lExtraID2
        End Get
        Set(ByVal value As Long)
            _lExtraID2 = value
        End Set
    End Property

    Public Property ExtraText1() As String
        Get
            Return _sExtraText1
        End Get
        Set(ByVal value As String)
            _sExtraText1 = value
        End Set
    End Property

    Public Property ExtraText2() As String
        Get
            Return _sExtraText2
        End Get
        Set(ByVal value As String)
            _sExtraText2 = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False when loading fails; errors are reported through the handler rather than
    ''' thrown.
    ''' </summary>
    Public Function LoadInputFile(ByVal sImportingFileName As String) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim sExtension As String = IO.Path.GetExtension(sImportingFileName)

            ' The comparison is case-insensitive through ToUpper, so "Book.Xlsx" goes to Excel.
            ' Any other extension, or none, is parsed as delimited text with the first row as
            ' headers.
            If sExtension.ToUpper = ".XLS" Or sExtension.ToUpper = ".XLSX" Then
                bSuccess = LoadXLSFile(sImportingFileName)
            Else
                bSuccess = LoadCSVFile(sImportingFileName, True)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads one worksheet through late-bound Excel automation, cell by cell, into a dictionary
    ''' keyed from 1. It always treats the first used row as the header row.
    ''' </summary>
    Public Function LoadXLSFile(ByVal sImportingFileName As String) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim dicImportedData As New SortedDictionary(Of Long, String())
            Dim sRowData() As String

            _sFileNameOnly = IO.Path.GetFileName(sImportingFileName)

            Dim missing As Object = System.Reflection.Missing.Value
            Dim objExcel As Object
            Dim objXLSBooks As Object
            Dim objXLSBook As Object
            Dim objXLSSheet As Object
            Dim iColumnStartIndex As Integer = 1
            Dim iRowLastIndex As Integer = 1
            Dim iColumnLastIndex As Integer = 1
            Dim iRowStartIndex As Integer = 1
            Dim iColumnCounter As Integer = 1
            Dim iRowCounter As Integer = 1
            Dim iIndexer As Int64

            ' Needs Excel to be installed; if the object can't be created, the outer Catch reports
            ' it and the method returns False.
            objExcel = CreateObject("Excel.Application")
            ' The inner Try/Finally closes the workbook and quits Excel even when reading a cell
            ' fails. An uncreated workbook variable is still Nothing, so Close is skipped.
            Try
            objExcel.Visible = False   'Let it create but hide it
            objXLSBooks = objExcel.Workbooks

            With objExcel
                ' These application-wide settings are switched off only around Open, so opening
                ' the file raises no prompts and runs no workbook events, and they are restored
                ' straight after.
                .DisplayAlerts = False
                .ScreenUpdating = False
                .EnableEvents = False
                .AskToUpdateLinks = False
            End With

            ' Excel's Open arguments here are UpdateLinks = False and ReadOnly = True, so the
            ' source file is not modified or locked for writing.
            objXLSBook = objXLSBooks.Open(sImportingFileName, False, True)
            With objExcel
                .DisplayAlerts = True
                .ScreenUpdating = True
                .EnableEvents = True
                .AskToUpdateLinks = True
            End With


            ' Val turns a version string such as "16.0" into 16. From version 8 on, only the
            ' active sheet of the opened workbook is read.
            If Val(objExcel.Application.Version) >= 8.0 Then        'If it is Excel 97 or Higher
                objXLSSheet = objExcel.ActiveSheet
            Else
                objXLSSheet = objExcel
            End If

            'Get all the information required to loop on rows and columns
            With objXLSSheet.UsedRange
                ' UsedRange need not start at A1. For a used range of B3:E10, Row = 3 and
                ' Rows.Count = 8 give last row 10, and Column = 2 and Columns.Count = 4 give last
                ' column 5.
                iRowStartIndex = .Row
                iColumnStartIndex = .Column

                iRowLastIndex = iRowStartIndex + .Rows.Count - 1

                iColumnLastIndex = iColumnStartIndex + .Columns.Count - 1
            End With

            ' Keys restart at 1 whatever sheet row the data starts on, so TransferToDatatable
            ' finds the header under key 1.
            iIndexer = 1
            ProgressReset(iRowLastIndex - iRowStartIndex + 1)

            For iRowCounter = iRowStartIndex To iRowLastIndex
                Dim lstRowDataContainer As New List(Of String)
                For iColumnCounter = iColumnStartIndex To iColumnLastIndex
                    With objXLSSheet.Cells(iRowCounter, iColumnCounter)
                        Dim oCellValue As Object = .Value
                        ' Empty cells become "", so every row array is as wide as the used range.
                        ' Dates are written day first with a four-digit year and no zero padding.
                        ' Other values use ToString.
                        If IsDBNull(oCellValue) Or oCellValue Is Nothing Then
                            lstRowDataContainer.Add("")
                        ElseIf TypeOf oCellValue Is Date Then
                            lstRowDataContainer.Add(String.Format("{0:d/M/yyyy}", oCellValue))
                        Else
                            lstRowDataContainer.Add(oCellValue.ToString)
                        End If
                    End With
                Next
                dicImportedData.Add(iIndexer, lstRowDataContainer.ToArray)
                iIndexer += 1
                ProgressIncrement()
            Next

            Finally
                If objXLSBook IsNot Nothing Then objXLSBook.Close()
                objExcel.Quit()
            End Try

            GC.Collect()

            ' Excel data always takes its column names from the first used row.
            bSuccess = TransferToDatatable(dicImportedData, True)
            If bSuccess Then
                bSuccess = InitializeDatatable()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads a delimited text file with TextFieldParser, guessing the delimiter from the start of
    ''' the file. Lines that can't be parsed are skipped and reported together in one message before
    ''' the table is built.
    ''' </summary>
    Public Function LoadCSVFile(ByVal sImportingFileName As String, Optional ByVal HeaderFirstRow As Boolean = True) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim sbErrDescKipppedRows As New System.Text.StringBuilder
            Dim dicImportedData As New SortedDictionary(Of Long, String())
            Dim sRowData() As String

            _sFileNameOnly = IO.Path.GetFileName(sImportingFileName)

            Using reader As New TextFieldParser(sImportingFileName)
                reader.TextFieldType = FieldType.Delimited

                ' j counts loop passes, not parsed rows. A malformed line still advances j and
                ' leaves a gap in the keys. If the first line is malformed, there is no key 1 and
                ' TransferToDatatable's header lookup fails and returns False.
                Dim j As Long = 1
                While Not reader.EndOfData
                    Try
                        'First line to determine the type of separator
                        If j = 1 Then
                            ' PeekChars does not move the reader, so the first line is still
                            ' returned by ReadFields. Tab wins only with strictly more tabs than
                            ' commas in these at most 1000 characters. For example, 3 tabs and 1
                            ' comma gives tab, while a tie, including none of either, gives comma.
                            Dim sFirstLine As String = reader.PeekChars(1000)

                            Dim lCommaCount As Long = sFirstLine.Count(Function(c As Char) c = ","c)

                            If sFirstLine.Count(Function(c As Char) c = ControlChars.Tab) > lCommaCount Then
                                'It is tab delimited
                                reader.SetDelimiters(ControlChars.Tab)
                            Else
                                'It is comma delimited
                                reader.SetDelimiters(",")
                            End If

                        End If

                        sRowData = reader.ReadFields
                        dicImportedData.Add(j, sRowData)

                    Catch ex As MalformedLineException
                        ' Only MalformedLineException is caught per line, so one bad line does not
                        ' stop the read. Any other exception leaves through the outer Catch.
                        sbErrDescKipppedRows.AppendLine("Line " & ex.LineNumber & " is invalid.  Skipping")
                    End Try

                    j += 1
                End While
                reader.Close()
            End Using
            ' The skipped-line warning is shown after the file is closed, and loading continues
            ' with the rows that did parse.
            If sbErrDescKipppedRows.Length > 0 Then _typConnection.chlHandler.MLMsg_Handler(sbErrDescKipppedRows.ToString, MsgBoxStyle.Exclamation)


            'Loading into a data table for display and for processing.  
            'Note: that we follow certain check set to process this file on specific method created for the purpose

            bSuccess = TransferToDatatable(dicImportedData, HeaderFirstRow)
            If bSuccess Then
                bSuccess = InitializeDatatable()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Replaces _dtImportedData with a fresh table. Column names come from key 1, or COL_0, COL_1
    ''' and so on, and data rows from keys at or after the start key. _dtImportedData must already
    ''' exist, since Clear is called on it first.
    ''' </summary>
    Private Function TransferToDatatable(ByVal dicImportedData As SortedDictionary(Of Long, String()), Optional ByVal HeaderFirstRow As Boolean = True) As Boolean
        Dim bSuccess As Boolean
        Dim lRowLoopStartsAt As Integer

        Try
            _dtImportedData.Clear()

            _dtImportedData.Columns.Clear()
            ' Anything still bound to the old table keeps the emptied copy until DisplayInGrid
            ' binds a new DataView.
            _dtImportedData = New DataTable

            ' An empty dictionary leaves a table with no columns and still counts as success.
            If dicImportedData.Count > 0 Then

                If HeaderFirstRow Then
                    lRowLoopStartsAt = 2
                Else
                    lRowLoopStartsAt = 1
                End If

                'Loop down the columns in the first row, if header row is first row, its the header contents, otherwise its generic titles based on column index
                For i As Long = 0 To dicImportedData(1).Count - 1
                    ' The column count comes from the first row only. Longer rows are cut by Take
                    ' below, and shorter rows leave their remaining cells at the column default.
                    Dim dcnColumn As New DataColumn
                    Dim lColumnDuplicateIndex As Integer = 2

                    If HeaderFirstRow Then
                        dcnColumn.ColumnName = dicImportedData(1).ToList(i)
                        dcnColumn.Caption = dicImportedData(1).ToList(i)
                        dcnColumn.ReadOnly = False
                    Else
                        dcnColumn.ColumnName = "COL_" & i
                        dcnColumn.Caption = "COL_" & i
                        dcnColumn.ReadOnly = False
                    End If


                    ' The forced type is chosen from the name before any duplicate suffix is
                    ' added. Unmatched columns stay String. A value that can't convert to Double
                    ' or DateTime makes Rows.Add throw, which ends the transfer with False.
                    Select Case GetColumnForcedDataType(dcnColumn.ColumnName)
                            Case enumDataType.Number
                                dcnColumn.DataType = Type.GetType("System.Double")
                            Case enumDataType.Date
                                dcnColumn.DataType = Type.GetType("System.DateTime")
                        End Select

                        ' Repeated header names get a numeric suffix, so three "Amount" headers
                        ' become Amount, Amount_2 and Amount_3. Generated COL_ names already
                        ' differ by index, so only header names are renamed.
                        While _dtImportedData.Columns.Contains(dcnColumn.ColumnName)
                            If HeaderFirstRow Then
                                dcnColumn.ColumnName = dicImportedData(1).ToList(i) & "_" & lColumnDuplicateIndex.ToString
                                dcnColumn.Caption = dicImportedData(1).ToList(i) & "_" & lColumnDuplicateIndex.ToString
                            Else
                                dcnColumn.ColumnName = "COL_" & i
                                dcnColumn.Caption = "COL_" & i
                            End If

                            lColumnDuplicateIndex += 1
                        End While

                        _dtImportedData.Columns.Add(dcnColumn)
                    Next


                    ' The total counts every dictionary entry, including the header row when there
                    ' is one.
                    ProgressReset(dicImportedData.Count)

                    'loop down to fill up the data
                    For Each j As Long In dicImportedData.Keys.Where(Function(k) k >= lRowLoopStartsAt)
                        ' SortedDictionary returns keys in ascending order, so rows keep their
                        ' file order and gaps left by skipped lines are passed over.
                        Dim arrData As New List(Of String)
                        arrData.AddRange(dicImportedData(j).ToList)
                        ' Empty text becomes DBNull only for non-String columns, because "" can't
                        ' convert to Double or DateTime. For example, with columns String, Double
                        ' and String, the fields {"A1", "", "x", "extra"} add "A1", DBNull and
                        ' "x".
                        _dtImportedData.Rows.Add(arrData.ToArray.Take(_dtImportedData.Columns.Count).Select(Function(s, k) If(s = "" AndAlso _dtImportedData.Columns(k).DataType IsNot GetType(String), CObj(DBNull.Value), CObj(s))).ToArray)

                        ProgressIncrement()
                    Next j
            End If

            ' AcceptChanges marks every loaded row Unchanged, so later row states reflect only
            ' edits made after loading.
            _dtImportedData.AcceptChanges()

            bSuccess = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Captures the file's own column count before working columns are added. For a five-column
    ''' file, the count is 5 and the error column lands at index 5.
    ''' </summary>
    Private Function InitializeDatatable() As Boolean
        Dim bSuccess As Boolean = False

        Try
            'This is just a count of columns in the file in its original status.  Actual Working columns should be the same from here on
            _lActualColumnsInFile = _dtImportedData.Columns.Count

            bSuccess = InitialiseDataSpecificColumns()


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' The lists are created on first use, and the error column is added only if absent, so calling
    ''' this again adds no second copy. GenericNonSpecific succeeds with just the error column;
    ''' unlisted destinations return False.
    ''' </summary>
    Public Function InitialiseDataSpecificColumns() As Boolean
        Dim bSuccess As Boolean = False

        Try
            If _lstWorkingColumns Is Nothing Then _lstWorkingColumns = New List(Of String)
            If _lstEssentialColumns Is Nothing Then _lstEssentialColumns = New List(Of String)

            ' DataColumnCollection rejects duplicate names. If the file itself has a column with
            ' this name, that column is reused as the error column.
            If Not _dtImportedData.Columns.Contains(_sErrDescColumnName) Then
                _dtImportedData.Columns.Add(New DataColumn(_sErrDescColumnName, GetType(String)))
            End If
            If Not (_lstWorkingColumns.Contains(_sErrDescColumnName)) Then _lstWorkingColumns.Add(_sErrDescColumnName)

            Select Case _eThisImportDestination

                Case enumImportGenDestinationType.GLBudget, enumImportGenDestinationType.GLRevisedBudget
                    bSuccess = PrepareBudgetImportColumns()

                Case enumImportGenDestinationType.TMS_FuelTransactions
                    bSuccess = PrepareFuelTransactionColumns()

                Case enumImportGenDestinationType.CreditorInvoice
                    bSuccess = PrepareCreditorInvoiceColumns()


                Case enumImportGenDestinationType.Pricing, enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product
                    ' Template-driven destinations link the data to the template here.
                    ' ProcessImportedTable calls the same link again before validating.
                    bSuccess = LinkIncomingDataToTemplate()

                Case enumImportGenDestinationType.GenericNonSpecific
                    bSuccess = True

                Case Else
                    bSuccess = False
            End Select


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Resets the first-error row, requires a file name unless the import is data-only, and loads
    ''' and checks the template when one is available. It then runs the destination's validation and
    ''' applies grid formatting. GenericNonSpecific falls to Case Else here and returns False.
    ''' </summary>
    Public Function ProcessImportedTable(ByVal gdvImportedData As XtraDBGridView) As Boolean
        Dim bSuccess As Boolean = False

        Try
            _lFirstRowIndexWithError = -1

            ' The early return still runs the Finally block, so the progress bar is hidden.
            If FileNameOnly.Trim = "" And _bDataOnlyImport = False Then Return False

            ' Validation runs against a fixed total of 100 rather than the row count.
            ProgressReset(100)

            ' A template that fails to load only skips the check; validation below still runs.
            If LoadImportTemplate() Then
                'Create if needed a Working table template to link the data to when displaying in the grid
                CheckTemplateWithMessage(True, False, False)
            End If

            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.GLBudget, enumImportGenDestinationType.GLRevisedBudget
                    bSuccess = ProcessBudgetImportData()

                Case enumImportGenDestinationType.TMS_FuelTransactions
                    bSuccess = ProcessFuelTransactionImportData(Nothing)

                Case enumImportGenDestinationType.CreditorInvoice
                    bSuccess = ProcessCreditorInvoiceImportData()


                Case enumImportGenDestinationType.Pricing, enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product
                    bSuccess = LinkIncomingDataToTemplate()
                    If bSuccess Then bSuccess = ProcessTemplateImportDataValidation()

                Case Else
                    bSuccess = False
            End Select

            ' Formatting is applied whatever the validation result.
            Call SetFormatConditionsAndLegend(gdvImportedData)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            If _prgProgress IsNot Nothing Then _prgProgress.Visible = False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Nothing is written unless _bValidToImport is True. Otherwise the method returns False, and
    ''' the Finally block still hides the progress bar.
    ''' </summary>
    Public Function SaveImportedTable(ByVal bSuppressConfirmationMessage As Boolean) As Boolean
        Dim bSuccess As Boolean = False

        Try
            If _bValidToImport = False Then Return False

            ProgressReset(_dtImportedData.Rows.Count)

            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.GLBudget
                    bSuccess = SaveGLBudgetAmount()

                Case enumImportGenDestinationType.GLRevisedBudget
                    bSuccess = SaveGLBudgetRevisedAmount()

                Case enumImportGenDestinationType.CreditorInvoice
                    bSuccess = WriteCreditorInvoiceToClass()

                Case enumImportGenDestinationType.TMS_FuelTransactions
                    ' Both fuel writes run in order, and only the second call's result is
                    ' returned.
                    bSuccess = WriteFuelTransactionsToCreditorInvoice()
                    bSuccess = WriteFuelTransactionsFromImport(Nothing)

                Case enumImportGenDestinationType.Pricing
                    ' The database write runs only after the class step succeeds, and both steps
                    ' receive the same suppression flag.
                    bSuccess = WritePricingRateCardsToClass(bSuppressConfirmationMessage)
                    If bSuccess Then bSuccess = WritePricingRateCardsToDB(bSuppressConfirmationMessage)

                Case enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product
                    bSuccess = WriteProductDataToClass(bSuppressConfirmationMessage)
                    If bSuccess Then bSuccess = WriteProductDataToDB(bSuppressConfirmationMessage)

                Case Else
                    bSuccess = False
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            If _prgProgress IsNot Nothing Then _prgProgress.Visible = False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Rebuilds the grid layout from the current table, with one text column per DataTable column.
    ''' Working columns and the error column are read-only, and file columns stay editable. It then
    ''' binds a new DataView, moves to the first error row and applies the visibility flags.
    ''' </summary>
    Public Sub DisplayInGrid(ByVal grdImportedData As DBGrid, Optional ByVal bShowAllFileColumns As Boolean = False, Optional ByVal bShowWorkingColumns As Boolean = False)

        Try
            Dim tsImport As New DataGridTableStyle

            grdImportedData.InitialiseGrid("ImportedData", _typConnection.dbcConnector, _typConnection.chlHandler)       'It is important that the name matches the table.tablename of the dataset used

            ' Unbinding and clearing styles first stops columns from a previous import staying in
            ' the layout.
            grdImportedData.DataSource = Nothing
            grdImportedData.TableStyles.Clear()

            tsImport.MappingName = "ImportedData"

            tsImport.RowHeadersVisible = True
            tsImport.ReadOnly = False

            grdImportedData.TableStyles.Add(tsImport)

            For Each dcnColumnToAdd As DataColumn In ImportedTable.Columns
                Dim dtcColumnStyle As New ICSGrid.DataGridTextColumn()
                Dim iColumnWidth As Integer
                Dim bIsWorkingColumn As Boolean

                ' Pricing matches the first Case, so it always gets 90. Only IMS and WMS product
                ' imports get 150 for the first two columns and 70 for the rest.
                Select Case ImportDestination
                    Case enumImportGenDestinationType.Pricing
                        iColumnWidth = 90

                    Case enumImportGenDestinationType.Pricing, enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product
                        If ImportedTable.Columns.IndexOf(dcnColumnToAdd) < 2 Then
                            iColumnWidth = 150
                        Else
                            iColumnWidth = 70
                        End If
                    Case Else
                        iColumnWidth = 90

                End Select

                bIsWorkingColumn = False

                ' Matching is by Caption. TransferToDatatable sets Caption equal to the name, and
                ' the error column's caption defaults to its name.
                For Each sCol In _lstWorkingColumns
                    If sCol = dcnColumnToAdd.Caption Then
                        bIsWorkingColumn = True
                        Exit For
                    End If
                Next

                ' The error column is always 200 wide and read-only, even if it is missing from
                ' the working list.
                If _sErrDescColumnName = dcnColumnToAdd.Caption Then
                    iColumnWidth = 200
                    bIsWorkingColumn = True
                End If

                dtcColumnStyle.ReadOnly = bIsWorkingColumn

                gcmlFunction.SetGridCol(dtcColumnStyle, dcnColumnToAdd.Caption, dcnColumnToAdd.Caption, iColumnWidth, grdImportedData, HorizontalAlignment.Left, "", 1)

            Next

            ' A new DataView makes the grid follow the table that TransferToDatatable last
            ' created.
            grdImportedData.DataSource = New DataView(ImportedTable)

            ' For a first-error index of 5, the current row is set to 5 and then 4. For index 0 it
            ' is set to 1, and -1 leaves the position alone.
            If _lFirstRowIndexWithError > -1 Then
                If _lFirstRowIndexWithError > 0 Then
                    grdImportedData.CurrentRowIndex = _lFirstRowIndexWithError
                    grdImportedData.CurrentRowIndex = _lFirstRowIndexWithError - 1
                Else
                    grdImportedData.CurrentRowIndex = _lFirstRowIndexWithError + 1
                End If
            End If

            ' Visibility is set after binding so the columns exist. ViewWorkingColumns runs last,
            ' so its setting is the one left in place for any column both touch.
            ViewAllFileColumns(grdImportedData) = bShowAllFileColumns
            ViewWorkingColumns(grdImportedData) = bShowWorkingColumns

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try


    End Sub

End Class
