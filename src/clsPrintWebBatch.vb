' Outputs the WebBatchSummary report for one web batch to a screen preview, to a chosen printer or
' to a PDF file. Preview and printer output go through PrintWebBatch, which gets the report XML
' and data from GetPrintingInfo and hands them to Print_Preview.PrintPreview. The PDF path tries
' clsICSForms first and falls back to GetPrintingInfo plus clsPrinting.PrintToPDF when the form is
' not in DataWizard format. GetPrintingInfo fills in the user name and print time and drops
' reports whose XML comes back empty. The public methods return True only when output completed,
' and they report exceptions through Err_Handler.
Imports DBConnector
Imports Print_Preview

Public Class clsPrintWebBatch

    ''' <summary>
    ''' Passes no printer settings, so PrintWebBatch shows a preview.
    ''' </summary>
    Public Shared Function PrintWebBatchSummary(lWebBatchID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            Return PrintWebBatch(lWebBatchID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Public Shared Function PrintWebBatchSummaryToPrinter(lWebBatchID As Long, pstSettings As System.Drawing.Printing.PrinterSettings, typConnection As clsConnectionVars) As Boolean
        Try
            Return PrintWebBatch(lWebBatchID, typConnection, pstSettings)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' When pstSettings is Nothing the report is previewed; otherwise it is sent straight to the
    ''' given printer.
    ''' </summary>
    Private Shared Function PrintWebBatch(lWebBatchID As Long, typConnection As clsConnectionVars, Optional pstSettings As System.Drawing.Printing.PrinterSettings = Nothing) As Boolean
        Try
            Dim prvPrintPreview As New Print_Preview.PrintPreview(False)
            Dim typPrintingInfo As New cls_PrintingInfo_Multiple
            typPrintingInfo = GetPrintingInfo(lWebBatchID, typConnection)
            If typPrintingInfo.ReportInfo.Count < 1 Then
                ' With nothing to print, Exit Try falls through to Return False.
                Exit Try
            End If

            If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                prvPrintPreview.EditingMode = True
            End If

            If typConnection.chlHandler.SuppressMessages = True Then
                ' SuppressErrors is Shared, so once set it stays on for every later PrintPreview
                ' use in the process; nothing here resets it.
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            If pstSettings IsNot Nothing Then
                prvPrintPreview.PrintToPrinter(typPrintingInfo, pstSettings)
            Else
                prvPrintPreview.PrintPreview(typPrintingInfo)
            End If

            ' With errors suppressed, PrintPreview keeps its failure in the Shared ErrorException.
            ' It is reported and then cleared so that a later call does not report it again.
            If Print_Preview.PrintPreview.SuppressErrors And Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                Print_Preview.PrintPreview.ErrorException = Nothing
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' An empty sFilename returns False without output. Folder and name are concatenated as given,
    ''' so the folder needs a trailing separator: "Out\" and "b.pdf" give "Out\b.pdf", but "Out"
    ''' gives "Outb.pdf".
    ''' </summary>
    Public Shared Function PrintWebBatchSummaryToPDF(lWebBatchID As Long, sPdfOutputFolder As String, sFilename As String, typConnection As clsConnectionVars) As Boolean
        Try
            If sFilename <> "" Then
                Dim typICSForm As New clsICSForms(typConnection, enumICSFormsReportItem.WebBatchSummary)
                typICSForm.Criteria("WebBatchID") = lWebBatchID
                typICSForm.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
                typICSForm.ReportFilename = sPdfOutputFolder & sFilename

                If typICSForm.ReportFormat = enumICSFormsReportFormat.DataWizard Then
                    'The report is set up as new (Data Wizard) style report
                    Try
                        ' Finally disposes the form even if Print throws. True is returned once
                        ' Print comes back normally.
                        typICSForm.Print()
                    Finally
                        typICSForm.Dispose()
                    End Try
                    Return True
                Else
                    'The report is set up as classical (Within DataBuilder) style report
                    typICSForm.Dispose()

                    Dim typPrintingInfo As New cls_PrintingInfo_Multiple
                    typPrintingInfo = GetPrintingInfo(lWebBatchID, typConnection)

                    If typPrintingInfo.ReportInfo.Count < 1 Then
                        Exit Try
                    End If

                    Return clsPrinting.PrintToPDF(typPrintingInfo, sPdfOutputFolder & sFilename, typConnection)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds one WebBatchSummary entry with the batch ID as its %WebBatchID% condition and loads
    ''' its definition and data through clsPrinting.GetPrintingData. On any failure, or when nothing
    ''' loads, it returns an empty cls_PrintingInfo_Multiple, which callers detect through
    ''' ReportInfo.Count &lt; 1.
    ''' </summary>
    Private Shared Function GetPrintingInfo(lWebBatchID As Long, typConnection As clsConnectionVars) As cls_PrintingInfo_Multiple
        Dim typReturn As New cls_PrintingInfo_Multiple
        Try
            'Instantiate a blank object
            Dim typBlankInfo As New cls_PrintingInfo_Multiple
            Dim typRI As cls_PrintingInfo_Multiple.cls_ReportInfo
            Dim colReportsToRemove As New List(Of cls_PrintingInfo_Multiple.cls_ReportInfo)

            'Fill the Blank object with specific reports
            typRI = New cls_PrintingInfo_Multiple.cls_ReportInfo
            With typRI
                .Condition("%WebBatchID%") = lWebBatchID
                .ReportName = "WebBatchSummary"
            End With
            typBlankInfo.ReportInfo.Add(typRI)

            'Get the report info for the specified reports
            For Each typRI In typBlankInfo.ReportInfo
                With typRI
                    clsPrinting.GetPrintingData(.ReportName, .ReportDataset, ._ReportXML, .ReportImages, typConnection, .Condition, 0)

                    ' After GetPrintingData, an empty ._ReportXML marks the report as not loaded.
                    If ._ReportXML = "" Then
                        'Record that report to be removed
                        colReportsToRemove.Add(typRI)

                    Else
                        'Update the object to display the current user's name and the print date on each label
                        ._ReportXML = Replace(._ReportXML, "%UserName%", typConnection.chlHandler.UserName, , , CompareMethod.Text)
                        ._ReportXML = Replace(._ReportXML, "%PrintedOn%", typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime"), , , CompareMethod.Text)

                    End If

                End With
            Next

            'Remove overs that returned error messages (they will have returned a blank ReportXML)
            For Each typRI In colReportsToRemove
                typBlankInfo.ReportInfo.Remove(typRI)
            Next
            colReportsToRemove.Clear()

            'Return result
            If typBlankInfo.ReportInfo.Count < 1 Then
                ' Leaves typReturn as the empty object created at the start.
                Exit Try
            End If
            ' The application object is attached only when there is something to print.
            typBlankInfo.ParentObject_Optional = typConnection.chlHandler.ApplicationObject

            typReturn = typBlankInfo

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
End Class
