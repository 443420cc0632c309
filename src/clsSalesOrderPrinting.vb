Imports System.Drawing.Printing

''' <summary>
''' Prints a sales order through the stored printing format SALES_ORDER (clsPrinting), whose SQL
''' takes the order as %SalesOrderID% and whether it is a reprint as %Reprinted% (1 or 0). Each
''' print is counted on the order (OrderPrinted).
''' </summary>
Public Class clsSalesOrderPrinting

    Public Const OrderFormat As String = "SALES_ORDER"

    ''' <summary>
    ''' Prints the order, to the printer given or else as a preview. An order already printed is
    ''' marked as a reprint.
    ''' </summary>
    Public Shared Sub PrintOrder(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, ByVal typSalesOrder As cls_SalesOrder, ByVal pstPrinterSettings As PrinterSettings)
        Try
            If typSalesOrder Is Nothing Then typSalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, True)
            Dim bReprint As Boolean = typSalesOrder IsNot Nothing AndAlso typSalesOrder.OrderPrinted > 0

            clsSalesOrderPickSlip.PrintFormat(OrderFormat, lSalesOrderID, bReprint, pstPrinterSettings, typConnection)

            Dim hshParameters As New Hashtable From {{"@ID", lSalesOrderID}}
            If Not typConnection.dbcConnector.ExecSQL("UPDATE [SalesOrder] SET [OrderPrinted] = [OrderPrinted] + 1 WHERE [ID] = @ID", hshParameters) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf typSalesOrder IsNot Nothing Then
                typSalesOrder.OrderPrinted += 1
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
