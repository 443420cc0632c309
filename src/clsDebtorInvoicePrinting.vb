''' <summary>
''' Static entry points for printing debtor documents: each nested class targets one printer class
''' (clsTMSInvoicePrint, clsManualInvoicePrint, clsSalesOrderPrint or clsPurchaseCreditPrint). Each
''' method creates that object in a Using block, forwards its arguments unchanged, and lets the
''' block dispose of it. After disposal, each wrapper forces two full garbage collections before
''' returning. Exceptions from creation, the call, disposal or the collections go to
''' typConnection.chlHandler.Err_Handler along with the method name and are not rethrown here. The
''' outer class keeps no state besides its disposal flag, and its nested classes need no instance of
''' it.
''' </summary>
Public Class clsDebtorInvoicePrinting
    Implements IDisposable

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Nothing is released in either branch; a call only sets the flag, so further calls change
        ' nothing.
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Dispose(True) runs before SuppressFinalize, so any cleanup added to the overridable
        ' method completes before finalization is cancelled.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' In both single-invoice methods, typInvoice defaults to Nothing and is forwarded unchanged to
    ''' clsTMSInvoicePrint.
    ''' </summary>
    Public Class ConsignmentInvoice

        ''' <summary>
        ''' Returns whatever clsTMSInvoicePrint.PrintInvoiceToPDF returned, or False if an exception
        ''' occurs before that result is assigned. If the print succeeds but disposal or collection
        ''' then throws, bSuccess already holds True, so True is returned after the error is
        ''' reported.
        ''' </summary>
        Public Shared Function PrintInvoiceToPDF(ByVal lInvoiceID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing) As Boolean
            Dim bSuccess As Boolean = False
            Try
                Using itmsInvoicePrint As New clsTMSInvoicePrint
                    bSuccess = itmsInvoicePrint.PrintInvoiceToPDF(lInvoiceID, sPdfOutputFolder, sFilename, typConnection, typInvoice)
                End Using

                ' Runs only when the Using block finished without an exception; a failure inside
                ' it jumps to the Catch and skips both collections. Two back-to-back full
                ' collections follow the disposal of the printer object, adding their cost to
                ' every call.
                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                ' GetCurrentMethod.Name gives only the method name, so this entry reads the same
                ' as a ManualInvoice.PrintInvoiceToPDF failure; the nested class is not recorded.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try

            Return bSuccess
        End Function

        Public Shared Sub PrintInvoice(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing)
            Try
                Using oTmsInvoicePrint As New clsTMSInvoicePrint
                    oTmsInvoicePrint.PrintInvoice(lInvoiceID, typConnection, typInvoice)
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' The dictionary, progress bar and label are handed straight to
        ''' clsTMSInvoicePrint.PrintBatchInvoices; this wrapper neither checks nor touches them, so
        ''' empty or Nothing input is left to that method.
        ''' </summary>
        Public Shared Sub PrintBatchInvoices(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As Windows.Forms.ProgressBar, ByVal lblProgress As Windows.Forms.Label, ByVal typConnection As clsConnectionVars)
            Try
                Using oTmsInvoicePrint As New clsTMSInvoicePrint
                    oTmsInvoicePrint.PrintBatchInvoices(dicInvoiceIDs, prgProgress, lblProgress, typConnection)
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Wraps clsManualInvoicePrint. Unlike the other nested classes, it takes PrinterSettings for a
    ''' single print and, for batches, a PDF switch with a target folder.
    ''' </summary>
    Public Class ManualInvoice

        ''' <summary>
        ''' pstSettings defaults to Nothing and is forwarded unchanged, so the choice of printer
        ''' when none is given is left to clsManualInvoicePrint.
        ''' </summary>
        Public Shared Sub PrintInvoice(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal pstSettings As System.Drawing.Printing.PrinterSettings = Nothing)
            Try
                Using oManualInvoicePrint As New clsManualInvoicePrint
                    oManualInvoicePrint.PrintInvoice(lInvoiceID, typConnection, pstSettings)
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Unlike ConsignmentInvoice.PrintInvoiceToPDF, there is no invoice-header parameter; only
        ''' the ID, folder, file name and connection reach the printer.
        ''' </summary>
        Public Shared Function PrintInvoiceToPDF(ByVal lInvoiceID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars) As Boolean
            Dim bSuccess As Boolean = False
            Try
                Using oManualInvoicePrint As New clsManualInvoicePrint
                    bSuccess = oManualInvoicePrint.PrintInvoiceToPDF(lInvoiceID, sPdfOutputFolder, sFilename, typConnection)
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
            Return bSuccess
        End Function

        ''' <summary>
        ''' With the defaults (bPrintToPDF False, sPdfOutputFolder empty) the call matches the other
        ''' batch wrappers; passing True with a folder forwards both, and nothing here checks that a
        ''' folder accompanies the flag.
        ''' </summary>
        Public Shared Sub PrintBatchInvoices(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As Windows.Forms.ProgressBar, ByVal lblProgress As Windows.Forms.Label, ByVal typConnection As clsConnectionVars, Optional ByVal bPrintToPDF As Boolean = False, Optional ByVal sPdfOutputFolder As String = "")
            Try
                Using oManualInvoicePrint As New clsManualInvoicePrint
                    oManualInvoicePrint.PrintBatchInvoices(dicInvoiceIDs, prgProgress, lblProgress, typConnection, bPrintToPDF, sPdfOutputFolder)
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Wraps clsSalesOrderPrint; its PDF method is named PrintInvoicePDF and reports success
    ''' differently from the others.
    ''' </summary>
    Public Class SalesOrderInvoice

        Public Shared Sub PrintBatchInvoices(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As Windows.Forms.ProgressBar, ByVal lblProgress As Windows.Forms.Label, ByVal typConnection As clsConnectionVars)
            Try
                Using oSalesOrderPrint As New clsSalesOrderPrint
                    oSalesOrderPrint.PrintBatchInvoices(dicInvoiceIDs, prgProgress, lblProgress, typConnection)
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Shared Sub PrintInvoice(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing, Optional ByVal pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing)
            Try
                Using oSalesOrderPrint As New clsSalesOrderPrint
                    oSalesOrderPrint.PrintInvoice(lInvoiceID, typConnection, typInvoice, pstPrinterSettings)
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' The printer's PrintInvoicePDF returns an object rather than a Boolean. Any non-Nothing
        ''' result counts as success and the object itself is discarded. The fifth argument is
        ''' always Nothing.
        ''' </summary>
        Public Shared Function PrintInvoicePDF(ByVal lInvoiceID As Long, ByVal sOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars) As Boolean
            Dim bSuccess As Boolean = False

            Try
                Using oSalesOrderPrint As New clsSalesOrderPrint
                    If oSalesOrderPrint.PrintInvoicePDF(lInvoiceID, sOutputFolder, sFilename, typConnection, Nothing) IsNot Nothing Then
                        bSuccess = True
                    End If
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
            Return bSuccess
        End Function

    End Class

    ''' <summary>
    ''' Wraps clsPurchaseCreditPrint with the same three entry points as SalesOrderInvoice.
    ''' </summary>
    Public Class PurchaseCreditInvoice

        Public Shared Sub PrintBatchInvoices(ByVal dicInvoiceIDs As Dictionary(Of Long, String), ByVal prgProgress As Windows.Forms.ProgressBar, ByVal lblProgress As Windows.Forms.Label, ByVal typConnection As clsConnectionVars)
            Try
                Using oPurchaseCreditPrint As New clsPurchaseCreditPrint
                    oPurchaseCreditPrint.PrintBatchInvoices(dicInvoiceIDs, prgProgress, lblProgress, typConnection)
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Shared Sub PrintInvoice(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typInvoice As cls_FMS_InvoiceHeader = Nothing, Optional ByVal pstPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing)
            Try
                Using oPurchaseCreditPrint As New clsPurchaseCreditPrint
                    oPurchaseCreditPrint.PrintInvoice(lInvoiceID, typConnection, typInvoice, pstPrinterSettings)
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Here the printer's PrintInvoicePDF result is used directly as the Boolean outcome, again
        ''' with Nothing as the fifth argument; compare the IsNot Nothing test in SalesOrderInvoice.
        ''' </summary>
        Public Shared Function PrintInvoicePDF(ByVal lInvoiceID As Long, ByVal sOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars) As Boolean
            Dim bSuccess As Boolean = False
            Try
                Using oPurchaseCreditPrint As New clsPurchaseCreditPrint
                    bSuccess = oPurchaseCreditPrint.PrintInvoicePDF(lInvoiceID, sOutputFolder, sFilename, typConnection, Nothing)
                End Using

                GC.Collect()
                GC.Collect()

            Catch excError As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            End Try
            Return bSuccess
        End Function

    End Class


End Class
