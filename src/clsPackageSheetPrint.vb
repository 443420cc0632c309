Imports System.Text
Imports DBConnector
Imports ManageParameters
Imports Print_Preview.PrintPreview

''' <summary>
''' Builds one page of XML per package, fills page numbers once all pages exist, then hands the
''' pages and images to the print preview.
''' </summary>
Public Class clsPackageSheetPrint

#Region "Constant variables"
    ''' <summary>
    ''' This is the height budget shared by the header, lines and footer on each page.
    ''' </summary>
    Private Const dPageHeight As Double = 297
    Private Const dPageWidth As Double = 210
#End Region

#Region "Private variables"

    Private _stbCurrentPage As New StringBuilder
    Private _sPages As String()
    Private _iPageNumber As Integer                                             ' Total number of pages

    ''' <summary>
    ''' Set before the package loop so every page's line budget subtracts it.
    ''' </summary>
    Private _iFooterHeight As Integer
    Private _iPackageCounter As Integer
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Running height used on the current page. It is reset for each new page, and line positions
    ''' start from it.
    ''' </summary>
    Private _iCurrPageHeight As Integer

    ''' <summary>
    ''' Barcode images are keyed "BARCODE" plus the package index and passed to the preview with the
    ''' pages.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _lstPackages As New List(Of cls_WMS_Package)

    ' This will act as a cache so the sections are only pulled from the db once and any location in the app can load it
    Private Shared _hstFormats As Hashtable
    Private Shared _lLastLanguageID As Long                                     ' Keep track of the last language ID used for translation
    ''' <summary>
    ''' The newest LastUpdated of the format rows, used to detect stored changes.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
#End Region

    ''' <summary>
    ''' This is the public method used to create all Sheets.
    ''' </summary>
    '''         ErrorHandler_Date           : 15 Sep 2023
    ''' </remarks>
    Public Shared Sub PrintPackages(lstPackages As List(Of Long), bAlreadyDespatched As Boolean, typConnection As clsConnectionVars, Optional bPrintToPrinter As Boolean = False, Optional sPrinterName As String = "", Optional bSuppressErrors As Boolean = False)

        ' Errors are reported through Err_Handler and not rethrown to the caller.
        Try
            Dim mdlprintcls As New clsPackageSheetPrint(lstPackages, typConnection)
            mdlprintcls.PrintDocument(typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' This is the public method used to create all Sheets.
    ''' </summary>
    '''         ErrorHandler_Date           : 17 Sep 2023
    ''' </remarks>
    Public Shared Function PrintPackage(lPackageID As Long, bAlreadyDespatched As Boolean, typConnection As clsConnectionVars, Optional bPrintToPrinter As Boolean = False, Optional sPrinterName As String = "", Optional bSuppressErrors As Boolean = False) As Boolean

        ' True only means no exception reached this method. The constructor and PrintDocument
        ' report their own errors and return normally.
        Dim bResult As Boolean = False

        Try
            Dim lstPackages As New List(Of Long)
            ' A single ID is wrapped in a list so one and many packages share the same
            ' constructor.
            lstPackages.Add(lPackageID)

            Dim mdlprintcls As New clsPackageSheetPrint(lstPackages, typConnection)
            mdlprintcls.PrintDocument(typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors)
            bResult = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Loads up and translates all print formats.  They get stored in a hashtable and cached for other tickets to access them
    ''' </summary>
    '''         ErrorHandler_Date           : 15 Sep 2023
    ''' </remarks>
    Private Sub LoadFormats(typConnection As clsConnectionVars)

        Try

            Dim dtsPrintingFormats As DataSet = typConnection.prmParameters.GetParamDataset("PACKAGE_SHEET_PRINTING_FORMAT", True, False)
            Dim tfeIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsPrintingFormats)

            ' On an error the cache keeps its previous contents. An empty result also leaves it
            ' unchanged.
            If tfeIsEmpty = TrueFalseErrorType.[Error] Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            ElseIf tfeIsEmpty = TrueFalseErrorType.[False] Then

                ' A new table replaces the shared one, so sections removed from the parameter do
                ' not linger.
                _hstFormats = New Hashtable

                ' Run through each load type populating the language/xml into the hashtable
                For iLoop As Integer = 0 To dtsPrintingFormats.Tables(0).Rows.Count - 1

                    Dim prmFormat As cls_Param = typConnection.prmParameters.PopulateParam(dtsPrintingFormats, iLoop)
                    ' Keyed by the row's Code. A duplicate Code keeps the later row.
                    _hstFormats(dtsPrintingFormats.Tables(0).Rows(iLoop).Item("Code")) = prmFormat

                Next

                ' The newest LastUpdated among the rows becomes the reference for later
                ' IsUpdatedSince checks.
                Dim dv As New DataView(dtsPrintingFormats.Tables(0))
                dv.Sort = "LastUpdated DESC"

                _dteLastUpdated = CDate(dv.Item(0).Item("LastUpdated"))
                ' Records the language the cache was built for, so instances using the same
                ' language reuse it.
                _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Construtor loads up translated print formats
    ''' </summary>
    '''         ErrorHandler_Date           : 15 Sep 2023
    ''' </remarks>
    Private Sub New(lstPackageIDs As List(Of Long), typConnection As clsConnectionVars)

        Try
            Dim lstPackages As New List(Of cls_WMS_Package)

            ' Packages are fetched one by one, keeping the order of the IDs given.
            For i As Integer = 0 To lstPackageIDs.Count - 1
                lstPackages.Add(clsPackage.GetWMS_Package(typConnection, lstPackageIDs(i), True, True))
            Next
            _lstPackages = lstPackages

            ' The cache is reloaded when it is empty or the language differs. Otherwise it is
            ' reloaded only if the format parameter changed after the newest LastUpdated seen. Or
            ' evaluates both sides.
            If _hstFormats Is Nothing Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats(typConnection)
            Else
                ' Check if the language has been updated since loading
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PACKAGE_SHEET_PRINTING_FORMAT", typConnection) Then
                    LoadFormats(typConnection)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Coordinates the creation and display/printing of a package sheet
    ''' </summary>
    '''         ErrorHandler_Date           : 15 Sep 2023
    ''' </remarks>
    Private Sub PrintDocument(typConnection As clsConnectionVars, Optional bPrintToPrinter As Boolean = False, Optional sPrinterName As String = "", Optional bSuppressErrors As Boolean = False)

        Dim iCounter As Integer
        Dim iActual As Integer, iAvailable As Integer

        Try

            Dim hstImages As New Hashtable

            ' A zero-length array, so the Length-based appends below start at index 0.
            ReDim _sPages(-1)                                                       ' Clear the pages array
            _iPageNumber = 0                                                        ' Start at page 0 (first page)
            ' Called here only to set _iFooterHeight so the line budget can reserve room for the
            ' footer. The returned XML is discarded.
            GetFooter(_iFooterHeight, typConnection)                                ' Get the footer (name and height) for just printing a page
            _bMoreToCome = True

            ' The loop variable is the field _iPackageCounter because GetHeader and
            ' GetPackageLines read it to pick the current package.
            For _iPackageCounter = 0 To _lstPackages.Count - 1

                ' Go to the next page for the first line and every line there after
                If _iPageNumber > 0 Then

                    ' Grows the array by one slot.
                    ReDim Preserve _sPages(_sPages.Length)                          ' Expand the pages array
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString          ' Store the current page

                    _stbCurrentPage = New StringBuilder                             ' Create a new page
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1

                _stbCurrentPage.Append(GetHeader(iActual, typConnection))

                _iCurrPageHeight += iActual
                iActual = 0                                                         ' Reset
                ' The space left for lines is the page height minus what is already used and the
                ' footer. For example, 297 - 40 header - 20 footer = 237.
                _stbCurrentPage.Append(GetPackageLines(dPageHeight - _iCurrPageHeight - _iFooterHeight, iActual, typConnection))

                _iCurrPageHeight += iActual
                iActual = 0                                                         ' Reset
                _stbCurrentPage.Append(GetFooter(_iFooterHeight, typConnection))

            Next

            ' Add the last page
            ReDim Preserve _sPages(_sPages.Length)                                  ' Expand the pages array
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Replace the page numbers now that the total number of pages is known
            For iCounter = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iCounter))
                ' Page numbers are 1-based, while the array is 0-based.
                _stbCurrentPage.Replace("%PageNo%", iCounter + 1)                  ' Add 1 as the pages are actually indexed from 0
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iCounter) = _stbCurrentPage.ToString
            Next

            ' Image references are read from the first page only.
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)

            Dim prtPrintFormat As New Print_Preview.PrintPreview(False)
            ' Superusers get editing mode in the preview.
            prtPrintFormat.EditingMode = typConnection.chlHandler.SecurityObject.IsSuperUser
            prtPrintFormat.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Populate the header unit descriptions for currency weight etc...
    ''' </summary>
    '''         ErrorHandler_Date           : 15 Sep 2023
    ''' </remarks>
    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String

        Dim sResult As String = ""

        Try
            Dim stbHeader As New StringBuilder

            stbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection))

            Dim wmsPackage As cls_WMS_Package = _lstPackages(_iPackageCounter)

            ' Values are HTML-encoded so characters such as < or & cannot break the XML template.
            stbHeader.Replace("%PalletNo%", System.Web.HttpUtility.HtmlEncode(wmsPackage.PalletNo))
            ' The name is unique per package index so each page's barcode refers to its own image.
            stbHeader.Replace("%BarcodeName%", "BarCode" & _iPackageCounter)
            stbHeader.Replace("%IncludeSlipsheet%", clsYesNoVar.GetValue(typConnection, wmsPackage.IncludeSlipSheet, ReturnTypes.Description))

            ' add the barcode image 
            _hstImages("BARCODE" & _iPackageCounter) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_SHEET", wmsPackage.Barcode, typConnection, False)
            wmsPackage = Nothing

            sResult = stbHeader.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Get the footer section
    ''' </summary>
    '''         ErrorHandler_Date           : 15 Sep 2023
    ''' </remarks>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String

        Dim sResult As String = ""

        Try
            Dim stbSaleFooter As New StringBuilder

            stbSaleFooter.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection))
            ' The print time is taken each time the footer is built.
            stbSaleFooter.Replace("%PrintWhen%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime")))

            sResult = stbSaleFooter.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Populate the body lines for the package
    ''' </summary>
    '''         ErrorHandler_Date           : 15 Sep 2023
    ''' </remarks>
    Private Function GetPackageLines(iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String

        Dim sResult As String = ""

        Try

            Dim stbPackageLines As New StringBuilder
            Dim sLineSeparator As String = ""
            ' Line positions start directly below what is already on the page.
            Dim iCurrentHeight As Integer = _iCurrPageHeight

            Dim iHeight As Integer
            sLineSeparator = GetReportXML("PackageLine", iHeight, typConnection)

            For lLoop As Integer = 0 To _lstPackages(_iPackageCounter).PackageLines.Count - 1

                ' When we run out of room store what we've added so far so the next loops through just add the rest of the records
                If iAvailable < iHeight Then
                    _bMoreToCome = True
                    Exit For
                End If

                stbPackageLines.Append(sLineSeparator)
                Dim wmsPackageLine As cls_WMS_PackageLine = _lstPackages(_iPackageCounter).PackageLines(lLoop)

                clsCommonFunctions.SetXMLPosition(stbPackageLines, "LineYStart", iCurrentHeight, typConnection)

                stbPackageLines.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(wmsPackageLine._ProductCode))
                stbPackageLines.Replace("%ProductDesc%", System.Web.HttpUtility.HtmlEncode(wmsPackageLine._ProductDesc))
                stbPackageLines.Replace("%SerialBatch%", System.Web.HttpUtility.HtmlEncode(wmsPackageLine.SerialBatch))
                stbPackageLines.Replace("%UseByDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(wmsPackageLine.UseByDate, "DATE_Short")))
                stbPackageLines.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(wmsPackageLine.MfgDate, "DATE_Short")))
                stbPackageLines.Replace("%UOM%", System.Web.HttpUtility.HtmlEncode(wmsPackageLine._UOMCode))
                stbPackageLines.Replace("%Quantity%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(wmsPackageLine.Quantity, "Decimal")))

                wmsPackageLine = Nothing

                ' Each printed line uses one PackageLine height. For example, with 237 available
                ' and a height of 10, 23 lines fit and 7 remain, so the 24th line stops the loop.
                iSectionHeight += iHeight
                iCurrentHeight += iHeight
                iAvailable -= iHeight
            Next

            ' The lines footer is added only when _bMoreToCome is False, placed after the last
            ' line.
            If _bMoreToCome = False Then
                stbPackageLines.Append(GetReportXML("LinesFooter", iHeight, typConnection))
                clsCommonFunctions.SetXMLPosition(stbPackageLines, "LineYStart", iCurrentHeight, typConnection)

                iSectionHeight += iHeight
                iCurrentHeight += iHeight
                iAvailable -= iHeight
            End If

            sResult = stbPackageLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' This takes the sub report name and returns the definition xml from the form parameters
    ''' as well as the section height.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer, typConnection As clsConnectionVars) As String

        Dim sResult As String = ""

        Try

            ' A missing section returns Nothing, giving an empty string and leaving iSectionHeight
            ' untouched. If the cache was never loaded, the error is reported and an empty string
            ' is returned.
            Dim prmFormat As cls_Param = _hstFormats.Item(sReportName)

            If prmFormat IsNot Nothing Then
                ' TextField4 holds the section XML and NumField1 holds its height.
                sResult = prmFormat.TextField4
                iSectionHeight = prmFormat.NumField1
            End If

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sResult

    End Function

End Class
