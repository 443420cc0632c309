' Sends a stock order by email and tells the user who it went to. StockOrderEmail reads the
' stock-order email template and passes its receiver email type to GetReceiverEmail, which fetches
' the customer's addresses. The order ID then goes to the email log object, and the user sees a
' message naming the single receiver, or a general message when there are several. Errors are
' reported through the connection's handler rather than thrown.
Option Strict Off
Option Explicit On
Imports DBConnector
Imports CommonLibrary

Public Class clsStockOrderEmail

    Public Shared Function StockOrderEmail(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Try
            Dim typEmailDocumentTemplate As cls_EmailDocumentTemplate = clsEmailDocumentTemplate.GetEmailTemplate(EnumEmailAndExportType.StockOrder, typConnection)
            ' Both lookups run before the ID check, so an order with an ID below 1 still costs a
            ' template query and an address query.
            Dim lstReceiverEmail As List(Of cls_Email) = GetReceiverEmail(ReferenceType.DEBTOR, typStockOrder.Customer.ID, typConnection, typEmailDocumentTemplate.ReceiverEmailTypeID)

            ' Exit Try jumps past Return True, so an order ID below 1 or an empty receiver list
            ' makes the function return its default of False.
            If typStockOrder.ID < 1 Then Exit Try
            If lstReceiverEmail.Count < 1 Then Exit Try

            Using objEmailLog As New clsEmailLog.StockOrder(typConnection)
                ' The function returns True whether or not EmailStockOrder succeeds; only the
                ' message shown depends on its result.
                If objEmailLog.EmailStockOrder(typStockOrder.ID, bWithinTxn) Then
                    If lstReceiverEmail.Count = 1 Then
                        typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_8", MsgBoxStyle.OkOnly, New String() {lstReceiverEmail(0).EmailAddress})
                    Else
                        typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_6")
                    End If
                End If
            End Using
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    Public Shared Function GetReceiverEmail(ByVal eReferenceType As ReferenceType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lReceiverEmailTypeID As Long = Nothing) As List(Of cls_Email)

        ' The list is created before Try, so callers get an empty list rather than Nothing when no
        ' rows match or the lookup fails. Failures are reported through the handler, not thrown.
        Dim lstEmail As New List(Of cls_Email)
        Try
            Dim dtsDataset As DataSet = clsEmail.GetEmail_Dataset(eReferenceType, lReferenceID, typConnection, lReceiverEmailTypeID)

            With typConnection.chlHandler.DatabaseObject

                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.True
                        ' No records found
                        '       DO NOTHING

                    Case TrueFalseErrorType.False
                        For iRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                            lstEmail.Add(clsEmail.Populate_Email(typConnection, dtsDataset, iRow))
                        Next

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)

                End Select

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstEmail

    End Function

End Class
