Imports System.Text
Imports DBStructure.clsPODPrint
Imports System.Drawing.Printing

''' <summary> Business logic for actioning POD printing </summary>
Public Class clsPODPrint

#Region " PRIVATE CONSTANTS & VARIABLES "

    'Connection vars and basic data manipulation objects
    Private Shared _typConnection As clsConnectionVars
    ''' <summary>
    ''' All state is Shared: pages, report definition and POD details persist between calls, and
    ''' a batch accumulates pages here until its last POD prints.
    ''' </summary>
    Private Shared _sPages() As String
    Private Shared _sCurrPage As String

    Private Shared _iPageHeight As Integer
    Private Shared _iFooterHeight As Integer

    Private Shared _iLineCounter As Integer

    'Public variables for either manual entry printing, Or printing from a Delivery
    Private Shared _sXMLReportDefinition As String
    Private Shared _sXMLReport As String

    'Business ID, Load and Consignment numbers
    Private Shared _lConsignmentID As Long = 0
    Private Shared _lCNLineItem As Long = 0

    'Report Data
    Private Shared _typTMSPOD As New cls_TMS_POD
    Private Shared _sCompanyInfoAddress As String
    Private Shared _sDeliveredBy As String
    Private Shared _sDeliveredDate As String
    Private Shared _sReceivedBy As String
    Private Shared _sRcvCondition As String

    ''' <summary>
    ''' 0 means no page exists yet; the next AddtoCurrPage call reloads the definition and
    ''' restarts _sPages.
    ''' </summary>
    Private Shared _iPageNumber As Integer = 0
    Private Shared _iCurrPageHeight As Integer = 0
    Private Shared _hstImages As Hashtable = New Hashtable
    'True if this is the last document to print
    Private Shared _bLastDoc As Boolean = True
    ''' <summary>
    ''' Set by fncGetXMLSection as a side result. It only changes when a section has a readable
    ''' height attribute, so a section without one is counted at the previous section's height.
    ''' </summary>
    Private Shared _iXMLSectionHeight As Integer = 0
    Private Shared _iXMLReportX As Integer = 0

#End Region
#Region "Printing"

    Public Shared Function PrintPOD(ByVal lPODID As Long, ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean

        Try
            _typConnection = typConnection
            Dim sCriteria As String = ""


            ' A single POD prints with _bLastDoc as it stands, which is True initially and
            ' after a batch loop completes, so it previews at once.
            If lPODID > 0 Then
                PrintPOD = PrintAPOD(lPODID)
                Exit Function
            Else
                ' Lists each POD touching this consignment once: its own PODID when set,
                ' otherwise the PODIDs of its item lines, since the line join only matches
                ' when the consignment PODID is 0.
                sCriteria = " SELECT DISTINCT ISNULL(TMS_CNItemLine.PODID, TMS_Consignment.PODID) AS PODID "
                sCriteria &= " FROM "
                sCriteria &= "     TMS_Consignment "
                sCriteria &= " LEFT JOIN TMS_ConsignmentLine on TMS_ConsignmentLine.ConsignmentID = TMS_Consignment.ID AND TMS_Consignment.PODID = 0 "
                sCriteria &= " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID "
                sCriteria &= " WHERE TMS_Consignment.ID = " & lConsignmentID & " AND (TMS_Consignment.PODID > 0 OR TMS_CNItemLine.PODID > 0) "
                sCriteria &= " GROUP BY TMS_CNItemLine.PODID, TMS_Consignment.PODID "

                Dim docRslt As Data.DataSet = typConnection.dbcConnector.GetDataSet(sCriteria)
                Dim bCount As Integer = -1

                bCount = 0

                'Reset the page number counter
                _iPageNumber = 0
                ' Batch mode: each POD adds its pages to the shared _sPages and only the one
                ' flagged last opens the preview, so all PODs of the consignment appear in one
                ' preview.
                _bLastDoc = False

                If typConnection.dbcConnector.DatasetIsEmpty(docRslt) = DBConnector.TrueFalseErrorType.True Then
                    PrintPOD = False
                    Exit Function
                Else
                    For Each objRow As DataRow In docRslt.Tables(0).Rows
                        bCount += 1
                        ' bCount counts rows from 1, so it equals Rows.Count on the final row.
                        If bCount = docRslt.Tables(0).Rows.Count Then
                            _bLastDoc = True
                        End If

                        lPODID = objRow("PODID")
                        bResult = PrintAPOD(lPODID)
                    Next
                End If
            End If

        Catch
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err.GetException, MsgBoxStyle.Critical)
        End Try

        ' Returns the result of the last POD only; an empty query gives False.
        Return bResult

    End Function

    Public Shared Function PrintPODToPrinter(ByVal lPODID As Long, ByVal lConsignmentID As Long, ByVal pstSettings As PrinterSettings) As Boolean
        Try
            ' _typConnection is assigned only in PrintPOD, so that must have run before this
            ' path can load data or report errors.
            PrintPODToPrinter = PrintAPOD(lPODID, pstSettings)
        Catch
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err.GetException, MsgBoxStyle.Critical)
            Exit Function
        End Try

    End Function
    ''' <summary>Loads a POD and prints it </summary>
    ''' <returns>True or False depending on success</returns>
    ''' <remarks>
    ''' </remarks>
    Private Shared Function PrintAPOD(ByVal lPODID As Long, Optional ByVal pstSettings As PrinterSettings = Nothing) As Boolean

        Try
            Dim sCriteria As String = ""
            Dim docRslt As Data.DataSet
            Dim docItem As Data.DataSet
            Dim dblAmount As Double
            Dim objPrintPreview As Print_Preview.PrintPreview
            Dim objPrintingOptions As Print_Preview.PrintingOptions
            objPrintPreview = New Print_Preview.PrintPreview(False)

            Dim hstImages As New Hashtable
            Dim clsCons As New cls_TMS_Consignment
            Dim objDriver As New cls_TMS_Driver

            Dim lCNID As Long

            Dim iNumItems As Integer = 0
            Dim iNumPallets As Integer = 0

            _typTMSPOD = clsTMSPOD.GetTMSPOD("WHERE ID = " & lPODID, _typConnection, True, True)

            objDriver = clsDriver.GetTMS_Driver(_typTMSPOD.DriverID, _typConnection)
            _sDeliveredBy = objDriver.FirstName & " " & objDriver.Surname
            ' Two-digit year and 12-hour clock with AM/PM, with two spaces between date and
            ' time.
            _sDeliveredDate = Format(_typTMSPOD.DateSigned, "dd/MM/yy  h:mm tt")
            _sReceivedBy = _typTMSPOD.ReceivedBy

            sCriteria = "SELECT Description FROM Param Where ID = " & _typTMSPOD.ConditionID
            docRslt = _typConnection.dbcConnector.GetDataSet(sCriteria)
            ' The condition stays blank unless the lookup returns a row.
            If _typConnection.dbcConnector.DatasetIsEmpty(docRslt) = 0 Then
                _sRcvCondition = docRslt.Tables(0).Rows(0).Item(0)
            Else
                _sRcvCondition = ""
            End If

            'Load data for printing
            subCompanyInfo()

            _iCurrPageHeight = 0
            ' Marking the page as full makes the check below start a fresh page for the first
            ' consignment of every POD once the page height is known. On the very first run
            ' _iPageHeight is still 0, and the page is opened instead by the _iPageNumber = 0
            ' branch of AddtoCurrPage.
            _iCurrPageHeight = _iPageHeight

            sCriteria = " SELECT TMS_Consignment.Consignment_Number, TMS_Consignment.ID AS ConsignmentID"
            sCriteria &= " FROM "
            sCriteria &= "     TMS_Consignment "
            sCriteria &= " LEFT JOIN TMS_ConsignmentLine on TMS_ConsignmentLine.ConsignmentID = TMS_Consignment.ID AND TMS_Consignment.PODID = 0 "
            sCriteria &= " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID "
            sCriteria &= " WHERE (TMS_Consignment.PODID = " & lPODID & " OR TMS_CNItemLine.PODID = " & lPODID & ") "
            sCriteria &= " GROUP BY TMS_Consignment.Consignment_Number, TMS_Consignment.ID "

            docRslt = _typConnection.dbcConnector.GetDataSet(sCriteria)

            If _typConnection.dbcConnector.DatasetIsEmpty(docRslt) = DBConnector.TrueFalseErrorType.True Then
                PrintAPOD = False
                Exit Function
            End If

            For Each objRow As DataRow In docRslt.Tables(0).Rows

                lCNID = objRow("ConsignmentID")

                clsCons = clsConsignment.GetConsignment(lCNID, _typConnection, False)

                'Check if there is room on the current page to add the Part information
                '	add a header if not, constructing a new page if necessary
                If _iCurrPageHeight + _iFooterHeight + 40 > _iPageHeight And _iPageHeight > 0 Then
                    'If there IS no room on the current page, construct a NEW page...

                    If _iPageNumber > 0 Then
                        ' The blank line goes onto the page being closed, before the header
                        ' starts the next one.
                        AddtoCurrPage("<SPACE_1LINE>", True)
                    End If

                    ' A <HEADER> closes the current page into _sPages and opens the next with
                    ' the report and header sections and the POD details.
                    AddtoCurrPage("<HEADER>")

                End If

                AddtoCurrPage("<CONS_HEAD>")
                ' Replace works on the whole page text, so it must run straight after each
                ' section is added; earlier placeholders are already filled, leaving only the
                ' new one to match.
                _sCurrPage = _sCurrPage.Replace("%Consignment_Reference%", clsCons.Consignment_Reference)

                iNumItems = 0

                ' Counts cartons, meaning lines whose commodity has FlagField1 other than 1.
                ' When the consignment itself carries this POD, the line Items are summed;
                ' otherwise only item lines signed on this POD are counted. Lines with no
                ' matching commodity row fail both this and the pallet filter, as a NULL
                ' comparison is never true.
                sCriteria = "SELECT "
                sCriteria &= vbTab & "CASE WHEN TMS_Consignment.PODID = " & lPODID & " THEN "
                sCriteria &= vbTab & vbTab & "SUM(ConsignmentLine.Items) "
                sCriteria &= vbTab & "ELSE "
                sCriteria &= vbTab & vbTab & "COUNT(ConsignmentItem.ID) "
                sCriteria &= vbTab & "END AS NumItems "
                sCriteria &= "From "
                sCriteria &= vbTab & "TMS_Consignment "
                sCriteria &= "INNER JOIN TMS_ConsignmentLine ConsignmentLine ON ConsignmentLine.ConsignmentID  = TMS_Consignment.ID "
                sCriteria &= "LEFT JOIN TMS_CNItemLine AS ConsignmentItem ON ConsignmentItem.ConsignmentLineID = ConsignmentLine.ID AND TMS_Consignment.PODID <> " & lPODID & " "
                sCriteria &= "LEFT JOIN Param AS P_Commodity on P_Commodity.ID = ConsignmentLine.CommodityID  "
                sCriteria &= "WHERE  TMS_Consignment.ID = " & lCNID
                sCriteria &= "       AND  P_Commodity.FlagField1 <> 1 "
                sCriteria &= vbTab & vbTab & "AND (ConsignmentItem.PODID =  " & lPODID & " OR TMS_Consignment.PODID = " & lPODID & ") "
                sCriteria &= "GROUP BY TMS_Consignment.PODID "

                docItem = _typConnection.dbcConnector.GetDataSet(sCriteria)

                ' An empty result leaves the count at 0, so no line is printed; an error is
                ' reported and the loop carries on with 0.
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(docItem)
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.False
                        If Not IsDBNull(docItem.Tables(0).Rows(0)("NumItems")) Then
                            iNumItems = CInt(docItem.Tables(0).Rows(0)("NumItems"))
                        End If
                    Case DBConnector.TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select

                iNumPallets = 0

                ' Same query as the carton count but for FlagField1 = 1, which prints as
                ' PALLET.
                sCriteria = "SELECT "
                sCriteria &= vbTab & "CASE WHEN TMS_Consignment.PODID = " & lPODID & " THEN "
                sCriteria &= vbTab & vbTab & "SUM(ConsignmentLine.Items) "
                sCriteria &= vbTab & "ELSE "
                sCriteria &= vbTab & vbTab & "COUNT(ConsignmentItem.ID) "
                sCriteria &= vbTab & "END AS NumPallets "
                sCriteria &= "From "
                sCriteria &= vbTab & "TMS_Consignment "
                sCriteria &= "INNER JOIN TMS_ConsignmentLine ConsignmentLine ON ConsignmentLine.ConsignmentID  = TMS_Consignment.ID "
                sCriteria &= "LEFT JOIN TMS_CNItemLine AS ConsignmentItem ON ConsignmentItem.ConsignmentLineID = ConsignmentLine.ID AND TMS_Consignment.PODID <> " & lPODID & " "
                sCriteria &= "LEFT JOIN Param AS P_Commodity on P_Commodity.ID = ConsignmentLine.CommodityID  "
                sCriteria &= "WHERE  TMS_Consignment.ID = " & lCNID
                sCriteria &= "       AND  P_Commodity.FlagField1 = 1 "
                sCriteria &= vbTab & vbTab & "AND (ConsignmentItem.PODID =  " & lPODID & " OR TMS_Consignment.PODID = " & lPODID & ") "
                sCriteria &= "GROUP BY TMS_Consignment.PODID "

                docItem = _typConnection.dbcConnector.GetDataSet(sCriteria)

                Select Case _typConnection.dbcConnector.DatasetIsEmpty(docItem)
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.False
                        If Not IsDBNull(docItem.Tables(0).Rows(0)("NumPallets")) Then
                            iNumPallets = CInt(docItem.Tables(0).Rows(0)("NumPallets"))
                        End If
                    Case DBConnector.TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select

                If iNumPallets > 0 Then
                    AddtoCurrPage("<CONS_LINE>")
                    ' Same rule as the reference: %Item% and %Number% are filled before the
                    ' next line is added, otherwise the carton line would take the pallet
                    ' values.
                    _sCurrPage = _sCurrPage.Replace("%Item%", "PALLET")
                    _sCurrPage = _sCurrPage.Replace("%Number%", iNumPallets)
                End If

                If iNumItems > 0 Then
                    AddtoCurrPage("<CONS_LINE>")
                    _sCurrPage = _sCurrPage.Replace("%Item%", "CARTON")
                    _sCurrPage = _sCurrPage.Replace("%Number%", iNumItems)
                End If

                AddtoCurrPage("<SPACE_1LINE>")

            Next

            'Add the footer
            'Capture the Footer data
            AddtoCurrPage("<FOOTER>", False, True)

            ' Earlier PODs of a batch leave their pages in _sPages; only the last one opens
            ' the preview, or goes to the given printer.
            If _bLastDoc = True Then
                PrintDocument(pstSettings Is Nothing, pstSettings)
                'Reset the page number counter
                _iPageNumber = 0
            End If

            Return True
        Catch
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err.GetException, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>Adds the data passed in to the current page</summary>
    ''' <param name="sSectionName">The section of the report to add to the current page</param>
    ''' <returns>True or False depending on success</returns>
    ''' <remarks>Progressively builds the page data string for each page
    ''' </remarks>
    Private Shared Function AddtoCurrPage(ByVal sSectionName As String, Optional ByVal bNewPage As Boolean = False, Optional ByVal bFinalPage As Boolean = False) As Boolean

        Try
            Dim docRslt As New DataSet
            Dim sCriteria As String = ""
            Dim sImgRefName As String = ""

            'Initialize page variables

            'Check to see if we've reached a new page
            'May call from document print, manual print preview or after payment execute print
            If sSectionName = "<HEADER>" Or _iPageNumber = 0 Then

                'Close off the previous page
                If _iPageNumber > 0 Then
                    ' Pages end with </REPORT> because only the opening report tag is copied
                    ' from the definition.
                    _sPages(_sPages.Length - 1) = _sCurrPage.ToString & "</REPORT>"
                    ReDim Preserve _sPages(_sPages.Length)
                End If

                'Initialize the variables for the new page

                _sCurrPage = ""
                _iCurrPageHeight = 0

                'For the first page...
                If _iPageNumber = 0 Then

                    'Grab the report layout - XML
                    ReDim _sPages(0)
                    ' The definition and images are loaded once per run, when no page exists
                    ' yet; the definition comes back in sCriteria.
                    clsPrinting.GetPrintingData("TMS_POD", docRslt, sCriteria, _hstImages, _typConnection, Nothing, 0)
                    _sXMLReportDefinition = sCriteria

                    'Grab the Footer information, and determine the length according to the XML structure
                    fncGetXMLSection("<FOOTER>", _sXMLReportDefinition)
                    ' The call above is made only to set _iXMLSectionHeight; its XML is
                    ' discarded.
                    _iFooterHeight = _iXMLSectionHeight
                End If

                ' The report section is just the opening tag; its height attribute is taken as
                ' the full page height.
                _sCurrPage = fncGetXMLSection("<REPORT>", _sXMLReportDefinition)
                'Set the height as the max when reading the report header section only
                _iPageHeight = _iXMLSectionHeight


                _sCurrPage &= fncGetXMLSection("<HEADER>", _sXMLReportDefinition)
                _iCurrPageHeight += _iXMLSectionHeight
                _iPageNumber += 1

                'Replace the page no in the current, new page with a value
                _sCurrPage = _sCurrPage.Replace("%PageNo%", _iPageNumber)

                ' Placeholders are filled when the page opens; %NumPages% is left for
                ' PrintDocument, as the total is only known at the end.
                _sCurrPage = _sCurrPage.Replace("%CompanyInfoAddress%", _sCompanyInfoAddress)

                _sCurrPage = _sCurrPage.Replace("%DeliveredBy%", _sDeliveredBy)
                _sCurrPage = _sCurrPage.Replace("%DeliveredDate%", _sDeliveredDate)
                _sCurrPage = _sCurrPage.Replace("%ReceivedBy%", _sReceivedBy)
                _sCurrPage = _sCurrPage.Replace("%RcvCondition%", _sRcvCondition)

                ' The POD ID in the key keeps signatures of several PODs in one batch apart in
                ' the shared image table.
                sImgRefName = "SIGNATURE_" & _typTMSPOD.ID

                _sCurrPage = _sCurrPage.Replace("SIGNATURE_%PODID%", sImgRefName)

                _hstImages(sImgRefName) = _typTMSPOD.SignatureImage

                'Pass a new page command
                If sSectionName = "<HEADER>" Then
                    AddtoCurrPage = True
                    Exit Function
                End If

            End If

            'look to see if we're starting a footer, if so determine if we have enough space on the current page
            'Or if this is the last page, put the footer on this one
            If sSectionName = "<FOOTER>" And _iPageNumber > 0 Then
                ' A footer not marked final is just appended; with bFinalPage it falls through
                ' to store the page.
                _sCurrPage &= fncGetXMLSection("<FOOTER>", _sXMLReportDefinition)
                _iCurrPageHeight += _iXMLSectionHeight
                ' The measured footer height replaces the one used by the page-break check.
                _iFooterHeight = _iXMLSectionHeight

                If Not bFinalPage Then
                    AddtoCurrPage = True
                    Exit Function
                End If
            End If

            'Add the footer
            'Capture the Footer data
            If bFinalPage = True Then
                If _sPages.Length > 0 Then
                    ' The finished page goes into the last slot of _sPages, ending with
                    ' </REPORT> like a page closed by a header.
                    _sPages(_sPages.Length - 1) = _sCurrPage.ToString & "</REPORT>"
                End If
                AddtoCurrPage = True
                Exit Function
            End If

            'Add the line to the current page
            _sCurrPage &= fncGetXMLSection(sSectionName, _sXMLReportDefinition)

            ' Adds whatever _iXMLSectionHeight holds after the lookup, so a section lacking a
            ' height adds the previous section's height again.
            _iCurrPageHeight += _iXMLSectionHeight

            AddtoCurrPage = True

        Catch
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err.GetException, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>Gets the report section XML for a report section from the XML structure - moved to clsPrinting</summary>
    ''' <param name="sSectionName">The name of the section that is being requested</param>
    ''' <param name="sInXML">The source XML file</param>
    ''' <remarks>Converts the source file and all xml section definitions to lower case to allow for case insensitive searching</remarks>
    Private Shared Function fncGetXMLSection(ByVal sSectionName As String, ByVal sInXML As String) As String

        fncGetXMLSection = ""

        Try

            Dim iStart As Integer = -1
            Dim iEnd As Integer = -1
            Dim iLength As Integer = 0
            Dim sSectionStart As String = ""
            Dim sSectionEnd As String = ""
            Dim sSectionValue As String = ""
            Dim sXML As String = ""
            Dim sheight As String = ""

            'Make the file all lower case
            sXML = sInXML.ToLower

            'Remove < or > from the section name if it is part of the string passed to the function
            sSectionName = sSectionName.Replace("<", "")
            sSectionName = sSectionName.Replace("</", "")
            sSectionName = sSectionName.Replace(">", "")

            'Make the section name lower case
            sSectionName = sSectionName.ToLower

            'Build the start of the xml section so that we can search the file for it
            sSectionStart = "<" & sSectionName
            ' Positions found in the lowered copy are applied to sInXML, so the section keeps
            ' its original case.
            iStart = sXML.IndexOf(sSectionStart)


            'If the section is at the start of the file then we must find the > in the file to define the start of the section
            If sSectionName = "report" Then
                ' The report section ends at the first > in the file, so it is only the
                ' opening tag.
                iEnd = sXML.IndexOf(">") + 1

                'If we are retrieving any other section then we have open and close tags and we need to search for both.
                'i.e <header>%data%</header>
            Else
                sSectionEnd = "/" & sSectionName & ">"
                ' LastIndexOf takes the last closing tag, so the section runs from the first
                ' opening tag to the last closing one.
                iEnd = sXML.LastIndexOf(sSectionEnd)

                'Adjust the end variable to allow for the length of the end tag
                If iEnd > 0 Then
                    iEnd += sSectionEnd.Length
                End If
            End If

            ' If a tag is missing, the start or length is out of range and Substring throws;
            ' the handler reports it, the result stays empty and the height unchanged.
            iLength = iEnd - iStart

            'Grab the section from the file
            fncGetXMLSection = sInXML.Substring(iStart, iLength)

            'Grab the header information for the section (the part in quotations) & work out the height

            'Convert to LCase - because .net is really unhappy with using anything else in here.
            sXML = fncGetXMLSection.ToLower
            ' Only a height inside the section's opening tag counts; iStart > 0 excludes a
            ' match at position 0.
            iStart = sXML.IndexOf("height=")
            iEnd = sXML.IndexOf(">")

            'Only proceed if there IS a height setting(The start must be greater than zero (ie so that X=" is at the start of the file)
            If iStart > 0 And iStart < iEnd Then

                ' Skips the 8 characters of height=" and reads the next 5, so only values of
                ' up to 4 digits followed by a closing quote are read. height="120" gives
                ' "120" after cutting at the quote; a longer value finds no quote and throws.
                sheight = sXML.Substring((iStart + 8), 5)

                iEnd = sheight.IndexOf("""")
                sheight = sheight.Substring(0, iEnd)

                Try
                    ' A non-numeric value is ignored and the previous height is kept.
                    _iXMLSectionHeight = CInt(sheight)
                Catch ex As Exception

                End Try
            End If

        Catch
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err.GetException, MsgBoxStyle.Critical)
            Exit Function
        End Try

    End Function

    ''' <summary>Prints the Company Info to the page - moved to clsPrinting</summary>
    Private Shared Sub subCompanyInfo()

        Dim sCriteria As String = ""
        Dim clsAdd As New cls_Address
        ' Starts as a single space so that, unless the lookup returns text sorting after a
        ' space, the > " " tests below leave the line out.
        Dim sTempState As String = " "
        Dim sTempCountry As String = " "
        Dim docRslt As DataSet
        Dim lAddID As Long = 0

        Try

            Dim clsCompany As cls_CompanyInfo = clsCompanyInfo.GetCompanyInfo(_typConnection)
            lAddID = clsCompany.OperationAddressID

            'Retrieve the address to use on all the headers if required (the head office, etc)

            clsAddress.GetAddress(_typConnection, lAddID, clsAdd)

            'Retrieve the state & country names from the params table
            sCriteria = "SELECT Description FROM Param WHERE ID = " & clsAdd.StateID
            docRslt = _typConnection.dbcConnector.GetDataSet(sCriteria)
            If _typConnection.dbcConnector.DatasetIsEmpty(docRslt) = 0 Then
                sTempState = docRslt.Tables(0).Rows(0).Item(0)
            End If

            sCriteria = "SELECT Description FROM Param WHERE ID = " & clsAdd.CountryID
            docRslt = _typConnection.dbcConnector.GetDataSet(sCriteria)
            If _typConnection.dbcConnector.DatasetIsEmpty(docRslt) = 0 Then
                sTempCountry = docRslt.Tables(0).Rows(0).Item(0)
            End If

            ' Name, address and suburb are always printed, each on its own line, even when
            ' blank.
            _sCompanyInfoAddress = clsCompany.Name & vbNewLine
            _sCompanyInfoAddress &= clsAdd.Address & vbNewLine
            _sCompanyInfoAddress &= clsAdd.Suburb & vbNewLine

            If sTempState > " " Then
                _sCompanyInfoAddress &= sTempState & vbNewLine
            End If

            If sTempCountry > " " Then
                _sCompanyInfoAddress &= sTempCountry & vbNewLine
            End If
        Catch
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err.GetException, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <param name="bPreview">True or False, opens the print preview form if True</param>
    ''' <param name="pstSettings">Without the preview, the pages go to this printer when given</param>
    ''' <remarks>Affects the _sPages() & _sCurrPage global variables</remarks>
    Private Shared Function PrintDocument(ByVal bPreview As Boolean, Optional ByVal pstSettings As PrinterSettings = Nothing) As String()

        Try
            'Sets up the page number details at the end of the report (ie Page 1 of 4)
            Dim sbPage As New StringBuilder
            Dim i As Integer

            ' The total is only known once every page is stored, so %NumPages% is filled here
            ' in each page; with three pages each gets 3.
            For i = 0 To _sPages.Length - 1
                sbPage = New StringBuilder(_sPages(i))
                sbPage.Replace("%NumPages%", _sPages.Length)
                _sPages(i) = sbPage.ToString
            Next


            clsPrinting.GetPrintingImages(sbPage.ToString, _hstImages, _typConnection)
            Dim objPrintPreview As New Print_Preview.PrintPreview(False)

            If _typConnection.chlHandler.SuppressMessages = True Then
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            If bPreview = True Then
                ' Super users can edit the preview.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                    objPrintPreview.EditingMode = True
                End If
                objPrintPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf pstSettings IsNot Nothing Then
                objPrintPreview.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)
            End If

            ' The preview reports failures through the shared ErrorException instead of
            ' throwing; clearing it stops the next preview reporting the same error.
            If Not Print_Preview.PrintPreview.ErrorException Is Nothing Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
            End If
            Print_Preview.PrintPreview.ErrorException = Nothing
        Catch
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err.GetException, MsgBoxStyle.Critical)
        End Try
        ' Returns _sPages even after a failure; PrintAPOD does not use the result.
        Return _sPages

    End Function

#End Region
End Class
