' Builds and prints a transport manifest. The constructor loads the manifest's print-query rows
' into a DataView, merges item-level rows into one row per consignment line, and caches the print
' templates in a shared Hashtable. Each page is then built from XML templates whose %Tag%
' placeholders are replaced with row data. A shared vertical position (_dCurrPageHeight) and row
' cursor (_iLineCounter) let a page loop in PrintDocument split rows across pages and optionally
' append dangerous goods declaration pages. Shared members read the manifest defaults and drive
' the print-options dialog, which decides what is printed and to which printer. The constructor
' must run before PrintDocument or PrintDangerousGoodsDeclaration, because both depend on the
' view, the format cache and the manifest ID it sets.
Option Explicit On
Option Infer Off
Imports System.Web
Imports CMS
Imports ICS_Enums
Imports ICS_Security

Public Class clsPrintManifest

#Region " Private constants "
    ' cann't print past this point on a A4 peg
    Private Const dPageHeight As Double = 210 ' 205 for horizontal printing
    ''' <summary>
    ''' Bottom limit for dangerous goods declaration pages. AppendDGDocument subtracts only the
    ''' weight-summary height from it to get the space it passes to GetDGManifestLines.
    ''' </summary>
    Private Const dDGPageHeight As Double = 160
#End Region ' Private constants

#Region " Private arrays "
    ''' <summary>
    ''' Every header, line and footer builder reads rows from this view. The constructor fills it
    ''' from the prnManifestPrintQuery statement. InitDGDocument later replaces it with the
    ''' dangerous goods query rows, so after a DG append the view no longer holds the manifest
    ''' lines.
    ''' </summary>
    Private _dtvView As DataView

    ' holds the report in an string array - format is one string array element = one page
    Private _stbCurrentPage As New System.Text.StringBuilder

    ''' <summary>
    ''' One finished page per element. PrintDocument and PrintDangerousGoodsDeclaration reset it to
    ''' an empty array with ReDim (-1), and each page loop grows it by exactly one slot with ReDim
    ''' Preserve before storing a page. %PageNo% and %NumPages% are replaced only after all pages
    ''' are stored, because the total must be known first.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Only tells the manifest page loop whether a page is already in progress. At zero, the first
    ''' pass has nothing to store, so the previous-page store is skipped.
    ''' </summary>
    Private _iManPageNumber As Integer
    ''' <summary>
    ''' Plays the same role as _iManPageNumber for the dangerous goods pages. AppendDGDocument
    ''' resets it to zero at the start.
    ''' </summary>
    Private _iDGPageNumber As Integer
    ''' <summary>
    ''' Row cursor shared by all the builders. GetManifestLines and GetDGManifestLines use this
    ''' field as their For loop variable. When a row does not fit, the loop exits with the field
    ''' still pointing at that row, so the next page resumes from it. Header builders read their
    ''' depot and manifest fields from the row at this index.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Page-loop flag. Each pass clears it before building lines, and the line builders set it to
    ''' True when a row does not fit the remaining space, which forces another pass.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Running vertical position on the current page. Section builders read it as their starting Y
    ''' position. The page loop adds each section's returned height to it and resets it to zero when
    ''' a new page starts.
    ''' </summary>
    Private _dCurrPageHeight As Double

    ' holds the images used within this report
    Private _hstImages As Hashtable

    ''' <summary>
    ''' Used by ConsignmentIsIncomplete, InitDGDocument and the final printed-flag update.
    ''' </summary>
    Private ReadOnly _lManifestID As Long
    ''' <summary>
    ''' Comes from the NumField1 of the manifest's MANIFEST_STATUS parameter row. GetManifestHeader
    ''' uses it to decide whether the load plan templates apply.
    ''' </summary>
    Private ReadOnly _eManifestStatus As e_ManifestStatus
    ''' <summary>
    ''' GetManifestLines overwrites this with each row's SubcontractorCost. The footer and the
    ''' totals block therefore show the value from the last row processed before they are built.
    ''' </summary>
    Private _dSubcontractorCost As Decimal = 0
    ''' <summary>
    ''' Holds the freight type code of the first row's consignment. It stays empty when the first
    ''' row has no consignment or the lookup fails, and the footer's %FreightType% then prints
    ''' blank.
    ''' </summary>
    Private ReadOnly _sFreightType As String = ""
    ''' <summary>
    ''' The value "SPA" switches the header, line, total and footer to their _SPA template variants.
    ''' Any other value uses the default templates.
    ''' </summary>
    Private ReadOnly _sSPAFormat As String = ""

    ''' <summary>
    ''' These instances are replaced in the constructor when their lookups run. When a lookup is
    ''' skipped, the instances created here stay in place. For example, with no subcontractor
    ''' creditor, _typCreditor and _typCreditorAddress supply the header's subcontractor fields.
    ''' </summary>
    Private ReadOnly _typCompanyInfo As New cls_CompanyInfo
    Private ReadOnly _typManifest As New cls_TMS_Manifest
    Private ReadOnly _typConsignment As New cls_TMS_Consignment
    Private ReadOnly _typCreditor As New cls_Creditor
    Private ReadOnly _typCreditorAddress As New cls_Address

#Region " Report Format variables "
    ''' <summary>
    ''' Shared across all instances. The key is the Code of each MANIFEST_PRINT_FORMAT parameter row
    ''' and the value is its cls_Param. GetReportXML reads the template text from TextField4, the
    ''' section height from NumField1 and two extra widths or heights from NumField2 and NumField3.
    ''' </summary>
    Private Shared _hstFormats As Hashtable
    ''' <summary>
    ''' The constructor compares this with the current language ID when deciding whether to reload
    ''' the format cache.
    ''' </summary>
    Private Shared ReadOnly _lLastLanguageID As Long
    ''' <summary>
    ''' Newest LastUpdated value among the loaded format rows. The constructor passes it to
    ''' clsCommonFunctions.IsUpdatedSince to detect edited templates and reload the cache.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
#End Region ' Report Format variables
#End Region ' Private arrays

#Region " Classes "
    ''' <summary>
    ''' PrintDocument creates one instance per print and passes it to every builder.
    ''' GetManifestGrandTotals fills the grand totals once over the whole view before paging, so
    ''' page one's header can already show them. The page totals are zeroed at the start of each
    ''' page and accumulated by GetManifestLines.
    ''' </summary>
    Private Class cls_ReportTotalsData

        ' totals for whole page
        Public lPageTotalConsignments As Long = 0
        Public dPageTotalWeight As Double = 0
        Public dPageTotalCubic As Double = 0
        Public dPageTotalItems As Double = 0
        Public dPageTotalConsignmentCost As Decimal = 0

        ' grand totals for the manifest
        Public lGrandTotalConsignments As Long = 0
        Public dGrandTotalWeight As Double = 0
        Public dGrandTotalCubic As Double = 0
        Public dGrandTotalItems As Double = 0
        Public dGrandTotalConsignmentCost As Decimal = 0

    End Class

#End Region ' Classes

#Region " Manifest Properties "
    ''' <summary>
    ''' Creates the shared MANIFEST defaults object on first use and returns the cached object
    ''' afterwards. Later calls ignore the connection passed in. Every default-driven property and
    ''' switch in this class reads through it.
    ''' </summary>
    Public Shared ReadOnly Property _typManifestDefaults(typConnection As clsConnectionVars) As clsDefaultValueVar
        Get
            If _typClientPref Is Nothing Then
                _typClientPref = New clsDefaultValueVar(typConnection, "MANIFEST")
            End If
            Return _typClientPref
        End Get
    End Property

#Region " PrintManifestConsignment / PrintClientInvoice - Defaults "
    ''' <summary>
    ''' Backing fields for the print-option properties. Each property's Get recomputes its value
    ''' from the defaults and overwrites the field. A value stored through Set is therefore not what
    ''' a later Get returns.
    ''' </summary>
    Private Shared _typClientPref As clsDefaultValueVar
    Private Shared _bPrintManifestConsignment As Boolean = False
    Private Shared _bPrintClientInvoice As Boolean = False
    Private Shared _bPrintPickSlip As Boolean = False
#End Region

    ''' <summary>
    ''' Maps the PRINT_MANIFEST_CONNOTE default through the YESNO parameter list to its NumField1,
    ''' and returns True only when that equals 1.
    ''' </summary>
    Public Shared Property PrintManifestConsignment(typConnection As clsConnectionVars) As Boolean
        Get
            _bPrintManifestConsignment = (clsParamVar.GetEnum(typConnection, "YESNO", _typManifestDefaults(typConnection).GetValue_DefaultValue("PRINT_MANIFEST_CONNOTE"), ManageParameters.ReturnTypes.NumField1, False) = 1)
            Return _bPrintManifestConsignment
        End Get
        Set(value As Boolean)
            _bPrintManifestConsignment = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the hide-value flag of the PRINT_MANIFEST_CONNOTE default. PrintManifest uses it to
    ''' show the consignment checkbox even when printing is off by default.
    ''' </summary>
    Public Shared Property ShowPrintManifestConsignment(typConnection As clsConnectionVars) As Boolean
        Get
            _bShowPrintManifestConsignment = _typManifestDefaults(typConnection).GetValue_HideValue("PRINT_MANIFEST_CONNOTE")
            Return _bShowPrintManifestConsignment
        End Get
        Set(value As Boolean)
            _bPrintManifestConsignment = value
        End Set
    End Property
    Private Shared _bShowPrintManifestConsignment As Boolean = False

    ''' <summary>
    ''' Uses the same YESNO mapping as PrintManifestConsignment, applied to the
    ''' PRINT_THIRD_PARTY_INVOICE default.
    ''' </summary>
    Public Shared Property PrintClientInvoice(typConnection As clsConnectionVars) As Boolean
        Get
            _bPrintClientInvoice = (clsParamVar.GetEnum(typConnection, "YESNO", _typManifestDefaults(typConnection).GetValue_DefaultValue("PRINT_THIRD_PARTY_INVOICE"), ManageParameters.ReturnTypes.NumField1, False) = 1)
            Return _bPrintClientInvoice
        End Get
        Set(value As Boolean)
            _bPrintClientInvoice = value
        End Set
    End Property

    ''' <summary>
    ''' Hide-value flag of PRINT_THIRD_PARTY_INVOICE. PrintManifest uses it to decide whether the
    ''' client invoice checkbox is shown.
    ''' </summary>
    Public Shared Property ShowPrintClientInvoice(typConnection As clsConnectionVars) As Boolean
        Get
            _bShowPrintClientInvoice = _typManifestDefaults(typConnection).GetValue_HideValue("PRINT_THIRD_PARTY_INVOICE")
            Return _bShowPrintClientInvoice
        End Get
        Set(value As Boolean)
            _bPrintClientInvoice = value
        End Set
    End Property
    Private Shared _bShowPrintClientInvoice As Boolean = False


    ''' <summary>
    ''' Compares the PRINT_PICKING_SLIP default value directly with the Yes value from clsYesNoVar,
    ''' instead of going through the YESNO NumField1 mapping.
    ''' </summary>
    Public Shared Property PrintPickSlip(typConnection As clsConnectionVars) As Boolean
        Get
            _bPrintPickSlip = _typManifestDefaults(typConnection).GetValue_DefaultValue("PRINT_PICKING_SLIP") = clsYesNoVar.Yes(typConnection)
            Return _bPrintPickSlip
        End Get
        Set(value As Boolean)
            _bPrintPickSlip = value
        End Set
    End Property
    ''' <summary>
    ''' Hide-value flag of PRINT_PICKING_SLIP. It controls whether the pick slip checkbox and
    ''' printer choice appear in the dialog.
    ''' </summary>
    Public Shared Property ShowPrintPickSlip(typConnection As clsConnectionVars) As Boolean
        Get
            _bShowPrintPickSlip = _typManifestDefaults(typConnection).GetValue_HideValue("PRINT_PICKING_SLIP")
            Return _bShowPrintPickSlip
        End Get
        Set(value As Boolean)
            _bShowPrintPickSlip = value
        End Set
    End Property
    Private Shared _bShowPrintPickSlip As Boolean = False

    ''' <summary>
    ''' For Local job types, PrintManifest sends the manifest to clsPrintManifestTallySheet instead
    ''' of the form print when this is True.
    ''' </summary>
    Public Shared ReadOnly Property PrintTallySheet(typConnection As clsConnectionVars) As Boolean
        Get
            Return _typManifestDefaults(typConnection).GetValue_DefaultValue("USE_TALLY_SHEET") = clsYesNoVar.Yes(typConnection)
        End Get
    End Property

    ''' <summary>
    ''' Turns on the storage-document category checkboxes in the print dialog. PrintManifest forces
    ''' it off for anything other than Local job types.
    ''' </summary>
    Public Shared ReadOnly Property ShowPrintStorageCategories(typConnection As clsConnectionVars) As Boolean
        Get
            Return _typManifestDefaults(typConnection).GetValue_DefaultValue("SHOW_STORAGE_CATEGORIES") = clsYesNoVar.Yes(typConnection)
        End Get
    End Property

    ''' <summary>
    ''' Reads the hide value of the same SHOW_STORAGE_CATEGORIES default and uses it as the collate
    ''' switch. When True, PrintManifest prints documents consignment by consignment instead of in
    ''' one batch.
    ''' </summary>
    Public Shared ReadOnly Property CollateStorageCategories(typConnection As clsConnectionVars) As Boolean
        Get
            Return _typManifestDefaults(typConnection).GetValue_HideValue("SHOW_STORAGE_CATEGORIES")
        End Get
    End Property


#End Region ' Manifest Properties

#Region " New class "
    ''' <summary>
    ''' Loading order matters. Company info and manifest come first. Then the print query is built
    ''' from the stored statement with its %ManifestID% and %LangID% tokens replaced. Then the rows
    ''' are loaded, item rows are merged, and the format cache is refreshed. Any exception is
    ''' reported through the handler and leaves the object partly initialised.
    ''' </summary>
    Sub New(lManifestID As Long, typConnection As clsConnectionVars, Optional sSPAFormat As String = "MANIFEST")
        Try

            ' sql statements
            Dim sSQL As New cls_SQLStatements
            Dim sTemp As String = ""
            Dim lToAccountID As Long = 0
            Dim typSubcontractor As New cls_TMS_Subcontractor
            Dim lFreightType As Long = 0

            ' get the id of the manifest so we can load the gridview attached
            _lManifestID = lManifestID

            ' get company info
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            ' Defaults to "MANIFEST"; only "SPA" changes template selection.
            _sSPAFormat = sSPAFormat
            ' manifest
            _typManifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, False)
            ' Looks up the manifest's StatusID in the MANIFEST_STATUS parameters and casts that
            ' row's NumField1 to e_ManifestStatus.
            _eManifestStatus = CType(clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ManageParameters.ReturnTypes.ID, _typManifest.StatusID, ManageParameters.ReturnTypes.NumField1, False, False), e_ManifestStatus)

            ' get the print query from the clsGridInfo function
            sTemp = clsGridInfo.GetSQLStatement("WHERE [NAME] = 'prnManifestPrintQuery'", typConnection).SQL_Statement.Replace("%ManifestID%", lManifestID.ToString)
            ' The language token is replaced after the manifest token. An empty statement stays
            ' empty through both replacements, so the check below still catches it.
            sTemp = sTemp.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)

            If sTemp = "" Then
                Throw New Exception("It seems the 'prnManifestPrintQuery' SQL Statement does not exist in current database.")
            End If

            ' The connector returns Nothing or a view without a table on failure, and records the
            ' error for GetErrorException.
            _dtvView = typConnection.dbcConnector.GetDataView(sTemp)

            ' The connector's pending error is reported and then cleared, so it cannot be reported
            ' again by a later call. Construction stops here, before the formats are loaded.
            If _dtvView Is Nothing OrElse _dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
                Exit Sub
            End If

            ' if Consignment entries exist, get the consignment info for the first one
            If _dtvView.Table.Columns.Contains("ConsignmentID") AndAlso _dtvView.Item(0).Item("ConsignmentID").ToString <> "" Then
                ' Any failure inside is swallowed. The remaining fields keep their declared
                ' defaults and construction carries on.
                Try
                    Dim lConsignmentID As Long = CType(_dtvView.Item(0).Item("ConsignmentID").ToString, Long)
                    _typConsignment = clsConsignment.GetConsignment(lConsignmentID, typConnection, False)


                    ' Without a subcontractor on the manifest, the creditor check below runs
                    ' against the instance created in the declaration.
                    If _typManifest.SubcontractorID > 0 Then
                        typSubcontractor = clsSubcontractor.GetSubcontractor(_typManifest.SubcontractorID, typConnection)
                    End If
                    ' The creditor's postal address feeds the %Subcontractor...% tokens in
                    ' GetManifestHeader.
                    If typSubcontractor.CreditorID > 0 Then
                        _typCreditor = clsCreditor.GetCreditor(typSubcontractor.CreditorID, typConnection, False)
                        _typCreditorAddress = _typCreditor.PostalAddress
                    End If

                    lFreightType = _typConsignment.FreightTypeID
                    ' Converts the freight type ID to its parameter Code for display.
                    _sFreightType = clsParamVar.GetValue(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.Code, lFreightType)
                Catch ex As Exception

                End Try
            End If

            ' Item merging runs only when the print query returns CNItemLineID. Otherwise
            ' GetManifestLines finds no item rows to list.
            If _dtvView.Table.Columns.Contains("CNItemLineID") Then
                ProcessCNItemLines(typConnection)
            End If

            ' The cache is reloaded when it is empty or the language differs. Otherwise it is
            ' reloaded only when MANIFEST_PRINT_FORMAT parameters changed after the stored
            ' timestamp. Because the cache is shared, one instance's reload serves all later
            ' instances.
            If _hstFormats Is Nothing Or _lLastLanguageID <> sysInfo.CurrentLanguageID Then
                LoadFormats(typConnection)
            Else
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "MANIFEST_PRINT_FORMAT", typConnection) Then
                    LoadFormats(typConnection)
                End If
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

