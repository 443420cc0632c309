''' <summary>
''' Builds the text of one INSERT into WMS_ProdWHBatchBinReceiptTransaction. The row links
''' StockTransactionID to the receipt's ID and copies the receipt's SOHQty. The function only
''' returns SQL; running it is left to the caller. All three values are written unquoted with CStr,
''' because each one is numeric.
''' </summary>
Public Class clsProdWHBatchBinReceiptTransaction
    Public Shared Function GetSQL_Insert_WMS_ProdWHBatchBinReceiptTransaction(ByVal typProdWHBatchBinReceipt As cls_WMS_ProdWHBatchBinReceipt, _
                                                                              ByVal lTransactionID As Long, _
                                                                              ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typProdWHBatchBinReceipt
                sSQL = " INSERT INTO [WMS_ProdWHBatchBinReceiptTransaction] "
                sSQL &= " ( "
                sSQL &= "  [StockTransactionID] "
                sSQL &= ", [ProdWHBatchBinReceiptID] "
                sSQL &= ", [SOHQty] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & CStr(lTransactionID)
                sSQL &= ", " & CStr(.ID)
                sSQL &= ", " & CStr(.SOHQty)
                sSQL &= " ) "
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            ' On any exception the handler is told and an empty string is returned, so callers
            ' must check for empty text before running it.
            sSQL = ""
        End Try
        GetSQL_Insert_WMS_ProdWHBatchBinReceiptTransaction = sSQL
    End Function


End Class
