' Builds a bulk pick slip for a set of customer orders and then previews it or prints it. Each
' page is a string assembled from XML section templates. The shared entry points gather the order
' IDs and choose the printer. The constructor loads the section formats, the header data, the bin
' rows and the dangerous-goods rows. PrintDocument then asks GetLines to fill one page at a time
' between a fixed header and footer. The section formats live in a table shared by all instances,
' and paging state lives in instance fields, so the row where one page stopped is the row where
' the next page starts.
#Region "Imports..."
Imports CentralHandlerLibrary

Imports System.IO
Imports System.Web
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.ComponentModel

#End Region

''' <summary>
''' An instance prints one slip: construct it, then call PrintDocument. The paging fields start at
''' zero only on a new instance.
''' </summary>
Public Class clsCustOrderBulkPickSlip

#Region "Class Variables..."

#Region "Constants..."

    'PaperSize
    Private Const dPageHeight As Double = 297
    Private Const dLandscapePageHeight As Double = 210

#End Region

#Region "Shared Variables..."

    'Stores the formats to be used for each section of the print-out.
    Private Shared _hstPickSlipFormats As Hashtable

    'Stores the date on which the Pick Slip Formats were last updated.
    Private Shared _dteLastUpdated As Date

    'Stores the language ID the Pick Slip Formats were retrieved in.
    Private Shared _lLastLanguageID As Long

#End Region


#Region "Instance Variables..."

    'Contains the customer orders to be included in the lines of the pick slip.
    Private _lstCustomerOrderIDs As List(Of Long)

    'Stores the Current Page data its section heights.
    Private _stbCurrentPage As New StringBuilder

    'Stores the Pages data.
    Private _sPages() As String

    'Indicates the page number.
    Private _iPageNumber As Integer

    'Indicates the height occupied on the current page.
    Private _iCurrPageHeight As Integer

    'Used to populate the lines of the pick slip.
    Private _dtvBinDetails As DataView

    'Used to display the dangerous goods details of the products.
    Private _dtvDGData As DataView

    'Keep track of the last line printed.
    Private _lLastProdWHBatchBinID As Long
    ''' <summary>
    ''' Together with _lLastProdWHBatchBinID, this is the bin key of the last order line printed.
    ''' GetLines prints a new bin line whenever the current row's key differs. It clears both to
    ''' zero when the receiver changes, so the first row under a new receiver always opens a bin
    ''' line.
    ''' </summary>
    Private _lLastBinLocationID As Long
    ''' <summary>
    ''' Destination of the last receiver heading printed. It is compared only when receiver
    ''' sequencing is on.
    ''' </summary>
    Private _lLastReceiverID As Long
    ''' <summary>
    ''' Index into _dtvBinDetails of the row being printed. GetLines uses it as its loop variable,
    ''' so after an early exit it still points at the row that did not fit, and the next page starts
    ''' there. GetReceiverLine, GetLineDGDetail and GetTotalQty read the current row through it.
    ''' </summary>
    Private _iBinLineCounter As Integer
    ''' <summary>
    ''' Set when a bin's rows are split across pages. The next page then repeats the receiver
    ''' heading with the continued marker, and repeats the bin line with the continued text in place
    ''' of the total quantity and without a DG line.
    ''' </summary>
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set by GetLines, GetReceiverLine or GetLineDGDetail when a section does not fit.
    ''' PrintDocument keeps building pages while it is True.
    ''' </summary>
    Private _bMoreToCome As Boolean

    'Stores the barcode images.
    Private _hstImages As Hashtable

    ''' <summary>
    ''' Starts as a fresh instance, so the header and the SQL can compare its ID and ManifestID with
    ''' zero when no slip is passed to the constructor.
    ''' </summary>
    Private _typBulkSlip As New cls_CustomerOrderBulkSlip
    ''' <summary>
    ''' Read from the USE_RECEIVER_SEQUENCE default. When True, rows are ordered by manifest
    ''' position and drop sequence, each receiver gets its own heading line, and total quantities
    ''' are summed per receiver. It is switched off for manifests whose from and to depots differ.
    ''' </summary>
    Private _bUseReceiverSequence As Boolean

#Region "Objects..."

    ''' <summary>
    ''' Default values read under the BULK_PICK_SLIP group. They are consulted for receiver
    ''' sequencing and for including cross-dock consignments.
    ''' </summary>
    Private _typDefault As clsDefaultValueVar

    ''' <summary>
    ''' ID, code and description for the header. The code and description are printed only when the
    ''' ID is above zero.
    ''' </summary>
    Private _typWarehouse As New cls_WMS_Warehouse
    ''' <summary>
    ''' DebtorNo and DebtorName feed %CustomerDetails%, which is blank when the ID is zero.
    ''' </summary>
    Private _typCustomer As New cls_Debtor
    ''' <summary>
    ''' Only its description reaches the header. Its ID may be taken from the manifest in the
    ''' constructor.
    ''' </summary>
    Private _typDeliveryRun As New cls_DeliveryRun
    ''' <summary>
    ''' Stays a fresh instance unless the slip has a manifest. Its number feeds both the header and
    ''' the MANIFEST barcode.
    ''' </summary>
    Private _typManifest As New cls_TMS_Manifest
    ''' <summary>
    ''' Registration numbers of the manifest's fleets, joined with commas into
    ''' %FleetRegistrationNumbers%. The list is empty when there is no manifest.
    ''' </summary>
    Private _lstManifestFleetRegistrationNumbers As New List(Of String)
    Private _typCompanyInfo As cls_CompanyInfo

#End Region

#End Region

#End Region

