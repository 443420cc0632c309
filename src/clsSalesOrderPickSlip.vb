Imports System.Drawing.Printing

''' <summary>
''' Prints a sales order's picking slip and despatch docket through the stored printing formats
''' (clsPrinting): SALES_ORDER_PICK_SLIP and SALES_ORDER_DESPATCH_DOCKET. A format's SQL takes
''' the order as %SalesOrderID% and whether the copy is a reprint as %Reprinted% (1 or 0). With
''' printer settings the document goes straight to that printer, otherwise it is previewed.
''' </summary>
Public Class clsSalesOrderPickSlip

    Public Const PickSlipFormat As String = "SALES_ORDER_PICK_SLIP"
    Public Const DespatchDocketFormat As String = "SALES_ORDER_DESPATCH_DOCKET"

    Public Shared Sub PrintSalesOrderPickSlip(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, ByVal bReprint As Boolean, ByVal typSalesOrder As cls_SalesOrder, ByVal pstPrinterSettings As PrinterSettings)
        Try
            PrintFormat(PickSlipFormat, lSalesOrderID, bReprint, pstPrinterSettings, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the docket and counts the print on the order (DespatchDockedPrinted). A docket of
    ''' an order already printed is marked as a reprint.
    ''' </summary>
    Public Shared Sub PrintDespatchDocket(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, ByVal bReprint As Boolean, ByVal typSalesOrder As cls_SalesOrder, ByVal pstPrinterSettings As PrinterSettings)
        Try
            If typSalesOrder Is Nothing Then typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, True)
            If typSalesOrder IsNot Nothing AndAlso typSalesOrder.DespatchDockedPrinted > 0 Then bReprint = True

            PrintFormat(DespatchDocketFormat, lSalesOrderID, bReprint, pstPrinterSettings, typConnection)

            Dim hshParameters As New Hashtable From {{"@ID", lSalesOrderID}}
            If Not typConnection.dbcConnector.ExecSQL("UPDATE [SalesOrder] SET [DespatchDockedPrinted] = [DespatchDockedPrinted] + 1 WHERE [ID] = @ID", hshParameters) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf typSalesOrder IsNot Nothing Then
                typSalesOrder.DespatchDockedPrinted += 1
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the dockets of the orders one after the other on the default printer, showing the
    ''' progress ("n / total") in the bar and label given.
    ''' </summary>
    Public Shared Sub PrintDespatchDocketBatch(ByVal lSalesOrderIDs() As Long, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars)
        Try
            Dim pstDefault As New PrinterSettings
            If prgProgress IsNot Nothing Then
                prgProgress.Value = 0
                prgProgress.Maximum = lSalesOrderIDs.Length
            End If
            For iOrder As Integer = 0 To lSalesOrderIDs.Length - 1
                PrintDespatchDocket(lSalesOrderIDs(iOrder), typConnection, False, Nothing, pstDefault)
                If prgProgress IsNot Nothing Then prgProgress.Value = iOrder + 1
                If lblProgress IsNot Nothing Then lblProgress.Text = (iOrder + 1) & " / " & lSalesOrderIDs.Length
                Application.DoEvents()
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Friend Shared Sub PrintFormat(ByVal sFormatName As String, ByVal lSalesOrderID As Long, ByVal bReprint As Boolean, ByVal pstPrinterSettings As PrinterSettings, ByVal typConnection As clsConnectionVars)
        Dim hstCondition As New Hashtable From {
            {"%SalesOrderID%", CStr(lSalesOrderID)},
            {"%Reprinted%", If(bReprint, "1", "0")}}
        If pstPrinterSettings Is Nothing Then
            clsPrinting.Print(sFormatName, typConnection, hstCondition)
        Else
            clsPrinting.PrintToPrinter(sFormatName, pstPrinterSettings, typConnection, hstCondition)
        End If
    End Sub

End Class
