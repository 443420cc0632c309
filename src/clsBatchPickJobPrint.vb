''' <summary>
''' Builds paginated pick-slip pages for a batch pick job, or for a pick job made up in memory from
''' a batch card, by filling stored markup templates with job, bin and batch data, then previews or
''' prints them. Shared entry points create one instance per job; the constructor gathers lookups,
''' the shared template cache and the pick and bin rows, and PrintDocument then loops page by page.
''' Each page takes the header, then the line section, then the procedure and notes sections when
''' enabled, each using the height left and setting _bMoreToCome when out of room. Member counters
''' and done flags let the next page resume where the last one stopped, and page numbers and images
''' are filled in once all pages exist.
''' </summary>
Public Class clsBatchPickJobPrint
    ''' <summary>
    ''' Every section's available space is this height minus what the page already holds and the
    ''' footer height, so template heights are in the same units.
    ''' </summary>
    Private Const dPageHeight As Double = 297 'ht of the A4 page
    ''' <summary>
    ''' Template cache shared by all instances: it maps each format row's Code (DocumentHeader,
    ''' LineDetail, BinLine and so on) to its parameter object, and stays Nothing until a
    ''' LoadFormats call succeeds.
    ''' </summary>
    Private Shared _hstPrintFormat As Hashtable
    ''' <summary>
    ''' With the language and format name below, this records which template set the cache holds;
    ''' the constructor rebuilds the cache when either differs, or when the stored rows changed
    ''' after this newest LastUpdated value.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    Private Shared _lLastLanguageID As Long
    Private Shared _sLastFormatName As String
    ''' <summary>
    ''' Markup of the page being built; PrintDocument moves it into _sPages when the next page
    ''' starts, and later reuses it as scratch while stamping page numbers.
    ''' </summary>
    Private _stbCurrentPage As New System.Text.StringBuilder
    Private _sPages() As String
    ''' <summary>
    ''' Pages started so far; zero means the first page is still open, so there is no finished page
    ''' to save yet.
    ''' </summary>
    Private _iPageNumber As Integer
    Private _lCurrentID As Long
    ''' <summary>
    ''' Index of the pick line where the line section stops and the next page resumes; it is also
    ''' the loop variable of GetLines, so helpers reading it always see the current row.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Index of the next procedure line to print, kept across pages in the same way.
    ''' </summary>
    Private _iProcCounter As Integer
    ''' <summary>
    ''' Index of the next bin row within the current pick line; it goes back to zero only after
    ''' every bin of that line has printed.
    ''' </summary>
    Private _iBatchLineCounter As Integer
    ''' <summary>
    ''' Set when a line's bin rows overflow a page, so the line repeats on the next page with the
    ''' continued label instead of its quantity and is not counted in the totals twice.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set by any section that runs out of room; it keeps the page loop going and stops later
    ''' sections from printing on the same page.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Text left over when a procedure line or the notes block was split at a page break; the next
    ''' call prints it first. The procedure and notes sections share it, which holds because notes
    ''' only run once the procedure section is finished.
    ''' </summary>
    Private _sRemainingText As String
    Private _bReprinted As Boolean
    Private _bPrintFromBatchCard As Boolean
    ''' <summary>
    ''' Height already used on the current page, starting with the header and growing as each
    ''' section reports its height.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    Private _typPickJob As cls_FML_BatchPickJob
    Private _lLastLineID As Long
    Private _hstImages As New Hashtable
    Private _typCompanyInfo As cls_CompanyInfo
    ''' <summary>
    ''' Pick lines to print, in table 0; the rows can be replaced by generated materials, can gain
    ''' parent-batch rows, and receive UOM data written back by PopulateLineStorageFields.
    ''' </summary>
    Private _dtsPickLines As DataSet
    ''' <summary>
    ''' Bin and batch rows for the job's own lines, including synthetic pending rows; filtered per
    ''' line while printing.
    ''' </summary>
    Private _dtvBinDetails As DataView
    ''' <summary>
    ''' Bin rows for lines copied from the parent batch card, kept apart because those lines are
    ''' numbered separately from the job's own lines.
    ''' </summary>
    Private _dtvParentBinDetails As DataView
    Private _typWIPBinLocation As cls_WMS_BinLocation
    Private _typBatchCard As cls_FML_BatchCard
    Private _typParentBatch As cls_FML_BatchCard
    Private _sOrderNo As String = ""
    Private _sProductCode As String = ""
    Private _sProductDesc As String = ""
    Private _sWorkCentreCode As String = ""
    Private _sWorkCentreDesc As String = ""
    Private _sFormulaCode As String = ""
    Private _sFormulaDesc As String = ""
    Private _sLastMix As String
    Private _bPrintProcedure As Boolean
    Private _bPrintNotes As Boolean
    Private _sContinued As String
    Private _sPending As String
    ''' <summary>
    ''' Done flags for the line and procedure sections: once set, the section returns an empty
    ''' string on every later page.
    ''' </summary>
    Private _bBatchBinHasPrinted As Boolean
    Private _bProcedureHasPrinted As Boolean
    Private _sCurrentUser As String
    ''' <summary>
    ''' Running totals for the line footer and the preweigh subtotal, kept across pages so the
    ''' footer on the last page covers every counted line.
    ''' </summary>
    Private _decTotalLineQty As Decimal
    Private _decTotalFormulaLineQty As Decimal
    ''' <summary>
    ''' Batch pick defaults shared by all instances, loaded by the first constructor call and reused
    ''' afterwards.
    ''' </summary>
    Private Shared _typBatchPickDefaults As clsDefaultValueVar

    Public ReadOnly Property HasLinesToPrint(typConnection As clsConnectionVars) As Boolean
        Get
            Try
                'Return false if there are no lines to print
                'There should be no pick completed with no lines being issued in batch pick
                'Stockdept which progamically entered straight to pick completed should not be printed
                If typConnection.dbcConnector.DatasetIsEmpty(_dtsPickLines) = DBConnector.TrueFalseErrorType.False Then
                    ' Only rows with a positive Quantity count, so a job whose lines are all zero
                    ' or negative reports nothing to print; an empty or failed dataset also gives
                    ' False.
                    Dim dtvPartlines As New DataView(_dtsPickLines.Tables(0))
                    dtvPartlines.RowFilter = "Quantity > 0"
                    If dtvPartlines.Count > 0 Then
                        Return True
                    End If
                End If

                Return False
            Catch ex As Exception
                ' Any exception is reported and treated as nothing to print.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Images gathered from the finished pages by PrintDocument; callers that print several jobs
    ''' directly hand this table to the printer.
    ''' </summary>
    Public ReadOnly Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

    ''' <summary>
    ''' Previews one existing pick job; the job is loaded by ID unless the caller passes it, and the
    ''' reprint flag only changes the header's reprint label.
    ''' </summary>
    Public Shared Sub PrintPickSlip(lPickJobID As Long, typConnection As clsConnectionVars, Optional bReprint As Boolean = False, Optional typPickJob As cls_FML_BatchPickJob = Nothing, Optional typBatchCard As cls_FML_BatchCard = Nothing)
        Dim clsReportProcessing As clsBatchPickJobPrint

        Try
            If typPickJob Is Nothing Then
                typPickJob = clsBatchPickJob.GetFML_BatchPickJob(lPickJobID, typConnection)
            End If

            ' False marks this as a stored pick job, so its saved lines are printed rather than
            ' materials generated from the batch card.
            clsReportProcessing = New clsBatchPickJobPrint(typPickJob, False, typConnection, typBatchCard, bReprint)
            clsReportProcessing.PrintDocument(True, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Prints several pick jobs in one run without preview: each job is paginated on its own, so
    ''' its page numbers restart, and all pages then go to the printer together.
    ''' </summary>
    Public Shared Sub PrintBatchPickJobs(lstPickJobs As List(Of Long), typConnection As clsConnectionVars, Optional pstSettings As Drawing.Printing.PrinterSettings = Nothing)
        Dim clsReportProcessing As clsBatchPickJobPrint
        Dim htbImages As New Hashtable
        Dim sAllPages() As String = {}
        Dim iIndex2 As Integer
        Dim i As Integer
        Dim sPages() As String
        Dim iIndex As Integer
        Dim typPickJob As cls_FML_BatchPickJob

        Try
            For i = 0 To lstPickJobs.Count - 1
                typPickJob = clsBatchPickJob.GetFML_BatchPickJob(lstPickJobs(i), typConnection)
                clsReportProcessing = New clsBatchPickJobPrint(typPickJob, False, typConnection)
                sPages = clsReportProcessing.PrintDocument(False, typConnection)
                ' Each pass replaces htbImages with the current report's image table, so the table
                ' sent to the printer is the one from the last report.
                htbImages = clsReportProcessing.Images

                ' Appends this job's pages: with 3 pages held and 2 new, the array grows to 5 and
                ' the new pages land at indices 3 and 4; an empty page array leaves it unchanged.
                iIndex = sAllPages.Length
                ReDim Preserve sAllPages(sAllPages.Length + sPages.Length - 1)
                For iIndex2 = 0 To sPages.Length - 1
                    sAllPages(iIndex + iIndex2) = sPages(iIndex2)
                Next
            Next i

            ' Nothing is sent when no job produced a page; printer settings are used when given,
            ' otherwise the other PrintToPrinter overload is called.
            If sAllPages.Length > 0 Then
                Dim pvwPrintPreview As New Print_Preview.PrintPreview(False)

                If Not pstSettings Is Nothing Then
                    pvwPrintPreview.PrintToPrinter(sAllPages, typConnection.chlHandler.ApplicationObject, pstSettings, htbImages)
                Else
                    pvwPrintPreview.PrintToPrinter(sAllPages, typConnection.chlHandler.ApplicationObject, htbImages, True)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Prints a pick slip straight from a batch card by making an unsaved pick job in memory, with
    ''' the batch number as pick number, issue 1, today's date and the card's warehouse; the
    ''' instance then builds its lines from the card's materials.
    ''' </summary>
    Public Shared Sub PrintBatchCardPickSlip(lBatchCardID As Long, typConnection As clsConnectionVars, Optional typBatchCard As cls_FML_BatchCard = Nothing)
        Dim clsReportProcessing As clsBatchPickJobPrint
        Dim typNewPickJob As cls_FML_BatchPickJob
        Dim sSQL As String = ""

        Try

            typNewPickJob = New cls_FML_BatchPickJob
            If typBatchCard Is Nothing Then
                typBatchCard = clsBatchCard.GetFML_BatchCard(lBatchCardID, typConnection, True)
            End If

            typNewPickJob.BatchCardID = lBatchCardID
            typNewPickJob.PickNumber = typBatchCard.BatchNumber
            typNewPickJob.IssueNo = 1
            typNewPickJob.PickDate = Today
            typNewPickJob.WarehouseID = typBatchCard.WarehouseID

            ' True makes GetBinDetails call PopulateBatchLines, replacing stored pick lines with
            ' generated ones.
            clsReportProcessing = New clsBatchPickJobPrint(typNewPickJob, True, typConnection, typBatchCard)
            ' When no line has a positive quantity, a message is shown instead and the card's
            ' status is left alone.
            If clsReportProcessing.HasLinesToPrint(typConnection) Then
                clsReportProcessing.PrintDocument(True, typConnection)

                'sf-13409 update batch card status to In Progress
                If typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection) Then
                    typBatchCard.StatusID = clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection)
                    sSQL = "UPDATE FML_BatchCard SET StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection)
                    sSQL &= " WHERE ID = " & lBatchCardID
                    sSQL &= " AND StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)
                    clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
                End If
            Else
                typConnection.chlHandler.MLMsg_Handler("clsBatchPickJobPrint_1", MsgBoxStyle.Exclamation)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Bulk form of PrintBatchCardPickSlip: cards with nothing to print are skipped, the rest are
    ''' paginated separately and sent to the printer in one run without preview.
    ''' </summary>
    Public Shared Sub PrintBulkBatchCardPickSlips(lstBatchCards As List(Of Long), typConnection As clsConnectionVars, Optional pstSettings As Drawing.Printing.PrinterSettings = Nothing)
        Try
            Dim clsReportProcessing As clsBatchPickJobPrint
            Dim htbImages As New Hashtable
            Dim sAllPages() As String = {}
            Dim typNewPickJob As cls_FML_BatchPickJob
            Dim iIndex2 As Integer
            Dim i As Integer
            Dim sSQL As String = ""
            Dim sPages() As String
            Dim iIndex As Integer
            Dim typBatchCard As cls_FML_BatchCard

            For i = 0 To lstBatchCards.Count - 1
                typNewPickJob = New cls_FML_BatchPickJob
                ' Each card is loaded here by ID, with the same loading flag as the single-card
                ' path uses when no card is passed.
                typBatchCard = clsBatchCard.GetFML_BatchCard(lstBatchCards(i), typConnection, True)

                typNewPickJob.BatchCardID = lstBatchCards(i)
                typNewPickJob.PickNumber = typBatchCard.BatchNumber
                typNewPickJob.IssueNo = 1
                typNewPickJob.PickDate = Today
                typNewPickJob.WarehouseID = typBatchCard.WarehouseID

                clsReportProcessing = New clsBatchPickJobPrint(typNewPickJob, True, typConnection, typBatchCard)
                If clsReportProcessing.HasLinesToPrint(typConnection) Then
                    sPages = clsReportProcessing.PrintDocument(False, typConnection)
                    htbImages = clsReportProcessing.Images

                    iIndex = sAllPages.Length
                    ReDim Preserve sAllPages(sAllPages.Length + sPages.Length - 1)
                    For iIndex2 = 0 To sPages.Length - 1
                        sAllPages(iIndex + iIndex2) = sPages(iIndex2)
                    Next
                End If
            Next i

            If sAllPages.Length > 0 Then
                Dim pvwPrintPreview As New Print_Preview.PrintPreview(False)

                If Not pstSettings Is Nothing Then
                    pvwPrintPreview.PrintToPrinter(sAllPages, typConnection.chlHandler.ApplicationObject, pstSettings, htbImages)
                Else
                    pvwPrintPreview.PrintToPrinter(sAllPages, typConnection.chlHandler.ApplicationObject, htbImages, True)
                End If
                ' The status update is built from every ID in the input list and runs only after
                ' printing; the Entered condition limits it to cards still in that state. An empty
                ' list yields no pages, so this branch never builds an empty IN list.
                sSQL = "UPDATE FML_BatchCard SET StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection)
                sSQL &= " WHERE ID IN("
                For i = 0 To lstBatchCards.Count - 1
                    If i > 0 Then
                        sSQL &= ", "
                    End If
                    sSQL &= lstBatchCards.Item(i)
                Next
                sSQL &= ") AND StatusID = " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection)
                clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            Else
                typConnection.chlHandler.MLMsg_Handler("clsBatchPickJobPrint_1", MsgBoxStyle.Exclamation)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the shared template cache for one format name; each parameter row becomes a cache
    ''' entry keyed by its Code column.
    ''' </summary>
    Private Sub LoadFormats(sFormatName As String, typConnection As clsConnectionVars)
        Dim dtsTemp As DataSet
        Dim typParam As ManageParameters.cls_Param
        Dim iLoop As Integer

        Try
            dtsTemp = typConnection.prmParameters.GetParamDataset(sFormatName, True)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                ' An empty or failed read leaves the previous cache and its recorded name
                ' untouched, so the next constructor asking for this format name tries to load it
                ' again.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub

                Case DBConnector.TrueFalseErrorType.True
                    Exit Sub

                Case DBConnector.TrueFalseErrorType.False
                    ' The language is recorded with the cache so a later language change triggers
                    ' a reload.
                    _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID

                    ' A new table replaces the shared one before it is filled; if two rows share a
                    ' Code, the last one read wins.
                    _hstPrintFormat = New Hashtable
                    For iLoop = 0 To dtsTemp.Tables(0).Rows.Count - 1
                        typParam = typConnection.prmParameters.PopulateParam(dtsTemp, iLoop)
                        _hstPrintFormat(dtsTemp.Tables(0).Rows.Item(iLoop).Item("Code")) = typParam
                    Next iLoop

                    ' Sorting the rows by LastUpdated descending and taking the first gives the
                    ' newest timestamp, which the constructor later passes to IsUpdatedSince.
                    _dteLastUpdated = CType((New DataView(dtsTemp.Tables(0), "", "LastUpdated DESC", DataViewRowState.CurrentRows)).Item(0).Item("LastUpdated"), Date)
                    _sLastFormatName = sFormatName
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Private, so instances come only from the shared entry points. It gathers everything the page
    ''' builders read, in an order that matters: procedure lines must be populated before
    ''' GetParentPartsList appends the parent's lines, and GetBinDetails must fill _dtsPickLines
    ''' before parent rows are added to it.
    ''' </summary>
    Private Sub New(typPickJob As cls_FML_BatchPickJob, bPrintFromBatchCard As Boolean, typConnection As clsConnectionVars, Optional typBatchCard As cls_FML_BatchCard = Nothing, Optional bReprint As Boolean = False)

        Try
            Dim sFormatName As String = "BATCH_PICK_JOB_PRINTING_FORMAT"
            Dim typWarehouse As cls_WMS_Warehouse
            Dim lPickSlipFmlDefinitionID As Long
            Dim sSQL As String = ""

            ' Created only when still Nothing, so the defaults are read once and then shared by
            ' every later instance.
            If _typBatchPickDefaults Is Nothing Then
                _typBatchPickDefaults = New clsDefaultValueVar(typConnection, "BATCH_CARD_PICK")
            End If

            _bReprinted = bReprint
            _bPrintFromBatchCard = bPrintFromBatchCard
            ' Both flags compare the numeric value of the stored default with the numeric value of
            ' the Yes parameter; any other value turns the section off.
            _bPrintProcedure = (Val(_typBatchPickDefaults.GetValue("BATCHPICK_PROCEDURE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes)))
            _bPrintNotes = (Val(_typBatchPickDefaults.GetValue("BATCHPICK_NOTES", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes)))

            _typPickJob = typPickJob
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            ' A batch card passed in is used as it stands; otherwise it is loaded by the pick
            ' job's BatchCardID.
            If Not typBatchCard Is Nothing Then
                _typBatchCard = typBatchCard
            Else
                _typBatchCard = clsBatchCard.GetFML_BatchCard(typPickJob.BatchCardID, typConnection)
            End If

            ' A product group ID of zero is filled from the product, because the format lookup
            ' below depends on it.
            If _typBatchCard._ProductGroupID = 0 Then
                _typBatchCard._ProductGroupID = clsProduct.GetProductGroupID(_typBatchCard.ProductID, typConnection)
            End If

            ' NumField1 of the product group's PRODUCT_GROUP_FORMULA parameter may point to a
            ' ParamDescHeader row; gcmlFunction.GetValue is given -1 here, and only a positive ID
            ' replaces the default format name.
            lPickSlipFmlDefinitionID = gcmlFunction.GetValue(clsParamVar.GetValue(typConnection, "PRODUCT_GROUP_FORMULA", ManageParameters.ReturnTypes.ID, _typBatchCard._ProductGroupID, ManageParameters.ReturnTypes.NumField1), -1)
            If lPickSlipFmlDefinitionID > 0 Then
                sSQL = "SELECT ParamName as Param FROM ParamDescHeader WHERE ID = " & lPickSlipFmlDefinitionID

                Dim dts As DataSet
                dts = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.False
                        ' A blank name keeps the default format; an empty query does the same, and
                        ' a failed one is reported before falling through with the default.
                        If Not dts.Tables(0).Rows(0).Item("Param").ToString = "" Then
                            sFormatName = dts.Tables(0).Rows(0).Item("Param")
                        End If
                End Select
            End If

            If _bPrintProcedure Then
                ' The procedure lines are loaded onto the batch card here because
                ' GetProcedureLines and GetParentPartsList both read its BatchProcLines array.
                clsBatchCardProcLine.PopulateProcedureLines(_typBatchCard, typConnection)
            End If

            Dim typProduct As New clsProduct
            Dim typWorkCentre As New clsFMWorkCentre
            Dim typFormula As New clsFormula
            Dim typCurrentUser As New ICS_Security.clsUser
            Dim lProductGroup As Long
            Dim typProductGroupParam As ManageParameters.cls_Param

            ' Translated labels: _sContinued marks continued sections, lines and mix names, and
            ' _sPending labels bin rows not yet allocated, falling back to the English word when
            ' no translation exists.
            _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS",,"(Cont.)")
            _sPending = typConnection.prmParameters.GetParamID("TRANSLATIONS",,"Pending")
            If _sPending = "" Then
                _sPending = "Pending"
            End If

            ' Each GetDetails call fills code and description fields by ID for the header
            ' placeholders; the current user's name is kept for the footer's printed-by text.
            typProduct.GetDetails(_typBatchCard.ProductID, _sProductCode, _sProductDesc, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            typWorkCentre.GetDetails(_typBatchCard.FMWorkCentreID, _sWorkCentreCode, _sWorkCentreDesc, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            typFormula.GetDetails(_typBatchCard.FormulaID, _sFormulaCode, _sFormulaDesc, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            typCurrentUser.GetDetails(typConnection.chlHandler.UserID, "", _sCurrentUser,,, AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

            lProductGroup = clsProduct.GetProductGroupID(_typBatchCard.ProductID, typConnection)
            ' The product group parameter read here decides below whether parent-batch lines are
            ' added.
            typProductGroupParam = typConnection.prmParameters.GetParamClass("PRODUCT_GROUP", lProductGroup)

            typWarehouse = clsWarehouse.GetWarehouse(typConnection, typPickJob.WarehouseID)
            ' The warehouse's WIP bin code is shown in the header.
            _typWIPBinLocation = clsBinLocation.GetWMS_BinLocation(typWarehouse.WIPBinLocationID, typConnection)

            'Load the report formats if not already loaded, else check that we don't need to reload them
            If _hstPrintFormat Is Nothing Or _
                typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Or _
                _sLastFormatName <> sFormatName Then

                ' The cache is rebuilt when it is empty, when the UI language changed, or when
                ' this job needs a different format name; otherwise it is rebuilt only if the
                ' stored format changed after the cached LastUpdated time.
                LoadFormats(sFormatName, typConnection)
            Else
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, sFormatName, typConnection) Then
                    LoadFormats(sFormatName, typConnection)
                End If
            End If

            ' Loads pick lines and bin rows; it has to run before GetParentPartsList, which
            ' appends to those lines.
            GetBinDetails(typConnection)
            'Get the parent details if the product of the batch card is a child
            If typProductGroupParam.FlagField2 = 0 And typProductGroupParam.FlagField4 = 0 AndAlso typConnection.prmParameters.GetParamClass("PRODUCT_GROUP_FORMULA", _
                                                                ManageParameters.SearchParam_SortByTypes.ID, _
                                                                lProductGroup).FlagField2 = 1 Then
                ' Parent lines are added only when the product group's FlagField2 and FlagField4
                ' are both 0 and the PRODUCT_GROUP_FORMULA parameter's FlagField2 is 1;
                ' GetParentPartsList also returns early when the card has no parent.
                GetParentPartsList(_typBatchCard, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds every page, stamps page numbers, gathers images, previews when asked and returns the
    ''' pages for callers that print several jobs together. The header is built once and reused on
    ''' every page, and the first GetFooter call is made only to learn the footer height so each
    ''' section can leave room for it.
    ''' </summary>
    Private Function PrintDocument(bPreview As Boolean, typConnection As clsConnectionVars) As String()

        Dim sPrintLine As String = ""
        Dim iFooterHeight As Integer
        Dim iLineHeight As Integer
        Dim iHeaderHeight As Integer

        Try
            _sPages = New String() {}
            sPrintLine = GetHeader(iHeaderHeight, typConnection)
            GetFooter(iFooterHeight, typConnection)

            ' Each pass produces one page. _bMoreToCome is cleared at the start and set again by
            ' whichever section runs out of space, which ends that page and starts another; a pass
            ' in which every section finishes ends the loop.
            _bMoreToCome = True
            While _bMoreToCome
                _bMoreToCome = False             'will be true if we find another line
                If _iPageNumber > 0 Then    'if this is not the first page
                    ' The previous page is saved only when the next one starts, which leaves the
                    ' last page open for the save after the loop.
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder()
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1

                'Add the header
                _stbCurrentPage.Append(sPrintLine)
                ' The header's height is counted first, so every section below is placed after it.
                _iCurrPageHeight += iHeaderHeight

                iLineHeight = 0
                If Not _bMoreToCome Then 'we're finished with the jobs
                    ' Each section gets the height left between what the page holds and the
                    ' footer, e.g. 297 minus a 60 header minus a 20 footer leaves 217 for the
                    ' first section; it reports the height it used through iLineHeight, which is
                    ' added before the next section is asked.
                    _stbCurrentPage.Append(GetLines(dPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, typConnection))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If

                ' The procedure and notes sections run only when every earlier section finished on
                ' this page, so sections never interleave across a page break.
                If _bPrintProcedure And Not _bMoreToCome Then
                    _stbCurrentPage.Append(GetProcedureLines(dPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, typConnection))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If

                If _bPrintNotes And Not _bMoreToCome Then
                    _stbCurrentPage.Append(GetNotes(dPageHeight - _iCurrPageHeight - iFooterHeight, iLineHeight, typConnection))
                    _iCurrPageHeight += iLineHeight
                    iLineHeight = 0
                End If

                ' The footer is positioned from _iCurrPageHeight, so it follows whatever this page
                ' holds.
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))
            End While

            'Add the last page
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            'Update all the page numbers
            For iLineHeight = 0 To _sPages.Length - 1
                _stbCurrentPage = New Text.StringBuilder(_sPages(iLineHeight))
                _stbCurrentPage.Replace("%PageNo%", CStr(iLineHeight + 1) & " / " & _sPages.Length)
                _sPages(iLineHeight) = _stbCurrentPage.ToString

                'Get any images now while we can be sure this is in the correct format (i.e. HTML)
                clsPrinting.GetPrintingImages(_sPages(iLineHeight), _hstImages, typConnection)
            Next iLineHeight

            'Show preview or print to printer
            Dim typPrint As New Print_Preview.PrintPreview(False)

            If bPreview Then
                ' Superusers get the preview in editing mode; without preview the pages are only
                ' returned.
                If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    typPrint.EditingMode = True
                End If
                typPrint.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return _sPages

    End Function

    ''' <summary>
    ''' Fills the DocumentHeader template once per document and returns its height through
    ''' iSectionHeight; values are HTML-encoded before insertion because the pages are HTML.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim sHeader As String = ""
        Dim typCurrentUser As New ICS_Security.clsUser
        Dim sCurrentUserName As String = ""

        Try
            Dim stbHeader As New System.Text.StringBuilder
            Dim csCompInfo As cls_CompanyInfo
            Dim csAddress As cls_Address
            Dim sCompanyDetails As String = ""

            'process the document header
            stbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection))

            ' The reprint label is translated text for a reprint and blank otherwise, so the
            ' placeholder never shows.
            If _bReprinted Then
                stbHeader.Replace("%Reprint%", typConnection.prmParameters.GetParamID("TRANSLATIONS",,"Reprint"))
            Else
                stbHeader.Replace("%Reprint%", "")
            End If

            csCompInfo = _typCompanyInfo
            With csCompInfo
                csAddress = .PostalAddress
                ' Company details put the postal address line first, then suburb, state and
                ' postcode on the next line.
                sCompanyDetails = csAddress.Address & vbCrLf & csAddress.Suburb & " " & csAddress._StateCode & " " & csAddress.Postcode
                csAddress = Nothing
                stbHeader.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(.ABN))
                stbHeader.Replace("%CompanyDetails%", System.Web.HttpUtility.HtmlEncode(sCompanyDetails))
                stbHeader.Replace("%CompanyPhone%", System.Web.HttpUtility.HtmlEncode(.TelephoneNo))
                stbHeader.Replace("%CompanyFax%", System.Web.HttpUtility.HtmlEncode(.FaxNo))
            End With

            stbHeader.Replace("%PickNo%", System.Web.HttpUtility.HtmlEncode(_typPickJob.PickNumber))
            stbHeader.Replace("%PrintDate%", System.Web.HttpUtility.HtmlEncode(_typPickJob.PickDate))
            stbHeader.Replace("%Notes%", System.Web.HttpUtility.HtmlEncode(_typPickJob.Notes))

            stbHeader.Replace("%OrderNo%", System.Web.HttpUtility.HtmlEncode(_sOrderNo))
            stbHeader.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(_sProductCode))
            stbHeader.Replace("%ProductDesc%", System.Web.HttpUtility.HtmlEncode(_sProductDesc))
            stbHeader.Replace("%FormulaCode%", System.Web.HttpUtility.HtmlEncode(_sFormulaCode))
            stbHeader.Replace("%FormulaDesc%", System.Web.HttpUtility.HtmlEncode(_sFormulaDesc))
            stbHeader.Replace("%Version%", _typBatchCard.Formula.Version)
            stbHeader.Replace("%WorkCentreCode%", System.Web.HttpUtility.HtmlEncode(_sWorkCentreCode))
            stbHeader.Replace("%WorkCentreDesc%", System.Web.HttpUtility.HtmlEncode(_sWorkCentreDesc))
            stbHeader.Replace("%BatchNumber%", System.Web.HttpUtility.HtmlEncode(_typBatchCard.BatchNumber))
            stbHeader.Replace("%WIPLocation%", System.Web.HttpUtility.HtmlEncode(_typWIPBinLocation.Code))
            ' The entered-by name comes from the pick job's EnteredByID, separate from the
            ' printing user shown in the footer.
            typCurrentUser.GetDetails(_typPickJob.EnteredByID, "", sCurrentUserName, , , AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            stbHeader.Replace("%EnteredByName%", System.Web.HttpUtility.HtmlEncode(sCurrentUserName))

            sHeader = stbHeader.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sHeader
    End Function

    ''' <summary>
    ''' Fills DocumentFooter for the current page. It reads _iCurrPageHeight, so on each page it is
    ''' called after all sections have added their heights.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim sFooter As String = ""

        Try
            Dim stbFooter As New System.Text.StringBuilder

            'process the document footer
            stbFooter.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection))
            ' The footer's LineYPlus position is set from the height used so far on this page.
            clsCommonFunctions.SetXMLPosition(stbFooter, "LineYPlus", _iCurrPageHeight, typConnection)

            ' Keeps the last two digits of a four-digit year.
            stbFooter.Replace("%Year%", Now.Year.ToString("00").Substring(2))
            stbFooter.Replace("%PrintedByName%", System.Web.HttpUtility.HtmlEncode(_sCurrentUser))
            stbFooter.Replace("%PrintWhen%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")))

            sFooter = stbFooter.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sFooter
    End Function

    ''' <summary>
    ''' Prints as many pick lines, mix labels, bin rows and totals as fit in iAvailable, starting at
    ''' _iLineCounter, and adds the height used to iSectionHeight. It sets _bMoreToCome when
    ''' something does not fit, so PrintDocument starts a new page, and sets _bBatchBinHasPrinted
    ''' once the line footer is out.
    ''' </summary>
    Private Function GetLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim sLines As String = ""

        Try
            Dim stbLines As New System.Text.StringBuilder
            Dim sLineDetail As String = ""
            Dim sMixLabel As String = ""
            Dim sHeaderLine As String = ""
            Dim sFooterLine As String = ""
            Dim sMixSubtotalLine As String = ""
            Dim sBlendSubtotalLine As String = ""
            Dim iLineHeight As Integer
            Dim iMixLabelHeight As Integer
            Dim iHeaderHeight As Integer
            Dim iFooterHeight As Integer
            Dim iLineStartHeight As Integer
            Dim bMixPrinted As Boolean
            Dim sParentProductCode As String = ""
            Dim bParentsTotalPrinted As Boolean = False
            Dim decTotalBlendQty As Decimal = 0
            Dim decTotalFormulaBlendQty As Decimal = 0
            Dim bHasBlend As Boolean = False
            Dim bNoLineDetails As Boolean

            If _bBatchBinHasPrinted Then
                sLines = ""
                Return sLines
            End If

            'sf-14063
            iLineStartHeight = _iCurrPageHeight
            ' When the defaults ask for bins instead of lines and there is at least one bin row,
            ' the LineDetail template is not loaded, so each pick line adds no markup and zero
            ' height and only its bin rows show.
            If Val(_typBatchPickDefaults.GetValue("SHOW_BIN_INSTEAD_OF_LINE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes) AndAlso
                _dtvBinDetails.Table.Rows.Count > 0 Then
                bNoLineDetails = True
            End If

            If Not bNoLineDetails Then
                sLineDetail = GetReportXML("LineDetail", iLineHeight, typConnection)
            End If

            sMixLabel = GetReportXML("MixLabel", iMixLabelHeight, typConnection)
            sHeaderLine = GetReportXML("LineHeader", iHeaderHeight, typConnection)
            sFooterLine = GetReportXML("LineFooter", iFooterHeight, typConnection)
            ' Both subtotal templates reuse the mix-label and footer height variables;
            ' GetReportXML writes a height only when it finds the entry, so an existing subtotal
            ' entry's height replaces the earlier value.
            sMixSubtotalLine = GetReportXML("PWSubtotalLine", iMixLabelHeight, typConnection)
            sBlendSubtotalLine = GetReportXML("BLSubtotalLine", iFooterHeight, typConnection)

            stbLines.Append(sHeaderLine)
            clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", _iCurrPageHeight, typConnection)

            ' The section header is placed at the height already used on the page.
            stbLines.Replace("%LineY1%", _iCurrPageHeight)
            ' A nonzero line index means some lines printed on an earlier page, so the header is
            ' marked as continued.
            If _iLineCounter > 0 Then   '%CONT% label
                stbLines.Replace("%CONT%", System.Web.HttpUtility.HtmlEncode(_sContinued))
            Else
                stbLines.Replace("%CONT%", "")
            End If

            'Take off the header height
            iSectionHeight += iHeaderHeight
            ' iLineStartHeight is the running y position of the next element: the page height so
            ' far plus what this section has used.
            iLineStartHeight = _iCurrPageHeight + iSectionHeight
            iAvailable -= iHeaderHeight

            'sf-8901
            If _iLineCounter < _dtsPickLines.Tables(0).Rows.Count Then
                ' When resuming on a new page, a next row in the same mix as the last label
                ' printed makes the label repeat with the continued suffix; an empty last mix
                ' never triggers this.
                If _sLastMix = _dtsPickLines.Tables(0).Rows(_iLineCounter).Item("MixName").ToString And _
                    _sLastMix <> "" Then
                    bMixPrinted = True
                End If
            End If

            For _iLineCounter = _iLineCounter To _dtsPickLines.Tables(0).Rows.Count - 1
                ' The loop variable is the member counter itself, so after Exit For it still
                ' points at the row that did not fit and the next page starts with it.
                If iAvailable < iLineHeight Then   'check that we have room for the line
                    _bMoreToCome = True
                    Exit For
                End If

                With _dtsPickLines.Tables(0).Rows(_iLineCounter)
                    'Check if we need to print a new mix name before the next line
                    If _sLastMix <> .Item("MixName").ToString Or bMixPrinted Then
                        If iAvailable < iMixLabelHeight + iLineHeight Then 'check that there's enough room for the line after printing the mix name
                            _bMoreToCome = True
                            Exit For
                        End If

                        'sf-9519 - Print subtotal line for preweigh above mixname if mix is completed
                        If .Item("IsParentProduct") And Not bParentsTotalPrinted Then
                            stbLines.Append(sMixSubtotalLine)
                            clsCommonFunctions.SetXMLPosition(stbLines, "%LineYPlus%", iLineStartHeight, typConnection)
                            stbLines.Replace("%LineY1%", iLineStartHeight)
                            stbLines.Replace("%PreWeighCode%", System.Web.HttpUtility.HtmlEncode("[" & _sProductCode & "]"))
                            stbLines.Replace("%TotalPWQuantity%", typConnection.mlpProcessor.FormatNumber(_decTotalLineQty, "Round_3"))
                            stbLines.Replace("%TotalPW_Percent%", typConnection.mlpProcessor.FormatNumber(_decTotalFormulaLineQty, "Round_4"))
                            bParentsTotalPrinted = True

                            iSectionHeight += iMixLabelHeight
                            iLineStartHeight += iMixLabelHeight
                            iAvailable -= iMixLabelHeight
                        End If

                        stbLines.Append(sMixLabel)
                        clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineStartHeight, typConnection)
                        stbLines.Replace("%LineY1%", iLineStartHeight)

                        ' Parent-product mixes show the parent batch's product code in brackets,
                        ' other mixes show nothing.
                        If .Item("IsParentProduct") Then
                            sParentProductCode = "[" & _typParentBatch._ProductCode & "]"
                        Else
                            sParentProductCode = ""
                        End If

                        If bMixPrinted Then 'There is more lines of the mix to be printed in the next page
                            stbLines.Replace("%MixName%", System.Web.HttpUtility.HtmlEncode(.Item("MixName").ToString & " " & _sContinued))
                            stbLines.Replace("%ParentProdCode%", System.Web.HttpUtility.HtmlEncode(sParentProductCode))
                            bMixPrinted = False
                        Else
                            stbLines.Replace("%MixName%", System.Web.HttpUtility.HtmlEncode(.Item("MixName").ToString))
                            stbLines.Replace("%ParentProdCode%", System.Web.HttpUtility.HtmlEncode(sParentProductCode))
                        End If

                        iSectionHeight += iMixLabelHeight
                        iLineStartHeight += iMixLabelHeight
                        iAvailable -= iMixLabelHeight
                        ' Remembering the mix name lets the next row skip the label when it
                        ' belongs to the same mix.
                        _sLastMix = .Item("MixName").ToString
                    End If

                    stbLines.Append(sLineDetail)
                    ' Only the first printing of a line counts toward the totals: a continued line
                    ' was counted on the earlier page, and prepack and packaging lines are left
                    ' out.
                    If Not _bLineContinued And (Val(.Item("IsPrePack").ToString) = 0 And Val(.Item("IsPackaging").ToString) = 0) Then
                        _decTotalLineQty += .Item("Quantity") + .Item("PendingQty")
                        _decTotalFormulaLineQty += GetFormulaLineQty(_iLineCounter, typConnection)
                    End If

                    clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineStartHeight, typConnection)
                    Dim decStorage_Qty As Decimal
                    Dim decSOHExtraQty As Decimal
                    ' A zero or blank SOH UOM means the storage fields are not loaded yet, so they
                    ' are read from the product for the row at _iLineCounter, which here is the
                    ' current row.
                    If Val(.Item("SOH_UOMID").ToString) = 0 Then
                        PopulateLineStorageFields(typConnection)
                    End If

                    ' Splits stock on hand into whole storage units and a remainder: with the same
                    ' UOM everything is remainder; otherwise SOH 25 with a conversion of 12 gives
                    ' 25 mod 12 = 1 left over and (25 - 1) / 12 = 2 storage units.
                    If .Item("Storage_UOMID") = .Item("SOH_UOMID") Then
                        decStorage_Qty = 0
                        decSOHExtraQty = .Item("SOHQuantity")
                    Else
                        decSOHExtraQty = CType(.Item("SOHQuantity"), Decimal) Mod .Item("StorageConversionQty")
                        decStorage_Qty = (CType(.Item("SOHQuantity"), Decimal) - decSOHExtraQty) / .Item("StorageConversionQty")
                    End If

                    stbLines.Replace("%LineY1%", iLineStartHeight)
                    stbLines.Replace("%LineNo%", System.Web.HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                    stbLines.Replace("%Product%", System.Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbLines.Replace("%Description%", System.Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                    stbLines.Replace("%MixName%", System.Web.HttpUtility.HtmlEncode(.Item("MixName").ToString))
                    stbLines.Replace("%UOM%", System.Web.HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
                    ' The formula quantity is looked up by matching product and mix name, not by
                    ' line position.
                    stbLines.Replace("%FML_Percent%", typConnection.mlpProcessor.FormatNumber(GetFormulaLineQty(_iLineCounter, typConnection), "Round_4"))
                    stbLines.Replace("%StorageQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decStorage_Qty, "Integer")))
                    stbLines.Replace("%STORAGE_UOM%", System.Web.HttpUtility.HtmlEncode(clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.ID, .Item("Storage_UOMID"))))
                    stbLines.Replace("%SOHExtraQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decSOHExtraQty, "Round_3")))
                    stbLines.Replace("%StorageConversionQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("StorageConversionQty")), "Decimal")))

                    ' A continued line shows the continued label in place of its quantity; the
                    ' flag is then cleared so the rest of its bins print normally.
                    If _bLineContinued Then
                        stbLines.Replace("%Quantity%", System.Web.HttpUtility.HtmlEncode(_sContinued))
                        _bLineContinued = False
                    Else
                        stbLines.Replace("%Quantity%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Item("Quantity") + .Item("PendingQty"), "Round_3")))
                    End If

                    iSectionHeight += iLineHeight
                    iLineStartHeight += iLineHeight
                    iAvailable -= iLineHeight

                    'Add the Batch bin lines
                    Dim iSubtotalHeight As Integer = 0
                    ' Bin rows go directly below the line; iLineStartHeight is passed by value and
                    ' the height they used comes back in iSubtotalHeight. If they overflow,
                    ' _bMoreToCome is set and the check below ends the loop without advancing the
                    ' counter.
                    stbLines.Append(GetBatchBinLines(iAvailable, iLineStartHeight, iSubtotalHeight, typConnection))
                    iSectionHeight += iSubtotalHeight
                    iLineStartHeight += iSubtotalHeight
                    iAvailable -= iSubtotalHeight

                    ' Parent rows also add to the blend subtotal, whose totals are local to this
                    ' call.
                    If .Item("IsParentProduct") Then
                        bHasBlend = True
                        decTotalBlendQty += (.Item("Quantity") + .Item("PendingQty"))
                        decTotalFormulaBlendQty += GetFormulaLineQty(_iLineCounter, typConnection)
                    End If
                End With

                If _bMoreToCome Then
                    Exit For
                End If
            Next _iLineCounter

            ' The blend subtotal and the footer print only once every line is done; each must fit
            ' in what is left, or the page breaks and the next call, with _iLineCounter already
            ' past the last row, prints just the header and the closing rows.
            If Not _bMoreToCome Then
                If bHasBlend Then
                    If iAvailable < iFooterHeight Then
                        _bMoreToCome = True
                    Else
                        stbLines.Append(sBlendSubtotalLine)
                        clsCommonFunctions.SetXMLPosition(stbLines, "%LineYPlus%", iLineStartHeight, typConnection)
                        stbLines.Replace("%LineY1%", iLineStartHeight)
                        stbLines.Replace("%BlendCode%", System.Web.HttpUtility.HtmlEncode("[" & _typParentBatch._ProductCode & "]"))

                        stbLines.Replace("%TotalBLQuantity%", typConnection.mlpProcessor.FormatNumber(decTotalBlendQty, "Round_3"))
                        stbLines.Replace("%TotalBL_Percent%", typConnection.mlpProcessor.FormatNumber(decTotalFormulaBlendQty, "Round_4"))
                        decTotalBlendQty = 0
                        decTotalFormulaBlendQty = 0

                        iSectionHeight += iFooterHeight
                        iLineStartHeight += iFooterHeight
                        iAvailable -= iFooterHeight
                    End If
                End If

                If iAvailable < iFooterHeight Then
                    _bMoreToCome = True
                Else
                    stbLines.Append(sFooterLine)
                    clsCommonFunctions.SetXMLPosition(stbLines, "%LineYPlus%", iLineStartHeight, typConnection)

                    stbLines.Replace("%TotalQuantity%", typConnection.mlpProcessor.FormatNumber(_decTotalLineQty, "Round_3"))
                    stbLines.Replace("%TotalFML_Percent%", typConnection.mlpProcessor.FormatNumber(_decTotalFormulaLineQty, "Round_4"))

                    iSectionHeight += iFooterHeight
                    iLineStartHeight += iFooterHeight
                    iAvailable -= iFooterHeight
                    ' Marking the section done and adding 4 to the used height ends it; later
                    ' calls return an empty string.
                    _bBatchBinHasPrinted = True
                    iSectionHeight += 4
                End If
            End If

            sLines = stbLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sLines
    End Function

    ''' <summary>
    ''' Appends the bin and batch rows of the pick line at _iLineCounter, starting from
    ''' _iBatchLineCounter, at position iHeight; iSectionHeight returns the height used.
    ''' </summary>
    Private Function GetBatchBinLines(iAvailable As Integer, iHeight As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim sLines As String = ""

        Try
            Dim stbLines As New System.Text.StringBuilder
            Dim sBatchLine As String = ""
            Dim sBinLine As String = ""
            Dim iLineHeight As Integer
            Dim lBinLocationID As Long
            Dim decSOH_Qty As Decimal
            Dim decStorage_Qty As Decimal
            Dim decSOHExtraQty As Decimal
            Dim dtvBins As DataView = _dtvBinDetails

            ' Both templates are read into the same height variable, so the BinLine height, when
            ' present, is used for both kinds of row.
            sBatchLine = GetReportXML("BatchLine", iLineHeight, typConnection)
            sBinLine = GetReportXML("BinLine", iLineHeight, typConnection)
            ' Parent-batch lines take their bins from the parent view, since their line IDs are
            ' numbered separately from the job's own lines.
            If _dtsPickLines.Tables(0).Rows(_iLineCounter).Item("IsParentProduct") Then
                dtvBins = Me._dtvParentBinDetails
            End If
            dtvBins.RowFilter = "BatchPickJobLineID=" & _dtsPickLines.Tables(0).Rows(_iLineCounter).Item("ID")

            ' Sorting by bin code groups rows of the same bin together, which the BinLine and
            ' BatchLine choice below relies on.
            dtvBins.Sort = "BinLocationCode"
            For _iBatchLineCounter = _iBatchLineCounter To dtvBins.Count - 1

                ' When a bin row does not fit, both flags are set: a new page is needed and the
                ' pick line must repeat there as continued, while _iBatchLineCounter stays on this
                ' row.
                If iAvailable < iLineHeight Then   'check that we have room for the line
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If
                ' The bin's own SOH quantity is split into storage units and remainder with the
                ' line's UOM data, as GetLines does for the whole line.
                decSOH_Qty = dtvBins.Item(_iBatchLineCounter).Item("SOHQuantity")
                With _dtsPickLines.Tables(0).Rows(_iLineCounter)
                    If Val(.Item("SOH_UOMID").ToString) = 0 Then
                        PopulateLineStorageFields(typConnection)
                    End If

                    If .Item("Storage_UOMID") = .Item("SOH_UOMID") Then
                        decStorage_Qty = 0
                        decSOHExtraQty = decSOH_Qty
                    Else
                        decSOHExtraQty = CType(decSOH_Qty, Decimal) Mod .Item("StorageConversionQty")
                        decStorage_Qty = (CType(decSOH_Qty, Decimal) - decSOHExtraQty) / .Item("StorageConversionQty")
                    End If
                End With

                ' The first row of each bin uses the BinLine template and later rows in the same
                ' bin use BatchLine; lBinLocationID starts at 0, so the first row gets BinLine
                ' unless its bin ID is 0, and pending rows carry -1.
                If lBinLocationID <> dtvBins.Item(_iBatchLineCounter).Item("BinLocationID") Then
                    stbLines.Append(sBinLine)
                Else
                    stbLines.Append(sBatchLine)
                End If
                lBinLocationID = dtvBins.Item(_iBatchLineCounter).Item("BinLocationID")

                clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iHeight, typConnection)

                stbLines.Replace("%LineY1%", iHeight)
                ' LineY2 is the row's last unit, e.g. a row starting at 120 with height 5 ends at
                ' 124.
                stbLines.Replace("%LineY2%", iHeight + iLineHeight - 1)
                With _dtsPickLines.Tables(0).Rows(_iLineCounter)
                    stbLines.Replace("%Product%", System.Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                    stbLines.Replace("%Description%", System.Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                End With
                stbLines.Replace("%Bin%", System.Web.HttpUtility.HtmlEncode(dtvBins.Item(_iBatchLineCounter).Item("BinLocationCode").ToString))
                stbLines.Replace("%Batch%", System.Web.HttpUtility.HtmlEncode(dtvBins.Item(_iBatchLineCounter).Item("SerialBatch").ToString))

                ' Missing use-by and manufacturing dates print blank.
                If IsDBNull(dtvBins.Item(_iBatchLineCounter).Item("UseByDate")) Then
                    stbLines.Replace("%UseBy%", "")
                Else
                    stbLines.Replace("%UseBy%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(dtvBins.Item(_iBatchLineCounter).Item("UseByDate"), "DATE_Short")))
                End If
                If IsDBNull(dtvBins.Item(_iBatchLineCounter).Item("MfgDate")) Then
                    stbLines.Replace("%MfgDate%", "")
                Else
                    stbLines.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(dtvBins.Item(_iBatchLineCounter).Item("MfgDate"), "DATE_Short")))
                End If

                stbLines.Replace("%Grade%", System.Web.HttpUtility.HtmlEncode(dtvBins.Item(_iBatchLineCounter).Item("GradeCode").ToString))
                ' The shown quantity is the bin's picked plus pending quantity; pending rows added
                ' by GetBinDetails carry their full amount in Quantity with PendingQty 0.
                stbLines.Replace("%Quantity%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dtvBins.Item(_iBatchLineCounter).Item("Quantity") + dtvBins.Item(_iBatchLineCounter).Item("PendingQty"), "Round_3")))

                stbLines.Replace("%FML_Percent%", typConnection.mlpProcessor.FormatNumber(GetFormulaLineQty(_iLineCounter, typConnection), "Round_4"))
                With _dtsPickLines.Tables(0).Rows(_iLineCounter)
                    stbLines.Replace("%UOM%", System.Web.HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString))
                    stbLines.Replace("%SOHQuantity%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decSOH_Qty, "Round_3")))
                    stbLines.Replace("%SOH_UOM%", System.Web.HttpUtility.HtmlEncode(clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.ID, .Item("SOH_UOMID"))))

                    stbLines.Replace("%StorageQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decStorage_Qty, "Integer")))
                    stbLines.Replace("%STORAGE_UOM%", System.Web.HttpUtility.HtmlEncode(clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.ID, .Item("Storage_UOMID"))))

                    stbLines.Replace("%SOHExtraQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decSOHExtraQty, "Round_3")))
                    stbLines.Replace("%StorageConversionQty%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(.Item("StorageConversionQty")), "Decimal")))
                End With

                iSectionHeight += iLineHeight
                iHeight += iLineHeight
                iAvailable -= iLineHeight
                If _bMoreToCome Then
                    Exit For
                End If
            Next _iBatchLineCounter

            ' The counter is reset only when every bin of this line printed, so the next line
            ' starts at its first bin while an overflowing line keeps its place.
            If Not _bMoreToCome Then
                _iBatchLineCounter = 0
            End If

            sLines = stbLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sLines
    End Function

    ''' <summary>
    ''' Fills SOH UOM, storage UOM and storage conversion quantity of the row at _iLineCounter from
    ''' the product, joining the alternate UOM that matches the storage UOM; writing them into the
    ''' row means later checks of that row skip the query.
    ''' </summary>
    Private Sub PopulateLineStorageFields(typConnection As clsConnectionVars)
        Dim sSQL As String = ""
        Dim dts As DataSet
        Dim row As DataRow

        Try
            row = _dtsPickLines.Tables(0).Rows(_iLineCounter)
            sSQL = "SELECT Product.SOH_UOMID, Product.Storage_UOMID "
            sSQL &= " , ProdAltUOM.ConversionQty "
            sSQL &= " FROM Product "
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
            sSQL &= " AND ProdAltUOM.UOMID = Product.Storage_UOMID "
            sSQL &= " WHERE Product.ID = " & row.Item("ProductID")

            dts = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    row.Item("SOH_UOMID") = dts.Tables(0).Rows(0).Item("SOH_UOMID")
                    row.Item("Storage_UOMID") = dts.Tables(0).Rows(0).Item("Storage_UOMID")
                    ' With no matching alternate UOM, ConversionQty is null and reaches
                    ' gcmlFunction.GetValue as an empty string.
                    row.Item("StorageConversionQty") = gcmlFunction.GetValue(dts.Tables(0).Rows(0).Item("ConversionQty").ToString, 6)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the batch card's procedure lines from _iProcCounter, wrapping long text to the
    ''' template's width, and splits a line across pages through _sRemainingText when its wrapped
    ''' text overflows. Returns an empty string once all lines are done, or when there is no room
    ''' for the header and one line.
    ''' </summary>
    Private Function GetProcedureLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim sLines As String = ""
        Dim psMeasure As DevExpress.XtraPrinting.PrintingSystem = Nothing
        Dim fstTextFont As Font = Nothing

        Try
            Dim stbLines As New System.Text.StringBuilder
            Dim sLineDetail As String = ""
            Dim sHeaderLine As String = ""
            Dim sProcedueLineHeading As String = ""
            Dim iLineHeight As Integer
            Dim iLineYP As Integer
            Dim iSubHeadingHeight As Integer
            Dim iHeaderHeight As Integer
            Dim sProcText As String = ""
            Dim dHeight As Double
            Dim dPointPosition As Double
            Dim iTextPosition As Integer
            Dim sLineText As String = ""
            Dim siMeasure As New SizeF
            Dim dWordWrapWidth As Double
            Dim brickGraphics As DevExpress.XtraPrinting.BrickGraphics

            If _bProcedureHasPrinted Then
                sLines = ""
                Return sLines
            End If

            ' A card with no procedure lines, or a counter already past the end, marks the section
            ' done without printing anything.
            If _iProcCounter > _typBatchCard.BatchProcLines.Length - 1 Then
                _bProcedureHasPrinted = True
                sLines = ""
                Return sLines
            End If

            'Set up the brick graphics for measuring the string length
            psMeasure = New DevExpress.XtraPrinting.PrintingSystem()
            brickGraphics = psMeasure.Graph
            brickGraphics.PageUnit = GraphicsUnit.Millimeter
            fstTextFont = New Font("Arial", 9, FontStyle.Regular)

            ' The ProcedureLine entry also supplies the wrap width through NumField2; 84 is used
            ' when it gives zero.
            sLineDetail = GetReportXML("ProcedureLine", iLineHeight, typConnection, dWordWrapWidth)
            sHeaderLine = GetReportXML("ProcedureHeader", iHeaderHeight, typConnection)
            sProcedueLineHeading = GetReportXML("OtherProcHeading", iSubHeadingHeight, typConnection)
            If dWordWrapWidth = 0 Then
                dWordWrapWidth = 84
            End If

            ' If the header and one line cannot both fit, nothing is printed and the whole section
            ' moves to the next page.
            If iAvailable < iHeaderHeight + iLineHeight Then   'check that we have room for the line
                _bMoreToCome = True
                sLines = ""
                Return sLines
            End If

            stbLines.Append(sHeaderLine)
            clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", _iCurrPageHeight, typConnection)
            stbLines.Replace("%Version%", _typBatchCard.Formula.Version)
            ' Formula version and procedure issue number are filled into the header from the batch
            ' card.
            stbLines.Replace("%IssueNo%", _typBatchCard.Procedure.IssueNo)

            stbLines.Replace("%LineY1%", _iCurrPageHeight)
            If _iProcCounter > 0 Then   '%CONT% label
                stbLines.Replace("%CONT%", System.Web.HttpUtility.HtmlEncode(_sContinued))
            Else
                stbLines.Replace("%CONT%", "")
            End If

            'Take off the header height
            iSectionHeight += iHeaderHeight
            iLineYP = _iCurrPageHeight + iSectionHeight
            iAvailable -= iHeaderHeight

            For _iProcCounter = _iProcCounter To _typBatchCard.BatchProcLines.Length - 1
                If iAvailable < iLineHeight Then   'check that we have room for the line
                    _bMoreToCome = True
                    Exit For
                End If

                With _typBatchCard.BatchProcLines(_iProcCounter)
                    If ._IsHeadingLine Then
                        stbLines.Append(sProcedueLineHeading)
                    Else
                        stbLines.Append(sLineDetail)
                    End If

                    ' Leftover text from a split line is printed first and then cleared; otherwise
                    ' the text is the reference description plus any block text on a new line.
                    If _sRemainingText <> "" Then
                        sProcText = _sRemainingText
                        _sRemainingText = ""
                    Else
                        sProcText = ._ReferenceDesc

                        'Checking for procedure text
                        If ._DisplayBlockText <> "" Then
                            sProcText &= vbCrLf & ._DisplayBlockText
                        End If
                    End If

                    'sf-13858
                    dHeight = 0
                    iTextPosition = 0
                    ' Empty text still takes one line height, because the wrap loop below does not
                    ' run for it.
                    If sProcText.Length = 0 Then
                        sLineText = sProcText
                        dHeight = iLineHeight
                    End If

                    'sf-14363
                    Do While iTextPosition < sProcText.Length
                        dHeight += iLineHeight
                        dPointPosition = dHeight

                        sLineText = Print_Preview.PrintPreview_CommonFunction.GetWrapText(siMeasure, sProcText, dWordWrapWidth, dPointPosition, brickGraphics, fstTextFont, iTextPosition)

                        If iTextPosition = 0 And dHeight > 10 Then
                            Exit Do
                        ElseIf iTextPosition < sProcText.Length Then    'The string is longer than the available line
                            ' When text remains and another line would not fit in the space left,
                            ' the line is cut at iTextPosition, the rest saved in _sRemainingText,
                            ' and the page ends after this line.
                            If iAvailable - dHeight < iLineHeight Then
                                sLineText = sProcText.Substring(0, iTextPosition)
                                _sRemainingText = sProcText.Substring(iTextPosition)

                                _bMoreToCome = True
                            End If
                        Else
                            ' All the text fitted, so the whole string is printed.
                            sLineText = sProcText
                        End If

                        If _bMoreToCome Then
                            Exit Do
                        End If
                    Loop
                    ' Heading lines are never shorter than the OtherProcHeading template height.
                    If ._IsHeadingLine Then
                        If dHeight < iSubHeadingHeight Then
                            dHeight = iSubHeadingHeight
                        End If
                    End If

                    ' Both height placeholders get the wrapped height, e.g. three wrapped lines of
                    ' height 4 give 12.
                    stbLines.Replace("%WrapHeight%", dHeight)
                    stbLines.Replace("%LineHeight%", dHeight)

                    clsCommonFunctions.SetXMLPosition(stbLines, "LineYPlus", iLineYP, typConnection)
                    stbLines.Replace("%LineY1%", iLineYP)

                    ' Line numbers are padded to two digits, so 3 prints as "03".
                    stbLines.Replace("%ProcCode%", .LineNumber.ToString("00"))
                    stbLines.Replace("%RefCode%", System.Web.HttpUtility.HtmlEncode(._ReferenceCode))
                    stbLines.Replace("%RefDescription%", System.Web.HttpUtility.HtmlEncode(sLineText))
                    stbLines.Replace("%Version%", System.Web.HttpUtility.HtmlEncode(._VersionNo))
                    stbLines.Replace("%IssueNo%", System.Web.HttpUtility.HtmlEncode(._IssueNo))
                    ' Zero or negative quantities print blank.
                    If .Quantity > 0 Then
                        stbLines.Replace("%Quantity%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Quantity, "DecimalTwo")))
                    Else
                        stbLines.Replace("%Quantity%", System.Web.HttpUtility.HtmlEncode(""))
                    End If

                    ' The wrapped height, not the template height, moves the next line down.
                    iSectionHeight += dHeight
                    iLineYP += dHeight
                    iAvailable -= dHeight
                    ' On a split the counter stays on this line, so the next page continues it
                    ' from _sRemainingText.
                    If _bMoreToCome Then
                        Exit For
                    End If
                End With

            Next _iProcCounter

            ' Finishing the list adds 4 to the used height and marks the section done.
            If Not _bMoreToCome Then
                iSectionHeight += 4
                _bProcedureHasPrinted = True
            End If

            sLines = stbLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        Finally
            If fstTextFont IsNot Nothing Then fstTextFont.Dispose()
            If psMeasure IsNot Nothing Then psMeasure.Dispose()
        End Try

        Return sLines
    End Function

    ''' <summary>
    ''' Prints the pick job notes followed by the batch card notes as one wrapped block under the
    ''' NotesHeader template, or the leftover of a block split on the previous page. It runs only
    ''' after the other sections finished on the page, so it needs no done flag: it either
    ''' completes, letting the page loop end, or leaves the rest in _sRemainingText.
    ''' </summary>
    Private Function GetNotes(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String
        Dim sNotes As String = ""
        Dim psMeasure As DevExpress.XtraPrinting.PrintingSystem = Nothing
        Dim fstTextFont As Font = Nothing

        Try
            Dim stbNotes As New System.Text.StringBuilder
            Dim sNotesLine As String = ""
            Dim sNotesHeader As String = ""
            Dim iHeaderHeight As Integer
            Dim iLineHeight As Integer
            Dim iStartHeight As Integer
            Dim sLineNotes As String = ""
            Dim iIterator As Integer
            Dim dHeight As Double
            Dim dPointPosition As Double
            Dim sLineText As String = ""
            Dim siMeasure As New SizeF
            Dim dWordWrapWith As Double
            Dim lNotesCharNum As Integer
            Dim brickGraphics As DevExpress.XtraPrinting.BrickGraphics

            'Set up the brick graphics for measuring the string length
            psMeasure = New DevExpress.XtraPrinting.PrintingSystem()
            brickGraphics = psMeasure.Graph
            brickGraphics.PageUnit = GraphicsUnit.Millimeter
            ' Notes are measured with a 10-point font, unlike the 9-point procedure text.
            fstTextFont = New Font("Arial", 10, FontStyle.Regular)

            iStartHeight = _iCurrPageHeight
            sNotesHeader = GetReportXML("NotesHeader", iHeaderHeight, typConnection)
            sNotesLine = GetReportXML("Notes", iLineHeight, typConnection, dWordWrapWith)
            stbNotes.Append(sNotesHeader)

            stbNotes.Replace("%LineY1%", iStartHeight)
            ' Continued notes get the continued label in the header and start from the saved
            ' leftover.
            If _sRemainingText <> "" Then
                stbNotes.Replace("%CONT%", System.Web.HttpUtility.HtmlEncode(_sContinued))
                sLineNotes = _sRemainingText
                _sRemainingText = ""
            Else

                stbNotes.Replace("%CONT%", "")
                ' The two note sources are joined with a line break only when the pick job has
                ' notes, so batch card notes alone start on the first line.
                sLineNotes = _typPickJob.Notes
                If sLineNotes <> "" Then
                    sLineNotes &= vbCrLf
                End If
                sLineNotes &= _typBatchCard.Notes
            End If

            'Check if there is anything to add
            If sLineNotes = "" Then
                sNotes = ""
                Return sNotes
            End If

            ' Leading carriage returns and line feeds are removed one character at a time so the
            ' block does not open with blank lines.
            Do While sLineNotes.Length > 0 AndAlso (sLineNotes.Substring(0, 1) = vbCrLf Or sLineNotes.Substring(0, 1) = vbCr Or sLineNotes.Substring(0, 1) = vbLf)
                sLineNotes = sLineNotes.Substring(1, sLineNotes.Length - 1)
            Loop

            stbNotes.Append(sNotesLine)
            dHeight = 0
            iIterator = 0
            ' Wraps line by line until the text is used up or a split is made; the header height
            ' is deducted from the space too, because header and text are placed together.
            Do While iIterator < sLineNotes.Length And Not _bMoreToCome
                dHeight += iLineHeight
                dPointPosition = dHeight
                sLineText = Print_Preview.PrintPreview_CommonFunction.GetWrapText(siMeasure, sLineNotes, dWordWrapWith, dPointPosition, brickGraphics, fstTextFont, iIterator)
                sNotesLine = sLineText

                If iIterator < sLineNotes.Length Then
                    'The string is longer than the available line
                    If iAvailable - dHeight - iHeaderHeight < iLineHeight Then

                        ' When text remains and another line would not fit, the block is cut at
                        ' the wrap position and the rest kept in _sRemainingText for the next
                        ' page.
                        sNotesLine = sLineNotes.Substring(0, iIterator)
                        _sRemainingText = sLineNotes.Substring(iIterator)
                        _bMoreToCome = True
                    End If
                Else
                    sNotesLine = sLineNotes
                End If

            Loop


            'No notes lines are printed
            If sNotesLine = "" Then
                _sRemainingText = ""
                sNotes = ""
                Return sNotes
            End If
            ' The full wrapped height goes to WrapHeight, while LineHeight and the section height
            ' use one line less when there is more than one line; three lines of height 5 give 15
            ' and 10.
            lNotesCharNum = CInt(dHeight)

            If dHeight > iLineHeight Then
                dHeight -= iLineHeight
            End If

            stbNotes.Replace("%WrapHeight%", lNotesCharNum)
            stbNotes.Replace("%LineHeight%", dHeight)
            ' The text is placed directly under the notes header.
            clsCommonFunctions.SetXMLPosition(stbNotes, "LineYPlus", iStartHeight + iHeaderHeight, typConnection)

            stbNotes.Replace("%LineY1%", iStartHeight + iHeaderHeight)
            stbNotes.Replace("%Notes%", System.Web.HttpUtility.HtmlEncode(sNotesLine))

            ' The used height is the adjusted text height plus the header.
            iSectionHeight += (dHeight + iHeaderHeight)
            iStartHeight += (dHeight + iHeaderHeight)
            iAvailable -= (dHeight + iHeaderHeight)

            sNotes = stbNotes.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        Finally
            If fstTextFont IsNot Nothing Then fstTextFont.Dispose()
            If psMeasure IsNot Nothing Then psMeasure.Dispose()
        End Try

        Return sNotes
    End Function

    ''' <summary>
    ''' Looks a template up in the shared cache by its Code: TextField4 gives the markup, NumField1
    ''' the section height and NumField2 the wrap width. A missing entry or an empty cache returns
    ''' an empty string and leaves the ByRef outputs as the caller had them.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars, Optional ByRef dWordWrapWidth As Decimal = 0) As String
        Dim sXMLLine As String = ""

        Try
            If _hstPrintFormat Is Nothing Then
                Return sXMLLine
            End If

            Dim typReportInfo As ManageParameters.cls_Param
            typReportInfo = CType(_hstPrintFormat.Item(sReportName), ManageParameters.cls_Param)
            If Not typReportInfo Is Nothing Then
                sXMLLine = typReportInfo.TextField4
                iSectionHeight = typReportInfo.NumField1
                dWordWrapWidth = CDec(typReportInfo.NumField2)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sXMLLine
    End Function

    ''' <summary>
    ''' Loads the job's pick lines and bin rows into the members read by the page builders, and adds
    ''' a pending bin row for any part of a line's pending quantity not covered by its bins. Returns
    ''' False only when the bin query fails or an exception occurs.
    ''' </summary>
    Private Function GetBinDetails(typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dts As DataSet
            Dim dtc As DataColumn
            Dim decPendingQty As Decimal
            Dim row As DataRow
            Dim iLoop As Integer

            ' Pick lines are ordered by line ID, which is the order they print in.
            sSQL = clsBatchPickJobLine.GetSQL_FML_BatchPickJobLine(typConnection, "WHERE FML_BatchPickJobLine.BatchPickJobID = " & _typPickJob.ID & "ORDER BY FML_BatchPickJobLine.ID")
            _dtsPickLines = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(_dtsPickLines)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                Case Else
                    ' The IsParentProduct column is added with default False when the query does
                    ' not supply it, so every later read of it gets a Boolean; parent rows set it
                    ' to True.
                    If Not _dtsPickLines.Tables(0).Columns.Contains("IsParentProduct") Then
                        dtc = New DataColumn("IsParentProduct", GetType(Boolean))
                        dtc.DefaultValue = False
                        _dtsPickLines.Tables(0).Columns.Add(dtc)
                    End If

                    'If we are printing from the batch card, autopopulate the batch bins and materials
                    If _bPrintFromBatchCard Then
                        ' Replaces all the rows just loaded with lines generated from the card's
                        ' materials.
                        PopulateBatchLines(typConnection)
                    End If
            End Select

            sSQL = "     SELECT "
            sSQL &= "       FML_BatchPickJobBatchBin.[ID] "
            sSQL &= "     , FML_BatchPickJobBatchBin.[SerialBatch] "
            sSQL &= "     , FML_BatchPickJobBatchBin.[Quantity] "
            sSQL &= "     , FML_BatchPickJobBatchBin.[PendingQty] "
            sSQL &= "     , FML_BatchPickJobBatchBin.[UseByDate] "
            sSQL &= "     , FML_BatchPickJobBatchBin.[GradeID] "
            sSQL &= "     , FML_BatchPickJobBatchBin.[MfgDate] "
            sSQL &= "     , FML_BatchPickJobBatchBin.[BatchPickJobLineID] "
            sSQL &= "     , FML_BatchPickJobBatchBin.[SOHQuantity] "
            sSQL &= "     , FML_BatchPickJobBatchBin.[ProdWHBatchBinID] "
            sSQL &= "     , WMS_ProdWHBatchBin.BinLocationID "
            ' Grade and bin codes are read through multilingual fields for the current language,
            ' so BinLocationCode is the translated code the bin rows print and sort by.
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "GradeParam", "GradeParam_ML", "GradeCode")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            sSQL &= " FROM FML_BatchPickJobBatchBin "
            sSQL &= " LEFT JOIN Param AS [GradeParam] ON [GradeParam].[ID] = [FML_BatchPickJobBatchBin].[GradeID] "
            sSQL &= " LEFT JOIN Param_ML AS [GradeParam_ML] ON [GradeParam_ML].[ParamID] = [GradeParam].[ID] "
            sSQL &= " AND [GradeParam_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            sSQL &= " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = FML_BatchPickJobBatchBin.ProdWHBatchBinID "
            sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID "
            sSQL &= " LEFT JOIN WMS_BinLocation_ML ON WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            sSQL &= " AND WMS_BinLocation_ML.LanguageID = " & sysInfo.CurrentLanguageID
            sSQL &= " WHERE FML_BatchPickJobBatchBin.BatchPickJobID = " & _typPickJob.ID

            dts = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case Else
                    _dtvBinDetails = New DataView(dts.Tables(0))


                    ' For each line, the bins' pending quantities are subtracted from the line's
                    ' pending quantity, and a positive remainder becomes a synthetic row with bin
                    ' ID -1 labelled with the pending text. A line pending 10 with bins pending 4
                    ' and 3 leaves 3, and with a UOM conversion of 2.5 its SOH quantity is 7.5.
                    For iLoop = 0 To _dtsPickLines.Tables(0).Rows.Count - 1
                        decPendingQty = _dtsPickLines.Tables(0).Rows(iLoop).Item("PendingQty")
                        _dtvBinDetails.RowFilter = "BatchPickJobLineID = " & _dtsPickLines.Tables(0).Rows(iLoop).Item("ID")
                        For iLoop2 As Integer = 0 To _dtvBinDetails.Count - 1
                            decPendingQty -= _dtvBinDetails.Item(iLoop2).Item("PendingQty")
                        Next
                        If decPendingQty > 0 Then
                            row = _dtvBinDetails.Table.NewRow
                            row.Item("BatchPickJobLineID") = _dtsPickLines.Tables(0).Rows(iLoop).Item("ID")
                            row.Item("BinLocationID") = -1
                            row.Item("Quantity") = decPendingQty
                            row.Item("PendingQty") = 0
                            row.Item("SOHQuantity") = gcmlFunction.RoundNumber(decPendingQty * CDec(_dtsPickLines.Tables(0).Rows(iLoop).Item("UOMConvQty")), 6)
                            row.Item("BinLocationCode") = _sPending
                            row.Item("SerialBatch") = _sPending
                            _dtvBinDetails.Table.Rows.Add(row)
                        End If
                    Next
                    ' The filter is cleared so the view starts unfiltered; GetBatchBinLines sets
                    ' its own filter for each line.
                    _dtvBinDetails.RowFilter = ""
            End Select

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the pick lines from the batch card's parts list when printing straight from a card.
    ''' The card is reloaded when it holds no batch lines, and the auto-issue default is passed to
    ''' the parts-list call together with the formula's wastage lines.
    ''' </summary>
    Private Sub PopulateBatchLines(typConnection As clsConnectionVars)
        Dim dvwMaterial As DataView
        Dim dvwWastage As DataView
        Dim iLoop As Integer
        Dim row As DataRow
        Dim lProductID As Long
        Dim bIsAutoIssue As Boolean

        Try
            Dim typBCParam As New clsDefaultValueVar(typConnection, "BATCH_CARD")
            dvwWastage = clsFML_Wastage.GetFML_WastageLinesForFormula(_typBatchCard.Formula.ID, typConnection)
            If _typBatchCard.BatchLines Is Nothing OrElse _typBatchCard.BatchLines.Length = 0 Then
                _typBatchCard = clsBatchCard.GetFML_BatchCard(_typBatchCard.ID, typConnection, True)
            End If

            If typBCParam.GetValue("AUTO_ISSUE_CONSUME", clsDefaultValueVar.EnumReturnValue.DefaultValue) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes) Then
                bIsAutoIssue = True
            End If

            dvwMaterial = clsBatchCard.GetPickJobPartsList(_typBatchCard, True, 999D, dvwWastage, bIsAutoIssue, typConnection)

            ' Existing rows are cleared, so the table keeps its columns but holds only generated
            ' lines.
            _dtsPickLines.Tables(0).Rows.Clear()

            For iLoop = 0 To dvwMaterial.Count - 1
                row = _dtsPickLines.Tables(0).NewRow
                With dvwMaterial.Item(iLoop)
                    lProductID = CType(.Item("ProductID"), Long)
                    ' Generated lines use their list index as ID (0, 1, ...) and index + 1 as line
                    ' number.
                    row.Item("ID") = iLoop
                    row.Item("ProductID") = lProductID
                    row.Item("ProductCode") = .Item("ProductCode").ToString
                    row.Item("ProductDesc") = .Item("ProductDesc").ToString
                    row.Item("LineNumber") = iLoop + 1
                    row.Item("ProductUOMCode") = .Item("UOMCode")
                    row.Item("ProductUOMDesc") = .Item("UOMDesc")
                    row.Item("Quantity") = .Item("Quantity")
                    ' SOH quantity is the quantity times the SOH conversion, rounded; 4 at 0.5
                    ' gives 2. Needed quantities start equal to these, and pending starts at zero
                    ' so GetBinDetails adds no pending rows for them.
                    row.Item("SOHQuantity") = gcmlFunction.RoundNumber(.Item("Quantity") * gcmlFunction.GetValue(.Item("SOHConvQty").ToString, 6), 6)
                    row.Item("NeededQty") = row.Item("Quantity")
                    row.Item("NeededSOHQty") = row.Item("SOHQuantity")
                    row.Item("UOMConvQty") = .Item("SOHConvQty")
                    row.Item("OrigSOHQuantity") = 0
                    row.Item("ProductNonInv") = .Item("NonInventory")
                    row.Item("TraceabilityID") = .Item("TraceabilityID")
                    row.Item("MixName") = .Item("MixName").ToString
                    row.Item("IsPackaging") = .Item("IsPackaging")
                    row.Item("IsPrePack") = .Item("IsPrePack")
                    row.Item("PendingQty") = 0
                    _dtsPickLines.Tables(0).Rows.Add(row)
                End With
            Next iLoop

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the formula quantity for the pick line at the given index by matching product and mix
    ''' name against the formula lines; the first match wins and 0 is returned when nothing matches.
    ''' </summary>
    Private Function GetFormulaLineQty(iPickJobLineNo As Integer, typConnection As clsConnectionVars) As Decimal
        Dim decQty As Decimal

        Try
            Dim lProductID As Long
            Dim sMixName As String = ""
            Dim typFormula As cls_FML_BatchCard = _typBatchCard

            With _dtsPickLines.Tables(0).Rows(iPickJobLineNo)
                lProductID = CType(.Item("ProductID"), Long)
                sMixName = .Item("MixName").ToString
                ' Parent rows are matched against the parent batch's formula instead of the
                ' child's.
                If CType(.Item("IsParentProduct"), Boolean) Then
                    typFormula = _typParentBatch
                End If
            End With

            For iLoop As Integer = 0 To typFormula.Formula.FormulaLines.Count - 1
                With typFormula.Formula.FormulaLines.Item(iLoop)
                    ' Besides not being a mix heading, a compared line must have TopLevel 0.
                    If .TopLevel = 0 And .MixHeading = False Then   'omit any heading lines
                        'populate the mix field
                        If ._ParentMixName = "" Then
                            ' The parent mix name is computed once and stored on the formula line
                            ' object, so later lookups reuse it.
                            ._ParentMixName = clsBatchCard.GetParentMixName(typFormula.Formula.FormulaLines.Item(iLoop), typFormula.Formula.FormulaLines, typConnection)
                        End If
                        If .ProductID = lProductID And ._ParentMixName = sMixName Then
                            decQty = .Quantity
                            Exit For
                        End If
                    End If
                End With
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return decQty

    End Function

    ''' <summary>
    ''' Adds the parent batch card's materials, except the child product itself, to the pick lines
    ''' as parent rows, builds their bin rows in a separate view, and when procedures print, appends
    ''' a heading plus the parent's procedure lines to the child's. Does nothing when the card has
    ''' no parent.
    ''' </summary>
    Private Sub GetParentPartsList(typBatchCard As cls_FML_BatchCard, typConnection As clsConnectionVars)
        Dim typParentBatch As cls_FML_BatchCard
        Dim dvwWastage As DataView
        Dim dvwPartList As DataView
        Dim dts As DataSet
        Dim dNewQty As Decimal
        Dim row As DataRow
        Dim dvwProdWHBatchBin As DataView
        Dim iLoop As Integer
        Dim iLoop2 As Integer
        Dim iCurrentProcIndex As Integer
        Dim typProdParam As clsDefaultValueVar
        Dim bIsAutoIssue As Boolean

        Try
            Dim typProcLine As New cls_FML_BatchCardProcLine
            Dim typProduct As New clsProduct
            typProdParam = New clsDefaultValueVar(typConnection, "BATCH_CARD")

            If typBatchCard.ParentBatchCardID = 0 Then
                Exit Sub
            End If

            If typProdParam.GetValue("AUTO_ISSUE_CONSUME", clsDefaultValueVar.EnumReturnValue.DefaultValue) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes) Then
                bIsAutoIssue = True
            End If
            typParentBatch = clsBatchCard.GetFML_BatchCard(typBatchCard.ParentBatchCardID, typConnection)
            ' Parent materials and procedures are populated before the parts list and the
            ' procedure copy below read them.
            clsBatchCardMaterial.PopulateMaterialLines(typParentBatch, typConnection)
            If _bPrintProcedure Then
                clsBatchCardProcLine.PopulateProcedureLines(typParentBatch, typConnection)
            End If

            dvwWastage = clsFML_Wastage.GetFML_WastageLinesForFormula(typParentBatch.FormulaID, typConnection)
            dvwPartList = clsBatchCard.GetPickJobPartsList(typParentBatch, True, 999D, dvwWastage, bIsAutoIssue, typConnection)
            With dvwPartList
                ' Renaming these columns to the pick-line names lets the column-by-name copy below
                ' fill UOMConvQty and ProductUOMCode.
                .Table.Columns("SOHConvQty").ColumnName = "UOMConvQty"
                .Table.Columns("UOMCode").ColumnName = "ProductUOMCode"
                ' The dataset from GetFML_BatchPickJobBatchBin(0, 0) receives the bins
                ' AutoPopulateBins allocates and the pending rows added below, and later becomes
                ' the parent bin view.
                dts = clsBatchPickJobBatchBin.GetFML_BatchPickJobBatchBin(0, 0, typConnection)
                ' The child product is removed from the parent's list, and AcceptChanges commits
                ' the deletions so the indexed loop below sees only the remaining rows.
                .RowFilter = "ProductID = " & typBatchCard.ProductID
                While .Count > 0
                    .Delete(0)
                End While
                .RowFilter = ""
                .Table.AcceptChanges()
                dvwProdWHBatchBin = New DataView(dts.Tables(0))

                For iLoop = 0 To .Count - 1
                    ' Parent lines are numbered 1, 2, ... as their ID, which links them to their
                    ' bin rows through BatchPickJobLineID.
                    .Item(iLoop).Item("ID") = iLoop + 1
                    ' Stock is allocated to bins only when printing a stored pick job; when
                    ' printing from a batch card no bins are allocated here.
                    If _bPrintFromBatchCard = False Then
                        dNewQty = clsProductWarehouseBatchBin.AutoPopulateBins(.Table.DataSet, dts, iLoop, .Item(iLoop).Item("Quantity"), typParentBatch.WarehouseID, Today, "BatchPickJobLineID", "Quantity", -1, typConnection, , , 0)
                        ' Any quantity AutoPopulateBins returns as unallocated becomes a pending
                        ' row labelled with the pending text.
                        If dNewQty > 0 Then
                            row = dts.Tables(0).NewRow
                            row.Item("BinLocationID") = -1
                            row.Item("BatchPickJobLineID") = .Item(iLoop).Item("ID")
                            row.Item("SerialBatch") = _sPending
                            row.Item("BinLocationCode") = _sPending
                            row.Item("Quantity") = dNewQty
                            row.Item("PendingQty") = 0
                            dts.Tables(0).Rows.Add(row)
                        End If

                        dvwProdWHBatchBin.RowFilter = "BatchPickJobLineID = " & .Item(iLoop).Item("ID")
                        ' The SOH quantity of each of this line's bins is recomputed as its
                        ' quantity times the line's UOM conversion.
                        For iLoop2 = 0 To dvwProdWHBatchBin.Count - 1
                            'Adjust the UOMConvQty
                            dvwProdWHBatchBin.Item(iLoop2).Item("SOHQuantity") = dvwProdWHBatchBin.Item(iLoop2).Item("Quantity") * .Item(iLoop).Item("UOMConvQty")
                        Next iLoop2
                    End If

                    row = _dtsPickLines.Tables(0).NewRow
                    ' Only columns present in both tables are copied; the row is then flagged as a
                    ' parent row with no pending quantity.
                    For iLoop2 = 0 To _dtsPickLines.Tables(0).Columns.Count - 1
                        Dim dtcColumn As DataColumn = _dtsPickLines.Tables(0).Columns.Item(iLoop2)
                        If .Table.Columns.Contains(dtcColumn.ColumnName) Then
                            row.Item(iLoop2) = .Item(iLoop).Item(dtcColumn.ColumnName)
                        End If
                    Next
                    row.Item("PendingQty") = 0
                    row.Item("IsParentProduct") = True
                    _dtsPickLines.Tables(0).Rows.Add(row)
                Next iLoop
            End With
            _dtvParentBinDetails = New DataView(dts.Tables(0))

            _typParentBatch = typParentBatch
            ' The parent's code and description are stored on the parent card object, where
            ' GetLines reads the code for mix labels and the blend subtotal.
            typProduct.GetDetails(typParentBatch.ProductID, typParentBatch._ProductCode, typParentBatch._ProductDesc, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
            If _bPrintProcedure Then
                ' The heading line introduces the parent's procedure with its product code,
                ' description, formula version and procedure issue number.
                With typProcLine
                    ._ReferenceCode = typParentBatch._ProductCode
                    ._ReferenceDesc = typParentBatch._ProductDesc
                    ._VersionNo = typParentBatch.Formula.Version
                    ._IssueNo = typParentBatch.Procedure.IssueNo
                    ._IsHeadingLine = True
                End With

                ' Grows the child's procedure array by the parent's count plus one: 5 child lines
                ' and 3 parent lines give 9, with the heading at index 5 and the parent lines at 6
                ' to 8.
                iCurrentProcIndex = _typBatchCard.BatchProcLines.Length
                ReDim Preserve _typBatchCard.BatchProcLines(_typBatchCard.BatchProcLines.Length + typParentBatch.BatchProcLines.Length)
                _typBatchCard.BatchProcLines(iCurrentProcIndex) = typProcLine
                Array.Copy(typParentBatch.BatchProcLines, 0, _typBatchCard.BatchProcLines, iCurrentProcIndex + 1, typParentBatch.BatchProcLines.Length)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

End Class
