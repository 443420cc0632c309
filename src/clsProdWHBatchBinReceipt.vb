Imports CentralHandlerLibrary
Imports ICS_Security
Imports DBConnector
Imports ManageParameters
''' Object			:	Class clsProdWHBatchBinReceipt
''' Date created	:	08 Jun 2018
Public Class clsProdWHBatchBinReceipt

    ''' <summary>
    ''' Returns a new, empty object when the dataset has no rows or reports an error. iRow selects
    ''' which row is read. A NULL ReceiptDate leaves the property at its default. Any exception is
    ''' logged, and the object is returned as filled so far.
    ''' </summary>
    Public Shared Function Populate_WMS_ProdWHBatchBinReceipt(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_WMS_ProdWHBatchBinReceipt
        Dim typInfo As New cls_WMS_ProdWHBatchBinReceipt
        Dim dtrDataRow As DataRow

        Try
            '- Check that the table has at least one record
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    '- Select the row
                    dtrDataRow = dtsDataset.Tables(0).Rows(iRow)

                    typInfo.ID = dtrDataRow.Item("ID")
                    typInfo.ReferenceTypeID = dtrDataRow.Item("ReferenceTypeID")
                    typInfo.ReferenceID = dtrDataRow.Item("ReferenceID")
                    If Not IsDBNull(dtrDataRow.Item("ReceiptDate")) Then typInfo.ReceiptDate = dtrDataRow.Item("ReceiptDate")
                    typInfo.SOHQty = dtrDataRow.Item("SOHQty")
                    typInfo.ProdWHBatchBinID = dtrDataRow.Item("ProdWHBatchBinID")
                    typInfo.NegativeReceiptFlag = dtrDataRow.Item("NegativeReceiptFlag")
                    typInfo.ReferenceDetailLineID = dtrDataRow.Item("ReferenceDetailLineID")

                Case TrueFalseErrorType.Error
                    '- There was an error, so handle it
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typInfo

    End Function

    Public Shared Function SaveProdWHBatchBinReceipts(ByVal lstBinReceipts As List(Of cls_WMS_ProdWHBatchBinReceipt), ByVal typTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean
        Try
            ' Saving stops at the first failure, and rows already saved are not undone here. An
            ' empty list returns False because bResult keeps its default.
            For Each typBinReceipt In lstBinReceipts
                bResult = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)
                If Not bResult Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' ID is left out because the database assigns it. The receipt date is stored without its time.
    ''' </summary>
    Private Shared Function GetSQL_Insert_WMS_ProdWHBatchBinReceipt(ByVal typWMS_ProdWHBatchBinReceipt As cls_WMS_ProdWHBatchBinReceipt, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""

        Try
            With typWMS_ProdWHBatchBinReceipt

                sResult = " INSERT INTO [WMS_ProdWHBatchBinReceipt] "
                sResult &= " ( "
                sResult &= "  [ReferenceTypeID] "
                sResult &= ", [ReferenceID] "
                sResult &= ", [ReceiptDate] "
                sResult &= ", [SOHQty] "
                sResult &= ", [ProdWHBatchBinID] "
                sResult &= ", [NegativeReceiptFlag] "
                sResult &= ", [ReferenceDetailLineID] "
                sResult &= " ) "
                sResult &= " VALUES "
                sResult &= " ( "
                sResult &= "  " & .ReferenceTypeID
                sResult &= ", " & .ReferenceID
                sResult &= ", " & typConnection.dbcConnector.Date2SQL(.ReceiptDate.Date)
                sResult &= ", " & .SOHQty
                sResult &= ", " & .ProdWHBatchBinID
                sResult &= ", " & .NegativeReceiptFlag
                sResult &= ", " & .ReferenceDetailLineID
                sResult &= " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text is a LogCriticalError call, so the caller executes that
            ' instead of the insert.
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    Private Shared Function GetSQL_Update_WMS_ProdWHBatchBinReceipt(ByVal typWMS_ProdWHBatchBinReceipt As cls_WMS_ProdWHBatchBinReceipt, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""

        Try
            With typWMS_ProdWHBatchBinReceipt

                sResult = " UPDATE [WMS_ProdWHBatchBinReceipt] "
                sResult &= " SET "
                sResult &= "  [ReferenceTypeID] = " & .ReferenceTypeID
                sResult &= ", [ReferenceID] = " & .ReferenceID

                '- If there is a negative receipt flag that means that the receipt date will be the date of the processed transaction.
                '- As time passes goes along the receipt date for the negative receipt record will be close to the current date, but is rather than
                '- having a receipt date that wrong. Therefore the current date is used to ensure that the negative record always has the latest
                '- non existent receipt date stored.
                If .NegativeReceiptFlag = YesNoType.Yes Then
                    ' A negative row always takes today's date on update, whatever ReceiptDate
                    ' holds.
                    sResult &= ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(Today)
                Else
                    sResult &= ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate.Date)
                End If

                ' SOHQty is added to the stored value, not written over it, so the object's SOHQty
                ' must hold a change. For example, a stored 10 with SOHQty -4 leaves 6. Every
                ' caller that saves a despatch relies on this by passing negative quantities.
                sResult &= ", [SOHQty] = [SOHQty] + " & .SOHQty
                sResult &= ", [ProdWHBatchBinID] = " & .ProdWHBatchBinID
                sResult &= " WHERE "
                ' With no ID, the row is found by bin, reference, date and flag instead.
                If .ID > 0 Then
                    sResult &= " [ID] = " & .ID
                Else
                    sResult &= " ProdWHBatchBinID = " & .ProdWHBatchBinID
                    sResult &= " AND ReferenceTypeID = " & .ReferenceTypeID
                    sResult &= " AND ReferenceID = " & .ReferenceID
                    sResult &= " AND ReceiptDate = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate.Date)
                    sResult &= " AND NegativeReceiptFlag = " & .NegativeReceiptFlag
                End If

            End With

        Catch ex As Exception
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    Public Shared Function GetSQL_Delete_WMS_ProdWHBatchBinReceipt(ByVal typWMS_ProdWHBatchBinReceipt As cls_WMS_ProdWHBatchBinReceipt, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""

        Try

            sResult = " DELETE [WMS_ProdWHBatchBinReceipt] "
            sResult &= " WHERE "
            sResult &= " [ID] = " & typWMS_ProdWHBatchBinReceipt.ID

        Catch ex As Exception
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' sCondition is appended as given, so it must carry its own WHERE and may add ORDER BY.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProdWHBatchBinReceipt(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sResult As String = ""

        Try
            sResult = " SELECT "
            sResult &= "  [ID] "
            sResult &= ", [ReferenceTypeID] "
            sResult &= ", [ReferenceID] "
            sResult &= ", [ReceiptDate] "
            sResult &= ", [SOHQty] "
            sResult &= ", [ProdWHBatchBinID] "
            sResult &= ", [NegativeReceiptFlag] "
            sResult &= ", [ReferenceDetailLineID] "
            sResult &= " FROM [WMS_ProdWHBatchBinReceipt] "
            sResult &= sCondition
        Catch ex As Exception
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Returns only the first matching row. When nothing matches, the object has ID 0, which
    ''' callers test for.
    ''' </summary>
    Public Shared Function GetWMS_ProdWHBatchBinReceipt(ByVal lWMS_ProdWHBatchBinReceiptID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBatchBinReceipt
        Dim typInfo As New cls_WMS_ProdWHBatchBinReceipt

        Try
            typInfo = GetWMS_ProdWHBatchBinReceipt(" WHERE [ID] = " & lWMS_ProdWHBatchBinReceiptID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typInfo

    End Function

    Public Shared Function GetWMS_ProdWHBatchBinReceipt(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHBatchBinReceipt
        Dim typInfo As New cls_WMS_ProdWHBatchBinReceipt
        Dim sSQL As String

        Try
            sSQL = GetSQL_WMS_ProdWHBatchBinReceipt(typConnection, sSearchClause)
            typInfo = Populate_WMS_ProdWHBatchBinReceipt(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typInfo

    End Function

    ''' <summary>
    ''' Reads in the transaction, the product and its warehouse batch bin information and proceeds based on the transaction type to populate the bin receipt table.
    ''' </summary>
    ''' <param name="typTransaction"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>Boolean indicating success (True) or failure (False)</returns>
    ''' <remarks>The receipt table stores the quantities of the warehouse for a specific product.
    ''' It also groups the quantities into separate categories based on their receipt dates.
    ''' </remarks>
    Public Shared Function ProcessTransaction(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars, Optional bIsReversePick As Boolean = False) As Boolean
        Dim bResult As Boolean

        Try

            Dim typProdWHBatchBin As cls_WMS_ProdWHBatchBin

            '- First step is to find the product bin.
            typProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(typTransaction, typConnection)

            '- If the transaction quantity is equal to 0, there is nothting to process.
            If typTransaction.Qty = 0 Then Return True

            '- If the transaction is an inventory receipt then execute this portion,
            '- else process the it as an inventory issue.
            If typTransaction.Qty > 0 Then
                bResult = ProcessReceipt(typTransaction, typProdWHBatchBin, typConnection, bIsReversePick)
            Else
                bResult = ProcessDespatch(typTransaction, typProdWHBatchBin, typConnection, bIsReversePick)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Process all inventory transaction with a positive quantity value.
    ''' </summary>
    ''' <param name="typTransaction">Stock transaction.</param>
    ''' <param name="typProdWHBatchBin">Stock Bin.</param>
    ''' <param name="typConnection">Database connection information.</param>
    ''' <returns>Boolean indicating success (True) or failure (False)</returns>
    ''' <remarks></remarks>
    Private Shared Function ProcessReceipt(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typProdWHBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As clsConnectionVars, ByVal bIsReversePick As Boolean) As Boolean
        Dim bResult As Boolean

        Try
            '- Information related to the product stock receipe bin are collected into this object.
            Dim typBinReceipt As New cls_WMS_ProdWHBatchBinReceipt
            Dim sSQL As String
            Dim dtsData As DataSet
            ' Starts as the full positive quantity and shrinks as it is placed.
            Dim decRemaining As Decimal = typTransaction.Qty

            '- The first step is to find all the receipt dates up to the current transaction's date
            '- that have quantities. We need these to know which ones are available for subtracting the transaction's quantity.
            '- If the current stock transaction is a movement then skip the negative receipt check;
            '- there is no need to reconcile negative receipts for stock moments.
            '- If the original transaction is PUTAWAY, do not rely on negative receipts; otherwise other transaction's will have negative receipts resolved by a putaway transaction
            '- and so they will have incorrect receipt details.
            If typTransaction.TransactionType <> StockTransType.STOCKMOVEMENT And typTransaction.TransactionType <> StockTransType.PUTAWAY And
                                                                                  typTransaction.TransactionType <> StockTransType.STOCKREGRADE And
                                                                                  bIsReversePick = False Then
                ' The negative row is looked at only when the bin's SOHQty is below the incoming
                ' quantity.
                If typProdWHBatchBin.SOHQty - typTransaction.Qty < 0 Then
                    sSQL = GetSQL_WMS_ProdWHBatchBinReceipt(typConnection, "WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID & " AND NegativeReceiptFlag = " & YesNoType.Yes)
                    dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
                    typBinReceipt = clsProdWHBatchBinReceipt.Populate_WMS_ProdWHBatchBinReceipt(dtsData, typConnection)
                    '- If ID and SOHQty not equal to zero means there is a negative flag record already.
                    If typBinReceipt.ID > 0 And typBinReceipt.SOHQty <> 0 Then

                        '- If the remaining quantity is greater or equal than the negative SOHQty then
                        '- reduce the remaining value by the SOH and set in ProdBinReceipt to 0, meaning that the quantity absorbed the negative balance.
                        If decRemaining >= Math.Abs(typBinReceipt.SOHQty) Then
                            typBinReceipt.SOHQty = typBinReceipt.SOHQty * -1
                            decRemaining = decRemaining - typBinReceipt.SOHQty
                        Else
                            ' Transaction quantity equals decRemaining here because nothing has
                            ' been taken from it yet.
                            typBinReceipt.SOHQty = typTransaction.Qty
                            decRemaining = 0
                        End If
                        ' The update writes today's date for negative rows in any case.
                        typBinReceipt.ReceiptDate = Today
                        bResult = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)
                        If Not bResult Then Return False
                        '- If remaining quantity is zero need not continue.
                        If decRemaining = 0 Then Return bResult
                    End If
                End If
            End If

            ' typBinReceipt still carries some fields read from the negative row. The ID, the
            ' flag and the fields assigned below are replaced.
            typBinReceipt.ID = 0
            typBinReceipt.NegativeReceiptFlag = YesNoType.No
            typBinReceipt.ProdWHBatchBinID = typProdWHBatchBin.ID
            typBinReceipt.SOHQty = decRemaining

            '- If transaction is reverse a despatch, then find the original despatches and create the
            '- same receipt records that existed on the stock bin prior to the despatch.
            Select Case typTransaction.TransactionType
                Case StockTransType.STOCKDESPATCH, StockTransType.REVERSEDESPATCH
                    '- The sub routine returns False if the code failed to detect a transaction for the reversal.
                    '- In this case find the receipt dates from the existing receipts of the bin.
                    Select Case FindOriginalReceiptDatesForReverseDespatch(typTransaction, typProdWHBatchBin, typConnection)
                        Case TrueFalseErrorType.Error
                            Return False
                        Case TrueFalseErrorType.True
                            bResult = True
                        Case TrueFalseErrorType.False

                            '- If there is only one receipt record for the bin then add the quantity to it.
                            sSQL = "SELECT COUNT(*) AS NumRecords"
                            sSQL &= ", (SELECT TOP 1 ID FROM WMS_ProdWHBatchBinReceipt WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID & ") AS FirstID "
                            sSQL &= "  FROM WMS_ProdWHBatchBinReceipt WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID
                            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

                            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.Error Then Return False

                            ' With exactly one row in the bin, the whole quantity goes to that row
                            ' whatever its date or flag.
                            If dtsData.Tables(0).Rows(0).Item("NumRecords") = 1 Then
                                With dtsData.Tables(0).Rows(0)
                                    typBinReceipt = clsProdWHBatchBinReceipt.GetWMS_ProdWHBatchBinReceipt(.Item("FirstID"), typConnection)
                                    '- Transaction Qty is positive.
                                    typBinReceipt.SOHQty = decRemaining
                                    bResult = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)
                                End With

                            Else

                                ' Otherwise the quantity goes to the oldest non-zero row dated on
                                ' or before the document date.
                                sSQL = "SELECT TOP 1 ID FROM WMS_ProdWHBatchBinReceipt WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID
                                sSQL &= " AND ReceiptDate <= " & typConnection.dbcConnector.Date2SQL(typTransaction.DocumentDate.Date)
                                sSQL &= " AND SOHQty <> 0 "
                                sSQL &= " ORDER BY ReceiptDate "

                                dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

                                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                                    Case TrueFalseErrorType.Error
                                        Return False
                                    Case TrueFalseErrorType.False
                                        With dtsData.Tables(0).Rows(0)
                                            typBinReceipt = clsProdWHBatchBinReceipt.GetWMS_ProdWHBatchBinReceipt(.Item("ID"), typConnection)
                                            '- Transaction Qty is positive.
                                            typBinReceipt.SOHQty = decRemaining
                                            bResult = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)
                                        End With
                                    ' No such row exists, so the quantity is split across receipt
                                    ' dates by GetStockReceiptDates. Each date is saved as its own
                                    ' row under the reverse-despatch type. An empty result saves
                                    ' nothing and leaves bResult as it was.
                                    Case TrueFalseErrorType.True
                                        '----- 
                                        '----- Find receipt dates of this product's bin
                                        '- Revision:			1
                                        '- Date:				11 Oct 2018
                                        '- Revision Details:	Added to new Functionality
                                        With typTransaction
                                            sSQL = "SELECT * FROM dbo.GetStockReceiptDates(" & .Qty &
                                                           ", " & .ProductID &
                                                           ", " & .WarehouseID &
                                                           ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                                            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                                            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                                            sSQL &= ") "
                                        End With
                                        dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

                                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                                            Case TrueFalseErrorType.Error
                                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                                Return False
                                            Case TrueFalseErrorType.False
                                                For Each drwRow As DataRow In dtsData.Tables(0).Rows
                                                    typBinReceipt = New cls_WMS_ProdWHBatchBinReceipt With {.ProdWHBatchBinID = typProdWHBatchBin.ID}
                                                    '- Add the number of items in the reversal to reflect the size of the original despatch.
                                                    typBinReceipt.ReceiptDate = drwRow.Item("ReceiptDate")
                                                    typBinReceipt.ReferenceTypeID = clsParamVar.GetID(typConnection, "STOCK_TRANSACTION_TYPE",
                                                                                                      StockTransType.REVERSEDESPATCH, ReturnTypes.NumField1, False)
                                                    '- Transaction Qty is positive.
                                                    typBinReceipt.SOHQty = drwRow.Item("Quantity")
                                                    bResult = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)
                                                    If Not bResult Then Return False
                                                Next
                                        End Select
                                        '- end Revision
                                        '-----
                                End Select
                            End If
                    End Select

                Case StockTransType.STOCKMOVEMENT, StockTransType.PUTAWAY, StockTransType.STOCKREGRADE, StockTransType.PICKINGPROCESS And bIsReversePick
                    ' The quantities come only from ReceiptDetails, not from decRemaining.
                    ' ReceiptDetails is filled by ProcessDespatch on the same transaction object,
                    ' so the despatch side must be processed first. Resetting ID to 0 makes the
                    ' save match by key on this bin instead of updating the source bin's row.
                    ' Negating turns each despatch change back into an addition. The objects in
                    ' ReceiptDetails are changed in place.
                    For Each typReceiptDetail As cls_WMS_ProdWHBatchBinReceipt In typTransaction.ReceiptDetails
                        typReceiptDetail.ID = 0
                        typReceiptDetail.ProdWHBatchBinID = typProdWHBatchBin.ID

                        '- Cycle through the receipts, adding a negative for movement despatch.
                        typReceiptDetail.SOHQty *= -1
                    Next

                    ' An empty ReceiptDetails list saves nothing and returns False. A Nothing list
                    ' throws in the loop above, and the function returns False.
                    bResult = SaveProdWHBatchBinReceipts(typTransaction.ReceiptDetails, typTransaction, typConnection)


                ' A plain receipt is dated on the document date. The time part is dropped when
                ' saved.
                Case Else
                    '- Assign the normal receipt parameters to the bin receipt object.
                    typBinReceipt.ReceiptDate = typTransaction.DocumentDate
                    typBinReceipt.ReferenceID = typTransaction.ReferenceID
                    typBinReceipt.ReferenceDetailLineID = typTransaction.ReferenceDetailLineID
                    typBinReceipt.ReferenceTypeID = clsParamVar.GetID(typConnection, "STOCK_TRANSACTION_TYPE", typTransaction.TransactionType, ReturnTypes.NumField1, False)
                    bResult = SaveProdWHBatchBinReceipt(typBinReceipt, typTransaction, typConnection)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' For reverse despatches fetch the receipt dates that existed prior to the original despatch and then re-create them on the bin receipt table.
    ''' </summary>
    ''' <param name="typTransaction">cls_WMS_StockTransaction object containing the details of the current reversal transaction.</param>
    ''' <param name="typProdWHBatchBin">cls_WMS_ProdWHBatchBin object containing details of the stock bin where the product was added as a reversed despatch.</param>
    ''' <param name="typConnection">clsConnectionVars object containing connection details for the Grid Framework application.</param>
    ''' <returns>True if the original receipts were re-created, False if none were found, Error if saving failed or on failure.</returns>
    ''' <remarks>
    ''' </remarks>
    Private Shared Function FindOriginalReceiptDatesForReverseDespatch(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typProdWHBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As clsConnectionVars) As TrueFalseErrorType

        Try
            Dim typOriginalBinReceipt As New cls_WMS_ProdWHBatchBinReceipt
            Dim sSQL As String = ""
            Dim dtsData As DataSet
            '- The query picks the last despatch transaction created ahead of the reversal (i.e. ID < Reversal Trans ID,
            '- ORDER BY ID DESC) with the reversed quantity, product, Serial_Batch, UseByDate, MfgDate, bin location,
            '- detail line and principal. Its links on the WMS_ProdWHBatchBinReceiptTransaction table are then joined to the
            '- WMS_ProdWHBatchBinReceipt table to fetch the receipt dates that were originally despatched, which are
            '- re-created on the current bin.
            sSQL &= "SELECT WMS_ProdWHBatchBinReceipt.ReceiptDate "
            sSQL &= ", WMS_ProdWHBatchBinReceipt.ReferenceTypeID "
            sSQL &= ", WMS_ProdWHBatchBinReceipt.ReferenceID "
            sSQL &= ", WMS_ProdWHBatchBinReceipt.ReferenceDetailLineID "
            sSQL &= ", WMS_ProdWHBatchBinReceiptTransaction.SOHQty "
            sSQL &= ", WMS_ProdWHBatchBinReceipt.NegativeReceiptFlag "
            sSQL &= "FROM WMS_ProdWHBatchBinReceiptTransaction "
            sSQL &= "INNER JOIN ( "
            sSQL &= "SELECT TOP 1 ID FROM WMS_StockTransaction "
            ' The original despatch was stored with a negative quantity, so a reversal of +6 is
            ' matched against a despatch Qty of -6.
            sSQL &= "WHERE TransactionType = 2 AND Qty = " & typTransaction.Qty * -1
            sSQL &= " AND ProductID = " & typTransaction.ProductID
            sSQL &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(typTransaction.Serial_Batch)

            '- Added July 2020
            If typTransaction.UseByDate.Year > 1 Then
                sSQL &= " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(typTransaction.UseByDate)
            Else
                sSQL &= " AND UseByDate IS NULL "
            End If
            If typTransaction.MfgDate.Year > 1 Then
                sSQL &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(typTransaction.MfgDate)
            Else
                sSQL &= " AND MfgDate IS NULL "
            End If
            '- End: Added July 2020

            sSQL &= " AND BinLocationID = " & typTransaction.BinLocationID
            sSQL &= " AND ReferenceDetailLineID = " & typTransaction.ReferenceDetailLineID
            sSQL &= " AND PrincipalID = " & typTransaction.PrincipalID
            sSQL &= " AND ID < " & typTransaction.ID

            '- Descending order as explained above will trap the last
            '- transaction.
            sSQL &= " ORDER BY ID DESC "
            sSQL &= ") AS Transactions ON Transactions.ID = WMS_ProdWHBatchBinReceiptTransaction.StockTransactionID "
            sSQL &= "LEFT JOIN WMS_ProdWHBatchBinReceipt ON WMS_ProdWHBatchBinReceipt.ID = WMS_ProdWHBatchBinReceiptTransaction.ProdWHBatchBinReceiptID "
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)


            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return TrueFalseErrorType.Error
                Case TrueFalseErrorType.True
                    '- No original despatch was found for the reversal.
                    Return TrueFalseErrorType.False
                Case TrueFalseErrorType.False
                    For Each drwRow As DataRow In dtsData.Tables(0).Rows
                        If Not SaveProdWHBatchBinReceipt(New cls_WMS_ProdWHBatchBinReceipt With {.ReferenceTypeID = drwRow.Item("ReferenceTypeID"),
                                       .ReferenceID = drwRow.Item("ReferenceID"),
                                       .ReceiptDate = drwRow.Item("ReceiptDate"),
                                       .NegativeReceiptFlag = drwRow.Item("NegativeReceiptFlag"),
                                       .SOHQty = drwRow.Item("SOHQty") * -1,
                                       .ReferenceDetailLineID = drwRow.Item("ReferenceDetailLineID"),
                                       .ProdWHBatchBinID = typProdWHBatchBin.ID},
                                             typTransaction, typConnection) Then
                            ' Rows saved before this failure stay saved.
                            Return TrueFalseErrorType.Error
                        End If
                    Next
            End Select
            Return TrueFalseErrorType.True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return TrueFalseErrorType.Error
        End Try

    End Function

    ''' <summary>
    ''' Process all inventory transaction with a negative quantity value.
    ''' </summary>
    ''' <param name="typTransaction">Stock transaction.</param>
    ''' <param name="typProdWHBatchBin">Stock Bin.</param>
    ''' <param name="typConnection">Database connection information.</param>
    ''' <returns>Boolean indicating success (True) or failure (False)</returns>
    ''' <remarks></remarks>
    Private Shared Function ProcessDespatch(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typProdWHBatchBin As cls_WMS_ProdWHBatchBin, ByVal typConnection As clsConnectionVars, ByVal bIsReversePick As Boolean) As Boolean
        Dim bResult As Boolean

        Try
            '- Information related to the product stock receipe bin are collected into this object.
            Dim lstBinReceipts As New List(Of cls_WMS_ProdWHBatchBinReceipt)
            Dim sSQL As String
            Dim sCondition As String
            Dim dtsData As DataSet
            ' Held as a positive amount still to be taken.
            Dim decRemaining As Decimal = typTransaction.Qty * -1

            '- Depending whether the transaction is a stock receipt or some other transaction type then either check for receipts for the reference number and type
            '- (i.e. if transaction is a STOCKRECEIPT then pick previous receipts using the STOCKRECEIPT as reference), or simply
            '- pick the bin with the oldest available receipt date per first in first out logic.
            Select Case typTransaction.TransactionType
                ' A negative stock receipt first takes from the receipt row with the same
                ' reference and type.
                Case StockTransType.STOCKRECEIPT
                    sCondition = "WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID & " AND ReferenceID = " & typTransaction.ReferenceID
                    sCondition &= " AND ReferenceTypeID = " & clsParamVar.GetID(typConnection, "STOCK_TRANSACTION_TYPE",
                                                                                typTransaction.TransactionType, ReturnTypes.NumField1, False)
                    sSQL = GetSQL_WMS_ProdWHBatchBinReceipt(typConnection, sCondition)
                    dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                        Case TrueFalseErrorType.Error
                            Return False
                        Case TrueFalseErrorType.False
                            '- No need to loop as only the first receipt for the reference is used.
                            lstBinReceipts.Add(Populate_WMS_ProdWHBatchBinReceipt(dtsData, typConnection))
                            ' If the matching receipt holds enough, the negative transaction
                            ' quantity is its change. For example, a row of 10 and Qty -4 gives
                            ' -4. Otherwise the row is emptied, e.g. a row of 3 with 5 wanted
                            ' gives -3, and the remaining 2 is taken oldest-first.
                            If lstBinReceipts(0).SOHQty >= Math.Abs(typTransaction.Qty) Then
                                lstBinReceipts(0).SOHQty = typTransaction.Qty
                            Else
                                decRemaining -= lstBinReceipts(0).SOHQty
                                lstBinReceipts(0).SOHQty *= -1
                                bResult = FindDespatchReceiptDates(typTransaction, typProdWHBatchBin, lstBinReceipts, decRemaining, typConnection)
                                If Not bResult Then Return False
                            End If

                        Case TrueFalseErrorType.True
                            '-
                            '- There are no previous receipts with the same refnumber. Use first in first out.
                            bResult = FindDespatchReceiptDates(typTransaction, typProdWHBatchBin, lstBinReceipts, decRemaining, typConnection)
                            If Not bResult Then Return False


                    End Select

                Case Else
                    '- Use first in first out logic to fetch older receipts with available quantities
                    '- and then process the current transaction.
                    bResult = FindDespatchReceiptDates(typTransaction, typProdWHBatchBin, lstBinReceipts, decRemaining, typConnection)
                    If Not bResult Then Return False

            End Select


            ' Nothing is written until the whole list is built. A failure partway through leaves
            ' the earlier rows saved.
            bResult = SaveProdWHBatchBinReceipts(lstBinReceipts, typTransaction, typConnection)

            '- Assign the ReceiptDetails in the transaction object for subsequent processing.
            Select Case typTransaction.TransactionType
                ' ReceiptDetails is set whatever the save result. The receipt side of a move,
                ' putaway, regrade or reversed pick rebuilds the same dates on the destination bin
                ' from it.
                Case StockTransType.STOCKMOVEMENT, StockTransType.PICKINGPROCESS, StockTransType.PUTAWAY, StockTransType.STOCKREGRADE
                    typTransaction.ReceiptDetails = lstBinReceipts
            End Select
            If bIsReversePick Then
                typTransaction.ReceiptDetails = lstBinReceipts
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function


    ''' <summary>
    ''' Searches the stock bin for previous receipts from the oldest receipt date onwards until such time as the despatch
    ''' quantity has been met. Any quantity left over is taken up by a negative receipt record.
    ''' </summary>
    ''' <param name="typTransaction">cls_WMS_StockTransaction containing the current transaction details.</param>
    ''' <param name="typProdWHBatchBin">Stock bin from which the products are being despatched.</param>
    ''' <param name="lstBinReceipts">Output List of despatches for the current transaction.</param>
    ''' <param name="decRemaining">Number of quantity items remaining to be despatched.</param>
    ''' <param name="typConnection">Database connection information.</param>
    ''' <returns>Boolean indicating success (True) or failure (False)</returns>
    ''' <remarks>The list of receipts returned by this function is the one that models the total despatches from the transaction.</remarks>
    Private Shared Function FindDespatchReceiptDates(ByVal typTransaction As cls_WMS_StockTransaction, ByVal typProdWHBatchBin As cls_WMS_ProdWHBatchBin,
                                                     ByVal lstBinReceipts As List(Of cls_WMS_ProdWHBatchBinReceipt), ByVal decRemaining As Decimal,
                                                     ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sCondition As String = ""

            ' Only non-zero rows are read, oldest receipt date first.
            sCondition = "WHERE ProdWHBatchBinID = " & typProdWHBatchBin.ID & " AND SOHQty <> 0 "
            sCondition &= " ORDER BY ReceiptDate "

            Dim dtsData As DataSet
            Dim typBinReceipt As cls_WMS_ProdWHBatchBinReceipt
            Dim sSQL As String

            sSQL = GetSQL_WMS_ProdWHBatchBinReceipt(typConnection, sCondition)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case TrueFalseErrorType.Error
                    Return False
                Case TrueFalseErrorType.False
                    For i = 0 To dtsData.Tables(0).Rows.Count - 1
                        typBinReceipt = Populate_WMS_ProdWHBatchBinReceipt(dtsData, typConnection, i)
                        If typBinReceipt.NegativeReceiptFlag = YesNoType.No Then
                            '- The available quantities are fetched one by one out of the bin, oldest first.
                            '- Each receipt is reduced by the demand (stored as a negative quantity) and
                            '- added to the list from where it is saved.
                            If typBinReceipt.SOHQty >= decRemaining Then
                                typBinReceipt.SOHQty = decRemaining * -1
                                decRemaining = 0
                            Else
                                decRemaining -= typBinReceipt.SOHQty
                                typBinReceipt.SOHQty *= -1
                            End If
                            lstBinReceipts.Add(typBinReceipt)
                        Else
                            '- Once the loop has processed all available balances the code will encounter the NEGATIVE SOH item.
                            '- Any balance not absorbed by the loop must be appended to the NEGATIVE item,
                            '- with its receipt date changed to today.
                            '- Since for a despatch the SOHQty has to be negated we need to multiply by negative
                            typBinReceipt.ReceiptDate = Today
                            typBinReceipt.SOHQty = decRemaining * -1
                            decRemaining = 0
                            lstBinReceipts.Add(typBinReceipt)
                        End If
                        If decRemaining <= 0 Then Exit For
                    Next

            End Select

            '- If there is still a quantity left and the last item in the list of receipts is not negative then
            '- implies that the quantity is not available, hence no record exists for the bin with a  negative quantity.
            '- Create one to reflect the fact.
            If decRemaining > 0 Then
                typBinReceipt = New cls_WMS_ProdWHBatchBinReceipt
                typBinReceipt.ProdWHBatchBinID = typProdWHBatchBin.ID
                typBinReceipt.NegativeReceiptFlag = YesNoType.Yes
                typBinReceipt.ReceiptDate = Today
                typBinReceipt.ReferenceTypeID = clsParamVar.GetID(typConnection, "STOCK_TRANSACTION_TYPE",
                                                                  StockTransType.STOCKDESPATCH, ReturnTypes.NumField1, False)
                typBinReceipt.SOHQty = decRemaining * -1
                decRemaining = 0
                lstBinReceipts.Add(typBinReceipt)
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Public Shared Function SaveProdWHBatchBinReceipt(ByVal typBinReceipt As cls_WMS_ProdWHBatchBinReceipt, ByVal typTransaction As cls_WMS_StockTransaction, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean

        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet

            With typBinReceipt

                ' A row counts as the same receipt when bin, reference type, reference, detail
                ' line and negative flag all match. For non-negative rows the receipt date must
                ' match too. So a positive row is split by date, while a negative row is matched
                ' whatever its date. A match is updated by adding SOHQty, and no match inserts
                ' SOHQty as the starting balance.
                sSQL = "SELECT TOP 1 ID FROM WMS_ProdWHBatchBinReceipt WHERE ProdWHBatchBinID = " & .ProdWHBatchBinID
                sSQL &= " AND ReferenceTypeID = " & .ReferenceTypeID & " AND ReferenceID = " & .ReferenceID
                sSQL &= " AND ReferenceDetailLineID = " & .ReferenceDetailLineID
                If .NegativeReceiptFlag = YesNoType.No Then sSQL &= " AND ReceiptDate = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate.Date)
                sSQL &= " AND NegativeReceiptFlag = " & .NegativeReceiptFlag

                dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.True
                        sSQL = GetSQL_Insert_WMS_ProdWHBatchBinReceipt(typBinReceipt, typConnection)
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                        ' Identity is read straight after the insert so that the link rows below
                        ' get the new ID.
                        If bResult Then .ID = typConnection.dbcConnector.Identity
                    Case TrueFalseErrorType.False
                        ' The found ID is copied back so that the update targets this row by ID,
                        ' and the link rows use it.
                        .ID = dtsData.Tables(0).Rows(0).Item("ID")
                        sSQL = GetSQL_Update_WMS_ProdWHBatchBinReceipt(typBinReceipt, typConnection)
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                End Select

                ' Each step runs only if the previous one succeeded. This method issues no
                ' rollback.
                If bResult Then
                    '- Save the receipt transaction record.
                    sSQL = clsWMS_ReceiptTransaction.GetSQL_Insert_WMS_ReceiptTransaction(typBinReceipt, typTransaction, typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                ' The link to the stock transaction is written only when the transaction already
                ' has an ID.
                If bResult And typTransaction.ID > 0 Then
                    '- Now that the reeceipt record has been added and it has an ID link it to the transaction as appropriate.
                    sSQL = clsProdWHBatchBinReceiptTransaction.GetSQL_Insert_WMS_ProdWHBatchBinReceiptTransaction(typBinReceipt, typTransaction.ID, typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

            End With

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

End Class
