' Builds printouts for a consignment and for a web quote, sending them to a preview, straight to a
' printer, or to a PDF file. For the consignment, GetPrintingInfo loads an original and a copy
' report through clsPrinting, fills in the user and print-time placeholders, and adds two barcode
' images; PrintConsign or PrintConsignmentToPDF then outputs that set. For the quote,
' SetPrintWebQuoteData fills a markup template by replacing placeholders with data values, then
' appends terms-and-conditions pages; PrintWebQuote and PrintWebQuoteToPDF output those pages. A
' client preference object is cached in shared state across calls. Errors are passed to the
' connection's error handler, and the methods then return False or an empty result instead of
' throwing.
Imports Print_Preview

Public Class clsConsignmentPrintWeb
    ''' <summary>
    ''' Shared cache for the consignment preference set, so every caller in the process gets the
    ''' same instance.
    ''' </summary>
    Private Shared _typClientPref As clsDefaultValueVar
    ''' <summary>
    ''' The instance is built on first use with the connection passed at that time; later calls
    ''' return the cached object and do not use their typConnection argument.
    ''' </summary>
    Public Shared ReadOnly Property typClientPref(ByVal typConnection As clsConnectionVars) As clsDefaultValueVar
        Get
            If _typClientPref Is Nothing Then
                _typClientPref = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If

            Return _typClientPref
        End Get
    End Property

    ''' <summary>
    ''' Builds a PDF file name from fields 0 and 2 of a delimited string, so "A|B|C" split on "|"
    ''' becomes "A - C.PDF" before GetValidFilename cleans it; returns "" on failure.
    ''' </summary>
    Private Shared Function GetPdfFilename(ByVal sDelimitedContent As String, ByVal chrDelimiter As Char, ByVal typConnection As clsConnectionVars) As String
        Dim strFilename As String = ""

        Try

            Dim sListContentArr As String() = sDelimitedContent.Split(chrDelimiter)
            If Not IsArray(sListContentArr) Then Exit Try

            ' Fewer than three fields leaves the name empty, since index 2 would not exist.
            If sListContentArr.Length > 2 Then
                strFilename = sListContentArr(0) & " - " & sListContentArr(2).ToString
                strFilename = strFilename & ".PDF"
                strFilename = clsCommonFunctions.GetValidFilename(strFilename, typConnection)
            End If

        Catch myerror As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myerror, MsgBoxStyle.Critical)
        End Try

        Return strFilename
    End Function


    ''' <summary>
    ''' Produces the report set for one consignment: an original and a copy with layout, data and
    ''' barcode images loaded. It returns an empty set when nothing loads or any step throws, and
    ''' callers test ReportInfo.Count for that case.
    ''' </summary>
    Private Shared Function GetPrintingInfo(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As cls_PrintingInfo_Multiple
        Dim prnInfo As New Print_Preview.cls_PrintingInfo_Multiple

        Try
            Dim prnLoadInfo As New Print_Preview.cls_PrintingInfo_Multiple
            Dim thrdColumn As cls_PrintingInfo_Multiple.cls_ReportInfo
            Dim OperationalAddress As Long
            Dim lstInvalid As New List(Of Print_Preview.cls_PrintingInfo_Multiple.cls_ReportInfo)

            ' Val turns the preference text into a number, so a non-numeric value gives 0 rather
            ' than an error; the value then becomes a report condition.
            OperationalAddress = CLng(Val(typClientPref(typConnection).GetValue("CLIENT_PREFERENCES_FIELDS", clsDefaultValueVar.EnumReturnValue.Mandatory)))

            ' Both reports get identical conditions and differ only in report name, so the
            ' original and the copy show the same consignment.
            thrdColumn = New cls_PrintingInfo_Multiple.cls_ReportInfo
            With thrdColumn
                .Condition("%consignmentid%") = lConsignmentID
                .Condition("%PrintOperationalAddress%") = OperationalAddress
                .ReportName = "webconsignment"
            End With
            prnLoadInfo.ReportInfo.Add(thrdColumn)

            thrdColumn = New cls_PrintingInfo_Multiple.cls_ReportInfo
            With thrdColumn
                .Condition("%consignmentid%") = lConsignmentID
                .Condition("%PrintOperationalAddress%") = OperationalAddress
                .ReportName = "webconsignmentcopy"
            End With
            prnLoadInfo.ReportInfo.Add(thrdColumn)


            For Each prnReportInfo In prnLoadInfo.ReportInfo
                With prnReportInfo
                    ' Loads the dataset, layout XML and images for each report; the code that
                    ' follows relies on ._ReportXML and .ReportDataset being filled here.
                    clsPrinting.GetPrintingData(.ReportName, .ReportDataset, ._ReportXML, .ReportImages, typConnection, .Condition, 0)

                    ' An empty layout means the report could not be loaded. Such reports are
                    ' collected and removed in a separate pass after this loop instead of during
                    ' the enumeration.
                    If ._ReportXML = "" Then
                        lstInvalid.Add(prnReportInfo)
                    Else
                        ' CompareMethod.Text makes these placeholder matches case-insensitive, so
                        ' "%username%" is replaced too.
                        ._ReportXML = Replace(._ReportXML, "%UserName%", typConnection.chlHandler.UserName, , , CompareMethod.Text)
                        ._ReportXML = Replace(._ReportXML, "%PrintedOn%", typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime"), , , CompareMethod.Text)
                    End If
                End With
            Next prnReportInfo

            For Each prnReportInfo In lstInvalid
                prnLoadInfo.ReportInfo.Remove(prnReportInfo)
            Next prnReportInfo
            lstInvalid.Clear()

            ' With no loadable report, control leaves early and the empty set created at the start
            ' is returned.
            If prnLoadInfo.ReportInfo.Count < 1 Then Exit Try

            prnLoadInfo.ParentObject_Optional = typConnection.chlHandler.ApplicationObject

            For Each drdPrintReportInfo In prnLoadInfo.ReportInfo
                With drdPrintReportInfo
                    ' Reads the first row of the first table of each report, so each dataset needs
                    ' at least one row. Otherwise the exception is caught and the empty set is
                    ' returned, because the assignment below is never reached.
                    .ReportImages("BARCODE_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT", CStr(.ReportDataset.Tables(0).Rows(0)("Consignment_Number")), typConnection, False)
                    .ReportImages("BARCODE_CONS_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT", CStr(.ReportDataset.Tables(0).Rows(0)("Consignment_Reference")), typConnection, False)
                End With
            Next drdPrintReportInfo

            ' The loaded set replaces the empty default only after every step above has succeeded.
            prnInfo = prnLoadInfo

        Catch myerror As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myerror, MsgBoxStyle.Critical)
        End Try

        Return prnInfo
    End Function

    ''' <summary>
    ''' Preview path: no printer settings are passed, so PrintConsign opens a preview and the user
    ''' chooses the printer.
    ''' </summary>
    Public Shared Function PrintConsignment(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Return PrintConsign(lConsignmentID, typConnection)
        Catch myerror As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myerror, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Direct path: the given settings make PrintConsign send the job straight to that printer with
    ''' no dialog.
    ''' </summary>
    Public Shared Function PrintConsignmentToPrinter(ByVal lConsignmentID As Long, ByVal pstSettings As System.Drawing.Printing.PrinterSettings, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Return PrintConsign(lConsignmentID, typConnection, pstSettings)
        Catch myerror As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myerror, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns True once output has been handed to the preview or the printer, and False when
    ''' nothing loaded or an exception occurred.
    ''' </summary>
    Private Shared Function PrintConsign(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal pstSettings As System.Drawing.Printing.PrinterSettings = Nothing) As Boolean

        Try

            Dim prnConsign As New PrintPreview(False)
            Dim prnInfo As New cls_PrintingInfo_Multiple

            prnInfo = GetPrintingInfo(lConsignmentID, typConnection)

            ' Exit Function here returns the Boolean default, False.
            If prnInfo.ReportInfo.Count < 1 Then Exit Function

            ' Super users get the preview in editing mode.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then prnConsign.EditingMode = True
            ' SuppressErrors is shared on PrintPreview and is only ever set here, never reset, so
            ' the setting persists for later print jobs in the process.
            If typConnection.chlHandler.SuppressMessages Then PrintPreview.SuppressErrors = True

            If Not pstSettings Is Nothing Then
                'print consignment directly to the printer
                prnConsign.PrintToPrinter(prnInfo, pstSettings)
            Else
                'print consignment with providing a dialog prior to printing so that user can define the printer to use
                prnConsign.PrintPreview(prnInfo)
            End If

            ' With errors suppressed, the preview records its exception instead of raising it. The
            ' exception is forwarded to the handler and cleared so the same error is not reported
            ' again.
            If PrintPreview.SuppressErrors AndAlso PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
            End If

            Return True
        Catch myerror As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myerror, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Writes the consignment report set to a PDF. The folder and file name are joined as plain
    ''' text, so sPdfOutputFolder must already end with a path separator.
    ''' </summary>
    Public Shared Function PrintConsignmentToPDF(ByVal lConsignmentID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try

            ' An empty file name returns False without loading any data.
            If sFilename = "" Then Exit Try

            Dim prnInfo As New cls_PrintingInfo_Multiple

            prnInfo = GetPrintingInfo(lConsignmentID, typConnection)

            If prnInfo.ReportInfo.Count < 1 Then Exit Try

            ' The result of the PDF write becomes this method's return value.
            blnReturn = clsPrinting.PrintToPDF(prnInfo, sPdfOutputFolder & sFilename, typConnection)

        Catch myerror As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myerror, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function


    ''' <summary>
    ''' Fills the web quote template and returns it in sPages, one filled page followed by the terms
    ''' pages, with hstImages set by the data load. It returns False if the data load fails or any
    ''' step throws.
    ''' </summary>
    Private Shared Function SetPrintWebQuoteData(ByVal lConsignmentID As Long, ByRef prnPreview As Print_Preview.PrintPreview, ByRef sPages() As String,
                                                 ByRef hstImages As Hashtable, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try

            Dim dstMain As New DataSet
            Dim strXML As String = ""
            Dim hstCondition As New Hashtable
            Dim strReturn As String = ""

            ' Starts with an empty array (upper bound -1), so the first ReDim Preserve below grows
            ' it to one element.
            ReDim sPages(-1)

            ' The quote report filters on "%connoteid%", unlike the "%consignmentid%" key used by
            ' the consignment reports.
            hstCondition("%connoteid%") = lConsignmentID

            ' A False result from the data load skips all filling and leaves the method returning
            ' False.
            If clsPrinting.GetPrintingData("WebConsignment_Quote", dstMain, strXML, hstImages, typConnection, hstCondition, 0) Then

                Dim iPageNo As Integer

                If Not IsNothing(dstMain) Then

                    With dstMain
                        ' With no tables, Exit Try leaves blnReturn False.
                        If .Tables.Count < 1 Then Exit Try

                        ' Text values are HTML-encoded before insertion, so characters such as <
                        ' or & in the data cannot break the template markup; numbers and dates are
                        ' formatted instead.
                        strReturn = strXML

                        'get company details
                        With .Tables("CompanyInfo")
                            ' The CompanyInfo, LinesTotal and ExtraCharges tables must exist, and
                            ' the first two need a row 0; otherwise the exception is caught and
                            ' False is returned.
                            strReturn = strReturn.Replace("%CompanyInfo.CompanyInformation%", Web.HttpUtility.HtmlEncode(.Rows(0)("CompanyInformation").ToString))
                            strReturn = strReturn.Replace("%CompanyInfo.ABN%", Web.HttpUtility.HtmlEncode(.Rows(0)("Company_ABN").ToString))
                        End With

                        'get line totals
                        With .Tables("LinesTotal")
                            ' Val parses a leading number and yields 0 for empty or non-numeric
                            ' text, so a blank weight prints as a formatted zero.
                            strReturn = strReturn.Replace("%LinesTotal.TotalWeight%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0)("TotalWeight").ToString), "Decimal"))
                            strReturn = strReturn.Replace("%LinesTotal.TotalCubic%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0)("TotalCubic").ToString), "Decimal"))
                        End With

                        'get consignment header
                        With .Tables(0)
                            ' Header placeholders are filled only when table 0 has rows; with none
                            ' they stay in the output as literal text.
                            If .Rows.Count > 0 Then
                                strReturn = strReturn.Replace("%Consignment_Number%", Web.HttpUtility.HtmlEncode(.Rows(0)("Consignment_Number").ToString))
                                ' CDate throws on a null date, which sends control to the handler
                                ' and returns False.
                                strReturn = strReturn.Replace("%Consignment_Date%", typConnection.mlpProcessor.FormatDate(CDate(.Rows(0)("Consignment_Date")), "Date_Short"))

                                strReturn = strReturn.Replace("%HeaderChargeTo%", Web.HttpUtility.HtmlEncode(.Rows(0)("HeaderChargeTo").ToString))
                                strReturn = strReturn.Replace("%Instructions%", Web.HttpUtility.HtmlEncode(.Rows(0)("Instructions").ToString))
                                strReturn = strReturn.Replace("%HeaderSender%", Web.HttpUtility.HtmlEncode(.Rows(0)("HeaderSender").ToString))
                                strReturn = strReturn.Replace("%HeaderReceiver%", Web.HttpUtility.HtmlEncode(.Rows(0)("HeaderReceiver").ToString))
                                strReturn = strReturn.Replace("%Consignment.SalesmanName%", Web.HttpUtility.HtmlEncode(.Rows(0)("SalesmanName").ToString))

                                strReturn = strReturn.Replace("%Consignment.SubTotal%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0)("Subtotal").ToString), "Currency"))
                                strReturn = strReturn.Replace("%Consignment.ExtraCharges%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0)("ExtraCharges").ToString), "Currency"))
                                strReturn = strReturn.Replace("%Consignment.Tax%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0)("Tax").ToString), "Currency"))
                                strReturn = strReturn.Replace("%Consignment.Total%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(0)("Total").ToString), "Currency"))
                            End If

                            ' The template has 12 numbered line slots. With 3 rows, slots 1 to 3
                            ' are filled from rows 0 to 2, and slots 4 to 12 are blanked so no raw
                            ' placeholders print. Rows past the twelfth are not shown.
                            For iRowCount As Integer = 0 To 11
                                iPageNo = iRowCount + 1
                                If iRowCount > .Rows.Count - 1 Then
                                    strReturn = strReturn.Replace("%Reference" & iPageNo & "%", "")
                                    strReturn = strReturn.Replace("%Items" & iPageNo & "%", "")
                                    strReturn = strReturn.Replace("%Pallets" & iPageNo & "%", "")
                                    strReturn = strReturn.Replace("%Commodity" & iPageNo & "%", "")
                                    strReturn = strReturn.Replace("%Description" & iPageNo & "%", "")
                                    strReturn = strReturn.Replace("%Consignment.Weight" & iPageNo & "%", "")
                                    strReturn = strReturn.Replace("%Consignment.Height" & iPageNo & "%", "")
                                    strReturn = strReturn.Replace("%Consignment.Width" & iPageNo & "%", "")
                                    strReturn = strReturn.Replace("%Consignment.Length" & iPageNo & "%", "")
                                    strReturn = strReturn.Replace("%Consignment.Cubic" & iPageNo & "%", "")
                                Else
                                    strReturn = strReturn.Replace("%Reference" & iPageNo & "%", Web.HttpUtility.HtmlEncode(.Rows(iRowCount)("Reference").ToString))
                                    strReturn = strReturn.Replace("%Items" & iPageNo & "%", Web.HttpUtility.HtmlEncode(.Rows(iRowCount)("Items").ToString))
                                    strReturn = strReturn.Replace("%Pallets" & iPageNo & "%", Web.HttpUtility.HtmlEncode(.Rows(iRowCount)("Pallets").ToString))
                                    strReturn = strReturn.Replace("%Commodity" & iPageNo & "%", Web.HttpUtility.HtmlEncode(.Rows(iRowCount)("CommodityCode").ToString))
                                    strReturn = strReturn.Replace("%Description" & iPageNo & "%", Web.HttpUtility.HtmlEncode(.Rows(iRowCount)("Description").ToString))
                                    strReturn = strReturn.Replace("%Consignment.Weight" & iPageNo & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(iRowCount)("Weight").ToString), "Decimal"))
                                    strReturn = strReturn.Replace("%Consignment.Height" & iPageNo & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(iRowCount)("Height").ToString), "Decimal"))
                                    strReturn = strReturn.Replace("%Consignment.Width" & iPageNo & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(iRowCount)("Width").ToString), "Decimal"))
                                    strReturn = strReturn.Replace("%Consignment.Length" & iPageNo & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(iRowCount)("Length").ToString), "Decimal"))
                                    strReturn = strReturn.Replace("%Consignment.Cubic" & iPageNo & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(iRowCount)("Cubic").ToString), "Decimal"))
                                End If
                            Next iRowCount
                        End With

                        'get extra charges
                        With .Tables("ExtraCharges")
                            ' Same slot scheme with 9 extra-charge slots; rows beyond the ninth
                            ' are not shown.
                            For iRowCount As Integer = 0 To 8
                                iPageNo = iRowCount + 1
                                If iRowCount > .Rows.Count - 1 Then
                                    strReturn = strReturn.Replace("%ExtraCharges.Description" & iPageNo & "%", "")
                                    strReturn = strReturn.Replace("%ExtraCharges.Total" & iPageNo & "%", "")
                                Else
                                    strReturn = strReturn.Replace("%ExtraCharges.Description" & iPageNo & "%", Web.HttpUtility.HtmlEncode(.Rows(iRowCount)("Description").ToString))
                                    strReturn = strReturn.Replace("%ExtraCharges.Total" & iPageNo & "%", typConnection.mlpProcessor.FormatNumber(Val(.Rows(iRowCount)("Total").ToString), "Currency"))
                                End If
                            Next iRowCount
                        End With

                        ' Grows the array by one, from Length 0 to upper bound 0, and puts the
                        ' filled page in the new last slot.
                        ReDim Preserve sPages(sPages.Length)
                        sPages(sPages.Length - 1) = strReturn

                    End With
                End If
            Else
                Exit Try
            End If


            ' Page numbers are set before the terms pages are added, so with one quote page the
            ' text becomes "1 / 1" and the terms pages are neither numbered nor counted.
            For iPageCount As Integer = 0 To sPages.Length - 1
                sPages(iPageCount) = sPages(iPageCount).Replace("%PageNo%", iPageCount + 1 & " / " & sPages.Length)
            Next iPageCount

            'add terms and conditions as a last page
            Dim sTermsAndConditionsPrintingPages As String() = clsTermsAndConditions.TermsAndConditionsPrintingPages(typConnection)
            ' Each terms page is appended after the quote pages in the order returned, one ReDim
            ' Preserve per page.
            For iPageCount As Integer = 0 To sTermsAndConditionsPrintingPages.Length - 1
                ReDim Preserve sPages(sPages.Length)
                sPages(sPages.Length - 1) = sTermsAndConditionsPrintingPages(iPageCount)
            Next iPageCount


            'all done
            blnReturn = True

        Catch myerror As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myerror, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function


    ''' <summary>
    ''' Shows the filled quote pages in a preview and returns False if the data could not be
    ''' prepared.
    ''' </summary>
    Public Shared Function PrintWebQuote(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try

            Dim prnPreview As New Print_Preview.PrintPreview(False)
            Dim sPages() As String = Nothing
            Dim hstImages As New Hashtable


            blnReturn = SetPrintWebQuoteData(lConsignmentID, prnPreview, sPages, hstImages, typConnection)
            ' A False result from preparation skips the preview entirely.
            If blnReturn = False Then Exit Try


            ' Super users get the preview in editing mode, matching the consignment path.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then prnPreview.EditingMode = True

            'show the preview
            prnPreview.PrintPreview(sPages, typConnection.chlHandler.ApplicationObject, hstImages, Nothing)

        Catch myerror As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myerror, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function


    ''' <summary>
    ''' Writes the quote pages to a PDF at folder plus file name joined as plain text; the return
    ''' value reflects only whether the pages were prepared.
    ''' </summary>
    Public Shared Function PrintWebQuoteToPDF(ByVal lConsignmentID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String,
                                   ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try

            Dim prnPreview As New Print_Preview.PrintPreview(False)
            Dim sPages() As String = Nothing
            Dim hstImages As New Hashtable

            blnReturn = SetPrintWebQuoteData(lConsignmentID, prnPreview, sPages, hstImages, typConnection)
            If blnReturn = False Then Exit Try

            ' The pages and images filled by SetPrintWebQuoteData are passed to the PDF writer
            ' along with the application object.
            prnPreview.PrintToPDF(sPdfOutputFolder & sFilename, sPages, typConnection.chlHandler.ApplicationObject, hstImages, Nothing)

        Catch myerror As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myerror, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function


End Class