#End Region ' New Class

#Region " ConsolidateCNItemLines "
    ''' <summary>
    ''' Collapses item-level rows so that each consignment line prints once with summed Cubic,
    ''' Weight, Items and Pallets. The item numbers go into a new "Items" table in the same DataSet,
    ''' which GetItemLine later reads as Tables(1). This requires _dtvView.Table to belong to a
    ''' DataSet. The Deleted column marks the rows that were absorbed into a parent.
    ''' </summary>
    Private Sub ProcessCNItemLines(typConnection As clsConnectionVars)
        Try
            Dim dtbCNItemLines As New DataTable("Items")

            ' create columns for updated data
            If Not _dtvView.Table.Columns.Contains("Deleted") Then
                _dtvView.Table.Columns.Add(New DataColumn("Deleted", GetType(Integer)))
            End If

            ' create columns for item data
            dtbCNItemLines.Columns.Add(New DataColumn("ItemNo", GetType(Integer)))
            dtbCNItemLines.Columns.Add(New DataColumn("ConsignmentID", GetType(Long)))
            dtbCNItemLines.Columns.Add(New DataColumn("ConsignmentLineID", GetType(Long)))
            dtbCNItemLines.Columns.Add(New DataColumn("YNIncomplete", GetType(String)))
            ' Adding this table to the data's DataSet makes it Tables(1) when the query produced
            ' one table. AddConsignmentToItemsTable and GetItemLine both reach it by that index.
            _dtvView.Table.DataSet.Tables.Add(dtbCNItemLines)

            ' Find consignments with items assigned
            _dtvView.RowFilter = "CNItemLineID > 0 "

            ' Consolidate any interstate consignments into one
            For i As Integer = 0 To _dtvView.Count - 1
                If Val(_dtvView.Item(i).Item("Deleted").ToString()) = 0 Then
                    AddConsignmentToItemsTable(_dtvView, i, typConnection)
                End If
            Next i

            ' Make View table same as original data
            _dtvView.Table.AcceptChanges()

            ' Remove the supplementary rows - just keep the parent one
            _dtvView.RowFilter = "Deleted = " & DBConnector.YesNoType.Yes
            ' Each Delete followed by AcceptChanges removes the row from the table, so Count drops
            ' by one and index 0 is always the next marked row until none remain.
            Do While _dtvView.Count > 0
                _dtvView.Delete(0)
                _dtvView.Table.AcceptChanges()
            Loop

            ' remove filter on View table
            _dtvView.RowFilter = ""

            ' Make View table same as original data
            _dtvView.Table.AcceptChanges()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Works on a second view over the same table, filtered to one consignment ID and line ID, so
    ''' it sees the parent and all its siblings. It writes one Items row per sibling, marks every
    ''' sibling as absorbed, then un-marks the parent and gives it the summed totals. Totals are
    ''' summed only when the table has a Cubic column.
    ''' </summary>
    Private Shared Sub AddConsignmentToItemsTable(dtvLines As DataView, iRow As Integer, typConnection As clsConnectionVars)
        Dim dtr As DataRow
        Dim dtvCNItems As New DataView

        Try
            Dim lConsignmentID As Long = CLng(dtvLines(iRow)("ConsignmentID"))
            Dim lConsignmentLineID As Long = CLng(dtvLines(iRow)("ConsignmentLineID"))

            ' Get the items which need to go into the Item Dataview
            dtvCNItems = New DataView(dtvLines.Table)
            ' The filter is built by concatenating the two Long IDs. Both come from the parent
            ' row, so the parent is always among the matches.
            dtvCNItems.RowFilter = "ConsignmentID = " & lConsignmentID & " AND ConsignmentLineID = " & lConsignmentLineID

            ' Populate the items table in the dataset with the Items tied to this consignment. 
            ' The new columns should be populated with calculated totals for this consignment only.
            Dim curCubic As Decimal
            Dim curWeight As Decimal
            Dim curItems As Decimal
            Dim curPallets As Decimal
            For i As Integer = 0 To dtvCNItems.Count - 1
                ' Tables(1) is the "Items" table that ProcessCNItemLines added. YNIncomplete is
                ' left empty here.
                dtr = dtvCNItems.Table.DataSet.Tables(1).NewRow
                dtr.Item("ConsignmentID") = lConsignmentID
                dtr.Item("ConsignmentLineID") = lConsignmentLineID
                dtr.Item("ItemNo") = dtvCNItems.Item(i).Item("ItemNo")
                dtvCNItems.Table.DataSet.Tables(1).Rows.Add(dtr)
                ' Mark the items as processed so that the parent rows in dtvLines.Table can be removed.
                dtvCNItems.Item(i).Item("Deleted") = DBConnector.YesNoType.Yes
                ' Calculate totals
                If dtvCNItems.Table.Columns.Contains("Cubic") Then
                    ' Each cell goes through gcmlFunction.GetValue with argument 6 before being
                    ' added. Example: cubic values 0.25 and 0.5 give 0.75 on the parent row.
                    curCubic += gcmlFunction.GetValue(dtvCNItems.Item(i).Item("Cubic").ToString, 6)
                    curWeight += gcmlFunction.GetValue(dtvCNItems.Item(i).Item("Weight").ToString, 6)
                    curItems += gcmlFunction.GetValue(dtvCNItems.Item(i).Item("Items").ToString, 6)
                    curPallets += gcmlFunction.GetValue(dtvCNItems.Item(i).Item("Pallets").ToString, 6)
                End If
            Next i
            ' Update the totals on the Parent row
            dtvLines.Item(iRow).Item("Deleted") = DBConnector.YesNoType.No
            dtvLines.Item(iRow).Item("Cubic") = curCubic
            dtvLines.Item(iRow).Item("Weight") = curWeight
            dtvLines.Item(iRow).Item("Items") = curItems
            dtvLines.Item(iRow).Item("Pallets") = curPallets

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        Finally
            ' Disposing in Finally releases the temporary view even when a row cast or lookup
            ' throws.
            dtvCNItems.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns "Y" or "N". It runs two COUNT queries: manifest lines on this manifest for the
    ''' consignment, and item lines assigned across all lines of the consignment. It returns "Y"
    ''' when the item-line count is the larger. Example: 2 manifest lines and 3 item lines give "Y";
    ''' 3 and 3 give "N". Any error is swallowed and yields "N". GetManifestLines calls it once per
    ''' printed row.
    ''' </summary>
    Private Function ConsignmentIsIncomplete(lConsignmentID As Long, typConnection As clsConnectionVars) As String
        Dim bConsignmentIncomplete As String = "N"
        Dim dsConnote As New DataSet
        Try
            Dim sSQL As String = ""
            Dim lNumberOfItemLinesOrdered As Integer = 0
            Dim lNumberOfItemLinesAssigned As Integer = 0

            ' get the number of manifest lines for Consignment
            sSQL = "Select COUNT(*) FROM TMS_ManifestLine WHERE TMS_ManifestLine.ConsignmentID = " & lConsignmentID
            sSQL &= " and TMS_manifestLine.ManifestID = " & _lManifestID
            dsConnote = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dsConnote) = False Then
                lNumberOfItemLinesOrdered = CType(dsConnote.Tables(0).Rows(0).Item(0), Integer)
            End If

            ' get the number of Item lines assigned to all items in the consignment
            sSQL = "SELECT COUNT(*) FROM TMS_CNItemLine JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID"
            sSQL &= " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID
            dsConnote = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dsConnote) = False Then
                lNumberOfItemLinesAssigned = CType(dsConnote.Tables(0).Rows(0).Item(0), Integer)
            End If

            ' if the consignment is not fully assigned, return "Y"
            If lNumberOfItemLinesAssigned > lNumberOfItemLinesOrdered Then
                bConsignmentIncomplete = "Y"
            End If

        Catch
        Finally
            dsConnote.Dispose()
        End Try
        Return bConsignmentIncomplete
    End Function
#End Region ' ConsolidateCNItemLines

#Region " LoadFormats "
    ''' <summary>
    ''' Rebuilds the shared template cache from the MANIFEST_PRINT_FORMAT parameter dataset. An
    ''' empty dataset exits and keeps the previous cache. A dataset error is reported and also keeps
    ''' it. Otherwise a fresh Hashtable replaces the old one, and the newest LastUpdated becomes the
    ''' staleness marker.
    ''' </summary>
    Private Sub LoadFormats(typConnection As clsConnectionVars)
        Dim dtv As New DataView

        Try
            Dim dst As DataSet
            Dim iFormat As Integer
            Dim typFormat As ManageParameters.cls_Param

            dst = typConnection.prmParameters.GetParamDataset("MANIFEST_PRINT_FORMAT", True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case DBConnector.TrueFalseErrorType.True
                    Exit Sub

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Exit Sub

            End Select

            ' The new table is assigned before it is filled. A row whose Code repeats overwrites
            ' the earlier entry, because the indexer assigns rather than adds.
            _hstFormats = New Hashtable
            For iFormat = 0 To dst.Tables(0).Rows.Count - 1
                typFormat = typConnection.prmParameters.PopulateParam(dst, iFormat)
                _hstFormats(dst.Tables(0).Rows(iFormat).Item("Code")) = typFormat
            Next

            ' Sorting LastUpdated in descending order puts the newest timestamp at index 0.
            dtv = New DataView(dst.Tables(0)) With {.Sort = "LastUpdated DESC"}
            _dteLastUpdated = CDate(dtv(0)("LastUpdated"))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        Finally
            dtv.Dispose()
        End Try
    End Sub
#End Region ' LoadFormats

#Region " GetManifestHeader "
    ''' <summary>
    ''' Any job type other than Local uses the line-haul DG header. The template's NumField1 comes
    ''' back as dSectionHeight. Depot, manifest, seal and loader fields are read from the row at
    ''' _iLineCounter, so each page's header reflects the row that starts that page.
    ''' %SubcontractorName% is left untouched when the DG query has no such column.
    ''' </summary>
    Private Function GetDGManifestHeader(eManifestJobType As e_ManifestJobType, ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
        Dim sManifestHeader As String = ""

        Try
            Dim stbReport As New System.Text.StringBuilder

            If eManifestJobType = e_ManifestJobType.Line_Haul Then
                stbReport.Append(GetReportXML("DangerousGoodsDecLineHaulHeader", dSectionHeight, typConnection))

            ElseIf eManifestJobType = e_ManifestJobType.Local Then
                stbReport.Append(GetReportXML("DangerousGoodsDecLocalHeader", dSectionHeight, typConnection))

            Else
                stbReport.Append(GetReportXML("DangerousGoodsDecLineHaulHeader", dSectionHeight, typConnection))
            End If

            stbReport.Replace("%PrintWhen%", typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime"))
            stbReport.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            stbReport.Replace("%CompanyName%", HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            If _dtvView.Table.Columns.Contains("SubcontractorName") Then
                stbReport.Replace("%SubcontractorName%", HttpUtility.HtmlEncode(_dtvView.Item(0).Item("SubcontractorName").ToString))
            End If

            ' Details of the depots between which the manifest is doing its stuff
            stbReport.Replace("%FromDepotName%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("FromDepotName").ToString))
            stbReport.Replace("%FromDepotAddress%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("FromDepotAddress").ToString))
            stbReport.Replace("%FromDepotPostCode%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("FromDepotPostCode").ToString))
            stbReport.Replace("%FromDepotCountry%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("FromDepotCountry").ToString))
            stbReport.Replace("%ToDepotName%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ToDepotName").ToString))
            stbReport.Replace("%ToDepotAddress%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ToDepotAddress").ToString))
            stbReport.Replace("%ToDepotPostCode%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ToDepotPostCode").ToString))
            stbReport.Replace("%ToDepotCountry%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ToDepotCountry").ToString))

            stbReport.Replace("%ManifestNumber%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ManifestNumber").ToString))
            If Not IsDBNull(_dtvView.Item(_iLineCounter).Item("DateEntered")) Then
                stbReport.Replace("%DateEntered%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(_dtvView.Item(_iLineCounter).Item("DateEntered")), "DATE_Short")))
            Else
                stbReport.Replace("%DateEntered%", HttpUtility.HtmlEncode(""))
            End If

            stbReport.Replace("%SealNumber%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("SealNumber").ToString))
            stbReport.Replace("%LoadedBy%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("LoadedBy").ToString))

            sManifestHeader = stbReport.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sManifestHeader
    End Function
#End Region ' GetManifestHeader

#Region " GetManifestLines "
    ''' <summary>
    ''' Emits one filled DangerousGoodsLine template per row, starting at _iLineCounter, until the
    ''' next row's height exceeds dAvailable. It then sets _bMoreToCome and leaves the cursor on
    ''' that row. Example: 100 units available and 12-unit rows fit 8 rows (96); the ninth needs 12
    ''' but only 4 remain. The kilogram and litre totals accumulate through ByRef across pages.
    ''' </summary>
    Private Function GetDGManifestLines(dAvailable As Double, ByRef dTotDGWeightKG As Double, ByRef dTotDGWeightLT As Double, ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String

        Dim sLines As String = ""
        Try

            Dim stbReport As New System.Text.StringBuilder
            Dim dHeight As Double
            Dim dWordWrapWidth1 As Double
            Dim dWordWrapWidth2 As Double
            Dim sUNID As String = ""

            ' Returns an empty string when the cursor is already past the last row.
            If _iLineCounter > _dtvView.Count - 1 Then
                sLines = stbReport.ToString
                Return sLines
            End If

            ' store the crrent page height as from here, every line will add the cummulative
            ' line height
            Dim dWorkingHeight As Double = _dCurrPageHeight

            ' The template is fetched once. Its height becomes the row minimum, and its NumField2
            ' and NumField3 become the wrap widths for the shipping description and the package
            ' description.
            Dim sReportXML As String = GetReportXML("DangerousGoodsLine", dHeight, typConnection, dWordWrapWidth1, dWordWrapWidth2)

            Dim dRowMinHeight As Double = dHeight
            Dim dConsignRef1Height As Double
            Dim dConsignRef2Height As Double


            ' The loop variable is the shared cursor itself, which is what carries the stop
            ' position back to AppendDGDocument.
            For _iLineCounter = _iLineCounter To _dtvView.Count - 1

                'Get the required height for this row based on the estimated height returned for
                'each floating text field (the DG shipping desc (dWordWrapWidth1 int he resultant MatchCollection) and the 
                ' Consignment reference (dWordWrapWidth2 int he resultant MatchCollection)
                dConsignRef1Height = clsCommonFunctions.GetWrappedTextHeight(_dtvView.Item(_iLineCounter).Item("DGShippingDesc").ToString, dWordWrapWidth1, typConnection, 0, "Verdana", 9, FontStyle.Regular)
                dConsignRef2Height = clsCommonFunctions.GetWrappedTextHeight(_dtvView.Item(_iLineCounter).Item("Description").ToString, dWordWrapWidth2, typConnection, 0, "Verdana", 9, FontStyle.Regular)
                ' The row height is the largest of the template minimum and the two wrapped-text
                ' heights, measured at a fixed 9-point regular font. Example: minimum 6 and
                ' wrapped heights 4 and 9 give 9.
                dHeight = Math.Max(dRowMinHeight, Math.Max(dConsignRef1Height, dConsignRef2Height))

                ' see if we have enough room on this page for this line
                ' if not - exit
                If dAvailable < dHeight Then
                    ' A row that cannot fit ends this page. AppendDGDocument sees the flag and
                    ' starts another page from the same row.
                    _bMoreToCome = True
                    Exit For
                End If

                ' Replace below acts on the whole builder. Earlier rows' tokens are already
                ' substituted, so only the template just appended still carries placeholders.
                stbReport.Append(sReportXML)

                ' Both Y values are written through implicit number-to-string conversion. The
                ' second sits one unit below the row's top.
                stbReport.Replace("%LineY1%", dWorkingHeight)
                stbReport.Replace("%LineY2%", dWorkingHeight + 1)

                With _dtvView.Item(_iLineCounter)

                    ' The raw DGUNIDNumber is passed through clsDangerousGoodsUNID.MakeUNID before
                    ' display.
                    sUNID = clsDangerousGoodsUNID.MakeUNID(.Item("DGUNIDNumber").ToString)
                    stbReport.Replace("%UNIDNumber%", HttpUtility.HtmlEncode(sUNID))

                    stbReport.Replace("%ProperShippingDesc%", HttpUtility.HtmlEncode(.Item("DGShippingDesc").ToString))
                    If Not IsDBNull(.Item("DGClassID")) Then
                        Dim sValue As String = ""
                        ' Class, sub-risk and packing group are stored as IDs. The printed text is
                        ' the Code of the matching DG_CLASS, DG_SUBCLASS or DG_PACKGROUP
                        ' parameter, and a null ID prints blank.
                        sValue = typConnection.prmParameters.GetParamClass("DG_CLASS", CLng(.Item("DGClassID"))).Code
                        stbReport.Replace("%Class%", HttpUtility.HtmlEncode(sValue))
                    Else
                        stbReport.Replace("%Class%", HttpUtility.HtmlEncode(""))
                    End If

                    If Not IsDBNull(.Item("DGSubClassID")) Then
                        Dim sValue As String = ""
                        sValue = typConnection.prmParameters.GetParamClass("DG_SUBCLASS", CLng(.Item("DGSubClassID"))).Code
                        stbReport.Replace("%SubRisk%", HttpUtility.HtmlEncode(sValue))
                    Else
                        stbReport.Replace("%SubRisk%", HttpUtility.HtmlEncode(""))
                    End If

                    If Not IsDBNull(.Item("DGPackGroupID")) Then
                        Dim sValue As String = ""
                        sValue = typConnection.prmParameters.GetParamClass("DG_PACKGROUP", CLng(.Item("DGPackGroupID"))).Code
                        stbReport.Replace("%PackagingGroup%", HttpUtility.HtmlEncode(sValue))
                    Else
                        stbReport.Replace("%PackagingGroup%", HttpUtility.HtmlEncode(""))
                    End If

                    stbReport.Replace("%PackageType%", HttpUtility.HtmlEncode(.Item("Description").ToString))

                    ' Value of total weight for DG goods -
                    ' If no tare weight specified in consignment, find the higher of the two - packages or items
                    Dim dPallets As Double = 0
                    If Not IsDBNull(.Item("Pallets")) Then
                        dPallets = CType(.Item("Pallets"), Double)
                    End If

                    Dim dItems As Double = 0
                    If Not IsDBNull(.Item("Items")) Then
                        dItems = CType(.Item("Items"), Double)
                    End If

                    Dim dPackages As Double
                    ' The package count is the larger of pallets and items. Example: 2 pallets and
                    ' 10 items print 10. A null in either column counts as 0.
                    If dPallets > dItems Then
                        dPackages = dPallets
                    Else
                        dPackages = dItems
                    End If
                    stbReport.Replace("%NumPackages%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dPackages, "Decimal")))

                    If Not IsDBNull(.Item("DGWeightValue")) AndAlso Not IsDBNull(.Item("DGWeightType")) Then
                        ' "K" rows add to the kilogram total and "L" rows to the litre total. Any
                        ' other type, or a null weight or type, leaves the quantity blank and adds
                        ' nothing to either total.
                        If .Item("DGWeightType") = "K" Then
                            dTotDGWeightKG += .Item("DGWeightValue")
                            stbReport.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("DGWeightValue").ToString, 2)), "Decimal") & " Kg"))
                        ElseIf .Item("DGWeightType") = "L" Then
                            dTotDGWeightLT += .Item("DGWeightValue")
                            stbReport.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("DGWeightValue").ToString, 2)), "Decimal") & " Lt"))
                        Else
                            stbReport.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(""))
                            stbReport.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(""))
                        End If
                    Else
                        stbReport.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(""))
                        stbReport.Replace("%TotalQuantity%", HttpUtility.HtmlEncode(""))
                    End If

                    stbReport.Replace("%Reference%", HttpUtility.HtmlEncode(.Item("Reference")))
                    stbReport.Replace("%ConNoteNumber%", HttpUtility.HtmlEncode(.Item("Consignment_Number")))

                End With

                ' The row's height moves the working Y, grows the section height returned to the
                ' caller, and shrinks the space left for the next row.
                dWorkingHeight += dHeight
                dSectionHeight = dSectionHeight + dHeight
                dAvailable -= dHeight

            Next

            sLines = stbReport.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sLines
    End Function
#End Region ' GetManifestLines

#Region " Get Manifest Footer "
    ''' <summary>
    ''' Returns the DangerousGoodsDecFooter template text as is, with its NumField1 as the height.
    ''' No placeholders are substituted here.
    ''' </summary>
    Private Function GetDGManifestFooter(ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
        Dim stbReport As New System.Text.StringBuilder
        Try
            stbReport.Append(GetReportXML("DangerousGoodsDecFooter", dSectionHeight, typConnection))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
        Return stbReport.ToString
    End Function
#End Region ' Get Manifest Footer

#Region " InitDGDocument "

    ' Initialises common data structure for all the Dangerous goods documents
    Private Sub InitDGDocument(lManifestID As Long, typConnection As clsConnectionVars)

        ' we load the view with the GRIDVIEW selected by the user from clsGridInfo class

        Try
            ' The view is replaced with the prnManifestDGPrintQuery rows, with the same
            ' %ManifestID% and %LangID% tokens, and sorted by UN number. Everything built
            ' afterwards, including the DG headers, reads from these rows.
            Dim sSQL As String = clsGridInfo.GetSQLStatement("WHERE [NAME] = 'prnManifestDGPrintQuery'", typConnection).SQL_Statement.Replace("%ManifestID%", lManifestID.ToString)
            sSQL = sSQL.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)
            _dtvView = typConnection.dbcConnector.GetDataView(sSQL)
            _dtvView.Sort = "DGUNIDNumber"
            System.Console.WriteLine(_dtvView.Table.Rows.Count)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
    End Sub
#End Region ' InitDGDocument

#Region " AppendDGDocument "

    ' Appends the Dangerous goods documents to the existing manifest in form of new pages. 
    ' Also displays the summary of the total weight of dangerous goods used in the manifest.
    Private Sub AppendDGDocument(eManifestJobType As e_ManifestJobType, typConnection As clsConnectionVars)

        ' Appends to the existing _sPages rather than resetting it, so the caller must have
        ' initialised the array: PrintDocument after its manifest pages, or
        ' PrintDangerousGoodsDeclaration after ReDim (-1). The cursor, page counter and page
        ' height are reset first so the DG rows start on a fresh page.
        Try
            Dim sSummaryWeight As String = ""
            Dim sPageFooter As String = ""
            Dim sPageHeader As String = ""
            Dim dPageHeadersHeight As Double
            Dim dPageFooterHeight As Double
            Dim dPageSummaryQtyHeight As Double

            ' initialise variables
            _iDGPageNumber = 0
            _iLineCounter = 0
            _dCurrPageHeight = 0

            Dim dTotalDGWeightKG As Double = 0
            Dim dTotalDGWeightLT As Double = 0
            ' reset page holder variable
            _stbCurrentPage = New System.Text.StringBuilder

            ' get the footer and summary strings
            sPageFooter = GetDGManifestFooter(dPageFooterHeight, typConnection)
            ' This first call uses zero totals only to learn the summary block's height. That
            ' height is reserved at the bottom of every DG page.
            sSummaryWeight = GetDGWeightTotal(0, 0, dPageSummaryQtyHeight, typConnection)

            _bMoreToCome = True
            ' One pass per DG page. GetDGManifestLines sets _bMoreToCome when it stops early.
            Do While _bMoreToCome

                ' get the header strings
                sPageHeader = GetDGManifestHeader(eManifestJobType, dPageHeadersHeight, typConnection)

                _bMoreToCome = False

                ' if we have already processed part of the page, store it and get ready for a new page
                If _iDGPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _dCurrPageHeight = 0
                End If

                ' increment page number for next page
                _iDGPageNumber += 1

                ' add top part of criteria on page
                _stbCurrentPage.Append(sPageHeader)
                _dCurrPageHeight += dPageHeadersHeight

                ' real all manifest lines and append to _stbCurrentPage
                Dim dLineHeight As Double = 0
                ' Rows may use the DG page limit minus the summary height. The header height is
                ' not subtracted from this figure.
                _stbCurrentPage.Append(GetDGManifestLines(dDGPageHeight - dPageSummaryQtyHeight, dTotalDGWeightKG, dTotalDGWeightLT, dLineHeight, typConnection))
                _dCurrPageHeight += dLineHeight
                dLineHeight = 0

                'We now know how much space, if any there is left
                sSummaryWeight = GetDGWeightTotal(dTotalDGWeightKG, dTotalDGWeightLT, dPageSummaryQtyHeight, typConnection)

                _stbCurrentPage.Append(sSummaryWeight)

                ' add bottom part of criteria to page
                sPageFooter = GetDGManifestFooter(dPageFooterHeight, typConnection)
                _stbCurrentPage.Append(sPageFooter)


            Loop

            ' The loop leaves its last page in the buffer, so it is stored here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
    End Sub
#End Region ' AppendDGDocument

#Region " PrintDocument "
    ''' <summary>
    ''' Resets the page array, then measures the footer and subtotal heights and computes the grand
    ''' totals. It builds pages until no rows remain, numbers them, optionally appends DG
    ''' declaration pages with their own numbering, sends the pages to preview or printer, and
    ''' finally marks the manifest printed. Prices and the subtotal block appear only with the
    ''' mnuManifest_PrintPriced permission.
    ''' </summary>
    Public Sub PrintDocument(eManifestJobType As e_ManifestJobType, typConnection As clsConnectionVars, Optional bSendToPrinterOnly As Boolean = False, Optional pstSettings As System.Drawing.Printing.PrinterSettings = Nothing)

        Try

            Dim sPageFooter As String = ""
            Dim sPageSubTotal As String = ""
            Dim sPageHeader As String = ""
            Dim dPageSubTotalHeight As Double
            Dim dPageHeadersHeight As Double
            Dim dPageFooterHeight As Double
            Dim dFooterPreferredStart As Double
            Dim clsTotalsData As New cls_ReportTotalsData
            Dim bShowPricing As Boolean
            Dim bAnyDangerousGoods As Boolean = False

            bShowPricing = typConnection.chlHandler.SecurityObject.Permission("mnuManifest_PrintPriced")

            ' reset page holder variable
            ReDim _sPages(-1)

            ' get the footer strings
            sPageFooter = GetManifestFooter(0, clsTotalsData, dPageFooterHeight, typConnection)

            ' These first calls measure heights before any page exists. The footer height and the
            ' subtotal height are reserved out of each page's line space.
            If bShowPricing Then
                sPageSubTotal = GetManifestTotal(clsTotalsData, dPageSubTotalHeight, typConnection)
            End If

            ' Calculate grand totals for manifest
            GetManifestGrandTotals(clsTotalsData, typConnection)

            ' One pass per manifest page. GetManifestLines sets _bMoreToCome when a row does not
            ' fit.
            _bMoreToCome = True
            Do While _bMoreToCome

                ' get the header strings
                sPageHeader = GetManifestHeader(eManifestJobType, dPageHeadersHeight, clsTotalsData, typConnection)

                _bMoreToCome = False

                ' if we have already processed part of the page, store it and get ready for a new page
                If _iManPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _dCurrPageHeight = 0
                End If

                ' increment page number for next page
                _iManPageNumber += 1

                ' add top part of criteria on page
                _stbCurrentPage.Append(sPageHeader)
                _dCurrPageHeight += dPageHeadersHeight

                ' real all manifest lines and append to _stbCurrentPage
                Dim dLineHeight As Double = 0

                ' Page totals restart for every page. The grand totals computed earlier are left
                ' alone.
                clsTotalsData.dPageTotalWeight = 0
                clsTotalsData.dPageTotalCubic = 0
                clsTotalsData.lPageTotalConsignments = 0
                clsTotalsData.dPageTotalItems = 0
                clsTotalsData.dPageTotalConsignmentCost = 0

                ' Add a fleet summary block
                If Val(_typManifestDefaults(typConnection).GetValue("MF_PRINT_FLEET", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then
                    ' The fleet block is added when the MF_PRINT_FLEET default equals Yes. Each
                    ' summary block reports its height through dLineHeight, which is added to the
                    ' page height and zeroed so the next block starts from 0. These blocks repeat
                    ' on every page.
                    _stbCurrentPage.Append(GetManifestFleet(dLineHeight, typConnection))
                    _dCurrPageHeight += dLineHeight
                    dLineHeight = 0
                End If

                ' Add a driver summary block
                If Val(_typManifestDefaults(typConnection).GetValue("MF_PRINT_DRIVERS", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then
                    ' Added when MF_PRINT_DRIVERS is Yes, and measured the same way as the fleet
                    ' block.
                    _stbCurrentPage.Append(GetManifestDrivers(dLineHeight, typConnection))
                    _dCurrPageHeight += dLineHeight
                    dLineHeight = 0
                End If

                ' Add a consignment timings summary
                If Val(_typManifestDefaults(typConnection).GetValue("MF_PRINT_TIMES", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then
                    ' Added when MF_PRINT_TIMES is Yes. MF_PRINT_TIMES_CNONLY narrows its rows
                    ' inside GetManifestTimes.
                    _stbCurrentPage.Append(GetManifestTimes(dLineHeight, typConnection))
                    _dCurrPageHeight += dLineHeight
                    dLineHeight = 0
                End If

                ' Add a line header if required
                If Val(_typManifestDefaults(typConnection).GetValue("MF_PRINT_LINEHEADER", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then
                    ' Column headings for the lines, added when MF_PRINT_LINEHEADER is Yes.
                    _stbCurrentPage.Append(GetManifestLineHeader(dLineHeight, typConnection))
                    _dCurrPageHeight += dLineHeight
                    dLineHeight = 0
                End If

                ' Space for lines is the page limit minus what is already used, minus the reserved
                ' footer and subtotal heights. Example: 210 - 60 used - 40 footer - 8 subtotal
                ' leaves 102. dLineHeight starts at 0, which is what lets GetManifestLines always
                ' place at least one row on a page.
                _stbCurrentPage.Append(GetManifestLines(dPageHeight - _dCurrPageHeight - dPageFooterHeight - dPageSubTotalHeight, dLineHeight, clsTotalsData, bAnyDangerousGoods, bShowPricing, typConnection))
                _dCurrPageHeight += dLineHeight
                dLineHeight = 0

                ' The per-page subtotal is placed at the current height, just under the last line,
                ' using the page totals accumulated for this page.
                If bShowPricing Then
                    sPageSubTotal = GetManifestTotal(clsTotalsData, dPageSubTotalHeight, typConnection)
                    _stbCurrentPage.Append(sPageSubTotal)
                End If

                ' add bottom part of criteria to page
                If _dCurrPageHeight <= dPageHeight - dPageFooterHeight Then
                    dFooterPreferredStart = dPageHeight - dPageFooterHeight
                Else
                    dFooterPreferredStart = dPageHeight - dPageFooterHeight
                End If
                ' The footer starts at the page limit minus its own height, so it sits at the
                ' bottom regardless of how many lines were printed. This start value also offsets
                ' every %FP% tag in the footer.
                sPageFooter = GetManifestFooter(dFooterPreferredStart, clsTotalsData, dPageFooterHeight, typConnection)
                _stbCurrentPage.Append(sPageFooter)


            Loop

            ' store the last page - if any
            ReDim Preserve _sPages(_sPages.Length)
            ' Stores the final page, which the loop leaves in the buffer.
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            ' Only the last manifest page is scanned for image references.
            clsPrinting.GetPrintingImages(_sPages(_sPages.Length - 1), _hstImages, typConnection)

            ' Add a bar code to this image
            _hstImages("BARCODE_MANIFEST") = clsBarCodeInfo.GetBarCodeImage("MANIFEST", CStr(_dtvView(0).Item("ManifestNumber")), typConnection, False)

            ' Both barcodes are generated from row 0's ManifestNumber, using the "MANIFEST" and
            ' "CONSIGNMENT" barcode types respectively.
            _hstImages("BARCODE_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT", CStr(_dtvView(0).Item("ManifestNumber")), typConnection, False)

            ' Numbering is done after all pages exist, because %NumPages% needs the final count.
            For i As Integer = 0 To _sPages.Length - 1
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                _stbCurrentPage.Replace("%PageNo%", CStr(i + 1))
                _stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length))
                _sPages(i) = _stbCurrentPage.ToString
            Next

            ' Superusers open the preview in editing mode.
            Dim PrintPrev As New Print_Preview.PrintPreview(False)
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                PrintPrev.EditingMode = True
            End If

            ' Only add DG document if option is not set to no
            If Not (Val(_typManifestDefaults(typConnection).GetValue("MANIFEST_DG_DOCUMENT", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = CDbl(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.No, ManageParameters.ReturnTypes.ID))) And bAnyDangerousGoods Then
                ' DG pages are added only when the MANIFEST_DG_DOCUMENT default is not No and some
                ' printed line had a non-empty DGFlag. They are numbered from 1 with their own
                ' total. Example: three manifest pages plus two DG pages print the DG pages as 1
                ' of 2 and 2 of 2.
                Dim iDGStartPage As Integer = _sPages.Length
                InitDGDocument(_lManifestID, typConnection)
                AppendDGDocument(eManifestJobType, typConnection)
                For i As Integer = iDGStartPage To _sPages.Length - 1
                    _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                    _stbCurrentPage.Replace("%PageNo%", CStr((i - iDGStartPage) + 1))
                    _stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length - iDGStartPage))
                    _sPages(i) = _stbCurrentPage.ToString
                Next
            End If

            ' With bSendToPrinterOnly, pages go straight to the given printer settings, or to the
            ' default printer when none are given. Otherwise they open in preview. In both cases
            ' the printed flag is updated afterwards.
            If bSendToPrinterOnly Then
                If pstSettings IsNot Nothing Then
                    PrintPrev.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)
                Else
                    PrintPrev.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, False)
                End If
            Else
                PrintPrev.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages)
            End If

            ' Update flag to indicate that the manifest has been printed
            clsTMS_Manifest.UpdatePrintedFlag(_lManifestID, DBConnector.YesNoType.Yes, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
    End Sub

    ''' <summary>
    ''' Prints only the DG declaration. InitDGDocument reloads the view, so the constructor's rows
    ''' are not needed, but the format cache and _lManifestID from the constructor are. Images are
    ''' gathered only when at least one page was produced.
    ''' </summary>
    Public Sub PrintDangerousGoodsDeclaration(eManifestJobType As e_ManifestJobType, typConnection As clsConnectionVars, Optional bSendToPrinterOnly As Boolean = False, Optional pstSettings As System.Drawing.Printing.PrinterSettings = Nothing)
        Try
            Dim PrintPrev As New Print_Preview.PrintPreview(False)
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                PrintPrev.EditingMode = True
            End If

            ReDim _sPages(-1)

            InitDGDocument(_lManifestID, typConnection)
            AppendDGDocument(eManifestJobType, typConnection)

            If _sPages.Length > 0 Then
                clsPrinting.GetPrintingImages(_sPages(_sPages.Length - 1), _hstImages, typConnection)
            End If

            For i As Integer = 0 To _sPages.Length - 1
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                _stbCurrentPage.Replace("%PageNo%", CStr(i + 1))
                _stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length))
                _sPages(i) = _stbCurrentPage.ToString
            Next

            If bSendToPrinterOnly Then
                If pstSettings IsNot Nothing Then
                    PrintPrev.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)
                Else
                    PrintPrev.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, False)
                End If
            Else
                PrintPrev.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
    End Sub
#End Region ' PrintDocument
    ''' <summary>
    ''' Sums weight, cubic, items and amount over every row in the view. The row count becomes the
    ''' consignment total. This runs once before paging, after item rows were merged, so each
    ''' consignment line counts once.
    ''' </summary>
    Private Sub GetManifestGrandTotals(ByRef clsTotalsData As cls_ReportTotalsData, typConnection As clsConnectionVars)

        Try
            clsTotalsData.dGrandTotalWeight = 0
            clsTotalsData.dGrandTotalCubic = 0
            clsTotalsData.dGrandTotalItems = 0
            clsTotalsData.lGrandTotalConsignments = 0
            clsTotalsData.dGrandTotalConsignmentCost = 0

            ' Accumulate imperial and metric totals for weight and cubic
            For lRowCount As Long = 0 To _dtvView.Count - 1

                With _dtvView.Item(CInt(lRowCount))
                    clsTotalsData.dGrandTotalWeight += CDbl(gcmlFunction.GetValue(.Item("Weight").ToString, -1))
                    clsTotalsData.dGrandTotalCubic += CDbl(gcmlFunction.GetValue(.Item("Cubic").ToString, -1))
                    clsTotalsData.dGrandTotalItems += CDbl(gcmlFunction.GetValue(.Item("Items").ToString, -1))
                    clsTotalsData.dGrandTotalConsignmentCost += gcmlFunction.GetValue(.Item("TotalAmount").ToString, -1)
                End With

            Next lRowCount

            clsTotalsData.lGrandTotalConsignments = _dtvView.Count

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub
#Region " GetManifestHeader "
    ''' <summary>
    ''' Chooses the template before filling it. Load plan headers are used when the manifest status
    ''' is Unloaded and PRINT_LOAD_PLAN is Yes. Otherwise the SPA header is used when that format is
    ''' set, or the header for the job type, where anything other than Local uses line haul. Company
    ''' details come from the company info, subcontractor details from the creditor, depot and
    ''' manifest fields from the row at _iLineCounter, and totals from the grand totals.
    ''' </summary>
    Private Function GetManifestHeader(eManifestJobType As e_ManifestJobType, ByRef dSectionHeight As Double, clsTotalsData As cls_ReportTotalsData, typConnection As clsConnectionVars) As String
        Dim sManifestHeader As String = ""
        Dim sCompanyAddress As String = ""
        Dim sCompanyPostcode As String = ""
        Try

            Dim stbReport As New System.Text.StringBuilder
            Dim bPrintLoadPlan As Boolean = False
            ' Load plan templates can only be picked for Unloaded manifests. Every other status
            ' skips the default lookup.
            If CType(_eManifestStatus, e_ManifestStatus) = e_ManifestStatus.Unloaded Then
                If Val(_typManifestDefaults(typConnection).GetValue("PRINT_LOAD_PLAN", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                    bPrintLoadPlan = True
                End If
            End If

            If bPrintLoadPlan Then
                If eManifestJobType = e_ManifestJobType.Line_Haul Then
                    stbReport.Append(GetReportXML("LoadPlanLineHaulHeader", dSectionHeight, typConnection))
                ElseIf eManifestJobType = e_ManifestJobType.Local Then
                    stbReport.Append(GetReportXML("LoadPlanLocalHeader", dSectionHeight, typConnection))
                Else
                    stbReport.Append(GetReportXML("LoadPlanLineHaulHeader", dSectionHeight, typConnection))
                End If

            Else
                If _sSPAFormat = "SPA" Then
                    stbReport.Append(GetReportXML("ManifestLineHaulHeader_SPA", dSectionHeight, typConnection))
                Else
                    If eManifestJobType = e_ManifestJobType.Line_Haul Then
                        stbReport.Append(GetReportXML("ManifestLineHaulHeader", dSectionHeight, typConnection))
                    ElseIf eManifestJobType = e_ManifestJobType.Local Then
                        stbReport.Append(GetReportXML("ManifestLocalHeader", dSectionHeight, typConnection))
                    Else
                        stbReport.Append(GetReportXML("ManifestLineHaulHeader", dSectionHeight, typConnection))
                    End If


                End If
            End If


            stbReport.Replace("%PrintWhen%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")))
            stbReport.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            stbReport.Replace("%PrintedByName%", HttpUtility.HtmlEncode(ICS_Security.clsUser.GetUser(typConnection.chlHandler.UserID).Name))


            '   Work out company address etc from info stored in database
            With _typCompanyInfo
                With .PostalAddress
                    ' The address is built as three parts: the street text, then suburb, state and
                    ' postcode separated by spaces, with a line break after each.
                    sCompanyAddress = .Address & vbCrLf & .Suburb & " " & .[_StateCode] & " " & .Postcode & vbCrLf
                End With

                ' Update tab values
                stbReport.Replace("%CompanyName%", HttpUtility.HtmlEncode(.Name))
                stbReport.Replace("%CompanyAddress%", HttpUtility.HtmlEncode(sCompanyAddress))
                stbReport.Replace("%CompanyTelephone%", HttpUtility.HtmlEncode(.TelephoneNo))
                stbReport.Replace("%CompanyFax%", HttpUtility.HtmlEncode(.FaxNo))
                stbReport.Replace("%CompanyABN%", HttpUtility.HtmlEncode(.ABN))
                stbReport.Replace("%CompanyWeb%", HttpUtility.HtmlEncode(.WebAddress))
                stbReport.Replace("%CompanyEmail%", HttpUtility.HtmlEncode(.EmailAddress))
                stbReport.Replace("%CompanyContact%", HttpUtility.HtmlEncode(.OperationContact))

            End With

            ' These values come from the creditor loaded in the constructor. Without one, they
            ' come from the instances created in the field declarations.
            stbReport.Replace("%SubcontractorName%", HttpUtility.HtmlEncode(_typCreditor.Name))
            stbReport.Replace("%SubcontractorAddress%", HttpUtility.HtmlEncode(_typCreditorAddress.Address))
            sCompanyPostcode = _typCreditorAddress.Suburb & " " & _typCreditorAddress.Postcode
            stbReport.Replace("%SubcontractorPostCode%", HttpUtility.HtmlEncode(sCompanyPostcode))
            stbReport.Replace("%SubcontractorCountry%", HttpUtility.HtmlEncode(_typCreditorAddress._CountryDescription))
            stbReport.Replace("%FromDepotCode%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("FromDepotCode").ToString))
            stbReport.Replace("%FromDepotName%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("FromDepotName").ToString))
            stbReport.Replace("%FromDepotAddress%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("FromDepotAddress").ToString))
            stbReport.Replace("%FromDepotPostCode%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("FromDepotPostCode").ToString))
            stbReport.Replace("%FromDepotCountry%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("FromDepotCountry").ToString))
            stbReport.Replace("%ToDepotCode%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ToDepotCode").ToString))
            stbReport.Replace("%ToDepotName%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ToDepotName").ToString))
            stbReport.Replace("%ToDepotAddress%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ToDepotAddress").ToString))
            stbReport.Replace("%ToDepotPostCode%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ToDepotPostCode").ToString))
            stbReport.Replace("%ToDepotCountry%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ToDepotCountry").ToString))

            stbReport.Replace("%ManifestNumber%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("ManifestNumber").ToString))
            stbReport.Replace("%RouteCode%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("RouteCode").ToString))
            If Not IsDBNull(_dtvView.Item(_iLineCounter).Item("DateEntered")) Then
                stbReport.Replace("%DateEntered%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(_dtvView.Item(_iLineCounter).Item("DateEntered")), "DATE_Short")))
            Else
                stbReport.Replace("%DateEntered%", HttpUtility.HtmlEncode(""))
            End If


            ' The estimated start and finish tokens are filled only when the query returns those
            ' columns. Otherwise the placeholders stay in the output.
            If _dtvView.Table.Columns.Contains("EstStartDateTime") Then
                stbReport.Replace("%EstStartDateTime%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(_dtvView.Item(_iLineCounter).Item("EstStartDateTime")), "DATE_andTime")))
            End If

            If _dtvView.Table.Columns.Contains("EstFinishDateTime") Then
                stbReport.Replace("%EstFinishDateTime%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(_dtvView.Item(_iLineCounter).Item("EstFinishDateTime")), "DATE_andTime")))
            End If

            stbReport.Replace("%SealNumber%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("SealNumber").ToString))
            stbReport.Replace("%LoadedBy%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("LoadedBy").ToString))

            ' The cost is taken from the cursor row, which differs from the footer's figure, since
            ' the footer uses the last processed row's value.
            stbReport.Replace("%SubcontractorCost%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(_dtvView.Item(_iLineCounter).Item("SubcontractorCost").ToString, -1)), "Currency").ToString))

            stbReport.Replace("%Note%", HttpUtility.HtmlEncode(_dtvView.Item(_iLineCounter).Item("Note").ToString))


            ' Weight uses the "Decimal" format, cubic uses "Round_3", and items and consignment
            ' counts use plain ToString.
            stbReport.Replace("%GrandTotalWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalsData.dGrandTotalWeight, "Decimal")))
            stbReport.Replace("%GrandTotalCubic%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalsData.dGrandTotalCubic, "Round_3")))
            stbReport.Replace("%GrandTotalItems%", HttpUtility.HtmlEncode(clsTotalsData.dGrandTotalItems.ToString))
            stbReport.Replace("%GrandTotalConNotes%", HttpUtility.HtmlEncode(clsTotalsData.lGrandTotalConsignments.ToString))

            sManifestHeader = stbReport.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sManifestHeader
    End Function
#End Region ' GetManifestHeader

#Region " Get Manifest Footer "
    ''' <summary>
    ''' Places the footer at dPreferredStartHeight. The fixed %LineYFn% and %LineYCn% tags get set
    ''' offsets from that start, and every %FP&lt;number&gt;% tag becomes the number plus the start.
    ''' Manifest details come from row 0 and are blanked when the view is empty. Subcontractor tax
    ''' and total are computed from _dSubcontractorCost.
    ''' </summary>
    Private Function GetManifestFooter(dPreferredStartHeight As Double, clsTotalsData As cls_ReportTotalsData, ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
        Dim stbReport As New System.Text.StringBuilder
        Dim dPageFooterHeight As Double = dPreferredStartHeight
        Dim decSTax As Decimal
        Dim decTotalAmount As Decimal
        Dim decTaxRate As Decimal
        Try

            ' Matches %FP% followed by a whole or decimal number and a closing %, such as
            ' %FP12.5%. Group 1 captures the number.
            Dim ExprMatchXY As New System.Text.RegularExpressions.Regex("%FP((\d)+(\.(\d)+)?)%")
            Dim Matchs As System.Text.RegularExpressions.MatchCollection
            Dim iOffsetFromStart As Integer

            If _sSPAFormat = "SPA" Then
                stbReport.Append(GetReportXML("ManifestFooter_SPA", dSectionHeight, typConnection))

            Else
                stbReport.Append(GetReportXML("ManifestFooter", dSectionHeight, typConnection))
            End If

            ' The SetXMLPosition will only change the tabs if it finds the tab to change
            clsCommonFunctions.SetXMLPosition(stbReport, "LineY@", dPageFooterHeight, typConnection)

            ' Each tag's closing % keeps a short tag from matching inside a longer one. For
            ' example, %LineYF1% never matches within %LineYF10%, and %LineYF20% never matches
            ' within %LineYF20B%.
            stbReport.Replace("%LineYF1%", dPageFooterHeight)
            stbReport.Replace("%LineYF2%", dPageFooterHeight + 6)
            stbReport.Replace("%LineYF3%", dPageFooterHeight + 14)
            stbReport.Replace("%LineYF4%", dPageFooterHeight + 10)
            stbReport.Replace("%LineYF5%", dPageFooterHeight + 20)
            stbReport.Replace("%LineYF6%", dPageFooterHeight + 26)
            stbReport.Replace("%LineYF7%", dPageFooterHeight + 32)
            stbReport.Replace("%LineYF8%", dPageFooterHeight + 38)
            stbReport.Replace("%LineYF9%", dPageFooterHeight + 44)
            stbReport.Replace("%LineYF10%", dPageFooterHeight + 50)
            stbReport.Replace("%LineYF11%", dPageFooterHeight + 30)
            stbReport.Replace("%LineYF12%", dPageFooterHeight + 12)
            stbReport.Replace("%LineYF13%", dPageFooterHeight + 18)
            stbReport.Replace("%LineYF14%", dPageFooterHeight + 24)
            stbReport.Replace("%LineYF15%", dPageFooterHeight + 36)
            stbReport.Replace("%LineYF16%", dPageFooterHeight + 42)
            stbReport.Replace("%LineYF17%", dPageFooterHeight + 48)
            stbReport.Replace("%LineYF18%", dPageFooterHeight + 7.5)
            stbReport.Replace("%LineYF19%", dPageFooterHeight + 13.5)
            stbReport.Replace("%LineYF20%", dPageFooterHeight + 19.5)
            stbReport.Replace("%LineYF20B%", dPageFooterHeight + 25.5)
            stbReport.Replace("%LineYF21%", dPageFooterHeight + 31.5)
            stbReport.Replace("%LineYF22%", dPageFooterHeight + 37.5)
            stbReport.Replace("%LineYF23%", dPageFooterHeight + 43.5)
            stbReport.Replace("%LineYF24%", dPageFooterHeight + 7)
            stbReport.Replace("%LineYF25%", dPageFooterHeight + 27)

            stbReport.Replace("%LineYC1%", dPageFooterHeight + 6)
            stbReport.Replace("%LineYC2%", dPageFooterHeight + 7)
            stbReport.Replace("%LineYC3%", dPageFooterHeight + 8)
            stbReport.Replace("%LineYC4%", dPageFooterHeight + 10)
            stbReport.Replace("%LineYC5%", dPageFooterHeight + 10.5)
            stbReport.Replace("%LineYC6%", dPageFooterHeight + 12)
            stbReport.Replace("%LineYC7%", dPageFooterHeight + 13)
            stbReport.Replace("%LineYC8%", dPageFooterHeight + 14)
            stbReport.Replace("%LineYC9%", dPageFooterHeight + 15)
            stbReport.Replace("%LineYC10%", dPageFooterHeight + 18)
            stbReport.Replace("%LineYC11%", dPageFooterHeight + 19)
            stbReport.Replace("%LineYC12%", dPageFooterHeight + 20)
            stbReport.Replace("%LineYC13%", dPageFooterHeight + 21)
            stbReport.Replace("%LineYC14%", dPageFooterHeight + 24)
            stbReport.Replace("%LineYC15%", dPageFooterHeight + 25)
            stbReport.Replace("%LineYC16%", dPageFooterHeight + 26)
            stbReport.Replace("%LineYC17%", dPageFooterHeight + 27)
            stbReport.Replace("%LineYC18%", dPageFooterHeight + 30)
            stbReport.Replace("%LineYC19%", dPageFooterHeight + 32)

            ' Get the collection of all ref'd %FP% tags within the page footer
            Matchs = ExprMatchXY.Matches(stbReport.ToString)

            ' Add the preferred start height to each %FP% tag
            ' This Will work with any number of %FP% tags
            iOffsetFromStart = 0
            ' The matches come from a snapshot taken before any edit. Each replacement shifts
            ' later positions by the change in length, which iOffsetFromStart tracks. Example:
            ' with a start of 180, "%FP5%" (5 characters) becomes "185" (3 characters), so later
            ' matches move 2 characters left.
            For Each m As System.Text.RegularExpressions.Match In Matchs
                Dim xStart As Integer = m.Groups(0).Index
                Dim xLen As Integer = m.Groups(0).Length
                ' The captured number is parsed as a Double and added to the footer's start
                ' height, not to dPageFooterHeight.
                Dim dFound As Double = Double.Parse(m.Groups(1).Value) + dPreferredStartHeight
                Dim sFound As String = dFound.ToString

                stbReport.Remove(xStart + iOffsetFromStart, xLen)
                stbReport.Insert(xStart + iOffsetFromStart, dFound.ToString)

                ' So that when we substitute above will take into account all the previous values are replaced
                iOffsetFromStart += sFound.Length - xLen
            Next
            ' All these footer fields describe the manifest rather than a line, so row 0 is used.
            ' An empty view fills them with empty text instead.
            If _dtvView.Table.Rows.Count > 0 Then

                stbReport.Replace("%Note%", HttpUtility.HtmlEncode(_dtvView.Item(0).Item("Note").ToString))

                stbReport.Replace("%SubcontractorName%", HttpUtility.HtmlEncode(_dtvView.Item(0).Item("SubcontractorName").ToString))


                If Not IsDBNull(_dtvView.Item(0).Item("ETA")) Then
                    stbReport.Replace("%ETA%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(_dtvView.Item(0).Item("ETA")), "DATE_AndTime")))
                Else
                    stbReport.Replace("%ETA%", HttpUtility.HtmlEncode(""))
                End If

                stbReport.Replace("%ManifestNumber%", HttpUtility.HtmlEncode(_dtvView.Item(0).Item("ManifestNumber").ToString))
                stbReport.Replace("%Fleet%", HttpUtility.HtmlEncode(_dtvView.Item(0).Item("Fleet").ToString))

                stbReport.Replace("%SubcontractorInvoiceRef%", HttpUtility.HtmlEncode(_dtvView.Item(0).Item("SubcontractorInvoiceRef").ToString))
                stbReport.Replace("%DriverName%", HttpUtility.HtmlEncode(_dtvView.Item(0).Item("DriverName").ToString))
                stbReport.Replace("%Rego%", HttpUtility.HtmlEncode(_dtvView.Item(0).Item("Rego").ToString))
                stbReport.Replace("%CarrierName%", HttpUtility.HtmlEncode(_dtvView.Item(0).Item("CarrierName").ToString))
                stbReport.Replace("%TruckNo%", HttpUtility.HtmlEncode(_dtvView.Item(0).Item("FleetNo").ToString))

                If Not IsDBNull(_dtvView.Item(0).Item("DateEntered")) Then
                    stbReport.Replace("%DateEntered%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(_dtvView.Item(0).Item("DateEntered")), "DATE_Short")))
                Else
                    stbReport.Replace("%DateEntered%", HttpUtility.HtmlEncode(""))
                End If
            Else
                stbReport.Replace("%ManifestNumber%", HttpUtility.HtmlEncode(""))
                stbReport.Replace("%Note%", HttpUtility.HtmlEncode(""))

                stbReport.Replace("%SubcontractorName%", HttpUtility.HtmlEncode(""))
                stbReport.Replace("%ETA%", HttpUtility.HtmlEncode(""))
                stbReport.Replace("%Fleet%", HttpUtility.HtmlEncode(""))
                stbReport.Replace("%SubcontractorInvoiceRef%", HttpUtility.HtmlEncode(""))
                stbReport.Replace("%DriverName%", HttpUtility.HtmlEncode(""))
                stbReport.Replace("%Rego%", HttpUtility.HtmlEncode(""))
                stbReport.Replace("%CarrierName%", HttpUtility.HtmlEncode(""))
                stbReport.Replace("%DateEntered%", HttpUtility.HtmlEncode(""))
            End If

            stbReport.Replace("%PrintWhen%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")))
            stbReport.Replace("%PrintedBy%", HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            stbReport.Replace("%PrintedByName%", HttpUtility.HtmlEncode(ICS_Security.clsUser.GetUser(typConnection.chlHandler.UserID).Name))

            stbReport.Replace("%SubcontractorCost%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(_dSubcontractorCost, "Currency")))

            ' Example: a cost of 100 with a default tax rate of 10 gives 100 × 0.10 = 10.00 tax,
            ' rounded to 2 places, and a total of 110.00.
            decTaxRate = clsTax.GetDefaultTaxRate(typConnection)
            decSTax = Math.Round(_dSubcontractorCost * (decTaxRate * 0.01), 2)
            decTotalAmount = _dSubcontractorCost + decSTax
            stbReport.Replace("%SubcontractorGST%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decSTax, "Currency")))
            stbReport.Replace("%SubcontractorTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(decTotalAmount, "Currency")))
            stbReport.Replace("%SpecialInstructions%", HttpUtility.HtmlEncode(_typConsignment.Instructions))
            stbReport.Replace("%FreightType%", HttpUtility.HtmlEncode(_sFreightType))

            ' %TotalWeight% uses the current page's total. The remaining tokens use the totals for
            ' the whole manifest.
            stbReport.Replace("%TotalWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalsData.dPageTotalWeight, "Decimal")))
            stbReport.Replace("%GrandTotalWeight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalsData.dGrandTotalWeight, "Decimal")))
            stbReport.Replace("%GrandTotalCubic%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalsData.dGrandTotalCubic, "Round_3")))
            stbReport.Replace("%GrandTotalItems%", HttpUtility.HtmlEncode(clsTotalsData.dGrandTotalItems.ToString))
            stbReport.Replace("%GrandTotalConNotes%", HttpUtility.HtmlEncode(clsTotalsData.lGrandTotalConsignments.ToString))


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
        Return stbReport.ToString
    End Function
#End Region ' Get Manifest Footer

#Region " Get DG Weight Total "
    ''' <summary>
    ''' Places the summary at the page height at the time of the call: %LineYF1% at the current
    ''' height and %LineYF2% 6 units below. The kilogram and litre totals get their unit suffixes
    ''' appended after formatting.
    ''' </summary>
    Private Function GetDGWeightTotal(dTotalDGWeightKG As Double, dTotalDGWeightLT As Double, ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
        Dim stbReport As New System.Text.StringBuilder
        Dim dPageWorkingHeight As Double = _dCurrPageHeight
        Try

            stbReport.Append(GetReportXML("DangerousGoodsDecTotalQty", dSectionHeight, typConnection))

            stbReport.Replace("%TotalWeightKG%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dTotalDGWeightKG, "Decimal") & " Kg"))
            stbReport.Replace("%TotalWeightLT%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dTotalDGWeightLT, "Decimal") & " Lt"))

            stbReport.Replace("%LineYF1%", dPageWorkingHeight)
            stbReport.Replace("%LineYF2%", dPageWorkingHeight + 6)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
        Return stbReport.ToString
    End Function
#End Region ' Get DG Weight Total

#Region " Get Manifest Total "
    ''' <summary>
    ''' Placed at the current page height, like the DG summary. It shows the subcontractor cost from
    ''' the last processed row, plus the page's consignment amount and item total.
    ''' </summary>
    Private Function GetManifestTotal(ByRef clsTotalData As cls_ReportTotalsData, ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
        Dim stbReport As New System.Text.StringBuilder
        Dim dPageWorkingHeight As Double = _dCurrPageHeight
        Try

            If _sSPAFormat = "SPA" Then
                stbReport.Append(GetReportXML("ManifestTotal_SPA", dSectionHeight, typConnection))
            Else
                stbReport.Append(GetReportXML("ManifestTotal", dSectionHeight, typConnection))
            End If

            stbReport.Replace("%TotalSubcontCost%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(_dSubcontractorCost), "Currency")))

            stbReport.Replace("%TotalConsignAmount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dPageTotalConsignmentCost, "Currency")))

            stbReport.Replace("%PageTotalItems%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(clsTotalData.dPageTotalItems, "Decimal")))

            stbReport.Replace("%LineYF1%", dPageWorkingHeight)
            stbReport.Replace("%LineYF2%", dPageWorkingHeight + 6)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return stbReport.ToString
    End Function
#End Region ' GetManifestTotal

#Region " GetManifestFleet "
    ''' <summary>
    ''' The header template's NumField2 comes back through the first wrap-width slot and is used
    ''' here as the header row's height. Each fleet row adds one line template. LineYP tags are
    ''' positioned after every append, so each row gets its own Y value. On a query failure, only
    ''' the header is returned, with its template height.
    ''' </summary>
    Private Function GetManifestFleet(ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
        Dim stbReport As New System.Text.StringBuilder
        Try
            Dim sReportXMLHeader As String = ""
            Dim sReportXMLLine As String = ""
            Dim dv As DataView
            Dim dLineHdrHeight As Double
            Dim dLineHeight As Double
            Dim iRow As Integer
            Dim dWorkingHeight As Double
            dWorkingHeight = _dCurrPageHeight


            ' Header
            sReportXMLHeader = GetReportXML("ManifestFleet", dSectionHeight, typConnection, dLineHdrHeight)

            ' Line
            sReportXMLLine = GetReportXML("ManifestFleetLine", dLineHeight, typConnection)

            stbReport.Append(sReportXMLHeader)
            clsCommonFunctions.SetXMLPosition(stbReport, "LineYP", dWorkingHeight, typConnection)

            dWorkingHeight += dLineHdrHeight

            ' Fleet rows are filtered by the manifest loaded in the constructor, not by the view's
            ' rows.
            dv = typConnection.dbcConnector.GetDataView(clsTMS_ManifestFleet.GetSQL_TMS_ManifestFleet(" WHERE ManifestID = " & _typManifest.ID, typConnection))
            If dv Is Nothing OrElse dv.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
                Exit Try
            End If
            For iRow = 0 To dv.Count - 1
                ' Line start
                stbReport.Append(sReportXMLLine)
                clsCommonFunctions.SetXMLPosition(stbReport, "LineYP", dWorkingHeight, typConnection)

                ' Line details
                With dv.Item(iRow)
                    stbReport.Replace("%FleetNo%", HttpUtility.HtmlEncode(.Item("FleetNo").ToString))
                    stbReport.Replace("%RegistrationNo%", HttpUtility.HtmlEncode(.Item("RegistrationNo").ToString))
                    stbReport.Replace("%VehicleType%", HttpUtility.HtmlEncode(.Item("VehicleType").ToString))
                    stbReport.Replace("%VehicleTypeDesc%", HttpUtility.HtmlEncode(.Item("VehicleTypeDesc").ToString))
                End With

                dWorkingHeight += dLineHeight
            Next
            ' The reported height is the larger of the template's NumField1 and the space the rows
            ' actually used. Example: a header row of 6 plus three 5-unit rows gives 21, which
            ' beats a template height of 20.
            dSectionHeight = Math.Max(dSectionHeight, dWorkingHeight - _dCurrPageHeight)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
        Return stbReport.ToString
    End Function
#End Region ' GetManifestFleet

#Region " GetManifestDrivers "
    ''' <summary>
    ''' Follows the same layout as GetManifestFleet, but its rows come from the manifest's drivers
    ''' query.
    ''' </summary>
    Private Function GetManifestDrivers(ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
        Dim stbReport As New System.Text.StringBuilder
        Try
            Dim sReportXMLHeader As String = ""
            Dim sReportXMLLine As String = ""
            Dim dv As DataView
            Dim dLineHdrHeight As Double
            Dim dLineHeight As Double
            Dim iRow As Integer
            Dim dWorkingHeight As Double
            dWorkingHeight = _dCurrPageHeight


            ' Header
            sReportXMLHeader = GetReportXML("ManifestDrivers", dSectionHeight, typConnection, dLineHdrHeight)

            ' Line
            sReportXMLLine = GetReportXML("ManifestDriversLine", dLineHeight, typConnection)

            stbReport.Append(sReportXMLHeader)
            clsCommonFunctions.SetXMLPosition(stbReport, "LineYP", dWorkingHeight, typConnection)

            dWorkingHeight += dLineHdrHeight

            ' Driver rows are filtered by the manifest loaded in the constructor.
            dv = typConnection.dbcConnector.GetDataView(clsTMS_ManifestDriver.GetSQL_TMS_ManifestDriver(" WHERE ManifestID = " & _typManifest.ID, typConnection))
            If dv Is Nothing OrElse dv.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
                Exit Try
            End If
            For iRow = 0 To dv.Count - 1
                ' Line start
                stbReport.Append(sReportXMLLine)
                clsCommonFunctions.SetXMLPosition(stbReport, "LineYP", dWorkingHeight, typConnection)

                ' Line details
                With dv.Item(iRow)
                    stbReport.Replace("%EmployeeNo%", HttpUtility.HtmlEncode(.Item("EmployeeNo").ToString))
                    stbReport.Replace("%EmployeeName%", HttpUtility.HtmlEncode(.Item("Name").ToString))
                    stbReport.Replace("%Category%", HttpUtility.HtmlEncode(.Item("Category").ToString))
                    stbReport.Replace("%LicenseType%", HttpUtility.HtmlEncode(.Item("LicenseType").ToString))
                    stbReport.Replace("%DriverDepot%", HttpUtility.HtmlEncode(.Item("Depot").ToString))
                End With

                dWorkingHeight += dLineHeight
            Next
            ' The height returned is the larger of the template height and the header row plus all
            ' driver rows.
            dSectionHeight = Math.Max(dSectionHeight, dWorkingHeight - _dCurrPageHeight)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
        Return stbReport.ToString
    End Function
#End Region ' GetManifestDrivers

#Region " GetManifestTimes "
    ''' <summary>
    ''' Follows the same layout as GetManifestFleet, but its rows come from the manifest's timings
    ''' query. Null estimated start or end times print as empty text.
    ''' </summary>
    Private Function GetManifestTimes(ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
        Dim stbReport As New System.Text.StringBuilder
        Try
            Dim sReportXMLHeader As String = ""
            Dim sReportXMLLine As String = ""
            Dim dv As DataView
            Dim dLineHdrHeight As Double
            Dim dLineHeight As Double
            Dim iRow As Integer
            Dim dWorkingHeight As Double
            Dim sWhere As String = ""

            dWorkingHeight = _dCurrPageHeight


            ' Header
            sReportXMLHeader = GetReportXML("ManifestTimes", dSectionHeight, typConnection, dLineHdrHeight)

            ' Line
            sReportXMLLine = GetReportXML("ManifestTimesLine", dLineHeight, typConnection)

            stbReport.Append(sReportXMLHeader)
            clsCommonFunctions.SetXMLPosition(stbReport, "LineYP", dWorkingHeight, typConnection)

            dWorkingHeight += dLineHdrHeight

            ' Load Query
            sWhere = " WHERE ManifestID = " & _typManifest.ID
            ' When MF_PRINT_TIMES_CNONLY is Yes, timing rows not tied to a consignment are left
            ' out.
            If Val(_typManifestDefaults(typConnection).GetValue("MF_PRINT_TIMES_CNONLY", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.Yes(typConnection) Then
                sWhere &= " AND ConsignmentID > 0 "
            End If
            dv = typConnection.dbcConnector.GetDataView(clsTMS_ManifestTimes.GetSQL_TMS_ManifestTimes_PrintDetail(sWhere, typConnection))
            If dv Is Nothing OrElse dv.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
                Exit Try
            End If
            For iRow = 0 To dv.Count - 1
                ' Line start
                stbReport.Append(sReportXMLLine)
                clsCommonFunctions.SetXMLPosition(stbReport, "LineYP", dWorkingHeight, typConnection)

                ' Line details
                With dv.Item(iRow)
                    stbReport.Replace("%TimeCode%", HttpUtility.HtmlEncode(.Item("Code").ToString))
                    stbReport.Replace("%TimeDesc%", HttpUtility.HtmlEncode(.Item("Description").ToString))
                    stbReport.Replace("%ConsignmentNo%", HttpUtility.HtmlEncode(.Item("ConsignmentNo").ToString))
                    stbReport.Replace("%ConsignmentRef%", HttpUtility.HtmlEncode(.Item("ConsignmentRef").ToString))
                    stbReport.Replace("%SenderCode%", HttpUtility.HtmlEncode(.Item("SenderCode").ToString))
                    stbReport.Replace("%SenderName%", HttpUtility.HtmlEncode(.Item("SenderName").ToString))
                    stbReport.Replace("%ReceiverCode%", HttpUtility.HtmlEncode(.Item("ReceiverCode").ToString))
                    stbReport.Replace("%ReceiverName%", HttpUtility.HtmlEncode(.Item("ReceiverName").ToString))
                    If IsDBNull(.Item("EstStartTime")) Then
                        stbReport.Replace("%EstStartTime%", HttpUtility.HtmlEncode(""))
                    Else
                        stbReport.Replace("%EstStartTime%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("EstStartTime")), "DATE_AndTime")))
                    End If
                    If IsDBNull(.Item("EstEndTime")) Then
                        stbReport.Replace("%EstEndTime%", HttpUtility.HtmlEncode(""))
                    Else
                        stbReport.Replace("%EstEndTime%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("EstEndTime")), "DATE_AndTime")))
                    End If

                End With

                dWorkingHeight += dLineHeight
            Next
            ' The height returned is the larger of the template height and the header row plus all
            ' timing rows.
            dSectionHeight = Math.Max(dSectionHeight, dWorkingHeight - _dCurrPageHeight)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
        Return stbReport.ToString
    End Function
#End Region ' GetManifestTimes

#Region " Get Manifest Lines "
    ''' <summary>
    ''' Builds consignment rows from the cursor until the space runs out, accumulating page totals
    ''' and raising bAnyDangerousGoods when a row has a DGFlag. Each row may be followed by its
    ''' item-number line. The section height comes back through ByRef, and _iLineCounter is left on
    ''' the first row that did not fit.
    ''' </summary>
    Private Function GetManifestLines(dAvailable As Double, ByRef dSectionHeight As Double, ByRef clsTotalData As cls_ReportTotalsData, ByRef bAnyDangerousGoods As Boolean, bShowPrices As Boolean, typConnection As clsConnectionVars) As String

        Dim sLines As String = ""
        Dim stbReport As New System.Text.StringBuilder
        Dim dHeight As Double
        Dim sXML As String = ""
        Dim dWordWrapWidth1 As Double
        Dim dWordWrapWidth2 As Double
        Dim dMinHeight As Double
        Dim dConsignRef1Height As Double
        Dim dTotalAmount As Double
        Dim sAnnotation As String = ""
        Dim dTemp As Decimal
        Dim lConsignmentID As Long = 0     '   init to prevent warning

        Try
            ' store the crrent page height as from here, every line will add the cummulative
            ' line height
            Dim dWorkingHeight As Double = _dCurrPageHeight
            ' The SPA line template is chosen when that format is set. Its NumField3 is the wrap
            ' width for FreightDesc.
            If _sSPAFormat = "SPA" Then
                sXML = GetReportXML("ManifestLine_SPA", dHeight, typConnection, dWordWrapWidth1, dWordWrapWidth2)
            Else
                sXML = GetReportXML("ManifestLine", dHeight, typConnection, dWordWrapWidth1, dWordWrapWidth2)
            End If

            ' check if we passed the point where no more room is left
            If dAvailable < dHeight Then
                Exit Function
            End If

            ' minimum height is either passed in height or the height needed by address record lines
            dMinHeight = dHeight
            If _iLineCounter > _dtvView.Count - 1 Then
                sLines = stbReport.ToString
                Return sLines
            End If

            ' The shared cursor is the loop variable, so the next page resumes exactly where this
            ' one stopped.
            For _iLineCounter = _iLineCounter To _dtvView.Count - 1
                'Get the required height for this row based on the estimated height returned for
                'each floating text field (the consignment FreightDesc)

                ' Only get page height if FreightDesc exists in XML
                If dWordWrapWidth2 <> 0 Then
                    ' Wrapping is measured only when the template defines a FreightDesc width.
                    ' Otherwise every row keeps the template height.
                    dConsignRef1Height = clsCommonFunctions.GetWrappedTextHeight(_dtvView.Item(_iLineCounter).Item("FreightDesc").ToString, dWordWrapWidth2, typConnection, dMinHeight, "Verdana", 9, FontStyle.Regular)
                    dHeight = Math.Max(dMinHeight, dConsignRef1Height)
                End If

                ' The dSectionHeight > 0 test means the first row of a call is always placed, even
                ' if it is taller than the space left, so every page carries at least one row.
                If dAvailable < dHeight AndAlso dSectionHeight > 0 Then
                    _bMoreToCome = True
                    Exit For
                End If

                stbReport.Append(sXML)
                ' Each row's Y values come from the working height, which advances by each row's
                ' height.
                stbReport.Replace("%LineY1%", dWorkingHeight)
                stbReport.Replace("%LineY2%", dWorkingHeight + 1)

                clsCommonFunctions.SetXMLPosition(stbReport, "LineYUnder", dWorkingHeight, typConnection)

                ' use this variable to make the code more readable below
                With _dtvView.Item(_iLineCounter)

                    ' Get the consignment ID for this manifest line so that we can tell if the manifest line is incomplete
                    ' (if item details for any items are not shipped).  
                    If IsDBNull(.Item("ConsignmentID")) Then
                        ' A null consignment ID becomes 0 before being passed to
                        ' ConsignmentIsIncomplete.
                        lConsignmentID = 0
                    Else
                        lConsignmentID = CLng(.Item("ConsignmentID"))
                    End If

                    ' GetFieldValue returns empty text when the query has no such column, so
                    ' templates can use these tokens with any query.
                    stbReport.Replace("%SenderCode%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "SenderCode", typConnection)))
                    stbReport.Replace("%ReceiverCode%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "ReceiverCode", typConnection)))
                    stbReport.Replace("%SenderName%", HttpUtility.HtmlEncode(.Item("SenderName").ToString))
                    stbReport.Replace("%ReceiverName%", HttpUtility.HtmlEncode(.Item("ReceiverName").ToString))
                    stbReport.Replace("%Suburb%", HttpUtility.HtmlEncode(.Item("Suburb").ToString))

                    stbReport.Replace("%Consignment_Number%", HttpUtility.HtmlEncode(.Item("Consignment_Number").ToString))

                    stbReport.Replace("%Consignment_Reference%", HttpUtility.HtmlEncode(.Item("Consignment_Reference").ToString))
                    stbReport.Replace("%Consignment_Instructions%", HttpUtility.HtmlEncode(.Item("Consignment_Instructions").ToString))
                    stbReport.Replace("%Container_Number%", HttpUtility.HtmlEncode(.Item("ContainerNo").ToString))

                    stbReport.Replace("%FreightDesc%", HttpUtility.HtmlEncode(.Item("FreightDesc").ToString))

                    stbReport.Replace("%FreightType%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "FreightType", typConnection)))

                    stbReport.Replace("%DebtorNumber%", HttpUtility.HtmlEncode(.Item("DebtorNo").ToString))

                    ' Print-name and signature fields are filled with underscores for handwriting.
                    stbReport.Replace("%PrintName%", HttpUtility.HtmlEncode("___________"))
                    stbReport.Replace("%Signature%", HttpUtility.HtmlEncode("___________"))

                    ' Display values pass through gcmlFunction.GetValue with 2 decimals for the
                    ' Decimal format, or 0 for the _Integer variants, before formatting.
                    stbReport.Replace("%Items%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("Items").ToString, 2)), "Decimal")))
                    stbReport.Replace("%Pallets%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("Pallets").ToString, 2)), "Decimal")))
                    stbReport.Replace("%PalletSpaces%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("PalletSpaces").ToString, 2)), "Decimal")))
                    stbReport.Replace("%Weight%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("Weight").ToString, 2)), "Decimal")))
                    stbReport.Replace("%Items_Integer%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("Items").ToString, 0)), "Integer")))
                    stbReport.Replace("%Pallets_Integer%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("Pallets").ToString, 0)), "Integer")))
                    stbReport.Replace("%Weight_Integer%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("Weight").ToString, 0)), "Integer")))
                    ' Cubic is a high-precision value (3DP should really be enough!)
                    stbReport.Replace("%Cubic%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("Cubic").ToString, 3)), "Round_3")))
                    If bShowPrices Then
                        ' Without pricing permission, the line amount prints blank. It is still
                        ' added to the page total below.
                        stbReport.Replace("%TotalAmount%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(.Item("TotalAmount").ToString, 3)), "Currency")))
                    Else
                        stbReport.Replace("%TotalAmount%", HttpUtility.HtmlEncode(""))
                    End If
                    Try
                        ' A null cost reads as 0, so no row keeps the previous row's cost.
                        dTemp = gcmlFunction.GetValue(.Item("SubcontractorCost").ToString, -1)

                        ' This field is overwritten on every row. The footer and totals show
                        ' whichever row was processed last before they were built.
                        _dSubcontractorCost = dTemp
                    Catch ex As Exception

                    End Try
                    stbReport.Replace("%SubcontractorCost%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(dTemp, "Currency")))
                    stbReport.Replace("%SalesInvNo%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "SalesInvNo", typConnection)))
                    stbReport.Replace("%SalesInvTotal%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(GetFieldValue(_dtvView, _iLineCounter, "SalesInvTotal", typConnection), -1)), "Currency")))
                    stbReport.Replace("%SalesDelRunCode%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "SalesDelRunCode", typConnection)))
                    stbReport.Replace("%CODTerms%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "CODTerms", typConnection)))

                    stbReport.Replace("%NumDrops%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(GetFieldValue(_dtvView, _iLineCounter, "NumDrops", typConnection), 0)), "Integer")))
                    stbReport.Replace("%NumCons%", HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CDbl(gcmlFunction.GetValue(GetFieldValue(_dtvView, _iLineCounter, "NumCons", typConnection), 0)), "Integer")))


                    ' Accumulate imperial and metric totals for weight and cubic
                    clsTotalData.dPageTotalConsignmentCost += gcmlFunction.GetValue(.Item("TotalAmount").ToString, -1)
                    ' These page totals feed the subtotal and footer built after this call, and
                    ' are zeroed by PrintDocument at the start of the next page.
                    clsTotalData.dPageTotalWeight += CDbl(gcmlFunction.GetValue(.Item("Weight").ToString, -1))
                    clsTotalData.dPageTotalCubic += CDbl(gcmlFunction.GetValue(.Item("Cubic").ToString, -1))
                    clsTotalData.dPageTotalItems += CDbl(gcmlFunction.GetValue(.Item("Items").ToString, -1))
                    clsTotalData.lPageTotalConsignments += 1

                    ' A null flag prints blank. Only a non-empty flag marks the manifest as having
                    ' dangerous goods.
                    If Not IsDBNull(.Item("DGFlag")) Then
                        stbReport.Replace("%DGFlag%", HttpUtility.HtmlEncode(.Item("DGFlag").ToString))
                        If .Item("DGFlag") <> "" Then
                            ' if any line has dangerous goods - set the flag to true
                            ' - it's used to indicnate wether or not to add the extra pages of DG
                            bAnyDangerousGoods = True
                        End If
                    Else
                        stbReport.Replace("%DGFlag%", HttpUtility.HtmlEncode(""))
                    End If

                    stbReport.Replace("%DGClass%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "DGClass", typConnection)))
                    stbReport.Replace("%DGDetails%", HttpUtility.HtmlEncode(GetFieldValue(_dtvView, _iLineCounter, "DGDetails", typConnection)))

                    ' Set an indicator for incomplete consignments on the manifest (the manifest may be complete but 
                    ' the consignment may be incomplete.  Call functin to test this...
                    If _dtvView.Table.Columns.Contains("YNIncomplete") Then
                        ' This costs two database queries per printed row, and its "Y" or "N"
                        ' result is inserted as is.
                        sAnnotation = ConsignmentIsIncomplete(lConsignmentID, typConnection)
                        stbReport.Replace("%YNIncomplete%", sAnnotation)

                    Else
                        stbReport.Replace("%YNIncomplete%", HttpUtility.HtmlEncode(""))
                    End If
                    stbReport.Replace("%DepartTime%", HttpUtility.HtmlEncode(""))

                    ' The row's height is charged before the item line, whose height is added
                    ' separately below.
                    dWorkingHeight += dHeight
                    dSectionHeight = dSectionHeight + dHeight
                    dAvailable -= dHeight

                    ' Insert the item lines for this consignment line just before we exit the consignment line loop
                    If _dtvView.Table.Columns.Contains("CNItemLineID") AndAlso Val(.Item("CNItemLineID").ToString) > 0 Then
                        ' Only rows merged by ProcessCNItemLines carry a positive CNItemLineID.
                        ' dTotalAmount serves here as a scratch variable for the item line's
                        ' height and is reset to 0 after use.
                        stbReport.Append(GetItemLine(dWorkingHeight, dTotalAmount, typConnection))
                        dWorkingHeight += dTotalAmount
                        dSectionHeight = dSectionHeight + dTotalAmount
                        dAvailable -= dTotalAmount
                        dTotalAmount = 0
                    End If
                End With

            Next

            sLines = stbReport.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sLines
    End Function
#End Region ' Get Manifest Lines

#Region " GetItemLine "
    ''' <summary>
    ''' Lists the item numbers recorded in the Items table for the cursor row's consignment and line
    ''' as a comma-separated string, then places the ItemLine template's LineY tags at dHeight.
    ''' Example: items 3, 4 and 7 give "3, 4, 7". The template's NumField1 comes back as
    ''' dSectionHeight.
    ''' </summary>
    Private Function GetItemLine(dHeight As Double, ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
        Dim sItemLine As String = ""

        Try
            Dim stbReport As New System.Text.StringBuilder
            ' Get the items which need to go into the Item box for the consignment
            Dim dvCNItems As New DataView(_dtvView.Table.DataSet.Tables(1))
            Dim sItemList As String = ""
            Dim drv As DataRowView

            drv = _dtvView.Item(_iLineCounter)
            ' The filter is built by concatenating the row's IDs into the expression.
            dvCNItems.RowFilter = "ConsignmentID = " & drv.Item("ConsignmentID") & " AND ConsignmentLineID = " & drv.Item("ConsignmentLineID")

            ' Compose a commlist of the item numbers for this consignment line
            For j As Integer = 0 To dvCNItems.Count - 1
                If sItemList <> "" Then
                    sItemList &= ", "
                End If
                sItemList &= dvCNItems.Item(j).Item("ItemNo").ToString
            Next j

            ' Get height of structure for this item
            stbReport.Append(GetReportXML("ItemLine", dSectionHeight, typConnection))

            stbReport.Replace("%LineNo%", HttpUtility.HtmlEncode(sItemList))
            clsCommonFunctions.SetXMLPosition(stbReport, "LineY", dHeight, typConnection)

            sItemLine = stbReport.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
        Return sItemLine
    End Function
#End Region

#Region " GetManifestLineHeader "
    ''' <summary>
    ''' Places the ManifestLineHeader template at the current page height. Its NumField1 comes back
    ''' as the section height.
    ''' </summary>
    Private Function GetManifestLineHeader(ByRef dSectionHeight As Double, typConnection As clsConnectionVars) As String
        Dim stbReport As New System.Text.StringBuilder
        Try
            Dim sManifestLineHeader As String = ""
            Dim dPageHeight As Double = _dCurrPageHeight
            sManifestLineHeader = GetReportXML("ManifestLineHeader", dSectionHeight, typConnection)

            ' Apply the page height
            stbReport.Append(sManifestLineHeader)
            clsCommonFunctions.SetXMLPosition(stbReport, "LineYP", dPageHeight, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return stbReport.ToString
    End Function
#End Region ' GetManifestLineHeader

#Region " General Functions "
    ''' <summary>
    ''' Returns empty text when the column is absent, so callers can use it for optional query
    ''' columns. It indexes Table.Rows by iRow rather than the view row. Errors are reported and
    ''' also return empty text.
    ''' </summary>
    Private Shared Function GetFieldValue(dtvView As DataView, iRow As Integer, sFieldName As String, typConnection As clsConnectionVars) As String
        Dim sValue As String = ""
        Try
            If dtvView.Table.Columns.Contains(sFieldName) Then
                sValue = dtvView.Table.Rows.Item(iRow).Item(sFieldName).ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sValue
    End Function


    ''' <summary>
    ''' Looks up the template by name in the shared cache. It returns TextField4 and sets the height
    ''' from NumField1 and the two widths from NumField2 and NumField3. An unknown name returns
    ''' empty text and leaves the ByRef outputs unchanged. A cache that was never loaded raises an
    ''' error, which is reported, and empty text is returned.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef dSectionHeight As Double, typConnection As clsConnectionVars, Optional ByRef dWordWrapWidth1 As Double = 0, Optional ByRef dWordWrapWidth2 As Double = 0) As String

        ' clear function scope variable to an unknown value
        Dim sValue As String = ""

        Try
            Dim typFormat As ManageParameters.cls_Param
            typFormat = CType(_hstFormats.Item(sReportName), ManageParameters.cls_Param)

            If typFormat IsNot Nothing Then
                sValue = typFormat.TextField4
                dSectionHeight = typFormat.NumField1
                dWordWrapWidth1 = typFormat.NumField2
                dWordWrapWidth2 = typFormat.NumField3
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sValue
    End Function
#End Region ' General Functions

#Region " PrintDocument "
    ''' <summary>
    ''' Interactive entry point. It reads the print defaults, shows the options dialog when any
    ''' option is on or shown, and returns False on Cancel. When only the manifest is wanted and no
    ''' storage categories are chosen, it prints the manifest alone. Otherwise it sends the
    ''' manifest, pick slip, consignments, invoices and stored documents each to their own printer,
    ''' collating per consignment when configured.
    ''' </summary>
    Public Shared Function PrintManifest(lManifestID As Long, typConnection As clsConnectionVars, Optional sManifestNo As String = "", Optional eManifestJobType As e_ManifestJobType = -1, Optional bPrintManifest As Boolean = True) As Boolean

        Dim bSuccess As Boolean = False
        Try

            Dim dlgPrint As New frmPrintManifestOption
            Dim bPrintManifestConsignment As Boolean = PrintManifestConsignment(typConnection)
            Dim bPrintClientInvoice As Boolean = PrintClientInvoice(typConnection)
            Dim bPrintPickSlip As Boolean = PrintPickSlip(typConnection)
            Dim bShowPrintStorageCategories As Boolean = ShowPrintStorageCategories(typConnection)
            Dim bFirstPass As Boolean = True
            Dim objFormsReportFormat As New clsFormsReportFormat(typConnection)
            Dim lReportItemID As Long
            Dim typFormat As cls_FormsReportFormat
            Dim sPrinterTIFF As String = ""
            Dim sPrinterPickSlip As String = ""
            Dim sPrinterClientInvoice As String = ""
            Dim sPrinterConsignment As String = ""

            Dim dicCategoryPrinters As New Dictionary(Of Long, String)
            Dim bCollate As Boolean = CollateStorageCategories(typConnection)

            ' The default job type of -1 is not Local, so it falls to the line-haul report item.
            If eManifestJobType = e_ManifestJobType.Local Then
                lReportItemID = clsParamVar.GetID(typConnection, "ICS_FORMS_REPORT_ITEM", CInt(enumICSFormsReportItem.Manifest_Local), ManageParameters.ReturnTypes.NumField1, False)
            Else
                lReportItemID = clsParamVar.GetID(typConnection, "ICS_FORMS_REPORT_ITEM", CInt(enumICSFormsReportItem.Manifest_Line_Haul), ManageParameters.ReturnTypes.NumField1, False)
                ' Storage docs do not apply to line haul manifests
                bShowPrintStorageCategories = False
            End If

            ' When the report format's default destination is DirectToPrinter, the dialog opens
            ' with preview off and the manifest goes straight to the chosen printer.
            typFormat = objFormsReportFormat.GetFormsReportFormat(" WHERE [ReportItemID] = " & lReportItemID)
            If clsParamVar.GetEnum(typConnection, "ICS_FORMS_REPORT_DESTINATION", typFormat.DefaultOutputTypeID, ManageParameters.ReturnTypes.NumField1, False) = enumICSFormsOutputDestination.DirectToPrinter Then
                bFirstPass = False
            End If

            If bPrintManifestConsignment OrElse bPrintClientInvoice OrElse bPrintPickSlip OrElse ShowPrintClientInvoice(typConnection) OrElse ShowPrintManifestConsignment(typConnection) OrElse ShowPrintPickSlip(typConnection) Then
                With dlgPrint
                    .ConnectionObject = typConnection
                    .PreviewManifest = bFirstPass
                    .chkManifest.Checked = bPrintManifest

                    .chkConsignment.Checked = bPrintManifestConsignment
                    .chkClientInvoice.Checked = bPrintClientInvoice
                    .chkPickSlip.Checked = bPrintPickSlip

                    If bPrintManifestConsignment OrElse ShowPrintManifestConsignment(typConnection) Then
                        .chkConsignment.Visible = True
                    Else
                        .chkConsignment.Visible = False
                    End If
                    If bPrintClientInvoice OrElse ShowPrintClientInvoice(typConnection) Then
                        .chkClientInvoice.Visible = True
                    Else
                        .chkClientInvoice.Visible = False
                    End If
                    If bPrintPickSlip OrElse ShowPrintPickSlip(typConnection) Then
                        .chkPickSlip.Visible = True
                    Else
                        .chkPickSlip.Visible = False
                    End If

                    If bShowPrintStorageCategories Then
                        ConfigureDocumentStorageCheckboxes(dlgPrint, typConnection)
                    End If

                    ' Closing the dialog without OK aborts everything and returns False.
                    If .ShowDialog(typConnection.chlHandler.ApplicationObject) <> DialogResult.OK Then
                        Return False
                    End If

                    bPrintManifest = .chkManifest.Checked
                    bPrintManifestConsignment = .chkConsignment.Checked
                    bPrintClientInvoice = .chkClientInvoice.Checked
                    bPrintPickSlip = .chkPickSlip.Checked
                    If bShowPrintStorageCategories Then

                        dicCategoryPrinters = GetCategoryPrints(dlgPrint, typConnection)

                    End If
                    sPrinterTIFF = dlgPrint.cmbManifestPrinter.Text
                    If dlgPrint.cmbConsignmentPrinter.SelectedItem IsNot Nothing Then
                        sPrinterConsignment = dlgPrint.cmbConsignmentPrinter.Text
                    End If
                    If dlgPrint.cmbPickSlipPrinter.SelectedItem IsNot Nothing Then
                        sPrinterPickSlip = dlgPrint.cmbPickSlipPrinter.Text
                    End If
                    If .cmbClientInvoicePrinter.SelectedItem IsNot Nothing Then
                        sPrinterClientInvoice = .cmbClientInvoicePrinter.Text
                    End If

                End With
            End If
            Dim PrintPrev As New Print_Preview.PrintPreview(False)
            Dim pstSettings As New Drawing.Printing.PrinterSettings
            ' The single-document path applies only when the manifest is the only document
            ' selected and no storage category printer was chosen.
            If (bPrintManifest AndAlso Not bPrintManifestConsignment AndAlso Not bPrintClientInvoice AndAlso Not bPrintPickSlip) And (Not bShowPrintStorageCategories OrElse dicCategoryPrinters.Count = 0) Then
                ' When not previewing, the manifest goes to the printer picked in the dialog. When
                ' previewing, default settings are passed.
                If Not bFirstPass Then
                    pstSettings = New Drawing.Printing.PrinterSettings With {
                        .PrinterName = sPrinterTIFF
                        }
                End If
                If (eManifestJobType = e_ManifestJobType.Local) And PrintTallySheet(typConnection) Then
                    clsPrintManifestTallySheet.PrintTallySheet(lManifestID, typConnection, pstSettings)
                Else
                    ' Print the old manifest form using ICSForms
                    PrintManifestICSForm(typConnection, eManifestJobType, lManifestID, bSendToPrinterOnly:=Not bFirstPass, pstSettings:=pstSettings)
                End If

            Else
                ' One settings object is shared across documents, and PrinterName is set before
                ' each document prints.
                pstSettings = New Drawing.Printing.PrinterSettings
                If bPrintManifest Then
                    pstSettings.PrinterName = sPrinterTIFF
                    If (eManifestJobType = e_ManifestJobType.Local) And PrintTallySheet(typConnection) Then
                        clsPrintManifestTallySheet.PrintTallySheet(lManifestID, typConnection, pstSettings)
                    Else
                        PrintManifestICSForm(typConnection, eManifestJobType, lManifestID, bSendToPrinterOnly:=True, pstSettings:=pstSettings)
                    End If
                End If
                If bPrintPickSlip Then
                    pstSettings.PrinterName = sPrinterPickSlip

                    ' The pick slip is printed through the generic form printer with the manifest
                    ' ID as its single criterion.
                    clsCommonFunctions.GenericPrintICSForm(
                        typConnection,
                        enumICSFormsReportItem.Manifest_PickSlip,
                        "ManifestID",
                        lManifestID,
                        pstSettings,
                        enumICSFormsOutputDestination.Unknown,
                        1,
                        0,
                        Nothing)
                End If

                If bCollate Then
                    ' Collating interleaves each consignment's documents: the consignment note,
                    ' then its invoice, then its stored documents. It applies only when
                    ' consignments are selected and at least one category printer was picked.
                    If bPrintManifestConsignment AndAlso dicCategoryPrinters.Count > 0 Then

                        Dim lConsignmentItems As New List(Of Long)
                        Dim strInvoiceDirectory As String = ""
                        lConsignmentItems = clsPrintManifestConsignment.GetManifestConsignmentsID(lManifestID, typConnection)
                        If bPrintClientInvoice Then
                            strInvoiceDirectory = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.ConsignmentInvoiceDocument, typConnection)
                        End If
                        ' The printer name is reset to the consignment printer at the top of every
                        ' iteration, because the invoice step may have switched it.
                        For Each lConsignmentID As Long In lConsignmentItems
                            ' Print the Consignment consignment using ICSForms
                            pstSettings.PrinterName = sPrinterConsignment

                            ' Invoices for the consignment are sent to the invoice printer when
                            ' one was chosen, otherwise to the consignment printer.
                            clsConsignment.PrintConsignment(lConsignmentID, Nothing, pstSettings, typConnection)

                            ' The invoice directory was resolved once before the loop.
                            If bPrintClientInvoice Then
                                ' Print client invoice consignment
                                If sPrinterClientInvoice <> "" Then
                                    pstSettings.PrinterName = sPrinterClientInvoice
                                End If
                                bSuccess = clsTMS_ThirdPartyInvoice.PrintInvoice(lConsignmentID, strInvoiceDirectory, pstSettings, typConnection)
                            End If
                            If bShowPrintStorageCategories Then
                                If dicCategoryPrinters.Count > 0 Then
                                    ' Passing the consignment ID restricts the stored documents to
                                    ' this consignment's customer orders.
                                    PrintDocumentStorageDocuments(dicCategoryPrinters, typConnection, lManifestID, lConsignmentID)
                                End If
                            End If

                        Next
                    Else
                        ' Without collation, all consignments and invoices print in one batch,
                        ' followed by all stored documents for the manifest.
                        pstSettings.PrinterName = sPrinterConsignment
                        bSuccess = clsPrintManifestConsignment.PrintManifestConsignment(lManifestID, sManifestNo, pstSettings, typConnection, bPrintManifestConsignment, bPrintClientInvoice)

                        If bShowPrintStorageCategories Then
                            If dicCategoryPrinters.Count > 0 Then
                                PrintDocumentStorageDocuments(dicCategoryPrinters, typConnection, lManifestID)
                            End If
                        End If
                    End If
                Else

                    pstSettings.PrinterName = sPrinterConsignment
                    bSuccess = clsPrintManifestConsignment.PrintManifestConsignment(lManifestID, sManifestNo, pstSettings, typConnection, bPrintManifestConsignment, bPrintClientInvoice)

                    If bShowPrintStorageCategories Then
                        If dicCategoryPrinters.Count > 0 Then
                            PrintDocumentStorageDocuments(dicCategoryPrinters, typConnection, lManifestID)
                        End If
                    End If
                End If


            End If
            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Shows one checkbox and printer combo per storage category whose FlagField1 is Yes and whose
    ''' NumField1 matches the storage reference type. The first category reuses the designer's
    ''' controls. Each later one is stacked 3 units below the previous pair. Controls are named
    ''' chk{ID} and cmb{ID}Printer, which GetCategoryPrints depends on. The group and form grow to
    ''' fit.
    ''' </summary>
    Private Shared Sub ConfigureDocumentStorageCheckboxes(frm As frmPrintManifestOption, typConnection As clsConnectionVars)

        Dim cmbPrinter As ComboBox = New ComboBox
        Dim dvCat As New DataView
        Try
            Dim chkNew As CheckBox
            Dim cmbNew As ComboBox
            Dim chkPrev As CheckBox = Nothing

            Dim lRefTypeID As Long = clsParamVar.GetID(typConnection, "DOC_STORAGE_REF_TYPE", 18, ManageParameters.ReturnTypes.NumField1, False)
            dvCat = clsParamVar.GetParamDataView(typConnection, "DOCUMENT_STORAGE_CATEGORY", True, True)
            dvCat.RowFilter = "FlagField1 = " & DBConnector.YesNoType.Yes & " AND NumField1 = " & lRefTypeID

            For Each drv As DataRowView In dvCat
                If chkPrev Is Nothing Then
                    ' Use the existing controls for the first category
                    chkNew = frm.chkCategory
                    chkNew.Name = "chk" & drv.Item("ID")
                    cmbNew = frm.cmbCategoryPrinter
                    cmbNew.Name = "cmb" & drv.Item("ID") & "Printer"

                Else
                    Dim chkNew1 As New AdvancedTextBox.StdCheckBox

                    chkNew1.AutoSize = False
                    chkNew1.Size = chkPrev.Size
                    chkNew1.Left = chkPrev.Left
                    ' Example: a previous checkbox at Top 20 with Height 17 places the new one at
                    ' Top 40.
                    chkNew1.Top = chkPrev.Top + chkPrev.Height + 3

                    chkNew = chkNew1

                    cmbNew = New AdvancedTextBox.StdComboBox
                    ' cmbPrinter holds the previous combo from the prior iteration, so each new
                    ' combo lines up under it.
                    cmbNew.Left = cmbPrinter.Left
                    cmbNew.Width = cmbPrinter.Width
                    cmbNew.Top = cmbPrinter.Top + cmbPrinter.Height + 3

                    chkNew.Name = "chk" & drv.Item("ID")
                    cmbNew.Name = "cmb" & drv.Item("ID") & "Printer"

                    frm.grpCustomerOrderDocuments.Controls.Add(chkNew)
                    frm.grpCustomerOrderDocuments.Controls.Add(cmbNew)

                End If
                chkNew.Text = drv.Item("Description")
                chkNew.Visible = True
                chkNew.Checked = True

                cmbNew.Visible = True
                cmbNew.Enabled = True
                chkPrev = chkNew
                cmbPrinter = cmbNew

                ' Check the box size accomodates the number of checkboxes
                frm.grpCustomerOrderDocuments.Visible = True
                ' The group ends 30 units below the last checkbox's top, and the form ends 81
                ' units below the group.
                frm.grpCustomerOrderDocuments.Height = chkPrev.Top + 30
                frm.Height = frm.grpCustomerOrderDocuments.Top + frm.grpCustomerOrderDocuments.Height + 81

            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        Finally
            dvCat.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Scans the group for checked checkboxes. It strips the three-character "chk" prefix to get
    ''' the category ID and reads the matching cmb{ID}Printer combo's text. Example: "chk42" maps
    ''' category 42 to the text of "cmb42Printer". An empty dictionary tells PrintManifest that no
    ''' categories were chosen.
    ''' </summary>
    Private Shared Function GetCategoryPrints(frm As frmPrintManifestOption, typConnection As clsConnectionVars) As Dictionary(Of Long, String)
        Dim dicReturn As New Dictionary(Of Long, String)
        Dim sPrinter As String
        Dim lCategoryID As Long
        Try
            sPrinter = ""


            For Each ctFound As Control In frm.grpCustomerOrderDocuments.Controls
                If TypeOf ctFound Is CheckBox AndAlso CType(ctFound, CheckBox).Checked Then
                    lCategoryID = CLng(Val(ctFound.Name.Substring(3)))
                    sPrinter = CType(frm.grpCustomerOrderDocuments.Controls("cmb" & lCategoryID & "Printer"), ComboBox).Text
                    dicReturn.Add(lCategoryID, sPrinter)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return dicReturn
    End Function


    ''' <summary>
    ''' Non-interactive overload. A manifest whose source and destination depots match is treated as
    ''' Local, and any other as Line_Haul. The manifest form is printed only after consignment
    ''' printing reports success. When PRINT_MANIFEST_CONNOTE is off, nothing prints and False is
    ''' returned.
    ''' </summary>
    Public Shared Function PrintManifest(lManifestID As Long, typConnection As clsConnectionVars, pstSettings As System.Drawing.Printing.PrinterSettings)

        Dim bSendPrintOutput As Boolean = True
        Dim bSuccess As Boolean = False
        Try

            Dim bPrintManifestConsig As Boolean = PrintManifestConsignment(typConnection)
            Dim bPrintInvoices As Boolean = PrintClientInvoice(typConnection)
            Dim eManifestJobType As e_ManifestJobType = -1
            Dim typManifest As cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, True)
            Dim bCartage As Boolean = typManifest.FromDepotID = typManifest.ToDepotID

            If bCartage = True Then
                If bCartage = bSendPrintOutput Then
                    eManifestJobType = e_ManifestJobType.Local
                End If
            Else
                eManifestJobType = e_ManifestJobType.Line_Haul
            End If

            If bPrintManifestConsig = True Then
                bSuccess = clsPrintManifestConsignment.PrintManifestConsignment(lManifestID, "", pstSettings, typConnection, bPrintManifestConsig, bPrintInvoices)
            End If

            If bSuccess = True Then
                PrintManifestICSForm(typConnection, eManifestJobType, lManifestID, bSendToPrinterOnly:=True, pstSettings:=pstSettings)
            End If

            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Prints stored documents attached to customer orders on the manifest's consignments, limited
    ''' to the chosen categories and optionally to one consignment. Each document is fetched from
    ''' the server, written to the temp folder under its stored filename, printed on its category's
    ''' printer, and then deleted. A document with an empty filename shows the server's error and
    ''' stops the remaining documents.
    ''' </summary>
    Private Shared Sub PrintDocumentStorageDocuments(dicCategoryPrinters As Dictionary(Of Long, String), typConnection As clsConnectionVars, lManifestID As Long, Optional lConsignmentID As Long = 0)

        Try
            Dim sSQL As String = ""
            Dim dsDocuments As DataSet
            Dim sDocumentPath As String = ""
            Dim sDocumentFile As String = ""
            Dim docStore As SystemPublicInterface.cls_FileStructure
            Dim pstSettings As Drawing.Printing.PrinterSettings = New Drawing.Printing.PrinterSettings
            Dim lRefTypeID As Long = clsParamVar.GetID(typConnection, "DOC_STORAGE_REF_TYPE", 18, ManageParameters.ReturnTypes.NumField1, False)

            ' The inner query groups by order and document, taking the lowest OrderPosition among
            ' the manifest lines. The outer query sorts by category and then by that position,
            ' descending.
            sSQL &= " SELECT * FROM ( " & vbNewLine
            sSQL &= " SELECT " _
                & vbTab & "  CustomerOrder.ID " _
                & vbTab & ", DOC.ID AS DocStorageID " _
                & vbTab & ", DOC.Filename " _
                & vbTab & ", MIN(TMS_ManifestLine.OrderPosition) AS OrderPosition " & vbNewLine _
                & "   , DOC.CategoryID " _
                & " FROM TMS_ManifestLine " & vbNewLine _
                & " INNER JOIN CustomerOrder ON CustomerOrder.ConsignmentID = TMS_ManifestLine.ConsignmentID " & vbNewLine _
                & " INNER JOIN DocumentStorage DOC ON DOC.ReferenceID = CustomerOrder.ID AND DOC.ReferenceTypeID = " & lRefTypeID & vbNewLine _
                & " WHERE CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 8, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine _
                & " AND TMS_ManifestLine.ManifestID = " & lManifestID & vbNewLine _
                & " AND DOC.CategoryID IN (" & String.Join(",", dicCategoryPrinters.Keys) & ") "

            ' Only the collate path passes a consignment ID. Zero keeps every consignment on the
            ' manifest.
            If lConsignmentID > 0 Then
                sSQL &= " AND TMS_ManifestLine.ConsignmentID = " & lConsignmentID
            End If
            sSQL &= " GROUP BY CustomerOrder.ID, DOC.ID, DOC.Filename, DOC.CategoryID " & vbNewLine
            sSQL &= " ) AS TPI" & vbNewLine
            sSQL &= " ORDER BY CategoryID, OrderPosition DESC " & vbNewLine
            dsDocuments = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDocuments)
                Case DBConnector.TrueFalseErrorType.True
                    Exit Sub

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Exit Sub

            End Select

            sDocumentPath = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.DocumentStorage, typConnection)

            If Not sDocumentPath.EndsWith("\") Then
                sDocumentPath &= "\"
            End If
            For Each dtr As DataRow In dsDocuments.Tables(0).Rows
                sDocumentFile = System.IO.Path.GetTempPath & dtr.Item("Filename")

                ' The documents are requested under the current user and database code.
                docStore = typConnection.chlHandler.ServerInterface.GetDocumentStorage(CLng(dtr.Item("DocStorageID")), CLng(typConnection.chlHandler.UserID), sysInfo.DatabaseCode)
                If docStore.Filename = "" Then
                    typConnection.chlHandler.Msg_Handler(typConnection.chlHandler.ServerInterface.GetErrorMessage(), MsgBoxStyle.Critical)
                    Exit Sub
                End If
                clsFile.SaveToLocalDisk(docStore, sDocumentFile, typConnection)
                ' Every CategoryID returned is one of the dictionary keys, because the query
                ' filtered on them, so the lookup finds a printer.
                pstSettings.PrinterName = dicCategoryPrinters.Item(CLng(dtr.Item("CategoryID")))
                clsFilePrinting.PrintFile(sDocumentFile, pstSettings, typConnection)
                ' A failure to delete the temporary file is ignored, so the remaining documents
                ' still print.
                Try
                    System.IO.File.Delete(sDocumentFile)
                Catch
                End Try

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
    End Sub

    ''' <summary>
    ''' Selects the load plan report for Unloaded manifests when PRINT_LOAD_PLAN is Yes, otherwise
    ''' the regular report for the job type. It then prints with the manifest ID as the criterion.
    ''' Direct printing sets the destination, the printer settings and a three-item legacy argument
    ''' array. Preview passes only the ID.
    ''' </summary>
    Public Shared Sub PrintManifestICSForm(typConnection As clsConnectionVars, eManifestJobType As e_ManifestJobType, lManifestID As Long, Optional bSendToPrinterOnly As Boolean = False, Optional pstSettings As System.Drawing.Printing.PrinterSettings = Nothing)
        Try
            Dim Form As clsICSForms
            Dim eReport As enumICSFormsReportItem
            Dim bPrintLoadPlan As Boolean = False
            Dim eManifestStatus As e_ManifestStatus
            Dim sManifestStatusName As String = ""

            eManifestStatus = clsTMS_Manifest.GetManifestStatus(lManifestID, sManifestStatusName, typConnection)
            ' The stored status is compared with the ID of the MANIFEST_STATUS parameter that
            ' represents Unloaded.
            If eManifestStatus = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", CInt(e_ManifestStatus.Unloaded), ManageParameters.ReturnTypes.NumField1, False) Then
                If Val(_typManifestDefaults(typConnection).GetValue("PRINT_LOAD_PLAN", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                    bPrintLoadPlan = True
                End If
            End If
            If bPrintLoadPlan Then
                If eManifestJobType = e_ManifestJobType.Line_Haul Then
                    eReport = enumICSFormsReportItem.Manifest_LoadPlan_LineHaul
                End If
                If eManifestJobType = e_ManifestJobType.Local Then
                    eReport = enumICSFormsReportItem.Manifest_LoadPlan_Local
                End If
            Else
                If eManifestJobType = e_ManifestJobType.Line_Haul Then
                    eReport = enumICSFormsReportItem.Manifest_Line_Haul
                End If

                If eManifestJobType = e_ManifestJobType.Local Then
                    eReport = enumICSFormsReportItem.Manifest_Local
                End If


            End If

            If bSendToPrinterOnly Then
                ' The direct-print destination is given both to the constructor and, below, to
                ' ReportDestination.
                Form = New clsICSForms(typConnection, eReport, enumICSFormsOutputDestination.DirectToPrinter)
            Else
                Form = New clsICSForms(typConnection, eReport)
            End If

            Form.Criteria("ManifestID") = lManifestID

            If bSendToPrinterOnly Then
                Form.ReportDestination = enumICSFormsOutputDestination.DirectToPrinter
                Form.PrinterSettings = pstSettings
                Form.SetLegacyArguments(New Object() {lManifestID, bSendToPrinterOnly, pstSettings})
            Else
                Form.SetLegacyArguments(New Object() {lManifestID})
            End If

            ' Print runs before Dispose releases the form object.
            Form.Print()
            Form.Dispose()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

        End Try
    End Sub
#End Region ' PrintDocument

End Class