#Region "Properties..."

    ''' <summary>
    ''' Holds the value returned for the "(Cont.)" entry of the TRANSLATIONS parameters. It is
    ''' printed in place of the quantity on a repeated bin line and beside the receiver name on a
    ''' repeated heading.
    ''' </summary>
    Private _sContinued As String
 
#End Region

#Region "Function / Sub Routines..."

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This sub runs the routines to display or print the document
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub PrintBulkPickSlip(ByVal typConnection As clsConnectionVars, ByVal lstCustomerOrderIDs As List(Of Long), ByVal lWarehouseID As Long, _
                                        ByVal lDeliveryRunID As Long, ByVal lCustomerID As Long, Optional ByVal pstPrinterSettings As PrinterSettings = Nothing)
        ' Any failure while loading or printing goes to the connection's error handler instead of
        ' being raised to the caller.
        Try

            ' Passing no printer settings selects the on-screen preview; passing settings prints
            ' straight to that printer.
            Dim bShowPreview As Boolean = (pstPrinterSettings Is Nothing)

            'Bring in the data.
            Dim typObj As New clsCustOrderBulkPickSlip(typConnection, lstCustomerOrderIDs, lWarehouseID, lDeliveryRunID, lCustomerID)

            ' PrintDocument is Friend, so outside code reaches printing through these shared entry
            ' points.
            typObj.PrintDocument(typConnection, bShowPreview, pstPrinterSettings)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Displays the Bulk Pick Slip.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub PrintBulkPickSlip(ByVal typConnection As clsConnectionVars, ByVal lBulkPickSlipID As Long, Optional ByVal pstSettings As PrinterSettings = Nothing)
        ' Builds the order list from the orders attached to the slip. It then chooses between this
        ' class's layout and the forms engine, according to the configured report format.
        Try
            Dim typBulkSlip As cls_CustomerOrderBulkSlip
            Dim lstCustomerOrderIDs As New List(Of Long)
            Dim lCustomerID As Long
            Dim dsPickSlip As DataSet
            Dim sSQL As String = ""
            Dim bShowPreview As Boolean
            Dim typFormsClass As clsICSForms = Nothing

            bShowPreview = (pstSettings Is Nothing)

            ' The slip record supplies the warehouse, the principal, the manifest and the slip
            ' number used further on.
            typBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lBulkPickSlipID, typConnection)


            'Get the Customer Order ID to be printed.
            sSQL = "SELECT ID FROM CustomerOrder WHERE BulkPickSlipID = " & lBulkPickSlipID
            ' Orders whose operational status equals the Deleted physical status are left off the
            ' slip.
            sSQL &= " AND OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Deleted, CType(4, ManageParameters.ReturnTypes), False)
            dsPickSlip = typConnection.dbcConnector.GetDataSet(sSQL)

            'Check to ensure we got data...
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsPickSlip)
                ' A failed query is reported and nothing prints.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub

                ' A slip with no remaining orders shows a translated message instead of printing
                ' an empty document.
                Case DBConnector.TrueFalseErrorType.True
                    typConnection.chlHandler.MLMsg_Handler("clsCustOrderBulkPickSlip_1", MsgBoxStyle.Exclamation)
                    Exit Sub
            End Select

            'Loop thru the record to get the Customer Order ID for this bulkpick slip.
            For Each drowRow As DataRow In dsPickSlip.Tables(0).Rows
                ' The collected IDs are used only by the legacy path below.
                lstCustomerOrderIDs.Add(CType(drowRow.Item("ID"), Long))
            Next drowRow


            'Get the CustomerID for this bulk picklip.
            lCustomerID = clsPrincipal.GetPrincipal(typConnection, typBulkSlip.PrincipalID, True).CustomerID

            ' The format setting for the bulk pick slip decides the path: Legacy renders through
            ' this class, and any other format hands the slip ID to the forms engine.
            typFormsClass = New clsICSForms(typConnection, enumICSFormsReportItem.WMS_BulkPickSlip)
            If typFormsClass.ReportFormat = enumICSFormsReportFormat.Legacy Then

                'Load the Bulk Pick Slip class.
                Dim typObj As New clsCustOrderBulkPickSlip(typConnection, lstCustomerOrderIDs, typBulkSlip.WarehouseID, 0, lCustomerID, typBulkSlip)
                 
                'Print the report
                typObj.PrintDocument(typConnection, bShowPreview, pstSettings)
            Else
                ' The forms path builds a second forms object set to print directly. It passes the
                ' slip ID both as the BulkPickSlipID criterion and as the legacy arguments.
                typFormsClass = New clsICSForms(typConnection, enumICSFormsReportItem.WMS_BulkPickSlip, enumICSFormsOutputDestination.DirectToPrinter)

                typFormsClass.Criteria("BulkPickSlipID") = lBulkPickSlipID
                typFormsClass.SetLegacyArguments(typConnection, lBulkPickSlipID)

                typFormsClass.Print() 
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a slip, without preview, on the printer configured for a print-request document type.
    ''' </summary>
    Public Shared Sub PrintBulkPickSlipToPrinter(ByVal typConnection As clsConnectionVars, ByVal lBulkPickSlipID As Long,
                                                 ePrintReqDocType As EnumPrintRequestDocumentType)
        Try
            Dim pstSettings As New PrinterSettings
            Dim lDefaultValueID As Long
            Dim sPrinter As String = ""

            ' Maps the document type to its parameter ID, then reads the SYSTEM_PRINTER value
            ' keyed by that ID. The trimmed result becomes the printer name.
            lDefaultValueID = clsParamVar.GetID(typConnection, "PRINT_REQUEST_DOCUMENT_TYPE",
                                                ePrintReqDocType, CType(4, ManageParameters.ReturnTypes), False)
            sPrinter = clsParamVar.GetValue(typConnection, "SYSTEM_PRINTER",
                                            ManageParameters.ReturnTypes.ID, lDefaultValueID, CType(15, ManageParameters.ReturnTypes), False, False).Trim
            pstSettings.PrinterName = sPrinter

            ' The settings here are never Nothing, so the called overload prints and never
            ' previews.
            PrintBulkPickSlip(typConnection, lBulkPickSlipID, pstSettings)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads the formats to be used for each section of the print-out.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub LoadFormats(ByVal typConnection As clsConnectionVars)
        ' The shared format table is replaced only when the parameter query returns rows. An empty
        ' result leaves the previous table, language and date in place, and an error is only
        ' reported.
        Try
            Dim dsData As DataSet = typConnection.prmParameters.GetParamDataset("BULK_PICKSLIP_PRINTING_FORMAT", True, False)
            Dim iCounter As Integer
            Dim mlpParam As ManageParameters.cls_Param

            'Check to ensure we got data...
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' The language and the newest LastUpdated value are recorded so the
                    ' constructor can tell when a reload is due.
                    _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                    _hstPickSlipFormats = New Hashtable
                    'Process the resulting dataset
                    For iCounter = 0 To dsData.Tables(0).Rows.Count - 1
                        'Add the row to the collection
                        mlpParam = typConnection.prmParameters.PopulateParam(dsData, iCounter)
                        ' Keyed by the parameter's Code, which is the section name that
                        ' GetReportXML asks for. A repeated code keeps the later row.
                        _hstPickSlipFormats(dsData.Tables(0).Rows(iCounter).Item("Code")) = mlpParam
                    Next

                    '' Get the date on which the formats were last updated
                    Dim view As New DataView(dsData.Tables(0))
                    ' Sorting descending puts the largest LastUpdated value in row 0, so the
                    ' recorded date is the newest change across all sections.
                    view.Sort = "LastUpdated DESC"
                    _dteLastUpdated = view.Item(0).Item("LastUpdated")
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The default constructor.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal lstCustomerOrderIDs As List(Of Long), ByVal lWarehouseID As Long, _
                    ByVal lDeliveryRunID As Long, ByVal lCustomerID As Long, Optional ByVal typBulkSlip As cls_CustomerOrderBulkSlip = Nothing)
        ' Order matters here. The defaults, the slip and the manifest setup must come before
        ' GetBinDetails, which reads _typBulkSlip.ManifestID, _bUseReceiverSequence and the
        ' cross-dock default when it builds its query.
        Try
            _typDefault = New clsDefaultValueVar(typConnection, "BULK_PICK_SLIP")

            ' Receiver sequencing is on only when the default equals the Yes value. Anything else
            ' leaves it False.
            If _typDefault.GetValue_DefaultValue("USE_RECEIVER_SEQUENCE") = clsYesNoVar.Yes(typConnection) Then
                _bUseReceiverSequence = True
            End If

            ' The caller's list object is kept and read later, when the bin and DG queries are
            ' built.
            _lstCustomerOrderIDs = lstCustomerOrderIDs

            'Load the Formats.
            If _hstPickSlipFormats Is Nothing Or Not typConnection.chlHandler.Language.CurrentLanguageID = _lLastLanguageID Then
                ' Formats are shared across instances. They are reloaded when none are loaded yet
                ' or the current language differs from the one they were loaded in; otherwise they
                ' are reloaded only when the parameters have changed since the recorded date.
                LoadFormats(typConnection)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "BULK_PICKSLIP_PRINTING_FORMAT", typConnection) = True Then
                LoadFormats(typConnection)
            End If

            ' Company info supplies the ABN and postal address for the header.
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            If typBulkSlip IsNot Nothing Then
                _typBulkSlip = typBulkSlip
            End If
            ' A slip tied to a manifest pulls in the manifest, its fleet registrations and,
            ' further down, its delivery run.
            If typBulkSlip IsNot Nothing AndAlso typBulkSlip.ManifestID > 0 Then
                _typManifest = clsTMS_Manifest.GetTMS_Manifest(typBulkSlip.ManifestID, typConnection, False)
                ' Receiver grouping is dropped when the manifest runs between two different
                ' depots, even if the default asks for it.
                If _typManifest.FromDepotID <> _typManifest.ToDepotID Then
                    _bUseReceiverSequence = False
                End If
                _lstManifestFleetRegistrationNumbers = GetManifestFleetRegistrationNumbers(typBulkSlip.ManifestID, typConnection)
            End If

            'Get the Bin data for the retrieved consignments.
            GetBinDetails(typConnection)
            'Populate the Dataview with the DG details.
            GetDGDetails(typConnection)

            ' Looked up once per instance and reused on every continued line.
            _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "(Cont.)", ManageParameters.SearchParam_SortByTypes.ID)

            Dim typWarehouse As New clsWarehouse
            Dim typCustomer As New clsPrincipal
            Dim typDeliveryRun As New clsDeliveryRun

            ' The ID is stored first because GetHeader prints warehouse details only when it is
            ' above zero.
            _typWarehouse.ID = lWarehouseID
            'Populate the Warehouse details
            typWarehouse.GetDetails(lWarehouseID, _typWarehouse.Code, _typWarehouse.Description, "", "", 1, typConnection.chlHandler)

            _typCustomer.ID = lCustomerID
            'Populate the Customer (Principal) details
            typCustomer.GetDetails(lCustomerID, _typCustomer.DebtorNo, _typCustomer.DebtorName, "", "", 1, typConnection.chlHandler)

            ' A delivery run ID of zero, as passed by the slip-based entry point, is replaced with
            ' the manifest's run when the slip has a manifest.
            If lDeliveryRunID = 0 And typBulkSlip IsNot Nothing AndAlso typBulkSlip.ManifestID > 0 Then
                lDeliveryRunID = _typManifest.DeliveryRunID
            End If
            _typDeliveryRun.ID = lDeliveryRunID
            'Populate the DeliveryRun details
            typDeliveryRun.GetDetails(lDeliveryRunID, _typDeliveryRun.Code, _typDeliveryRun.Description, "", "", 1, typConnection.chlHandler)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Print the Bin Details report.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Sub PrintDocument(ByVal typConnection As clsConnectionVars, ByVal bPreview As Boolean, Optional ByVal pstPrinterSettings As PrinterSettings = Nothing)
        Try
            Dim sHeader As String = ""
            Dim iPageHeight As Integer
            Dim iHeaderHeight As Integer
            Dim iFooterHeight As Integer
            Dim iCounter As Integer

            ' Starts from an empty page array. Each finished page is appended by growing the array
            ' by one element.
            _sPages = New String() {}

            ' GetBinDetails leaves the view unset when its query fails, so nothing is previewed or
            ' printed then. An empty but successful result still produces one page with only the
            ' header and footer.
            If _dtvBinDetails Is Nothing Then
                Return
            ElseIf _dtvBinDetails.Table Is Nothing Then
                Return
            End If

            'Get the page Header details.
            sHeader = GetHeader(iHeaderHeight, typConnection)

            'Get the page sFooter details.
            GetFooter(iFooterHeight, typConnection)

            ' The header string is built once and reused on every page. The footer call above only
            ' measures the footer height; the footer text is rebuilt for each page inside the
            ' loop.
            _bMoreToCome = True

            '' Loop thru to populate the _sPage()
            While _bMoreToCome

                ' Cleared before each page, so only a section that fails to fit on this page can
                ' ask for another pass.
                _bMoreToCome = False

                'Start a new page if we ran out of space on the previous one
                If _iPageNumber > 0 Then

                    ' From the second pass on, the page filled by the previous pass is stored and
                    ' a new builder is started. The first pass has nothing to store because
                    ' _iPageNumber starts at zero.
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString()

                    'Start a new page
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0

                End If

                _iPageNumber += 1

                'Add the header properties of the page for the next print-out.
                _stbCurrentPage.Append(sHeader)
                ' Because the height was reset to zero, after the header it equals the header
                ' height, which is also the y position where lines begin.
                _iCurrPageHeight += iHeaderHeight

                'Get the Table/Line details of the pick slip for the next print-out.
                iPageHeight = 0
                ' The space left for lines is the page height minus the header and footer.
                ' Example: a 40-unit header and a 15-unit footer leave 297 - 40 - 15 = 242 for
                ' GetLines, which starts drawing at y = 40.
                _stbCurrentPage.Append(GetLines(CInt(dPageHeight - _iCurrPageHeight - iFooterHeight), iPageHeight, typConnection))
                ' GetLines reports through iPageHeight how much it added. That value is reset
                ' before and after the call because it is passed by reference.
                _iCurrPageHeight += iPageHeight
                iPageHeight = 0

                'Get the page sFooter details.
                _stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection))
            End While

            '' Add the last page to the array
            ReDim Preserve _sPages(_sPages.Length)
            ' The page in progress when the loop ends is always stored here, so the document has
            ' at least one page.
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            '' Replace the pageno track
            For iCounter = 0 To _sPages.Length - 1
                ' Page numbers are filled in only once all pages exist, so each page can show its
                ' number and the total, e.g. 2 / 3.
                _stbCurrentPage = New StringBuilder(_sPages(iCounter))
                _stbCurrentPage.Replace("%PageNo%", iCounter + 1 & " / " & _sPages.Length)
                _sPages(iCounter) = _stbCurrentPage.ToString

                ' Each finished page is handed to clsPrinting.GetPrintingImages together with the
                ' image table that is later given to the preview or printer.
                clsPrinting.GetPrintingImages(_sPages(iCounter), _hstImages, typConnection)
            Next iCounter

            'Add the barcode images.
            _hstImages("MANIFEST") = clsBarCodeInfo.GetBarCodeImage("MANIFEST", _typManifest.ManifestNumber, typConnection, False)
            ' Barcodes are generated from the manifest number and the slip number and stored under
            ' the keys MANIFEST and BULK_PICK_SLIP. Without a manifest or a slip, the values of
            ' the fresh instances are used.
            _hstImages("BULK_PICK_SLIP") = clsBarCodeInfo.GetBarCodeImage("BULK_PICK_SLIP", _typBulkSlip.SlipNumber, typConnection, False)

            'Print the preview of the pages
            Dim typPrintObj As New Print_Preview.PrintPreview(False)

            ' Preview takes precedence. With neither preview nor printer settings, nothing is
            ' output. Super users get editing mode on both paths.
            If bPreview = True Then
                If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                    typPrintObj.EditingMode = True
                End If
                typPrintObj.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf pstPrinterSettings IsNot Nothing Then
                If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                    typPrintObj.EditingMode = True
                End If
                ' Errors are suppressed during PrintToPrinter, read back afterwards from the
                ' shared ErrorException and reported. The flag is shared, so it is switched back
                ' off after the call.
                Print_Preview.PrintPreview.SuppressErrors = True
                typPrintObj.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, Nothing)
                If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                End If
                Print_Preview.PrintPreview.SuppressErrors = False
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Used to generate the page header details.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim stbData As New StringBuilder
        Dim sAddress As String
        Dim typAddress As cls_Address
        Dim sHeader As String = ""

        Try

            'Get the XMl details of the Header
            stbData.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection))
            ' The SlipNumber section is appended only for a saved slip. Its height goes into a
            ' throwaway 0 argument, so iSectionHeight reflects only the DocumentHeader section.
            If _typBulkSlip.ID > 0 Then
                stbData.Append(GetReportXML("SlipNumber", 0, typConnection))
            End If

            ' The company's postal address becomes two lines: the street, then the suburb, state
            ' code and postcode separated by spaces.
            typAddress = _typCompanyInfo.PostalAddress
            sAddress = typAddress.Address & vbNewLine _
                & typAddress.Suburb & " " & typAddress._StateCode & " " & typAddress.Postcode
            typAddress = Nothing

            ' Every substituted value is HTML-encoded because the templates are markup. A
            ' placeholder that a template does not contain is simply not found.
            stbData.Replace("%CompanyABN%", HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            stbData.Replace("%CompanyDetails%", HttpUtility.HtmlEncode(sAddress))
            If _typWarehouse.ID > 0 Then
                stbData.Replace("%WarehouseDetails%", HttpUtility.HtmlEncode(_typWarehouse.Code & " - " & _typWarehouse.Description))
            Else
                stbData.Replace("%WarehouseDetails%", "")
            End If
            ' The delivery run description is always substituted, even when no run was found.
            stbData.Replace("%DeliveryRunDetails%", HttpUtility.HtmlEncode(_typDeliveryRun.Description))
            If _typCustomer.ID > 0 Then
                stbData.Replace("%CustomerDetails%", HttpUtility.HtmlEncode(_typCustomer.DebtorNo & " - " & _typCustomer.DebtorName))
            Else
                stbData.Replace("%CustomerDetails%", "")
            End If
            stbData.Replace("%SlipNumber%", HttpUtility.HtmlEncode(_typBulkSlip.SlipNumber))
            stbData.Replace("%ManifestNumber%", HttpUtility.HtmlEncode(_typManifest.ManifestNumber))
            ' Fleet registrations are joined with a comma and a space. An empty list gives an
            ' empty string.
            stbData.Replace("%FleetRegistrationNumbers%", HttpUtility.HtmlEncode(String.Join(", ", _lstManifestFleetRegistrationNumbers)))
            sHeader = stbData.ToString

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        ' On an exception the error is reported and an empty header is returned.
        Return sHeader
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Used to generate the page footer details.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim stbData As New StringBuilder
        Dim sFooter As String = ""
        Try

            'Get the XMl details of the Footer
            stbData.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection))

            ' The print time is taken on each call, so every page's footer shows the moment that
            ' page was assembled.
            stbData.Replace("%PrintWhen%", typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime"))
            stbData.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))

            sFooter = stbData.ToString

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        ' On an exception the error is reported and an empty footer is returned.
        Return sFooter
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Used to generate the pick slip details.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim stbLine As New StringBuilder
        Dim sLines As String = ""
        Dim sBin As String = ""
        Dim iHeight As Integer
        Dim iSectionHeight1 As Integer
        Dim iSectionHeight2 As Integer
        Dim iSectionHeight4 As Integer
        Dim sBulkPickSlipLine As String = ""
        Dim iHStartHeight As Integer
        Dim iStartHeight As Integer
        Dim bFirstBinLine As Boolean = True
        Dim iLineStart As Integer

        Dim sCrossDockBulkPickSlipLine As String = ""

        Dim sItemNumbers As String = ""
        Dim wrappedText As String = ""
        Dim iTextLength As Integer = 0
        Dim dHeight As Double
        Dim iHeaderWordWrapWidth As Integer
        Dim dHHeight As SizeF = New SizeF()

        Try
            ' The printing system supplies a millimetre graphics surface that is passed to
            ' GetWrapText to measure the wrapped item-number text.
            Dim ps As New DevExpress.XtraPrinting.PrintingSystem()

            ' iHeight is the running y position on the page, starting just below the header.
            ' iAvailable is the height still free above the footer. iSectionHeight, returned to
            ' the caller, accumulates what this call adds.
            iHeight = _iCurrPageHeight

            'Get the XMl details of the Bin Line.
            sBin = GetReportXML("Bin Line", iSectionHeight1, typConnection)

            'Get the XML for the Bulk Pick Slip line.
            sBulkPickSlipLine = GetReportXML("Order Line", iSectionHeight2, typConnection)

            'Get the XML for the Consignment Item line.
            sCrossDockBulkPickSlipLine = GetReportXML("Consignment Line", iSectionHeight4, typConnection, iHeaderWordWrapWidth)

            ' The font used to measure the item-number text when wrapping it.
            Dim myFont = New Font("Arial", 10, FontStyle.Regular)
            Dim g As DevExpress.XtraPrinting.BrickGraphics = ps.Graph
            g.PageUnit = GraphicsUnit.Millimeter

            ' Resumes at the row the previous page stopped on. Because the field is the loop
            ' variable, an Exit For leaves it on the unfinished row, and a full run leaves it at
            ' Count, which ends paging.
            For _iBinLineCounter = _iBinLineCounter To _dtvBinDetails.Count - 1
                With _dtvBinDetails.Item(_iBinLineCounter)
                    'Print the ReceiverLine if the last line printed was of another Receiver or if one row was split to multiple pages.
                    If (_bUseReceiverSequence AndAlso _lLastReceiverID <> Val(.Item("DestinationID").ToString)) Or _bLineContinued = True Then
                        ' bFirstBinLine stays True until a line has been drawn on this page.
                        ' Setting it back before a receiver heading makes the bin line under the
                        ' heading skip its 5-unit gap, unless 5 units or fewer remain.
                        If bFirstBinLine = False And iAvailable > 5 Then
                            bFirstBinLine = True
                        End If

                        'Print the Receiver line
                        stbLine.Append(GetReceiverLine(iAvailable, iHeight, iHStartHeight, typConnection))

                        ' The returned heading height moves the y position down and reduces the
                        ' free space before any bin line is considered.
                        iHeight += iHStartHeight
                        iAvailable -= iHStartHeight
                        iSectionHeight += iHStartHeight

                        ' If GetReceiverLine found no room, paging stops with this row still
                        ' current and _lLastReceiverID unchanged, so the next page opens with the
                        ' same receiver heading.
                        If _bMoreToCome = True Then
                            'Need to start a new page so break out of the loop.
                            Exit For
                        Else
                            ' After a normal receiver change the bin key is cleared, so the first
                            ' row under the new receiver always opens a bin line. On a continued
                            ' row the key is kept.
                            If _bLineContinued = False Then
                                'Reset the Bin Details.
                                _lLastProdWHBatchBinID = 0
                                _lLastBinLocationID = 0
                                _lLastReceiverID = CType(Val(.Item("DestinationID").ToString), Long)
                            End If
                        End If
                    End If

                    'Print the BulkPick Slip Line if any of the Bin detail changes.
                    If _lLastProdWHBatchBinID <> Val(.Item("ProdWHBatchBinID").ToString) Or _lLastBinLocationID <> Val(.Item("BinLocationID").ToString) Or _bLineContinued = True Then

                        ' A bin line is started only when it, one order line and the 5-unit gap
                        ' all fit. Example: a bin line of 12 and an order line of 6 need 23 units;
                        ' with 20 left, the row moves to the next page.
                        If (iAvailable < iSectionHeight1 + iSectionHeight2 + 5) Then

                            _bMoreToCome = True

                            ' The key can match the last one printed only when the row arrived
                            ' already continued, so in that case the continued state carries over
                            ' to the next page. A new key leaves it False.
                            If _lLastProdWHBatchBinID = Val(.Item("ProdWHBatchBinID").ToString) And _lLastBinLocationID = Val(.Item("BinLocationID").ToString) Then
                                'The row was split. Will need to indicate that the product is printed on more than one record.
                                _bLineContinued = True
                            End If

                            Exit For
                        End If

                        ' Bin lines after the first one on a page get a 5-unit gap above them.
                        If bFirstBinLine = False Then
                            iHeight += 5
                            iSectionHeight += 5
                            iAvailable -= 5
                        End If

                        'Append the bins section.
                        iLineStart = stbLine.Length
                        ' iLineStart marks where this bin line begins, so the builder can be cut
                        ' back to it if its DG line does not fit.
                        stbLine.Append(sBin)

                        ' Replace works on the whole builder. It affects only this section because
                        ' earlier sections already had their %LineY1% replaced.
                        stbLine.Replace("%LineY1%", iHeight)
                        clsCommonFunctions.SetXMLPosition(stbLine, "LineYPlus", iHeight, typConnection)

                        stbLine.Replace("%BinLocationCode%", HttpUtility.HtmlEncode(.Item("BinCode").ToString))
                        stbLine.Replace("%Product%", HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                        stbLine.Replace("%Description%", HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                        stbLine.Replace("%Batch%", HttpUtility.HtmlEncode(.Item("SerialBatch").ToString))
                        stbLine.Replace("%ProductUOM%", HttpUtility.HtmlEncode(.Item("ProductUOM").ToString))
                        ' Null use-by and manufacture dates print as blanks instead of formatted
                        ' values.
                        If IsDBNull(.Item("UseByDate")) Then
                            stbLine.Replace("%UseBy%", "")
                        Else
                            stbLine.Replace("%UseBy%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(.Item("UseByDate"), "DATE_Short")))
                        End If
                        If IsDBNull(.Item("MfgDate")) Then
                            stbLine.Replace("%MfgDate%", "")
                        Else
                            stbLine.Replace("%MfgDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(.Item("MfgDate"), "DATE_Short")))
                        End If
                        stbLine.Replace("%Grade%", HttpUtility.HtmlEncode(.Item("GradeCode").ToString))
                        ' A continued bin line shows the translated continued text in place of a
                        ' quantity, because the total was printed on the earlier page.
                        If _bLineContinued = True Then
                            stbLine.Replace("%TotalQty%", HttpUtility.HtmlEncode(_sContinued))
                        Else
                            ' The total is the sum of QtyShipped over all rows that share this bin
                            ' key (and this receiver, when sequencing by receiver), so one bin
                            ' line carries the quantity for all the order lines listed under it.
                            stbLine.Replace("%TotalQty%", typConnection.mlpProcessor.FormatNumber(GetTotalQty(Val(.Item("ProdWHBatchBinID").ToString), Val(.Item("BinLocationID").ToString), typConnection), "Decimal"))
                        End If

                        iAvailable -= iSectionHeight1
                        iHeight += iSectionHeight1
                        iSectionHeight += iSectionHeight1

                        ' The DG line is printed only under the first bin line for a key, not
                        ' under a continued repeat.
                        If _bLineContinued = False Then
                            'Print the DG details in one line
                            iStartHeight = 0
                            ' iStartHeight is zeroed first because GetLineDGDetail adds its height
                            ' to it only when it produces a line.
                            stbLine.Append(GetLineDGDetail(iAvailable, iHeight, iStartHeight, typConnection))

                            If _bMoreToCome = True Then
                                'No space for the DG line; the bin line starts the next page instead.
                                stbLine.Length = iLineStart
                                Exit For
                            End If

                            iSectionHeight += iStartHeight
                            iHeight += iStartHeight
                            iAvailable -= iStartHeight
                        End If

                        ' Once the bin line is down, the continuation is complete, and later
                        ' receiver and bin checks treat rows normally.
                        _bLineContinued = False

                    End If

                    'Check if the next section of the order line will be able to fit
                    If iAvailable < iSectionHeight2 Then
                        ' An order line that does not fit leaves the bin line on this page and
                        ' marks the row continued, so the next page repeats the receiver and bin
                        ' lines above it.
                        _bMoreToCome = True
                        _bLineContinued = True
                        Exit For
                    End If

                    ' iLineStart now marks the order line, so a cross-dock line that cannot fit
                    ' can be removed again.
                    iLineStart = stbLine.Length
                    ' Rows from the cross-dock union carry CrossDockFlag 1 and use the Consignment
                    ' Line template. Order rows carry 0 and use the Order Line template.
                    If .Item("CrossDockFlag") = DBConnector.YesNoType.Yes Then
                        stbLine.Append(sCrossDockBulkPickSlipLine)
                    Else
                        stbLine.Append(sBulkPickSlipLine)
                    End If

                    'Print other customer order details
                    clsCommonFunctions.SetXMLPosition(stbLine, "LineYPlus", iHeight, typConnection)
                    stbLine.Replace("%LineY1%", iHeight)
                    stbLine.Replace("%OrderNo%", HttpUtility.HtmlEncode(.Item("OrderNo").ToString))
                    stbLine.Replace("%LineNo%", HttpUtility.HtmlEncode(.Item("LineNumber").ToString))
                    ' Quantities go through the shared number formatter as plain values and are
                    ' not HTML-encoded.
                    stbLine.Replace("%QtyShipped%", typConnection.mlpProcessor.FormatNumber(Val(.Item("QtyShipped").ToString), "Decimal"))
                    stbLine.Replace("%DelArea%", HttpUtility.HtmlEncode(.Item("DelArea").ToString))
                    stbLine.Replace("%ProductUOM%", HttpUtility.HtmlEncode(.Item("ProductUOM").ToString))
                    If IsDBNull(.Item("DeliveryDate")) Then
                        stbLine.Replace("%DelDate%", "")
                    Else
                        stbLine.Replace("%DelDate%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(.Item("DeliveryDate"), "DATE_Short")))
                    End If

                    ' The bin key is recorded after the order line, so the next row adds no bin
                    ' line when it shares this key.
                    _lLastProdWHBatchBinID = CLng(Val(.Item("ProdWHBatchBinID").ToString))
                    _lLastBinLocationID = CLng(Val(.Item("BinLocationID").ToString))

                    If .Item("CrossDockFlag") = DBConnector.YesNoType.Yes Then
                        'For Cross docking we also need to print the item numbers in another column. 
                        'The size and number of lines will vary depending on the number of item numbers to be printed. 
                        'We will need to determine the number of lines to wrap the item numbers.

                        dHeight = 0
                        ' The height starts at the Consignment Line height (5 when that is zero)
                        ' and grows by 3 on each pass, until the iTextLength written back by
                        ' GetWrapText reaches the text length or is zero. Example: starting at 6,
                        ' the tries are 6, 9, 12 and so on.
                        iTextLength = 0
                        sItemNumbers = CType(.Item("ItemNumbers").ToString, String)

                        Do While iTextLength < sItemNumbers.Length And _bMoreToCome = False
                            If dHeight = 0 Then
                                dHeight = iSectionHeight4

                                'We always need to have at least one row for cross dock item lines.
                                If dHeight = 0 Then
                                    dHeight = 5
                                End If
                            Else
                                dHeight += 3
                            End If

                            ' GetWrapText receives the item list, the Consignment Line word-wrap
                            ' width, the height being tried, the graphics and the font. It writes
                            ' back iTextLength, which drives the loop.
                            wrappedText = Print_Preview.PrintPreview_CommonFunction.GetWrapText(dHHeight, sItemNumbers, iHeaderWordWrapWidth, dHeight, g, myFont, iTextLength)

                            If iTextLength = 0 Then
                                'We already have the minimum number of lines needed..
                                Exit Do
                            ElseIf iTextLength < sItemNumbers.Length Then
                                ' Before growing again, the line must still leave room for another
                                ' Consignment Line height. If it does not, the partial line is
                                ' removed and the whole row moves to the next page as continued.
                                If iAvailable - dHeight < iSectionHeight4 Then

                                    'There is no space for more item numbers. We need to go to the next page.
                                    _bMoreToCome = True
                                    _bLineContinued = True
                                    stbLine.Length = iLineStart

                                    'No space for this line on the current page. We need to start a new page.
                                    Exit For
                                End If
                            End If
                        Loop

                        ' An empty item list never enters the loop, so the line falls back to the
                        ' plain Consignment Line height.
                        If dHeight = 0 Then
                            dHeight = iSectionHeight4
                        End If
                        ' %LineHeight% receives the final height, so the template's item-number
                        ' area matches the space reserved here.
                        stbLine.Replace("%LineHeight%", dHeight)
                        stbLine.Replace("%ItemNumbers%", HttpUtility.HtmlEncode(CType(.Item("ItemNumbers").ToString, String)))

                        ' Heights are kept as integers, so a fractional dHeight is rounded by CInt
                        ' when it is added.
                        iAvailable = CInt(iAvailable - dHeight)
                        iHeight = CInt(iHeight + dHeight)
                        iSectionHeight = CInt(iSectionHeight + dHeight)
                    Else
                        ' Ordinary order lines always take the fixed Order Line height.
                        iSectionHeight += iSectionHeight2
                        iHeight += iSectionHeight2
                        iAvailable -= iSectionHeight2
                    End If

                    ' After any order line, the next bin line on this page gets its spacing gap.
                    bFirstBinLine = False

                End With
            Next

            myFont.Dispose()
            ps.Dispose()

            sLines = stbLine.ToString
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        ' On an exception the error is reported and an empty string is returned, which puts no
        ' lines on the page.
        Return sLines
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Used to generate the Receiver Line details.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function GetReceiverLine(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim stbData As New StringBuilder
        Dim sData As String = ""
        Dim iLineHeight As Integer

        Try
            ' The receiver name is read from the current row through _iBinLineCounter, so this
            ' must be called while GetLines is on that row.
            sData = GetReportXML("ReceiverLine", iLineHeight, typConnection)

            ' Needs the line height plus 5 units; otherwise nothing is returned and the row is
            ' left for the next page.
            If iAvailable < iLineHeight + 5 Then
                _bMoreToCome = True
                Exit Try
            End If

            ' Only the template's height is reported back. The extra 5 units checked above are not
            ' added.
            iSectionHeight = iLineHeight

            stbData.Append(sData)

            stbData.Replace("%ReceiverName%", HttpUtility.HtmlEncode(_dtvBinDetails.Item(_iBinLineCounter).Item("ReceiverName").ToString))

            If _bLineContinued = True Then
                'The row was split. Will need to indicate that the product is printed on more than one record.
                stbData.Replace("%Continued%", HttpUtility.HtmlEncode(_sContinued))
            Else
                ' A heading for a new receiver carries no continued marker.
                stbData.Replace("%Continued%", "")
            End If

            ' The heading is placed only through SetXMLPosition; this template gets no %LineY1%
            ' value.
            clsCommonFunctions.SetXMLPosition(stbData, "LineYPlus", iHeight, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return stbData.ToString
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Used to generate the Detail Line.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function GetLineDGDetail(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim stbData As New StringBuilder
        Dim sData As String = ""
        Dim sLine As String = ""
        Dim iSectionHeight1 As Integer
        Dim dTotalQty As Decimal

        Try

            'Get the DG details XML.
            sData = GetReportXML("Line DG Detail", iSectionHeight1, typConnection)

            'Get the DG details Data view.
            _dtvDGData.RowFilter = "ProductID=" & _dtvBinDetails.Item(_iBinLineCounter).Item("ProductID")

            ' The space check comes after the DG lookup, so only a product with DG data can
            ' end the page when less than a DG line's height remains.
            If _dtvDGData.Count = 0 Then
                ' Products missing from the DG view return nothing and take no height. The view
                ' holds only products with a DG class above zero.
                Return ""
            ElseIf iAvailable < iSectionHeight1 Then
                _bMoreToCome = True
                Return ""
            Else
                ' Only the first DG row for the product is used. The view has one row per product
                ' and order-line UOM.
                With _dtvDGData.Item(0)
                    stbData.Append(sData)

                    ' The DG line is drawn at the y position the caller passes, which is directly
                    ' below the bin line.
                    stbData.Replace("%LineY1%", iHeight)
                    stbData.Replace("%Class%", HttpUtility.HtmlEncode(.Item("DGClassCode").ToString))
                    stbData.Replace("%UNNum%", HttpUtility.HtmlEncode(.Item("DGUNIDNumber").ToString))
                    stbData.Replace("%PckGrp%", HttpUtility.HtmlEncode(.Item("DGPackGroupCode").ToString))

                    'Need to work out the Total Kg
                    dTotalQty = GetTotalQty(Val(_dtvBinDetails.Item(_iBinLineCounter).Item("ProdWHBatchBinID").ToString), Val(_dtvBinDetails.Item(_iBinLineCounter).Item("BinLocationID").ToString), typConnection)

                    'Convert the qty in the line UOM into the products stock on hand conversion quantity 
                    'and multiply it by the weight per stock on hand unit of measure.
                    dTotalQty = clsUnitOfMeasure.GetStockOnHandUOMQty(.Item("ProductUOMID"), dTotalQty, typConnection) * clsUnitOfMeasure.GetStockOnHandWeight(.Item("ProductID"), typConnection)

                    ' Example: if the conversion turns a total of 10 into 120 stock units and each
                    ' weighs 0.5, the line shows 60.
                    stbData.Replace("%TotWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dTotalQty, "Decimal")))

                    ' The height goes back to GetLines through iSectionHeight. iHeight and
                    ' iAvailable are passed by value, so the updates here stay local.
                    iSectionHeight += iSectionHeight1
                    iHeight += iSectionHeight1
                    iAvailable -= iSectionHeight1

                End With
            End If

            sLine = stbData.ToString
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        ' An exception is reported, and the empty line string is returned.
        Return sLine
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the total qty for the specific bin detail.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function GetTotalQty(ByVal lProdWHBatchBinID As Long, ByVal lBinLocationID As Long, ByVal typConnection As clsConnectionVars) As Decimal
        Try

            ' A separate view over the same table leaves the filter and position of _dtvBinDetails
            ' untouched while GetLines walks it.
            Dim dvTmp As New DataView(_dtvBinDetails.Table)
            Dim iRow As Integer
            Dim sFilter As String = ""

            sFilter = "ProdWHBatchBinID = " & lProdWHBatchBinID & " AND BinLocationID = " & lBinLocationID
            If _bUseReceiverSequence = True Then
                ' In receiver mode, the destination of the current row is also part of the filter,
                ' so each receiver's bin line shows only that receiver's quantity. Example: bin
                ' rows of 4 and 6 for two receivers show 4 and 6, not 10.
                sFilter &= " AND DestinationID = " & _dtvBinDetails.Item(_iBinLineCounter).Item("DestinationID")
            End If

            dvTmp.RowFilter = sFilter

            For iRow = 0 To dvTmp.Count - 1
                ' The function result accumulates here and is 0 when no row matches or an
                ' exception occurs.
                GetTotalQty += dvTmp.Item(iRow).Item("QtyShipped")
            Next iRow
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populating the Bin Detail.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function GetBinDetails(ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim iRow As Integer

            ' The order query and the cross-dock query are wrapped as one derived table, so a
            ' single ORDER BY can sort both parts by their shared column names.
            sSQL = "     SELECT * FROM "
            sSQL &= " ( SELECT "
            sSQL &= "     [CustomerOrderBatchDetail].[ID] "
            sSQL &= "     , CustomerOrderLine.[LineNumber] "
            sSQL &= "     , CustomerOrderLine.[ProductID] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProductDesc")
            sSQL &= "     , CustomerOrderBatchDetail.[SerialBatchID] "
            sSQL &= "     , CustomerOrderBatchDetail.[SerialBatch] "
            sSQL &= "     , CustomerOrderBatchDetail.[QtyOrdered]  "
            sSQL &= "     , CustomerOrderBatchDetail.[QtyShipped] "
            sSQL &= "     , CustomerOrderBatchDetail.[UseByDate] "
            sSQL &= "     , CustomerOrderBatchDetail.[GradeID] "
            sSQL &= "     , CustomerOrderBatchDetail.[MfgDate] "
            sSQL &= "     , CustomerOrderBatchDetail.[CustomerOrderLineID]   "
            sSQL &= "     , CustomerOrderBatchDetail.[CustomerOrderID]  "
            sSQL &= "     , CustomerOrderBatchDetail.[ProdWHBatchBinID] "
            sSQL &= "     , WMS_ProdWHBatchBin.[BinLocationID] "
            sSQL &= "     , CustomerOrderBatchDetail.[SOHQtyShipped] "
            ' The order number shown is the order number and the back-order number joined by a
            ' hyphen.
            sSQL &= "     , CustomerOrder.OrderNo + '-' + CustomerOrder.BackOrderNo AS OrderNo "
            sSQL &= "     , [PickUpDeliveryArea].[Code] AS DelArea "
            sSQL &= "     , [CustomerOrder].[DeliveryDate] "
            sSQL &= "     , [CustomerOrder].[DestinationID] "
            sSQL &= "     , [Receiver].[Name] AS ReceiverName "
            ' A receiver without a drop sequence sorts as 0.
            sSQL &= "     , ISNULL([Receiver].[DropSequence], 0) AS DropSequence "

            ' With a manifest, each receiver gets the lowest OrderPosition among the manifest
            ' lines whose consignment goes to that receiver, or 0 when there are none. Without a
            ' manifest, every row gets 0.
            If _typBulkSlip.ManifestID > 0 Then
                sSQL &= ", ISNULL((SELECT TOP 1 OrderPosition FROM TMS_ManifestLine "
                sSQL &= "      INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID "
                sSQL &= "      WHERE ManifestID = " & _typBulkSlip.ManifestID & " AND TMS_Consignment.ReceiverID = CustomerOrder.DestinationID ORDER BY OrderPosition), 0) AS OrderPosition"
            Else
                sSQL &= "     , 0 AS OrderPosition "
            End If
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "GradeCode")
            ' Rows whose bin location ID is -99 get the literal bin code ????? and pick sequence
            ' -1, which sorts them ahead of bins with a sequence of zero or more.
            sSQL &= ", CASE WHEN WMS_ProdWHBatchBin.BinLocationID = -99 THEN " & vbNewLine
            sSQL &= "     '?????'" & vbNewLine
            sSQL &= "  ELSE " & vbNewLine
            sSQL &= clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "")
            sSQL &= "  END AS BinCode "
            sSQL &= ", CASE WHEN WMS_ProdWHBatchBin.BinLocationID = -99 THEN "
            sSQL &= "     -1 " & vbNewLine
            sSQL &= "  ELSE " & vbNewLine
            sSQL &= "     [WMS_BinLocation].PickSequenceNo " & vbNewLine
            sSQL &= "  END AS PickSequenceNo " & vbNewLine
            ' Order rows are marked as not cross-dock and carry no item numbers, matching the
            ' columns of the cross-dock part.
            sSQL &= ", 0 AS CrossDockFlag " & vbNewLine
            sSQL &= ", '' AS ItemNumbers " & vbNewLine
            sSQL &= ", P_ProductUOM.Code AS ProductUOM " & vbNewLine
            sSQL &= " FROM CustomerOrderBatchDetail "
            sSQL &= " LEFT JOIN [CustomerOrderLine] ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID "
            sSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID "
            sSQL &= " LEFT JOIN Param AS [GradeParam] ON [GradeParam].[ID] = [CustomerOrderBatchDetail].[GradeID] "
            sSQL &= " LEFT JOIN Param_ML AS [GradeParam_ML] ON [GradeParam_ML].[ParamID] = [GradeParam].[ID] "
            ' Grade, delivery area and product text are joined in the current system language.
            sSQL &= " AND [GradeParam_ML].[LanguageID] = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID
            sSQL &= " LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID "
            sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID "
            sSQL &= " LEFT JOIN WMS_BinLocation_ML ON WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            sSQL &= " LEFT JOIN PickUpDeliveryArea ON PickUpDeliveryArea.ID = CustomerOrder.DestinationAreaID "
            sSQL &= " LEFT JOIN PickUpDeliveryArea_ML ON (PickUpDeliveryArea_ML.PickUpDeliveryAreaID = PickUpDeliveryArea.ID AND PickUpDeliveryArea_ML.LanguageID = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID & ") "
            sSQL &= " LEFT JOIN Product ON Product.ID = CustomerOrderLine.ProductID "
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID & ") "
            sSQL &= " LEFT JOIN SenderReceiver AS Receiver ON Receiver.ID = CustomerOrder.DestinationID "
            sSQL &= " LEFT JOIN ProdAltUOM ON ProdAltUOM.ID = CustomerOrderLine.ProductUOMID "
            sSQL &= " LEFT JOIN Param P_ProductUOM ON P_ProductUOM.ID = ProdAltUOM.UOMID "
            ' The selected orders are written into the query as a comma-separated ID list. Batch
            ' details with a zero shipped quantity are left out.
            sSQL &= " WHERE CustomerOrderBatchDetail.CustomerOrderID IN ("
            For iRow = 0 To _lstCustomerOrderIDs.Count - 1
                If iRow > 0 Then
                    sSQL &= ", "
                End If
                sSQL &= _lstCustomerOrderIDs.Item(iRow)
            Next
            sSQL &= " ) "
            sSQL &= " AND CustomerOrderBatchDetail.QtyShipped <> 0 "

            ' Cross-dock consignment rows are added only when the slip has a manifest and the
            ' INCLUDE_CROSSDOCK_CONS default is Yes.
            If _typBulkSlip.ManifestID > 0 And _typDefault.GetValue_DefaultValue("INCLUDE_CROSSDOCK_CONS") = clsYesNoVar.Yes(typConnection) Then
                sSQL &= GetSQL_CrossDockBinDetails(typConnection)
            End If
            
            sSQL &= " ) AS BinDetails "

            ' The ordering produces the grouping GetLines relies on. In receiver mode the rows of
            ' one receiver are adjacent, and within a receiver the pick sequence, bin, product,
            ' batch and grade keep rows of the same bin together under one bin line.
            ' PrintAscendingFlag reverses only the manifest position and drop sequence.
            If _bUseReceiverSequence = True Then
                If _typBulkSlip.PrintAscendingFlag = DBConnector.YesNoType.Yes Then
                    sSQL &= " ORDER BY OrderPosition, DropSequence, PickSequenceNo, BinCode, ProductCode, SerialBatch, GradeCode, LineNumber"
                Else
                    sSQL &= " ORDER BY OrderPosition DESC, DropSequence DESC, PickSequenceNo, BinCode, ProductCode, SerialBatch, GradeCode, LineNumber"
                End If
            Else
                sSQL &= " ORDER BY PickSequenceNo, BinCode, ProductCode, SerialBatch, GradeCode, LineNumber"
            End If

            'This is the DataView that is used to populate the lines with Bin details. 
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result is not treated as an error: it still builds an empty view and
            ' returns True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

            ' The view keeps the query's order and is walked by index in GetLines.
            _dtvBinDetails = New DataView(dsData.Tables(0))

            Return True
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a UNION ALL branch that adds the manifest's cross-dock consignments as pseudo bin
    ''' rows. These are consignments picked up at a depot other than the manifest's from depot. Its
    ''' columns must stay in the same count and order as the order-line SELECT in GetBinDetails.
    ''' </summary>
    Private Function GetSQL_CrossDockBinDetails(ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= vbNewLine & " UNION ALL " & vbNewLine
            sSQL &= "  SELECT "
            sSQL &= "     TMS_Consignment.[ID] "
            sSQL &= "     , 0 AS [LineNumber] "
            sSQL &= "     , TMS_ConsignmentLine.[ProductID] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProductDesc")
            sSQL &= "     , 0 AS [SerialBatchID] "
            sSQL &= "     , '' AS [SerialBatch] "
            ' Quantities are the count of manifest item lines per consignment and product, so each
            ' manifested item counts as one.
            sSQL &= "     , COUNT(TMS_ManifestLine.CNItemLineID) AS [QtyOrdered]  "
            sSQL &= "     , COUNT(TMS_ManifestLine.CNItemLineID) AS [QtyShipped] "
            sSQL &= "     , NULL AS [UseByDate] "
            sSQL &= "     , 0 AS [GradeID] "
            sSQL &= "     , NULL AS [MfgDate] "
            sSQL &= "     , 0 AS [CustomerOrderLineID]   "
            sSQL &= "     , 0 AS [CustomerOrderID]  "
            ' With no real bin, the bin key is built from the pickup depot: ProdWHBatchBinID is
            ' the negated sum of the depot and product IDs, and BinLocationID is the depot ID.
            ' Example: depot 7 and product 120 give -127.
            sSQL &= "     , (TMS_Consignment.PickupDepotID + TMS_ConsignmentLine.ProductID) * -1 AS [ProdWHBatchBinID] "
            sSQL &= "     , TMS_Depot.ID AS [BinLocationID] "
            sSQL &= "     , COUNT(TMS_ManifestLine.CNItemLineID) AS [SOHQtyShipped] "
            sSQL &= "     , TMS_Consignment.Consignment_Number AS OrderNo "
            sSQL &= "     , '' AS DelArea "
            sSQL &= "     , [TMS_Consignment].[PickupDate] AS [DeliveryDate] "
            sSQL &= "     , [TMS_Consignment].[ReceiverID] AS [DestinationID] "
            sSQL &= "     , [TMS_Consignment].ReceiverName "
            sSQL &= "     , ISNULL([Receiver].[DropSequence], 0) AS DropSequence "
            sSQL &= "     , ISNULL((SELECT TOP 1 OrderPosition FROM TMS_ManifestLine AS InnerManifestLine "
            sSQL &= "      INNER JOIN TMS_Consignment AS InnerCons ON InnerCons.ID = InnerManifestLine.ConsignmentID "
            sSQL &= "      WHERE ManifestID = " & _typBulkSlip.ManifestID & " AND InnerCons.ReceiverID = TMS_Consignment.ReceiverID ORDER BY OrderPosition), 0) AS OrderPosition"
            sSQL &= "     , '' AS GradeCode "
            ' Each depot appears as the bin code XD- plus its code. Pick sequence 999 places these
            ' rows after bins with lower sequence numbers under the same receiver ordering.
            sSQL &= "     , 'XD-' + TMS_Depot.Code AS BinCode "
            sSQL &= "     , 999 AS PickSequenceNo " & vbNewLine
            sSQL &= "     , 1 AS CrossDockFlag " & vbNewLine
            ' Builds the item list with FOR XML PATH: each item number, in ascending order, is
            ' prefixed with a comma and two spaces, then STUFF removes the first character.
            ' Example: items 3 and 8 give ",  3,  8" and then "  3,  8".
            sSQL &= "     , STUFF(ISNULL((SELECT ',  ' + CAST([InnerItemLine].ItemNo AS Varchar(10)) FROM TMS_ManifestLine AS InnerManifestLine" & vbNewLine
            sSQL &= "      INNER JOIN TMS_CNItemLine AS InnerItemLine ON InnerItemLine.ID = InnerManifestLine.CNItemLineID " & vbNewLine
            sSQL &= "      INNER JOIN TMS_ConsignmentLine AS InnerConsLine ON InnerConsLine.ID = InnerItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= "      WHERE InnerManifestLine.ManifestID = TMS_Manifest.ID " & vbNewLine
            sSQL &= "      AND InnerConsLine.ConsignmentID = TMS_Consignment.ID " & vbNewLine
            sSQL &= "      AND InnerConsLine.ProductID = TMS_ConsignmentLine.ProductID " & vbNewLine
            sSQL &= "      ORDER BY InnerItemLine.ItemNo "
            sSQL &= "      FOR XML PATH('')),' '),1,1,'') AS ItemNumbers" & vbNewLine
            sSQL &= "     , '' AS ProductUOM " & vbNewLine
            sSQL &= "  FROM TMS_ManifestLine" & vbNewLine
            sSQL &= " INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID " & vbNewLine
            sSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID " & vbNewLine
            sSQL &= " INNER JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID " & vbNewLine
            sSQL &= " INNER JOIN Product ON Product.ID = TMS_ConsignmentLine.ProductID " & vbNewLine
            sSQL &= " LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID
            sSQL &= " LEFT JOIN TMS_Depot ON TMS_Depot.ID = TMS_Consignment.PickupDepotID " & vbNewLine
            sSQL &= " LEFT JOIN SenderReceiver AS Receiver ON Receiver.ID = TMS_Consignment.ReceiverID " & vbNewLine
            ' Only lines of this slip's manifest are considered.
            sSQL &= " WHERE TMS_ManifestLine.ManifestID = " & _typBulkSlip.ManifestID
            sSQL &= " AND TMS_Consignment.PickupDepotID <> TMS_Manifest.FromDepotID " & vbNewLine
            ' Grouping by consignment, product and depot gives one row per product of each
            ' consignment. Every column that is not aggregated is listed so the SELECT is valid.
            sSQL &= " GROUP BY TMS_Consignment.Consignment_Number, TMS_Consignment.ID, TMS_Consignment.PickupDate, TMS_Consignment.PickupDepotID "
            sSQL &= " , Product.Code, Product.LongDescription, TMS_Manifest.ID, TMS_ConsignmentLine.ProductID " & vbNewLine
            sSQL &= ", Product_ML.ID, Product_ML.Code, Product_ML.LongDescription, TMS_Depot.ID, TMS_Depot.Code"
            sSQL &= ", TMS_Consignment.ReceiverID, TMS_Consignment.ReceiverName , Receiver.DropSequence " & vbNewLine
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populating the DG Details Dataview
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub GetDGDetails(ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            Dim iCounter As Integer

            ' Builds one row per product and order-line UOM across all the selected orders,
            ' limited to products with a DG class above zero. GetLineDGDetail filters it by
            ' ProductID.
            sSQL = "  SELECT "
            sSQL &= "  DGClassID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGClass", "P_DGClass_ML", "DGClassCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGClass", "P_DGClass_ML", "DGClassDesc")

            sSQL &= ", DGSubClassID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGSubClass", "P_DGSubClass_ML", "DGSubClassDesc")

            sSQL &= ", DGPackGroupID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackGroup", "P_DGPackGroup_ML", "DGPackGroupDesc")

            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DGShippingDesc", "Product", "Product_ML", "DGShippingDesc")

            sSQL &= ", DGUNIDNumber "
            sSQL &= ", DGEPGNumber "

            sSQL &= ", DGUOM.ID AS DGPackTypeUOMID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackTypeUOM", "P_DGPackTypeUOM_ML", "DGPackTypeUOMDesc")

            sSQL &= ", Product.ID as ProductID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ProductDesc")

            sSQL &= ", ProdAltUOM.Weight AS NetWeight "
            sSQL &= ", CustomerOrderProducts.QtyShipped "
            ' SOHQuantity converts the shipped quantity by the line UOM's ConversionQty.
            ' TotalWeight multiplies that by the weight of the product's stock-on-hand UOM.
            ' Example: 5 shipped at a conversion of 12 with a weight of 0.25 gives 60 and 15.
            sSQL &= ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped AS SOHQuantity "
            sSQL &= ", CustomerOrderProducts.ProductUOMID "
            sSQL &= ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * "
            sSQL &= "  ProdAltUOM.Weight as TotalWeight "

            sSQL &= "  FROM  "
            ' The inner query sums quantities per product and UOM over the selected orders' lines.
            sSQL &= "  ( SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID "
            sSQL &= "  , SUM(QTYShipped) AS QTYShipped , CustomerOrderLine.ProductUOMID"
            sSQL &= "  FROM CustomerOrderLine WHERE CustomerOrderID IN ("
            For iCounter = 0 To _lstCustomerOrderIDs.Count - 1
                If iCounter > 0 Then
                    sSQL &= ", "
                End If
                sSQL &= _lstCustomerOrderIDs.Item(iCounter)
            Next
            sSQL &= " ) "
            sSQL &= "    GROUP BY ProductID, CustomerOrderLine.ProductUOMID) AS CustomerOrderProducts "
            sSQL &= "  INNER JOIN Product ON Product.ID = CustomerOrderProducts.ProductID "
            sSQL &= "  LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID
            sSQL &= "  LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
            sSQL &= "  LEFT JOIN Param_ML AS P_DGClass_ML ON P_DGClass_ML.ParamID = "
            sSQL &= "  P_DGClass.ID AND P_DGClass_ML.LanguageID = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID
            sSQL &= "  LEFT JOIN Param AS P_DGSubClass ON P_DGSubClass.ID = Product.DGSubClassID "
            sSQL &= "  LEFT JOIN Param_ML AS P_DGSubClass_ML ON P_DGSubClass_ML.ParamID = "
            sSQL &= "  P_DGSubClass.ID AND P_DGSubClass_ML.LanguageID = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID
            sSQL &= "  LEFT JOIN Param AS P_DGPackGroup ON P_DGPackGroup.ID = Product.DGPackGroupID "
            sSQL &= "  LEFT JOIN Param_ML AS P_DGPackGroup_ML ON P_DGPackGroup_ML.ParamID = "
            sSQL &= "  P_DGPackGroup.ID AND P_DGPackGroup_ML.LanguageID = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID
            sSQL &= "  LEFT JOIN Param AS P_DGPackTypeUOM ON P_DGPackTypeUOM.ID = Product.DGPackTypeUOMID "
            sSQL &= "  LEFT JOIN Param_ML AS P_DGPackTypeUOM_ML ON P_DGPackTypeUOM_ML.ParamID = "
            sSQL &= "  P_DGPackTypeUOM.ID AND P_DGPackTypeUOM_ML.LanguageID = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID
            sSQL &= "  LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
            sSQL &= "  AND ProdAltUOM.UOMID = Product.SOH_UOMID "
            sSQL &= "  LEFT JOIN ProdAltUOM AS DGUOM ON DGUOM.ProductID = Product.ID "
            sSQL &= "  AND DGUOM.UOMID = Product.DGPackTypeUOMID "
            sSQL &= "  LEFT JOIN ProdAltUOM AS LineUOM ON LineUOM.ID = CustomerOrderProducts.ProductUOMID "
            sSQL &= "  WHERE Product.DGClassID > 0 "
            _dtvDGData = typConnection.dbcConnector.GetDataView(sSQL)

            ' A view without a table means the query failed. The error is reported and the view is
            ' kept as returned.
            If _dtvDGData.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the XML layout and sizes of a section of the print-out.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As clsConnectionVars, Optional ByRef iWordWrapWidth As Integer = -1) As String

        Dim sData As String = ""
        Dim mlpCurrParam As ManageParameters.cls_Param

        Try
            'Get the XML Information for the specific report format chosen
            mlpCurrParam = CType(_hstPickSlipFormats.Item(sReportName), ManageParameters.cls_Param)

            ' A section missing from the format table returns an empty template and leaves the
            ' caller's height and width arguments as they were.
            If mlpCurrParam Is Nothing Then
                Return ""
            End If

            'Formats are stored in the Parameters table using the following layout:
            'In the order of the Parameter
            'Code = Section/Line name, only comes into play where the code is referred to. eg. documentheader, dgheader, productheader, statementbody, footer.
            'Text1 is used to store the Font size that will be used when the report is printed.
            'Text2 is used to hold the total width used to word-wrap any text fields.
            'Text3 is depreciated as we no longer use the old printing techniques.
            'Text4 is used to hold the XML data for the section.
            'Num1 is used to store the height of the specific section.
            'Num2 is used to store the width that will be used to word-wrap any fields in the line. This value MUST BE THE SAME FOR THIS VALUE
            'IN EVERY SECTION!

            sData = mlpCurrParam.TextField4
            ' Num1 supplies the section height used in all paging arithmetic in GetLines and
            ' PrintDocument. Num2, the word-wrap width, matters only to callers that pass
            ' iWordWrapWidth.
            iSectionHeight = mlpCurrParam.NumField1
            iWordWrapWidth = mlpCurrParam.NumField2

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sData
    End Function

    ''' <summary>
    ''' Returns the registration numbers of the fleets on a manifest. The fleet IDs are joined into
    ''' an ID list for a second lookup. An empty list comes back when the manifest has no fleets or
    ''' a lookup fails.
    ''' </summary>
    Private Function GetManifestFleetRegistrationNumbers(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As List(Of String)
        GetManifestFleetRegistrationNumbers = New List(Of String)
        Try
            Dim lstFleets As List(Of cls_TMS_ManifestFleet) = clsTMS_ManifestFleet.GetManifestFleets(lManifestID, typConnection)
            Dim sFleetIDs As String = String.Join(", ", lstFleets.Select(Function(x) x.FleetID))
            ' No fleets means no ID list, so the IN query is skipped and the empty list from the
            ' start is returned.
            If sFleetIDs.Length > 0 Then
                Dim lstFleets2 As List(Of cls_Fleet) = clsFleet.GetFleetList("WHERE ID IN (" & sFleetIDs & ")", typConnection)
                GetManifestFleetRegistrationNumbers = lstFleets2.Select(Function(x) x.RegistrationNo).ToList
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
