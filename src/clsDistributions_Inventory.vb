' Turns a table of stock distribution rows into general-ledger journals and writes back the stock
' distribution records the rows came from. GenerateDistributions sorts the rows and opens one
' unsaved journal header for each run of rows that share a document type and GL period. It hands
' each row to a handler chosen by document type. The handlers add equal and opposite amounts to a
' dictionary of distribution details keyed by document, GL account and GL location, and they queue
' one or more stock records per row. FinaliseJournal writes the queued records and, when any
' amount is non-zero, the journal, all in one transaction before the next header starts. Shared
' caches for GL periods, warehouse locations and matrix accounts are reset at the start of each
' run and filled by the lookup helpers.
Imports CommonLibrary
Imports ICS_Enums
Imports DBConnector

''' <summary>
''' Apart from the one public instance method, every member is Shared and keeps no per-instance
''' state. The three Shared caches below are therefore common to all instances and all calls, and
''' each GenerateDistributions call replaces them.
''' </summary>
Public Class clsDistributions_Inventory
    Implements IGLDistributionsInterface

    ''' <summary>
    ''' Caches GL period IDs by calendar date with the time stripped. Only successful lookups are
    ''' stored, so a date with no period is queried again each time it is asked for.
    ''' </summary>
    Private Shared _dicGLPeriods As New Dictionary(Of DateTime, Long)
    ''' <summary>
    ''' Maps a warehouse ID to its GL location ID. Values below 1 are stored too, so the
    ''' missing-location message appears only on the first lookup of that warehouse in a run. Later
    ''' calls return the cached value silently, and callers still treat it as a failure.
    ''' </summary>
    Private Shared _dicWarehouseLocation As New Dictionary(Of Long, Long)
    ''' <summary>
    ''' Maps a GL matrix account ID to the GL account ID it resolves to. GetGLAccountID and
    ''' GetGLMatrixAccountID both key on the matrix account ID, so an entry found by either one
    ''' serves the other.
    ''' </summary>
    Private Shared _dicGLMatrixAccountID As New Dictionary(Of Long, Long)

    ''' <summary>
    ''' Returns True when lstPreviewJournalIDs ends with any ID in it, or when the client does not
    ''' store stock value in the GL (then nothing is read or written). Each journal commits in its
    ''' own FinaliseJournal transaction. A failure later in the run therefore still returns True if
    ''' earlier journals added IDs, and those journals stay written. The progress bar and label are
    ''' shown at the start and always hidden in Finally.
    ''' </summary>
    Public Function GenerateDistributions(dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), prgProgress As ProgressBar, lblProgress As Label, typConnection As clsConnectionVars) As Boolean Implements IGLDistributionsInterface.GenerateDistributions
        Try
            ' The view sorts the rows without reordering dtlTable itself, and every row is read
            ' through it.
            Dim dvwDistributions As DataView = New DataView(dtlTable)
            Dim iCurrentDocumentType As Integer
            Dim boolValid As Boolean = True
            Dim typNewJournal As New cls_FMS_JournalHeader
            Dim lCurrentGLPeriodID As Long
            Dim lPreviousGLPeriodID As Long
            Dim dteCurrentJournalDate As DateTime
            Dim dteJournalDate As DateTime
            Dim decJournalAmount As Decimal
            ' Holds the stock records queued for the open journal. FinaliseJournal writes them and
            ' clears the list after a successful commit.
            Dim lstInventoryDistributions As List(Of cls_WMS_StockDistribution) = New List(Of cls_WMS_StockDistribution)
            ' Holds the details of the open journal, keyed as DocumentID.GLAccountID.GLLocationID.
            ' Every handler adds to it, and FinaliseJournal empties it once the journal is
            ' written.
            Dim dicDistributionDetail As New Dictionary(Of String, cls_FMS_DistributionDetail)
            ' The bar's maximum is the row count. The bar advances only after a row's handler
            ' succeeds, so a stopped run leaves it short of the maximum.
            prgProgress.Value = 0
            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & CStr(dtlTable.Rows.Count)
            ' DoEvents processes pending window messages so the bar and label paint before the
            ' database work below begins.
            Application.DoEvents()

            ' Only a client preference of Yes enables GL posting. Any other value returns True at
            ' once, before the caches are reset and with no journal IDs added.
            If clsClientPreferences.GetClientPrefDefaultID("STORE_STOCK_VALUE_IN_GL", typConnection) <> _
                clsYesNoVar.Yes(typConnection) Then
                Return True
            End If

            ' The caches are renewed per run, so periods, warehouse locations or matrix accounts
            ' changed since an earlier run are picked up. Lookups within the run reuse them.
            _dicGLPeriods = New Dictionary(Of DateTime, Long)
            _dicWarehouseLocation = New Dictionary(Of Long, Long)
            _dicGLMatrixAccountID = New Dictionary(Of Long, Long)
            ' Sorting by type first keeps each document type in consecutive rows. Sorting by date
            ' next brings GL periods in ascending order within a type, and DocumentID orders rows
            ' that share a date. A journal breaks only on a change of type or period, so each type
            ' and period pair forms one contiguous run. With no rows, reading the first row just
            ' below throws, and the Catch returns False.
            dvwDistributions.Sort = "DocumentType, DocumentDate, DocumentID "
            'create initial header
            iCurrentDocumentType = dvwDistributions(0)("DocumentType")
            ' The journal date starts at the first row's full date and time. The loop raises it to
            ' the latest DocumentDate in the journal.
            dteJournalDate = dvwDistributions(0)("DocumentDate")
            ' A period ID below 1 means no usable period was found or the lookup failed. The date
            ' is shown in short format, no header is created and the run ends without writing
            ' anything.
            lCurrentGLPeriodID = GetGLPeriodID(dvwDistributions(0)("DocumentDate"), typConnection)
            If lCurrentGLPeriodID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsDistributions_Inventory_2", vbExclamation,
                                                       {typConnection.mlpProcessor.FormatDate(dvwDistributions(0)("DocumentDate"), "DATE_Short")})
                boolValid = False
            End If
            ' lPreviousGLPeriodID holds the period of the open journal. Comparing each row's
            ' period with it is what splits journals at period boundaries.
            lPreviousGLPeriodID = lCurrentGLPeriodID
            If boolValid Then
                ' CreateHeader replaces typNewJournal with a new object that has not been saved.
                ' The header is inserted, and given its ID, only inside FinaliseJournal.
                boolValid = CreateHeader(dvwDistributions(0)("DocumentType"), dvwDistributions(0)("DocumentDate"), typNewJournal, lCurrentGLPeriodID, typConnection)
            End If
            If boolValid Then
                For Each rowCurrentDistribution As DataRowView In dvwDistributions
                    ' The period lookup uses only the date part, so rows on the same day hit the
                    ' cache. The first row is looked up again here, but it is answered from the
                    ' cache filled above.
                    dteCurrentJournalDate = CDate(rowCurrentDistribution("DocumentDate")).Date
                    lCurrentGLPeriodID = GetGLPeriodID(dteCurrentJournalDate, typConnection)
                    ' A row without a valid period stops the whole run. The open journal is not
                    ' finalised, so the rows already processed for it are dropped together with
                    ' their queued stock records.
                    If lCurrentGLPeriodID < 1 Then
                        typConnection.chlHandler.MLMsg_Handler("clsDistributions_Inventory_2", vbExclamation,
                                                               {typConnection.mlpProcessor.FormatDate(rowCurrentDistribution("DocumentDate"), "DATE_Short")})
                        boolValid = False
                        Exit For
                    End If

                    ' A change of document type or GL period closes the open journal. Example:
                    ' rows of one type in periods 5, 5 and 6 give one journal for the first two
                    ' rows and a second journal starting at the third.
                    If (rowCurrentDistribution("DocumentType") <> iCurrentDocumentType) Or
                        (lCurrentGLPeriodID <> lPreviousGLPeriodID) Then
                        ' On success, FinaliseJournal clears both the details and the queued
                        ' records, so the next journal starts empty. Only a positive ID is listed.
                        ' FinaliseJournal sets the ID only when it inserts the header, which
                        ' happens only if some detail amount is non-zero.
                        boolValid = FinaliseJournal(typNewJournal, dicDistributionDetail, dteJournalDate, decJournalAmount, typConnection, lstInventoryDistributions)
                        If boolValid AndAlso typNewJournal.ID > 0 Then lstPreviewJournalIDs.Add(typNewJournal.ID)
                        ' A new header is created only after the previous journal succeeded. On
                        ' failure the loop stops with the current row still unprocessed.
                        If boolValid Then boolValid = CreateHeader(rowCurrentDistribution("DocumentType"), dteCurrentJournalDate, typNewJournal, lCurrentGLPeriodID, typConnection)
                        If Not boolValid Then Exit For
                        iCurrentDocumentType = rowCurrentDistribution("DocumentType")
                        lPreviousGLPeriodID = lCurrentGLPeriodID
                        ' Assigning Nothing makes the date the earliest DateTime and the amount
                        ' zero. The next comparison then takes this row's date, and the new
                        ' journal's total starts from zero.
                        dteJournalDate = Nothing
                        decJournalAmount = Nothing
                    End If
                    ' Keeps the latest DocumentDate of the journal, including its time.
                    ' FinaliseJournal uses it as the journal date and moves it to the period start
                    ' if it falls outside the period.
                    If dteJournalDate < rowCurrentDistribution("DocumentDate") Then dteJournalDate = CDate(rowCurrentDistribution("DocumentDate"))

                    ' Receipt and invoice rows of a purchase order share one handler, which
                    ' branches inside. Any type not listed falls to the generic handler. Each
                    ' handler reports its own problem and returns False, which stops the run
                    ' without finalising the open journal.
                    Select Case rowCurrentDistribution("DocumentType")
                        Case eStockDistributionType.PurchaseOrderReceived, eStockDistributionType.PurchaseOrderInvoiced
                            ' The ID passed here is that of the unsaved header. FinaliseJournal
                            ' later overwrites every detail's JournalHeaderID with the identity
                            ' returned when the header is inserted.
                            boolValid = ProcessPurchaseOrderDistributions(rowCurrentDistribution, lCurrentGLPeriodID, typNewJournal.ID,
                                                                          lstInventoryDistributions, dicDistributionDetail, typConnection)
                        Case eStockDistributionType.PurchaseOrderTransfer
                            boolValid = ProcessPurchaseOrderTransferDistributions(rowCurrentDistribution, lCurrentGLPeriodID, typNewJournal.ID,
                                                                                  lstInventoryDistributions, dicDistributionDetail, typConnection)
                        Case eStockDistributionType.SalesOrderTransfer
                            boolValid = ProcessSalesOrderTransferDistributions(rowCurrentDistribution, lCurrentGLPeriodID, typNewJournal.ID,
                                                                                  lstInventoryDistributions, dicDistributionDetail, typConnection)
                        Case eStockDistributionType.StockRevaluation
                            boolValid = ProcessStockRevaluation(rowCurrentDistribution, lCurrentGLPeriodID, typNewJournal.ID,
                                                                lstInventoryDistributions, dicDistributionDetail, typConnection)
                        Case Else
                            boolValid = ProcessGenericDistributions(rowCurrentDistribution, lCurrentGLPeriodID, typNewJournal.ID,
                                                                    lstInventoryDistributions, dicDistributionDetail, typConnection)
                    End Select
                    ' After a handler failure, boolValid stays False. The final FinaliseJournal
                    ' below is then skipped, so the open journal's details and queued records are
                    ' never written.
                    If Not boolValid Then Exit For
                    prgProgress.Value += 1
                    ' Refresh repaints only the label. No other window messages are processed
                    ' during the loop.
                    lblProgress.Text = CStr(prgProgress.Value) & " / " & CStr(dtlTable.Rows.Count)
                    lblProgress.Refresh()
                Next

            End If
            If boolValid Then
                ' Closes the last journal. The loop never finalises it, because no later row
                ' changes the type or period.
                boolValid = FinaliseJournal(typNewJournal, dicDistributionDetail, dteJournalDate, decJournalAmount, typConnection, lstInventoryDistributions)
            End If
            If boolValid Then lstPreviewJournalIDs.Add(typNewJournal.ID)
            ' The result depends on the whole list, so IDs the caller passed in also count toward
            ' True.
            If lstPreviewJournalIDs.Count > 0 Then Return True
            Return False

        Catch ex As Exception
            ' Any exception, including one from an empty table, is reported with the method name
            ' and ends the run with False. Journals committed before it stay written.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        Finally
            prgProgress.Visible = False
            lblProgress.Visible = False
        End Try
    End Function

    ''' <summary>
    ''' Posts a row's change in stock value. The target is Quantity × ProductCost, or zero for a
    ''' reversed row. The difference between the target and DistributedAmount goes to the document
    ''' type's GL account, and the same amount with the opposite sign goes to the inventory value
    ''' account, both at the GL location of the row's warehouse. Example: 5 × 12 = 60 with 45
    ''' already distributed gives 15, so the document type account gets −15 and inventory +15. The
    ''' optional ByRef parameter hands the signed amount (−15 here) to the transfer handlers, which
    ''' build further entries from it.
    ''' </summary>
    Private Shared Function ProcessGenericDistributions(ByVal rowDistribution As DataRowView, lGLPeriodID As Long, lJournalHeaderID As Long,
                                                        ByVal lstDistributions As List(Of cls_WMS_StockDistribution),
                                                        ByVal dicDistributionDetail As Dictionary(Of String, cls_FMS_DistributionDetail),
                                                        typConnection As clsConnectionVars, Optional ByRef decDistribAmount As Decimal = Nothing) As Boolean
        Try
            Dim decProductCost As Decimal = rowDistribution("ProductCost")
            Dim decTotalAmount As Decimal
            ' A reversed row targets zero, so the posting undoes everything distributed so far.
            ' With 45 distributed, the difference is −45 before the sign flip.
            If rowDistribution("IsReversed") = YesNoType.Yes Then
                decTotalAmount = 0
            Else
                decTotalAmount = CDec(rowDistribution("Quantity")) * decProductCost
            End If

            ' Only the difference is rounded. The stock record below keeps the unrounded target as
            ' its new DistributedAmount, so the next run's difference starts from that value.
            decDistribAmount = gcmlFunction.RoundNumber(decTotalAmount - CDec(rowDistribution("DistributedAmount")))

            ' The stock record is queued before any GL lookup. If a lookup below fails, the caller
            ' stops without finalising, so the queued record is never written.
            AddToInventoryDistributions(rowDistribution, lstDistributions, decTotalAmount, typConnection)
            ' After the flip, the value is the amount for the document type account. The inventory
            ' entry uses its negative.
            decDistribAmount = decDistribAmount * -1

            'load distribution details
            Dim lInventoryGLAccountID As Long
            Dim lDistributionGLAccountID As Long
            Dim lGLLocationID As Long
            Dim sPrimaryKey As String
            'Get GL Location ID
            lGLLocationID = GetGLLocationID(rowDistribution("WarehouseID"), typConnection)
            If lGLLocationID < 1 Then Return False
            'Get Distribution GL Account
            lDistributionGLAccountID = GetGLAccountID(rowDistribution("DocumentType"), typConnection)
            If lDistributionGLAccountID < 1 Then Return False

            ' Rows with the same document, account and location add to one detail, and each row
            ' still appends its own line. Every handler builds keys in this same format, so a
            ' change here has to be made to all of them.
            sPrimaryKey = rowDistribution("DocumentID") & "." & lDistributionGLAccountID & "." & lGLLocationID

            If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
            End If
            ' The header fields are overwritten on every row, so a shared detail carries the last
            ' row's DocumentDate. Amount accumulates, and each row appends a line with its
            ' ProductID.
            With dicDistributionDetail(sPrimaryKey)
                .GL_LocationID = lGLLocationID
                .GL_AccountID = lDistributionGLAccountID
                .Amount += decDistribAmount
                .DocumentRefID = rowDistribution("DocumentID")
                ' The STOCK_DISTRIBUTION_DOC_TYPE parameter row is matched on NumField1, the stock
                ' distribution type. Its NumField3 gives the detail's document type ID here. Its
                ' NumField2 gives the matrix account in GetGLAccountID, and its NumField4 gives
                ' the journal type in CreateHeader.
                .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, rowDistribution("DocumentType"), ManageParameters.ReturnTypes.NumField3, False, False)
                .DocumentDate = rowDistribution("DocumentDate")
                .GL_PeriodID = lGLPeriodID
                .JournalHeaderID = lJournalHeaderID
                .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                                      .DocumentDetailID = rowDistribution("ProductID")})
            End With
            ' The document type detail is kept as the template for the inventory entry, which
            ' shares its document, date, period and location.
            Dim dtlStockPurchases As cls_FMS_DistributionDetail = dicDistributionDetail(sPrimaryKey)

            lInventoryGLAccountID = GetGLMatrixAccountID("INVENTORY_VALUE", typConnection)
            If lInventoryGLAccountID < 1 Then Return False

            sPrimaryKey = rowDistribution("DocumentID") & "." & lInventoryGLAccountID & "." & lGLLocationID
            If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                ' A new inventory detail starts as a clone of that template, with its amount reset
                ' and its lines cleared, so it holds only this row's opposite amount. An existing
                ' inventory detail is only added to.
                dicDistributionDetail.Add(sPrimaryKey, dtlStockPurchases.Clone(typConnection))
                dicDistributionDetail(sPrimaryKey).Amount = Nothing
                dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
            End If
            dicDistributionDetail(sPrimaryKey).GL_AccountID = lInventoryGLAccountID
            dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
            dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                  .DocumentDetailID = rowDistribution("ProductID")})

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts the generic entries for a transfer receipt. It then moves the same value from the
    ''' pending stock transfers account at the receiving warehouse's location to the stock transfers
    ''' account at the origin warehouse's location. Example: a generic amount of −15 adds +15 to
    ''' pending transfers and −15 to stock transfers, so the four entries for the row net to zero.
    ''' </summary>
    Private Shared Function ProcessPurchaseOrderTransferDistributions(ByVal rowDistribution As DataRowView, lGLPeriodID As Long, lJournalHeaderID As Long,
                                                                      ByVal lstDistributions As List(Of cls_WMS_StockDistribution),
                                                                      ByVal dicDistributionDetail As Dictionary(Of String, cls_FMS_DistributionDetail),
                                                                      typConnection As clsConnectionVars) As Boolean
        Try
            Dim decDistribAmount As Decimal
            If ProcessGenericDistributions(rowDistribution, lGLPeriodID, lJournalHeaderID, lstDistributions, dicDistributionDetail, typConnection, decDistribAmount) Then
                'add the pending(debit) amount
                Dim lGLMatrixAccountID As Long
                Dim lGLLocationID As Long
                Dim sPrimaryKey As String
                lGLMatrixAccountID = GetGLMatrixAccountID("PENDING_STOCK_TRANSFERS", typConnection)
                If lGLMatrixAccountID < 1 Then Return False
                ' This is the same warehouse the generic entries used, so the pending amount sits
                ' at the receiving location.
                lGLLocationID = GetGLLocationID(rowDistribution("WarehouseID"), typConnection)
                If lGLLocationID < 1 Then Return False
                sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                    dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
                End If
                With dicDistributionDetail(sPrimaryKey)
                    ' The opposite of the generic amount is added, so pending transfers mirror the
                    ' inventory increase posted by the generic handler.
                    .Amount += decDistribAmount * -1
                    .GL_LocationID = lGLLocationID
                    .GL_AccountID = lGLMatrixAccountID
                    .DocumentRefID = rowDistribution("DocumentID")
                    .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, rowDistribution("DocumentType"), ManageParameters.ReturnTypes.NumField3, False, False)
                    .DocumentDate = rowDistribution("DocumentDate")
                    .GL_PeriodID = lGLPeriodID
                    .JournalHeaderID = lJournalHeaderID
                    ' The line is appended and then filled through its index, which is the last
                    ' position, the one just added.
                    .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine)
                    .DistributionDetailLines(.DistributionDetailLines.Count - 1).DocumentDetailID = rowDistribution("ProductID")
                    .DistributionDetailLines(.DistributionDetailLines.Count - 1).Amount = decDistribAmount * -1
                End With

                'add the stock transfer(credit amount)
                Dim dtlStockPurchases As cls_FMS_DistributionDetail = dicDistributionDetail(sPrimaryKey)
                lGLMatrixAccountID = GetGLMatrixAccountID("STOCK_TRANSFERS", typConnection)
                If lGLMatrixAccountID < 1 Then Return False
                ' Without a positive origin warehouse, the receiving location found above is kept,
                ' and both transfer entries land at the same location.
                If Val(rowDistribution("OriginWarehouseID")) > 0 Then lGLLocationID = GetGLLocationID(rowDistribution("OriginWarehouseID"), typConnection)
                If lGLLocationID < 1 Then Return False
                sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                    ' The new entry is cloned from the pending entry for its document fields. Its
                    ' account and location are replaced just below, so it can sit at a different
                    ' location from its template.
                    dicDistributionDetail.Add(sPrimaryKey, dtlStockPurchases.Clone(typConnection))
                    dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                    dicDistributionDetail(sPrimaryKey).Amount = Nothing
                End If
                With dicDistributionDetail(sPrimaryKey)
                    .GL_AccountID = lGLMatrixAccountID
                    .GL_LocationID = lGLLocationID
                    ' The generic amount itself is added here, balancing the pending entry above.
                    .Amount += decDistribAmount
                    .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine)
                    .DistributionDetailLines(.DistributionDetailLines.Count - 1).DocumentDetailID = rowDistribution("ProductID")
                    .DistributionDetailLines(.DistributionDetailLines.Count - 1).Amount = decDistribAmount
                End With
            End If
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts purchase order receipt and invoice rows. The target value is Quantity × ProductCost
    ''' rounded, or zero for a reversed row. Invoice rows either redistribute the difference from
    ''' DistributedAmount or clear the goods received not invoiced balance and post any remainder.
    ''' Receipt rows route any invoice amount through stock purchases, or otherwise post the plain
    ''' difference. Every posting is a pair with opposite signs, and an optional revaluation of
    ''' stock on hand follows at the end.
    ''' </summary>
    Private Shared Function ProcessPurchaseOrderDistributions(ByVal rowDistribution As DataRowView, lGLPeriodID As Long, lJournalHeaderID As Long,
                                                              ByVal lstDistributions As List(Of cls_WMS_StockDistribution),
                                                              ByVal dicDistributionDetail As Dictionary(Of String, cls_FMS_DistributionDetail),
                                                              typConnection As clsConnectionVars) As Boolean
        Try
            Dim decProductCost As Decimal
            Dim decTotalAmount As Decimal
            Dim decDistribAmount As Decimal
            Dim lGLLocationID As Long
            Dim lDistributionGLAccountID As Long
            Dim lGLMatrixAccountID As Long
            Dim sPrimaryKey As String
            Dim dtlExistingDistributionDetail As cls_FMS_DistributionDetail

            'get ledger header and detail IDs
            'add amounts to Journal Detail
            lGLLocationID = GetGLLocationID(rowDistribution("WarehouseID"), typConnection)
            If lGLLocationID < 1 Then Return False
            lDistributionGLAccountID = GetGLAccountID(rowDistribution("DocumentType"), typConnection)
            If lDistributionGLAccountID < 1 Then Return False

            ' ProductCost is read only when the row is not reversed. A reversed row keeps a target
            ' of zero.
            If rowDistribution("IsReversed") = YesNoType.Yes Then
                decTotalAmount = Nothing
            Else
                decProductCost = rowDistribution("ProductCost")
                decTotalAmount = gcmlFunction.RoundNumber(CDec(rowDistribution("Quantity")) * decProductCost)
            End If

            If rowDistribution("DocumentType") = eStockDistributionType.PurchaseOrderInvoiced Then
                ' A positive DistributedAmount, or a zero received amount, leaves no receipt
                ' balance to clear, so only the difference from the earlier distribution is
                ' posted. Example: target 120 with 100 distributed gives −20 on the document type
                ' account and +20 on inventory. The queued stock record takes the full 120.
                If (rowDistribution("DistributedAmount") > 0) Or (rowDistribution("ReceivedDistributionAmount") = 0) Then 'REDISTRIBUTION
                    decDistribAmount = gcmlFunction.RoundNumber(decTotalAmount - CDec(rowDistribution("DistributedAmount")))

                    decDistribAmount = decDistribAmount * -1

                    'INVENTORY DISTRIBUTIONS
                    AddToInventoryDistributions(rowDistribution, lstDistributions, decTotalAmount, typConnection)

                    ' The document type account is copied into the shared variable so the key and
                    ' the detail follow the same pattern as the other entries.
                    lGLMatrixAccountID = lDistributionGLAccountID
                    sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID

                    If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                        dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
                    End If
                    With dicDistributionDetail(sPrimaryKey)
                        .GL_LocationID = lGLLocationID
                        .GL_AccountID = lDistributionGLAccountID
                        .Amount += decDistribAmount
                        .DocumentRefID = rowDistribution("DocumentID")
                        .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, rowDistribution("DocumentType"), ManageParameters.ReturnTypes.NumField3, False, False)
                        .DocumentDate = rowDistribution("DocumentDate")
                        .GL_PeriodID = lGLPeriodID
                        .JournalHeaderID = lJournalHeaderID
                        .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                                          .DocumentDetailID = rowDistribution("ProductID")})
                    End With

                    'add the amounts to the Inventory Account in Journal Detail
                    dtlExistingDistributionDetail = dicDistributionDetail(sPrimaryKey)
                    ' The inventory entry, if new, is cloned from this row's document type detail
                    ' and holds only the opposite amount.
                    lGLMatrixAccountID = GetGLMatrixAccountID("INVENTORY_VALUE", typConnection)
                    If lGLMatrixAccountID < 1 Then Return False

                    sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                    If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                        dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                        dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                        dicDistributionDetail(sPrimaryKey).Amount = Nothing
                    End If

                    dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                    dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
                    dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                          .DocumentDetailID = rowDistribution("ProductID")})
                Else ' DEBIT GOODS RECIEVED NOT INVOICED
                    ' Otherwise the receipt was already posted as ReceivedDistributionAmount. That
                    ' amount is added to goods received not invoiced and taken off the document
                    ' type account, and any difference to the invoiced target then goes to the
                    ' document type and inventory accounts. Example: received 100 and target 110
                    ' gives GRNI +100, then document type −100 and −10, then inventory +10.
                    lGLMatrixAccountID = GetGLMatrixAccountID("GOODS_RECEIVED_NOT_INVOICED", typConnection)
                    If lGLMatrixAccountID < 1 Then Return False

                    decDistribAmount = gcmlFunction.RoundNumber(rowDistribution("ReceivedDistributionAmount"))
                    sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                    If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                        dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
                    End If
                    With dicDistributionDetail(sPrimaryKey)
                        .GL_LocationID = lGLLocationID
                        .GL_AccountID = lGLMatrixAccountID
                        .Amount += decDistribAmount
                        .DocumentRefID = rowDistribution("DocumentID")
                        .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, rowDistribution("DocumentType"), ManageParameters.ReturnTypes.NumField3, False, False)
                        .DocumentDate = rowDistribution("DocumentDate")
                        .GL_PeriodID = lGLPeriodID
                        .JournalHeaderID = lJournalHeaderID
                        .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                                          .DocumentDetailID = rowDistribution("ProductID")})
                    End With

                    ' The GRNI detail becomes the template for the document type entry. If that
                    ' key already exists from an earlier row of the same document, only its amount
                    ' and lines grow.
                    dtlExistingDistributionDetail = dicDistributionDetail(sPrimaryKey)

                    'add the amounts to the Inventory Account in Journal Detail
                    lGLMatrixAccountID = lDistributionGLAccountID
                    sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                    If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                        dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                        dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                        dicDistributionDetail(sPrimaryKey).Amount = Nothing
                    End If

                    dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                    dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
                    dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                          .DocumentDetailID = rowDistribution("ProductID")})

                    'INVENTORY DISTRIBUTIONS
                    'add the remaining amounts to the Credit account
                    decDistribAmount = gcmlFunction.RoundNumber(decTotalAmount - CDec(rowDistribution("ReceivedDistributionAmount")))

                    ' A zero remainder adds no further lines. The document type key created just
                    ' above already exists, so the remainder adds to that detail rather than
                    ' creating a new one.
                    If decDistribAmount <> 0 Then
                        decDistribAmount = decDistribAmount * -1

                        lGLMatrixAccountID = lDistributionGLAccountID
                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID

                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
                        End If
                        With dicDistributionDetail(sPrimaryKey)
                            .GL_LocationID = lGLLocationID
                            .GL_AccountID = lGLMatrixAccountID
                            .Amount += decDistribAmount
                            .DocumentRefID = rowDistribution("DocumentID")
                            .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, rowDistribution("DocumentType"), ManageParameters.ReturnTypes.NumField3, False, False)
                            .DocumentDate = rowDistribution("DocumentDate")
                            .GL_PeriodID = lGLPeriodID
                            .JournalHeaderID = lJournalHeaderID
                            .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                        .DocumentDetailID = rowDistribution("ProductID")})
                        End With

                        'add the amounts to the Inventory Account in Journal Detail
                        dtlExistingDistributionDetail = dicDistributionDetail(sPrimaryKey)
                        lGLMatrixAccountID = GetGLMatrixAccountID("INVENTORY_VALUE", typConnection)
                        If lGLMatrixAccountID < 1 Then Return False

                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                            dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                            dicDistributionDetail(sPrimaryKey).Amount = Nothing
                        End If

                        dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                        dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
                        dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                              .DocumentDetailID = rowDistribution("ProductID")})

                    End If

                    ' The record is queued only after all postings. A lookup failure above returns
                    ' first, so no stock record is queued for the row in that case.
                    AddToInventoryDistributions(rowDistribution, lstDistributions, decTotalAmount, typConnection)

                End If
            Else
                ' A reversed receipt that has an invoice amount reverses the invoice. Stock
                ' purchases gets the invoice amount, inventory gets its negative, and the
                ' invoice's own stock record is queued with DistributedAmount zero. Example:
                ' invoice 80 gives stock purchases +80 and inventory −80.
                If rowDistribution("IsReversed") = YesNoType.Yes Then
                    If rowDistribution("InvoiceDistributionAmount") > 0 Then
                        decDistribAmount = gcmlFunction.RoundNumber(rowDistribution("InvoiceDistributionAmount"))

                        AddToInventoryDistributions(rowDistribution, lstDistributions, Nothing, typConnection)
                        ' The record just appended is the last in the list. Setting its ID to
                        ' InvoicedDistributionID makes FinaliseJournal update that existing record
                        ' rather than insert one, and its DocumentType is set to 10.
                        lstDistributions(lstDistributions.Count - 1).DocumentType = 10
                        lstDistributions(lstDistributions.Count - 1).ID = rowDistribution("InvoicedDistributionID")

                        'post inventory transaction to GL
                        'make Purchases GL AC debit
                        lGLMatrixAccountID = GetGLMatrixAccountID("STOCK_PURCHASES", typConnection)
                        If lGLMatrixAccountID < 1 Then Return False

                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
                        End If

                        With dicDistributionDetail(sPrimaryKey)
                            .GL_LocationID = lGLLocationID
                            .GL_AccountID = lGLMatrixAccountID
                            .Amount += decDistribAmount
                            .DocumentRefID = rowDistribution("DocumentID")
                            ' The document type ID is looked up for parameter value 10, matching
                            ' the retargeted stock record, instead of the row's own type.
                            .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, 10, ManageParameters.ReturnTypes.NumField3, False, False)
                            .DocumentDate = rowDistribution("DocumentDate")
                            .GL_PeriodID = lGLPeriodID
                            .JournalHeaderID = lJournalHeaderID
                            .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                                                  .DocumentDetailID = rowDistribution("ProductID")})
                        End With

                        dtlExistingDistributionDetail = dicDistributionDetail(sPrimaryKey)

                        'make Inventory GL AC credit

                        lGLMatrixAccountID = GetGLMatrixAccountID("INVENTORY_VALUE", typConnection)
                        If lGLMatrixAccountID < 1 Then Return False

                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                            dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                            dicDistributionDetail(sPrimaryKey).Amount = Nothing
                        End If

                        dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                        dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
                        dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                              .DocumentDetailID = rowDistribution("ProductID")})

                        ' When the receipt itself had been distributed, the receipt's own record
                        ' is queued as well, also with DistributedAmount zero.
                        If rowDistribution("ReceivedDistributionAmount") > 0 Then 'already received but reversed invoice
                            decDistribAmount = gcmlFunction.RoundNumber(rowDistribution("ReceivedDistributionAmount") * -1)
                            AddToInventoryDistributions(rowDistribution, lstDistributions, Nothing, typConnection)
                        End If
                    Else
                        ' Without an invoice, the received amount is taken back. The document type
                        ' account gets +ReceivedDistributionAmount, inventory gets the negative,
                        ' and the receipt record is queued with zero. Example: received 100 gives
                        ' document type +100 and inventory −100.
                        decDistribAmount = gcmlFunction.RoundNumber(rowDistribution("ReceivedDistributionAmount"))
                        AddToInventoryDistributions(rowDistribution, lstDistributions, Nothing, typConnection)

                        lGLMatrixAccountID = lDistributionGLAccountID
                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
                        End If
                        With dicDistributionDetail(sPrimaryKey)
                            .GL_LocationID = lGLLocationID
                            .GL_AccountID = lGLMatrixAccountID
                            .Amount += decDistribAmount
                            .DocumentRefID = rowDistribution("DocumentID")
                            .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, rowDistribution("DocumentType"), ManageParameters.ReturnTypes.NumField3, False, False)
                            .DocumentDate = rowDistribution("DocumentDate")
                            .GL_PeriodID = lGLPeriodID
                            .JournalHeaderID = lJournalHeaderID
                            .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                      .DocumentDetailID = rowDistribution("ProductID")})
                        End With

                        'make Inventory GL AC credit
                        dtlExistingDistributionDetail = dicDistributionDetail(sPrimaryKey)

                        lGLMatrixAccountID = GetGLMatrixAccountID("INVENTORY_VALUE", typConnection)
                        If lGLMatrixAccountID < 1 Then Return False
                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                            dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                            dicDistributionDetail(sPrimaryKey).Amount = Nothing
                        End If

                        dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                        dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
                        dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                              .DocumentDetailID = rowDistribution("ProductID")})
                    End If
                Else
                    ' For a receipt with an invoice amount, the invoice goes to stock purchases
                    ' and is offset on the document type account. The invoice's stock record is
                    ' retargeted as in the reversed branch. Any gap to the receipt's target is
                    ' handled below.
                    If rowDistribution("InvoiceDistributionAmount") > 0 Then
                        decDistribAmount = gcmlFunction.RoundNumber(rowDistribution("InvoiceDistributionAmount"))
                        AddToInventoryDistributions(rowDistribution, lstDistributions, Nothing, typConnection)
                        lstDistributions(lstDistributions.Count - 1).DocumentType = 10
                        lstDistributions(lstDistributions.Count - 1).ID = rowDistribution("InvoicedDistributionID")

                        'post inventory transaction to GL
                        'make Purchases GL AC debit
                        lGLMatrixAccountID = GetGLMatrixAccountID("STOCK_PURCHASES", typConnection)
                        If lGLMatrixAccountID < 1 Then Return False

                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
                        End If

                        With dicDistributionDetail(sPrimaryKey)
                            .GL_LocationID = lGLLocationID
                            .GL_AccountID = lGLMatrixAccountID
                            .Amount += decDistribAmount
                            .DocumentRefID = rowDistribution("DocumentID")
                            .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, 10, ManageParameters.ReturnTypes.NumField3, False, False)
                            .DocumentDate = rowDistribution("DocumentDate")
                            .GL_PeriodID = lGLPeriodID
                            .JournalHeaderID = lJournalHeaderID
                            .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                                                  .DocumentDetailID = rowDistribution("ProductID")})
                        End With

                        dtlExistingDistributionDetail = dicDistributionDetail(sPrimaryKey)
                        lGLMatrixAccountID = lDistributionGLAccountID

                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                            dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                            dicDistributionDetail(sPrimaryKey).Amount = Nothing
                        End If

                        dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                        dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
                        dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                              .DocumentDetailID = rowDistribution("ProductID")})

                        ' Example: invoice 100, target 120 gives stock purchases +100 and
                        ' document type -100, then document type -20 and inventory +20. The
                        ' receipt's stock record takes the target value in both cases.
                        If decTotalAmount <> decDistribAmount Then
                            ' The gap is rounded again and its sign is flipped, so the document
                            ' type account receives minus the gap and inventory receives the gap.
                            decDistribAmount = gcmlFunction.RoundNumber(decTotalAmount - decDistribAmount)
                            decDistribAmount = decDistribAmount * -1

                            lGLMatrixAccountID = lDistributionGLAccountID
                            sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID

                            If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                                dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
                            End If
                            With dicDistributionDetail(sPrimaryKey)
                                .GL_LocationID = lGLLocationID
                                .GL_AccountID = lDistributionGLAccountID
                                .Amount += decDistribAmount
                                .DocumentRefID = rowDistribution("DocumentID")
                                .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, rowDistribution("DocumentType"), ManageParameters.ReturnTypes.NumField3, False, False)
                                .DocumentDate = rowDistribution("DocumentDate")
                                .GL_PeriodID = lGLPeriodID
                                .JournalHeaderID = lJournalHeaderID
                                .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                            .DocumentDetailID = rowDistribution("ProductID")})
                            End With

                            dtlExistingDistributionDetail = dicDistributionDetail(sPrimaryKey)
                            lGLMatrixAccountID = GetGLMatrixAccountID("INVENTORY_VALUE", typConnection)
                            If lGLMatrixAccountID < 1 Then Return False

                            sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                            If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                                dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                                dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                                dicDistributionDetail(sPrimaryKey).Amount = Nothing
                            End If

                            dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                            dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
                            dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                                  .DocumentDetailID = rowDistribution("ProductID")})

                        End If

                        'INVENTORY DISTRIBUTIONS
                        AddToInventoryDistributions(rowDistribution, lstDistributions, decTotalAmount, typConnection)
                    Else
                        ' For a receipt without an invoice, the plain difference between the
                        ' target and DistributedAmount is posted, as in the generic handler.
                        ' Example: target 90 with nothing distributed gives document type −90 and
                        ' inventory +90.
                        decDistribAmount = gcmlFunction.RoundNumber(decTotalAmount - rowDistribution("DistributedAmount"))
                        decDistribAmount = decDistribAmount * -1

                        lGLMatrixAccountID = lDistributionGLAccountID
                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID

                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
                        End If
                        With dicDistributionDetail(sPrimaryKey)
                            .GL_LocationID = lGLLocationID
                            .GL_AccountID = lDistributionGLAccountID
                            .Amount += decDistribAmount
                            .DocumentRefID = rowDistribution("DocumentID")
                            .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, rowDistribution("DocumentType"), ManageParameters.ReturnTypes.NumField3, False, False)
                            .DocumentDate = rowDistribution("DocumentDate")
                            .GL_PeriodID = lGLPeriodID
                            .JournalHeaderID = lJournalHeaderID
                            .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                        .DocumentDetailID = rowDistribution("ProductID")})
                        End With

                        'add the amounts to the Inventory Account in Journal Detail
                        dtlExistingDistributionDetail = dicDistributionDetail(sPrimaryKey)
                        lGLMatrixAccountID = GetGLMatrixAccountID("INVENTORY_VALUE", typConnection)
                        If lGLMatrixAccountID < 1 Then Return False

                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                            dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                            dicDistributionDetail(sPrimaryKey).Amount = Nothing
                        End If

                        dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                        dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
                        dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                              .DocumentDetailID = rowDistribution("ProductID")})

                        'INVENTORY DISTRIBUTIONS
                        AddToInventoryDistributions(rowDistribution, lstDistributions, decTotalAmount, typConnection)
                    End If
                End If
            End If

            'product cost revaluation
            If rowDistribution("CostsNotUpdated") = YesNoType.No Then
                ' Revaluation runs only when CostsNotUpdated is No, the new cost differs from the
                ' previous one, and nothing has yet been recorded in RevaluationDistributed.
                If rowDistribution("NewCostPrice") <> rowDistribution("PrevCostPrice") Then
                    If rowDistribution("RevaluationDistributed") = 0 Then
                        ' The received quantity is moved from ProductCost to NewCostPrice, and the
                        ' stock on hand from PrevCostPrice to NewCostPrice. Example: quantity 10
                        ' at cost 5, 20 on hand at a previous cost of 4, new cost 6: 10 × 1 + 20 ×
                        ' 2 = 50, so inventory gets +50 and stock revaluation −50.
                        decDistribAmount = rowDistribution("Quantity") * (rowDistribution("NewCostPrice") - rowDistribution("ProductCost"))
                        decDistribAmount += (rowDistribution("WarehouseStockOnHand") * (rowDistribution("NewCostPrice") - rowDistribution("PrevCostPrice")))
                        decDistribAmount = gcmlFunction.RoundNumber(decDistribAmount)

                        lGLMatrixAccountID = GetGLMatrixAccountID("INVENTORY_VALUE", typConnection)

                        ' Each branch above leaves dtlExistingDistributionDetail pointing at one
                        ' of this row's details, so a newly created entry copies this document's
                        ' fields. No stock record is queued for the revaluation.
                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                            dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                            dicDistributionDetail(sPrimaryKey).Amount = Nothing
                        End If

                        dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                        dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount
                        dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                  .DocumentDetailID = rowDistribution("ProductID")})

                        lGLMatrixAccountID = GetGLMatrixAccountID("STOCK_REVALUATION", typConnection)
                        If lGLMatrixAccountID < 1 Then Return False

                        sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                        If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                            dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                            dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                            dicDistributionDetail(sPrimaryKey).Amount = Nothing
                        End If

                        dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                        dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
                        dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                              .DocumentDetailID = rowDistribution("ProductID")})
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts the generic entries, then adds a pair at the destination warehouse's GL location.
    ''' Pending stock transfers gets the opposite of the generic amount, and inventory in transit
    ''' gets the generic amount itself. Example: a generic amount of −15 gives pending +15 and in
    ''' transit −15. Returns the generic handler's result, or False when a lookup here fails.
    ''' </summary>
    Private Shared Function ProcessSalesOrderTransferDistributions(ByVal rowDistribution As DataRowView, lGLPeriodID As Long, lJournalHeaderID As Long,
                                                                   ByVal lstDistributions As List(Of cls_WMS_StockDistribution),
                                                                   ByVal dicDistributionDetail As Dictionary(Of String, cls_FMS_DistributionDetail),
                                                                   typConnection As clsConnectionVars) As Boolean
        Try
            Dim boolSucess As Boolean
            Dim decDistribAmount As Decimal
            boolSucess = ProcessGenericDistributions(rowDistribution, lGLPeriodID, lJournalHeaderID, lstDistributions, dicDistributionDetail, typConnection, decDistribAmount)
            If boolSucess Then
                'add the pending(debit) amount
                Dim lGLMatrixAccountID As Long
                Dim lGLLocationID As Long
                Dim sPrimaryKey As String
                Dim dtlExistingDistributionDetail As cls_FMS_DistributionDetail

                lGLMatrixAccountID = GetGLMatrixAccountID("PENDING_STOCK_TRANSFERS", typConnection)
                If lGLMatrixAccountID < 1 Then Return False

                ' This uses DestinationWarehouseID, while the generic entries used WarehouseID.
                ' Both new entries share this destination location.
                lGLLocationID = GetGLLocationID(rowDistribution("DestinationWarehouseID"), typConnection)
                If lGLLocationID < 1 Then Return False

                sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                    dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
                End If

                With dicDistributionDetail(sPrimaryKey)
                    .Amount += decDistribAmount * -1
                    .GL_LocationID = lGLLocationID
                    .GL_AccountID = lGLMatrixAccountID
                    .DocumentRefID = rowDistribution("DocumentID")
                    .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, rowDistribution("DocumentType"), ManageParameters.ReturnTypes.NumField3, False, False)
                    .DocumentDate = rowDistribution("DocumentDate")
                    .GL_PeriodID = lGLPeriodID
                    .JournalHeaderID = lJournalHeaderID
                    .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                           .DocumentDetailID = rowDistribution("ProductID")})
                End With

                ' The pending detail serves as the template for the in-transit entry, which
                ' differs only in account, amount and lines.
                dtlExistingDistributionDetail = dicDistributionDetail(sPrimaryKey)
                lGLMatrixAccountID = GetGLMatrixAccountID("INVENTORY_IN_TRANSIT", typConnection)
                If lGLMatrixAccountID < 1 Then Return False

                sPrimaryKey = rowDistribution("DocumentID") & "." & lGLMatrixAccountID & "." & lGLLocationID
                If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                    dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                    dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
                    dicDistributionDetail(sPrimaryKey).Amount = Nothing
                End If

                dicDistributionDetail(sPrimaryKey).GL_AccountID = lGLMatrixAccountID
                dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount
                dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                                                                      .DocumentDetailID = rowDistribution("ProductID")})
            End If
            Return boolSucess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Revalues a row's quantity from PrevCostPrice to ProductCost and posts the part not yet
    ''' distributed. Example: quantity 10, ProductCost 7 and PrevCostPrice 5 give 20. With 5 already
    ''' distributed, the document type account gets −15 and inventory +15.
    ''' </summary>
    Private Shared Function ProcessStockRevaluation(ByVal rowDistribution As DataRowView, lGLPeriodID As Long, lJournalHeaderID As Long,
                                                    ByVal lstDistributions As List(Of cls_WMS_StockDistribution),
                                                    ByVal dicDistributionDetail As Dictionary(Of String, cls_FMS_DistributionDetail),
                                                    typConnection As clsConnectionVars) As Boolean

        Try
            Dim decQuantity As Decimal = rowDistribution("Quantity")
            Dim decDistribAmount As Decimal
            Dim lInventoryGLAccountID As Long
            Dim lDistributionGLAccountID As Long
            Dim lGLLocationID As Long
            Dim sPrimaryKey As String
            Dim dtlExistingDistributionDetail As cls_FMS_DistributionDetail

            ' Both products are subtracted before rounding, so the net change is rounded only
            ' once.
            decDistribAmount = gcmlFunction.RoundNumber(decQuantity * CDec(rowDistribution("ProductCost")) - decQuantity * CDec(rowDistribution("PrevCostPrice")))
            ' As in the generic handler, the stock record gets the full revaluation, not
            ' the amount left after subtracting DistributedAmount.
            AddToInventoryDistributions(rowDistribution, lstDistributions, decDistribAmount, typConnection)
            decDistribAmount = gcmlFunction.RoundNumber(decDistribAmount - CDec(rowDistribution("DistributedAmount")))

            decDistribAmount = decDistribAmount * -1

            ' The location and account are looked up after the record is queued. A failure here
            ' returns False, and GenerateDistributions then stops without writing the queued
            ' record.
            lGLLocationID = GetGLLocationID(rowDistribution("WarehouseID"), typConnection)
            If lGLLocationID < 1 Then Return False

            lDistributionGLAccountID = GetGLAccountID(rowDistribution("DocumentType"), typConnection)
            If lDistributionGLAccountID < 1 Then Return False

            sPrimaryKey = rowDistribution("DocumentID") & "." & lDistributionGLAccountID & "." & lGLLocationID

            If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                dicDistributionDetail.Add(sPrimaryKey, New cls_FMS_DistributionDetail)
            End If
            With dicDistributionDetail(sPrimaryKey)
                .GL_LocationID = lGLLocationID
                .GL_AccountID = lDistributionGLAccountID
                .Amount += decDistribAmount
                .DocumentRefID = rowDistribution("DocumentID")
                .DocumentTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, rowDistribution("DocumentType"), ManageParameters.ReturnTypes.NumField3, False, False)
                .DocumentDate = rowDistribution("DocumentDate")
                .GL_PeriodID = lGLPeriodID
                .JournalHeaderID = lJournalHeaderID
                .DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount,
                                                                                      .DocumentDetailID = rowDistribution("ProductID")})
            End With
            dtlExistingDistributionDetail = dicDistributionDetail(sPrimaryKey)

            lInventoryGLAccountID = GetGLMatrixAccountID("INVENTORY_VALUE", typConnection)
            If lInventoryGLAccountID < 1 Then Return False

            ' This follows the same template pattern as the generic handler: a new inventory
            ' detail copies the document type entry's fields, with its amount and lines reset.
            sPrimaryKey = rowDistribution("DocumentID") & "." & lInventoryGLAccountID & "." & lGLLocationID
            If Not dicDistributionDetail.ContainsKey(sPrimaryKey) Then
                dicDistributionDetail.Add(sPrimaryKey, dtlExistingDistributionDetail.Clone(typConnection))
                dicDistributionDetail(sPrimaryKey).Amount = Nothing
                dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Clear()
            End If
            dicDistributionDetail(sPrimaryKey).GL_AccountID = lInventoryGLAccountID
            dicDistributionDetail(sPrimaryKey).Amount += decDistribAmount * -1
            dicDistributionDetail(sPrimaryKey).DistributionDetailLines.Add(New cls_FMS_DistributionDetailLine With {.Amount = decDistribAmount * -1,
                                                                                                                  .DocumentDetailID = rowDistribution("ProductID")})
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues a stock record built from the row, with the given DistributedAmount and
    ''' NeedsRedistributionFlag 0. The record's ID is the row's DistributionID; FinaliseJournal
    ''' updates the record when the ID is positive and inserts it otherwise. Errors are reported but
    ''' not returned, so callers carry on. Callers that retarget the last list item depend on this
    ''' call having appended it.
    ''' </summary>
    Private Shared Sub AddToInventoryDistributions(rowDistribution As DataRowView, lstDistributions As List(Of cls_WMS_StockDistribution),
                                                   decDistributedAmount As Decimal, typConnection As clsConnectionVars)
        Try
            Dim typDistribution As cls_WMS_StockDistribution = New cls_WMS_StockDistribution

            typDistribution.ID = rowDistribution("DistributionID")
            typDistribution.ProductID = rowDistribution("ProductID")
            typDistribution.DocumentID = rowDistribution("DocumentID")
            typDistribution.DocumentDate = rowDistribution("DocumentDate")
            typDistribution.DocumentType = rowDistribution("DocumentType")
            typDistribution.DistributedAmount = decDistributedAmount
            typDistribution.NeedsRedistributionFlag = 0

            lstDistributions.Add(typDistribution)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the GL period ID for the date part of a document date, or −1 when the calendar
    ''' lookup reports False or throws. The ID is returned as found, and callers reject values below
    ''' 1. Only successful results are cached for the run.
    ''' </summary>
    Private Shared Function GetGLPeriodID(dteDocumentDate As DateTime, typConnection As clsConnectionVars) As Long
        Try
            Dim typGLPeriod As cls_FMS_GL_Calendar = New cls_FMS_GL_Calendar
            If _dicGLPeriods.ContainsKey(dteDocumentDate.Date) Then Return _dicGLPeriods(dteDocumentDate.Date)
            If clsGL_CalendarFunction.GetGLPeriodID(dteDocumentDate.Date, typGLPeriod, True, typConnection, eGLPeriodStatusField.PeriodStatus) = False Then Return -1
            _dicGLPeriods.Add(dteDocumentDate.Date, typGLPeriod.ID)
            Return typGLPeriod.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the GL location for a warehouse from the general ledger client and caches the
    ''' result, even a value below 1. On the first miss for a warehouse, it reads the warehouse Code
    ''' for the message. Later calls for the same warehouse return the cached value without a
    ''' message. Returns −1 on an exception.
    ''' </summary>
    Private Shared Function GetGLLocationID(lWarehouseID As Long, typConnection As clsConnectionVars) As Long
        Try
            Dim lGLLocationID As Long
            Dim sName As String = ""

            If _dicWarehouseLocation.ContainsKey(lWarehouseID) Then Return _dicWarehouseLocation(lWarehouseID)

            'get the warehouse-based GL Location
            lGLLocationID = gcsiClient.GeneralLedger.GetWarehouseLocationID(lWarehouseID)
            _dicWarehouseLocation.Add(lWarehouseID, lGLLocationID)
            If lGLLocationID < 1 Then
                Dim sDescription As String = ""
                ' Only sName, read from the Code column, goes into the message. The description is
                ' read but not shown.
                clsCommonFunctions.GetDetail(lWarehouseID, sName, sDescription, AdvancedTextBox.eSearchField.ID, "WMS_Warehouse", "Code", "Description", False, "", typConnection.chlHandler, "")
                typConnection.chlHandler.MLMsg_Handler("clsDistributions_Inventory_1", vbExclamation, {sName})
            End If

            Return _dicWarehouseLocation(lWarehouseID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Resolves a document type to a GL account in two steps. The STOCK_DISTRIBUTION_DOC_TYPE
    ''' parameter's NumField2 gives a matrix account ID, and the general ledger client maps that to
    ''' a GL account, cached by matrix ID. A zero matrix ID shows the type's description and returns
    ''' −1. A mapped account below 1 shows the matrix name but is still returned, and callers reject
    ''' it as below 1.
    ''' </summary>
    Private Shared Function GetGLAccountID(iDocumentType As eStockDistributionType, typConnection As clsConnectionVars) As Long
        Try
            Dim lGLMatrixAccountID As Long = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, iDocumentType, ManageParameters.ReturnTypes.NumField2, False, False)
            Dim sDocType As String
            If lGLMatrixAccountID = 0 Then
                sDocType = clsParamVar.GetValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, iDocumentType, ManageParameters.ReturnTypes.Description, False, False)
                typConnection.chlHandler.MLMsg_Handler("clsDistributions_Inventory_3", MsgBoxStyle.Exclamation, {sDocType})
                Return -1
            End If

            'Valid ID?
            If Not _dicGLMatrixAccountID.ContainsKey(lGLMatrixAccountID) Then _dicGLMatrixAccountID.Add(lGLMatrixAccountID, gcsiClient.GeneralLedger.GetGLMatrixAccount(lGLMatrixAccountID))
            'valid GL Account?
            If _dicGLMatrixAccountID(lGLMatrixAccountID) < 1 Then
                ' sDocType is reused to hold the name of the GL_MATRIX_NAME parameter whose ID
                ' matches, for the message.
                sDocType = clsParamVar.GetValue(typConnection, "GL_MATRIX_NAME", ManageParameters.ReturnTypes.ID, lGLMatrixAccountID, ManageParameters.ReturnTypes.Description, False, False)
                typConnection.chlHandler.MLMsg_Handler("clsDistributions_Inventory_4", MsgBoxStyle.Exclamation, {sDocType})
            End If

            Return _dicGLMatrixAccountID(lGLMatrixAccountID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Resolves a matrix name such as INVENTORY_VALUE by its Code in the GL_MATRIX_NAME parameter
    ''' to an ID, then to a GL account through the shared cache. A missing name returns −1 after a
    ''' message; an unmapped account is reported but returned as found. CancelJournal also calls
    ''' this method, so outside GenerateDistributions the cache can still hold entries from the last
    ''' run.
    ''' </summary>
    Private Shared Function GetGLMatrixAccountID(sMatrixName As String, typConnection As clsConnectionVars) As Long
        Try
            Dim lGLMatrixAccountID As Long = clsParamVar.GetNumericValue(typConnection, "GL_MATRIX_NAME", ManageParameters.ReturnTypes.Code, sMatrixName, ManageParameters.ReturnTypes.ID, False, False)
            If lGLMatrixAccountID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsDistributions_Inventory_5", vbExclamation, {sMatrixName})
                Return -1
            End If
            'Valid ID?
            If Not _dicGLMatrixAccountID.ContainsKey(lGLMatrixAccountID) Then _dicGLMatrixAccountID.Add(lGLMatrixAccountID, gcsiClient.GeneralLedger.GetGLMatrixAccount(lGLMatrixAccountID))
            'valid GL Account?
            If _dicGLMatrixAccountID(lGLMatrixAccountID) < 1 Then
                typConnection.chlHandler.MLMsg_Handler("clsDistributions_Inventory_4", vbExclamation, {sMatrixName})
            End If

            Return _dicGLMatrixAccountID(lGLMatrixAccountID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds an unsaved journal header for a document type and GL period; nothing is written here.
    ''' The journal type comes from NumField4 and the description from the type's parameter
    ''' description. Creation and approval are stamped with the current user at the same moment.
    ''' FinaliseJournal later passes the latest document date to the amount-and-date update.
    ''' </summary>
    Private Shared Function CreateHeader(iDocumentType As Integer, dteDocumentDate As DateTime, ByRef typJournal As cls_FMS_JournalHeader,
                                          lGLPeriodID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            ' Assigning a new object to the ByRef parameter replaces the caller's header. The
            ' finalised object from the previous journal is no longer held by
            ' GenerateDistributions.
            typJournal = New cls_FMS_JournalHeader
            With typJournal
                .JournalTypeID = clsParamVar.GetNumericValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, iDocumentType, ManageParameters.ReturnTypes.NumField4, False, False)
                .Active = DBConnector.YesNoType.Yes
                .CreatedByID = typConnection.chlHandler.UserID
                .CreatedDate = Now
                .ApprovedByID = typConnection.chlHandler.UserID
                .ApprovedDate = .CreatedDate
                .JournalDate = Now
                .GL_PeriodID = lGLPeriodID
                .JournalDescription = clsParamVar.GetValue(typConnection, "STOCK_DISTRIBUTION_DOC_TYPE", ManageParameters.ReturnTypes.NumField1, iDocumentType, ManageParameters.ReturnTypes.Description, False, False)
                .ReviewProcessStatusID = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
            End With
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the queued stock records in one transaction. When any detail amount is non-zero,
    ''' the same transaction also writes the journal header, details, lines and journal detail.
    ''' Clears the details once they are written and, with the queued records, after a commit.
    ''' </summary>
    Private Shared Function FinaliseJournal(typJournal As cls_FMS_JournalHeader, dicDistributionDetail As Dictionary(Of String, cls_FMS_DistributionDetail),
                                            dteJournalDate As DateTime, decJournalAmount As Decimal, typConnection As clsConnectionVars,
                                            lstDistributions As List(Of cls_WMS_StockDistribution)) As Boolean
        Try
            Dim sSQL As String
            Dim boolSuccess As Boolean
            Dim boolHasDetails As Boolean

            'check to make amount ensure all the Distribution entries are not 0 (zero)
            'if all of the Distribution entries are zero, then the Journal must not be pushed through to the Financial Module
            For Each typCurrentDistributionDetail As cls_FMS_DistributionDetail In dicDistributionDetail.Values
                ' One non-zero amount is enough to post the journal. If every amount is zero, only
                ' the stock records are written and no header is inserted, so this call never sets
                ' typJournal.ID.
                If typCurrentDistributionDetail.Amount <> 0 Then
                    boolHasDetails = True
                    Exit For
                End If
            Next

            ' The stock records and the journal share this single transaction, so a failure
            ' anywhere rolls back both.
            If typConnection.dbcConnector.BeginTransaction = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            ' boolSuccess starts False. With an empty list, the journal block and the commit are
            ' skipped, the rollback below runs, and the call returns False.
            For Each typStockDistribution As cls_WMS_StockDistribution In lstDistributions
                If typStockDistribution.ID > 0 Then
                    sSQL = clsStockDistribution.GetSQL_Update_WMS_StockDistribution(typStockDistribution, typConnection)
                Else
                    sSQL = clsStockDistribution.GetSQL_Insert_WMS_StockDistribution(typStockDistribution, typConnection)
                End If
                boolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' Stops at the first failed statement. The rollback at the end undoes the
                ' statements that ran before it.
                If boolSuccess = False Then Exit For
            Next

            If boolHasDetails And boolSuccess Then

                'create New header
                sSQL = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection)
                If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                    ' The header's identity is read right after its insert, before any other
                    ' insert can change Identity. Each detail below takes this ID.
                    typJournal.ID = typConnection.dbcConnector.Identity
                Else
                    typConnection.dbcConnector.RollbackTransaction()
                    Return False
                End If

                'create distribution entries
                For Each typCurrentDistributionDetail As cls_FMS_DistributionDetail In dicDistributionDetail.Values
                    'add dtlCurrentDistributionDetail header
                    typCurrentDistributionDetail.JournalHeaderID = typJournal.ID
                    sSQL = clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typCurrentDistributionDetail, typConnection)
                    boolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If boolSuccess = False Then typConnection.dbcConnector.RollbackTransaction() : Return False
                    ' Each detail's ID is taken the same way, and each of its lines is stamped
                    ' with that ID before the line is inserted.
                    typCurrentDistributionDetail.ID = typConnection.dbcConnector.Identity
                    ' Only positive amounts are summed, giving one side of the balanced entries.
                    ' Example: details of −15, +15, +15 and −15 give a journal amount of 30.
                    If typCurrentDistributionDetail.Amount > 0 Then decJournalAmount += typCurrentDistributionDetail.Amount

                    For Each typCurrentDistributionDetailLine As cls_FMS_DistributionDetailLine In typCurrentDistributionDetail.DistributionDetailLines
                        typCurrentDistributionDetailLine.DistributionDetailID = typCurrentDistributionDetail.ID
                        sSQL = clsDistributionDetailLine.GetSQL_Insert_FMS_DistributionDetailLine(typCurrentDistributionDetailLine, typConnection)
                        ' An empty SQL string from the line builder skips that line without
                        ' counting as a failure.
                        If sSQL <> "" Then
                            boolSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
                            If boolSuccess = False Then typConnection.dbcConnector.RollbackTransaction() : Return False
                        End If
                    Next

                    If Not boolSuccess Then typConnection.dbcConnector.RollbackTransaction() : Return False
                Next
                If boolSuccess Then dicDistributionDetail.Clear()

                'finalise journal
                Dim typGLPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(typJournal.GL_PeriodID, typConnection)
                ' dteJournalDate keeps the document's time of day. Any date outside the period
                ' moves to PeriodStartDate. The last day counts in full, whatever the time.
                If dteJournalDate < typGLPeriod.PeriodStartDate Or dteJournalDate.Date > typGLPeriod.PeriodEndDate Then dteJournalDate = typGLPeriod.PeriodStartDate
                ' Journal detail rows are built in SQL from the distribution details inserted
                ' under this journal ID, so this step must follow the detail loop.
                sSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(typJournal.ID, typConnection)
                boolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                'update amount
                If boolSuccess Then
                    ' decJournalAmount is the value passed in plus the positive total summed in
                    ' the loop. dteJournalDate is the date after the period check above.
                    sSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(decJournalAmount, typJournal.ID, dteJournalDate, typJournal.GL_PeriodID, typConnection)
                    boolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If

            ' The commit is attempted only if every step succeeded. The stock list and the details
            ' are cleared only after the commit succeeds.
            If boolSuccess Then boolSuccess = typConnection.dbcConnector.CommitTransaction()
            If boolSuccess Then lstDistributions.Clear()
            If boolSuccess Then dicDistributionDetail.Clear()

            If Not boolSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                ' The error is reported only when the connector holds an exception; otherwise the
                ' False result is the only signal.
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return boolSuccess
        Catch ex As Exception
            ' An exception also rolls back the open transaction before it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For a journal being cancelled, adds to each matching stock record the sum of that journal's
    ''' line amounts on the inventory account, and flags the record for redistribution. Only details
    ''' with a positive amount count. The sign is + when the stock document type's NumField1 value
    ''' is 1 or 7, and − otherwise. The method neither begins nor commits a transaction; the
    ''' statement runs through ExecTransaction as it stands.
    ''' </summary>
    Public Shared Function CancelJournal(typJournal As cls_FMS_JournalHeader, typConnection As clsConnectionVars) As Boolean
        ' boolSuccess is declared outside Try so the final Return gives False after an exception.
        Dim boolSuccess As Boolean
        Try
            Dim sSQL As String
            Dim lGLInventoryAccount As Long

            ' The inventory account is resolved through the same cache and parameter lookup as the
            ' posting code, so the join below matches the account those details were posted to.
            lGLInventoryAccount = GetGLMatrixAccountID("INVENTORY_VALUE", typConnection)

            ' A detail maps back to its stock record through the parameter table: its
            ' DocumentTypeID matches the parameter's NumField3, whose NumField1 is the record's
            ' DocumentType. The document ID and the line's DocumentDetailID, which holds the
            ' product, complete the match. Example: lines of +10 and +5 for one document and
            ' product sum to 15, which is applied once.
            sSQL = "UPDATE WMS_StockDistribution "
            sSQL &= vbNewLine & " SET   DistributedAmount = DistributedAmount + (CASE WHEN DocumentTypeEnum IN (1, 7) THEN 1 ELSE -1 END * DistAdjustments.DistAmount), "
            sSQL &= vbNewLine & "       NeedsRedistributionFlag = 1 "
            sSQL &= vbNewLine & " FROM  WMS_StockDistribution "
            sSQL &= vbNewLine & "       INNER JOIN  "
            sSQL &= vbNewLine & "       (SELECT WMS_StockDistribution.ID, "
            sSQL &= vbNewLine & "               P_StockDistDocType.NumField1 AS DocumentTypeEnum, "
            sSQL &= vbNewLine & "               FMS_DistributionDetail.DocumentRefID AS DocumentRefID, "
            sSQL &= vbNewLine & "               FMS_DistributionDetailLine.DocumentDetailID AS ProductID, "
            sSQL &= vbNewLine & "               SUM(FMS_DistributionDetailLine.Amount) AS DistAmount "
            sSQL &= vbNewLine & "         FROM  FMS_DistributionDetail "
            sSQL &= vbNewLine & "               INNER JOIN FMS_DistributionDetailLine ON FMS_DistributionDetail.ID = FMS_DistributionDetailLine.DistributionDetailID "
            sSQL &= vbNewLine & "                                                      AND FMS_DistributionDetail.GL_AccountID = " & lGLInventoryAccount
            sSQL &= vbNewLine & "               INNER JOIN Param P_StockDistDocType ON P_StockDistDocType.NumField3 = FMS_DistributionDetail.DocumentTypeID "
            sSQL &= vbNewLine & "               INNER JOIN WMS_StockDistribution ON WMS_StockDistribution.DocumentType = P_StockDistDocType.NumField1 "
            sSQL &= vbNewLine & "                   AND WMS_StockDistribution.DocumentID = FMS_DistributionDetail.DocumentRefID "
            sSQL &= vbNewLine & "                   AND WMS_StockDistribution.ProductID = FMS_DistributionDetailLine.DocumentDetailID "
            sSQL &= vbNewLine & "         WHERE FMS_DistributionDetail.JournalHeaderID = " & typJournal.ID
            sSQL &= vbNewLine & "               AND FMS_DistributionDetail.Amount > 0 "
            sSQL &= vbNewLine & "         GROUP BY WMS_StockDistribution.ID, "
            sSQL &= vbNewLine & "               P_StockDistDocType.NumField1, "
            sSQL &= vbNewLine & "               FMS_DistributionDetail.DocumentRefID, "
            sSQL &= vbNewLine & "               FMS_DistributionDetailLine.DocumentDetailID) AS DistAdjustments ON WMS_StockDistribution.ID = DistAdjustments.ID"
            ' Errors from the statement are reported here; the caller sees only the False result.
            boolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not boolSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return boolSuccess
    End Function
End Class
