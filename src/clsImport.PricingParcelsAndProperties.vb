' Turns imported rows into pricing parcels, sets up the import, and switches which imported
' columns a grid shows. For each row, GetPricingCodeVars finds the pricing code variables. It
' tries the template's overall pricing code first, then a charge type column, then a mapped code
' column. PopulateRowToPricingParcel then fills a clsPriceParcel header through
' InsertPricingHeaderValues and adds an optional quantity break and an effective date. The
' constructor stores the destination and connection before it runs PerformPreliminaryChecks, which
' reads both. The view properties share _lstWorkingColumns, _lstEssentialColumns and the error
' column name to decide visibility.
Imports CommonLibrary
Imports ICS_Security
Imports ICSGrid
Imports ICS_Enums
Imports Multilingual
Imports System.IO
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports SystemPublicInterface
Imports ClientSpecificInterface
Imports icsSync.clsMain
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports Newtonsoft.Json
Imports System.Xml.XPath

Partial Public Class clsImport
    Implements IDisposable

    Public _iNumTextFields As Integer = -1
    Public _iNumFlagFields As Integer = -1
    Public _iNumDateFields As Integer = -1
    Public _iNumNumericFields As Integer = -1

    Dim _sMSGRequired As String = ""
    Dim _sMSGNotRequired As String = ""

    ''' <summary>
    ''' Incoming fields. When no linked pricing code column exists, GetPricingCodeVars searches
    ''' these for the first one whose map matrix column type is ChargeTypeCode.
    ''' </summary>
    Private _lstInFields As New List(Of IncomingField)

    ''' <summary>
    ''' Read by PopulateRowToPricingParcel. Only maps with a pricing table type above 0 feed header
    ''' table slots. The number of maps sharing a column type decides whether zero values are
    ''' skipped.
    ''' </summary>
    Private _TemplateMaps As New List(Of TemplateMap)

    ''' <summary>
    ''' Set from InitializeDatatable each time ImportedTable is given a table that is not Nothing.
    ''' </summary>
    Private _bDataOnlyImport As Boolean = False

    ''' <summary>
    ''' Builds one pricing parcel from one row and returns True when it succeeds. It returns False
    ''' when typPCVar is Nothing or an exception is caught. sNoteExtra collects column name/value
    ''' notes for non-zero table values and is finally appended to the effective date notes.
    ''' </summary>
    Private Function PopulateRowToPricingParcel(ByVal drRow As DataRow, ByRef typPP As clsPriceParcel, ByRef typPCVar As Pricing.clsNewPricingCodeVariables) As Boolean

        Dim bSuccess As Boolean = False
        Try
            If typPCVar Is Nothing Then Exit Function

            Dim sNoteExtra As String = ""


            ' A row with a run rate value counts as a success without building a parcel, so typPP
            ' keeps whatever the caller passed in.
            If GetValueFromColumnType(drRow, enumImportTemplateColumnType.Ratecard_RunRate) <> "" Then
                bSuccess = True
                Return bSuccess
            End If

            '-----Header------------
            typPP = New clsPriceParcel
            typPP.typPricingHeader.PricingTypeID = typPCVar.prmPricingCode.TextField3
            typPP.typPricingHeader.PricingCodeID = typPCVar.prmPricingCode.ID
            typPP.typPricingHeader._PricingCodeEnum = typPCVar.eInternalPricingEnum

            '----------------------------------------------------------
            '-----Insert All Table Values from Table Templates----------
            '----------------------------------------------------------
            For Each TM As TemplateMap In _TemplateMaps
                ' Only template maps linked to a pricing table type supply header table IDs; other
                ' maps are ignored here.
                If TM.Pricing IsNot Nothing AndAlso TM.Pricing.PricingTableType > 0 Then

                    Dim sColumnName As String = TM.InColumnName
                    ' The working field, when one exists, is the column the numeric value is read
                    ' from. The incoming column name is still used below for the note text, so the
                    ' note shows what the file contained.
                    If TM.ColumnType.WorkingFieldName <> "" Then sColumnName = TM.ColumnType.WorkingFieldName
                    If drRow.Table.Columns.Contains(sColumnName) Then
                        ' Val parses only a leading number, so "abc" gives 0. A fractional value
                        ' is rounded on conversion to Long, so "12.7" becomes 13.
                        Dim lValue As Long = Val(drRow.Item(sColumnName).ToString)
                        '---if this column template is mapped to more than one column template, we only want 
                        '--- to enter in one of the values, so if the others are zero, ignore and carry on to next mapped template.
                        If _TemplateMaps.Where(Function(x) x.ColumnType.Type = TM.ColumnType.Type).ToList.Count > 1 AndAlso lValue = 0 Then Continue For
                        If InsertPricingHeaderValues(typPP.typPricingHeader, typPCVar, TM.Pricing.PricingTableType, lValue) Then
                            If lValue > 0 Then
                                Dim sValue As String = ""
                                If drRow.Table.Columns.Contains(TM.InColumnName) Then
                                    sValue = drRow.Item(TM.InColumnName).ToString
                                    sNoteExtra = AppendToSimpleNotes(sNoteExtra, TM.InColumnName, sValue)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Each row adds one quantity break. A copy is added to typQBList, so the parcel's list
            ' does not share the local object.
            If typPCVar.IsQuantityBreak Then
                Dim typQB As New Pricing.cls_PricingQuantityBreak
                '----mapped values---
                typQB.FixedValue = TryGetDirectValue("PricingQuantityBreak", "FixedValue", drRow, typPCVar, sNoteExtra)
                typQB.ValuePerUnit = TryGetDirectValue("PricingQuantityBreak", "ValuePerUnit", drRow, typPCVar, sNoteExtra)
                typQB.QtyFrom = TryGetDirectValue("PricingQuantityBreak", "QtyFrom", drRow, typPCVar, sNoteExtra)
                typQB.QtyTo = TryGetDirectValue("PricingQuantityBreak", "QtyTo", drRow, typPCVar, sNoteExtra)

                ' A QtyTo of 0 or of 99999 and above is treated as open-ended and stored as
                ' Integer.MaxValue. For example, 0 becomes 2147483647 and 500 stays 500.
                If typQB.QtyTo = 0 Or typQB.QtyTo >= 99999 Then typQB.QtyTo = 2147483647
                If typPP.typQBList Is Nothing Then typPP.typQBList = New List(Of Pricing.cls_PricingQuantityBreak)
                typPP.typQBList.Add(typQB.Clone)
            End If

            '------Pricing Effective Date-----------
            typPP.typEffDate.PricingHeaderID = 0 '---set to zero as it is not know at this stage
            typPP.typEffDate.EffectiveDate = TryGetDirectValue("PricingEffectiveDate", "EffectiveDate", drRow, typPCVar, sNoteExtra)
            typPP.typEffDate.EndDate = TryGetDirectValue("PricingEffectiveDate", "EndDate", drRow, typPCVar, sNoteExtra)
            typPP.typEffDate.ReviewDate = TryGetDirectValue("PricingEffectiveDate", "ReviewDate", drRow, typPCVar, sNoteExtra)
            typPP.typEffDate.Notes = TryGetDirectValue("PricingEffectiveDate", "Notes", drRow, typPCVar, sNoteExtra)
            ' When the pricing code hides the minimum value, the minimum is forced to 0 whatever
            ' the file holds.
            If typPCVar.IsHideMinimumValue = True Then
                typPP.typEffDate.MinimumValue = 0
            Else
                typPP.typEffDate.MinimumValue = TryGetDirectValue("PricingEffectiveDate", "MinimumValue", drRow, typPCVar, sNoteExtra)
            End If
            typPP.typEffDate.FixedValue = TryGetDirectValue("PricingEffectiveDate", "FixedValue", drRow, typPCVar, sNoteExtra)
            typPP.typEffDate.ClaimAmount = TryGetDirectValue("PricingEffectiveDate", "ClaimAmount", drRow, typPCVar, sNoteExtra)
            typPP.typEffDate.MaximumQty = TryGetDirectValue("PricingEffectiveDate", "MaximumQty", drRow, typPCVar, sNoteExtra)
            ' The maximum quantity type arrives as a parameter variable ID. It is translated only
            ' when the value is a Decimal, using the NumField1 of the PRICING_MAX_VALUE_TYPE row
            ' with that ID. Otherwise the enum stays 0.
            Dim oMaxQtyType = TryGetDirectValue("PricingEffectiveDate", "MaximumQtyTypeEnum", drRow, typPCVar, sNoteExtra)
            Dim eMaxTypeEnum As Pricing.clsPricingEffectiveDate.enumMaximumValueType = 0
            If oMaxQtyType IsNot Nothing And TypeOf oMaxQtyType Is Decimal Then
                Dim lThisPVIDType As Long = Val(oMaxQtyType)
                eMaxTypeEnum = Val(clsParamVar.GetValue(_typConnection, "PRICING_MAX_VALUE_TYPE", ReturnTypes.ID, lThisPVIDType, ReturnTypes.NumField1, False, False))
            End If
            typPP.typEffDate.MaximumQtyTypeEnum = eMaxTypeEnum
            typPP.typEffDate.SupplierID = 0
            ' File notes are trimmed and the collected extras follow after a comma. For example,
            ' "Urgent " with extras X gives "Urgent, X". With no file notes, only the extras are
            ' stored.
            If typPP.typEffDate.Notes IsNot Nothing AndAlso typPP.typEffDate.Notes.Trim <> "" Then
                typPP.typEffDate.Notes = typPP.typEffDate.Notes.Trim & ", " & sNoteExtra
            Else
                typPP.typEffDate.Notes = sNoteExtra
            End If
            ' Quantity breaks travel in typQBList rather than on the effective date.
            typPP.typEffDate.QuantityBreak = Nothing
            bSuccess = True

        Catch ex As Exception
            ' Any failure is reported through the handler, and bSuccess stays False.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Resolves the pricing code variables for one row. It returns Nothing when the destination is
    ''' not Pricing, when no code can be resolved, or on error.
    ''' </summary>
    Private Function GetPricingCodeVars(drThisRow As DataRow) As Pricing.clsNewPricingCodeVariables
        Dim typPricingCodeVars As Pricing.clsNewPricingCodeVariables = Nothing
        Try
            '--------------------------------------------------------------------------------------------------
            '--- See if a pricing code was selected on the template and that the destination is pricing -------
            '--------------------------------------------------------------------------------------------------
            If _eThisImportDestination <> enumImportGenDestinationType.Pricing Then Exit Function

            ' A pricing code chosen on the template overrides every row. If that lookup returns
            ' Nothing, resolution falls through to the per-row sources.
            If _typTemplateName._OverallPricingCodeID > 0 Then
                typPricingCodeVars = Pricing.clsPricingCode.GetPricingCodeVars(_typTemplateName._OverallPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
                If typPricingCodeVars IsNot Nothing Then Return typPricingCodeVars
            End If

            Dim sPricingCodeColumn As String = GetMappedColumnThatLinksPricingCode(drThisRow)

            '----Set Pricing Code Variables for each record-------
            Dim sPricingCode As String = ""
            Dim lPricingCodeID As Long = 0

            Dim inFld As IncomingField = Nothing
            Dim eIncomingColumnType As enumImportTemplateColumnType = enumImportTemplateColumnType.Unknown
            If sPricingCodeColumn <> "" Then inFld = GetInField(sPricingCodeColumn)
            If inFld IsNot Nothing Then
                If inFld.MapMatrix IsNot Nothing Then
                    If inFld.MapMatrix.ColumnType IsNot Nothing Then eIncomingColumnType = inFld.MapMatrix.ColumnType.Type
                End If
            End If

            ' The charge type path runs when no column links a pricing code, or when the linked
            ' column is itself a charge type code. With no linked column, the first incoming field
            ' mapped as ChargeTypeCode is used instead.
            If sPricingCodeColumn = "" Or eIncomingColumnType = enumImportTemplateColumnType.ChargeTypeCode Then
                '---------------------------------------------------------------------------------------------------
                ' Check for an incoming field THAT IS A CHARGE TYPE then look at the ChargeTypeFeatures for a 
                '---------------------------------------------------------------------------------------------------
                '  pricing charge Code list mapped to the pricing code enum.
                Dim ThisFld As IncomingField
                If inFld Is Nothing Then
                    ThisFld = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing).Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ChargeTypeCode).FirstOrDefault

                Else
                    ThisFld = inFld
                End If
                ' The charge type ID is read from the field's working column, so a field without a
                ' working field name yields no code.
                If ThisFld IsNot Nothing AndAlso ThisFld.MapMatrix.ColumnType.WorkingFieldName <> "" Then

                    '------get charge Type ID-----------
                    Dim lChargeTypeID As Long = Val(drThisRow(ThisFld.MapMatrix.ColumnType.WorkingFieldName).ToString)
                    If lChargeTypeID > 0 Then
                        ' The charge type ID goes to the CHARGE_TYPE_FEATURES lookup, and its
                        ' numeric result is taken as the pricing code ID. A result of 0 means no
                        ' code was found.
                        lPricingCodeID = Val(clsParamVar.GetValue(_typConnection, "CHARGE_TYPE_FEATURES", ReturnTypes.NumField1, lChargeTypeID, ReturnTypes.NumField1, False, False))
                    End If
                End If
                '-----If we have not got a pricing code ID then go back to look for another method-----
                If lPricingCodeID = 0 Then Exit Function
            End If
            ' Mapped path: the row's code text filters _dtvMAPPricingCode on Code, and the value
            ' is quoted through Str2RowFilter. Exactly one match is required, so zero matches or
            ' duplicates give Nothing. The filter is cleared on both exits so the shared view is
            ' not left filtered.
            If lPricingCodeID = 0 Then
                '-----------------------------------------------------------
                '--if we do not have a pricing code ID then check the mapping------
                '-----------------------------------------------------------
                sPricingCode = drThisRow(sPricingCodeColumn).ToString

                '--------get the pricing code ID from the Pricing Type ID--------
                _dtvMAPPricingCode.RowFilter = "Code = " & _typConnection.dbcConnector.Str2RowFilter(sPricingCode)
                If _dtvMAPPricingCode.Count <> 1 Then
                    _dtvMAPPricingCode.RowFilter = ""
                    Exit Function
                End If
                lPricingCodeID = Val(_dtvMAPPricingCode.Item(0).Item("Numfield1").ToString)
                _dtvMAPPricingCode.RowFilter = ""
            End If

            '------Get the Pricing code Variables-----------------
            typPricingCodeVars = Pricing.clsPricingCode.GetPricingCodeVars(lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPricingCodeVars
    End Function


    Private Function InsertPricingHeaderValues(ByVal typPricingHeader As Pricing.cls_PricingHeader, ByVal typPC As Pricing.clsNewPricingCodeVariables, ByVal TableTypeEnum As Pricing.enumPricingTableType, ByVal lValue As Long) As Boolean
        Dim bSuccess As Boolean = False
        Try
            For Each typTable As Pricing.clsNewPricingCodeVariables.clsPricingTable In typPC.lstCodeTables
                '--We do not know in this template which table is which line number so we get this from the core file----
                Select Case typTable.PricingTableLineNumber

                    Case 1
                        typPricingHeader.PricingTableTypeID_1 = typTable.TableTypeID
                    Case 2
                        typPricingHeader.PricingTableTypeID_2 = typTable.TableTypeID
                    Case 3
                        typPricingHeader.PricingTableTypeID_3 = typTable.TableTypeID
                    Case 4
                        typPricingHeader.PricingTableTypeID_4 = typTable.TableTypeID
                    Case 5
                        typPricingHeader.PricingTableTypeID_5 = typTable.TableTypeID
                    Case 6
                        typPricingHeader.PricingTableTypeID_6 = typTable.TableTypeID
                    Case 7
                        typPricingHeader.PricingTableTypeID_7 = typTable.TableTypeID
                    Case 8
                        typPricingHeader.PricingTableTypeID_8 = typTable.TableTypeID
                    Case 9
                        typPricingHeader.PricingTableTypeID_9 = typTable.TableTypeID
                End Select
                ' Several tables may share the enum; each match writes the same lValue into its
                ' own slot.
                If typTable.TableTypeEnum = TableTypeEnum Then
                    Select Case typTable.PricingTableLineNumber
                        Case 1
                            typPricingHeader.PricingTableID_1 = lValue
                            bSuccess = True
                        Case 2
                            typPricingHeader.PricingTableID_2 = lValue
                            bSuccess = True
                        Case 3
                            typPricingHeader.PricingTableID_3 = lValue
                            bSuccess = True
                        Case 4
                            typPricingHeader.PricingTableID_4 = lValue
                            bSuccess = True
                        Case 5
                            typPricingHeader.PricingTableID_5 = lValue
                            bSuccess = True
                        Case 6
                            typPricingHeader.PricingTableID_6 = lValue
                            bSuccess = True
                        Case 7
                            typPricingHeader.PricingTableID_7 = lValue
                            bSuccess = True
                        Case 8
                            typPricingHeader.PricingTableID_8 = lValue
                            bSuccess = True
                        Case 9
                            typPricingHeader.PricingTableID_9 = lValue
                            bSuccess = True
                    End Select
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns the import template ID linked to a pricing code through
    ''' IMPORT_TEMPLATE_LINK_PRICING, looked up on NumField5. It returns 0 for a code below 1, for
    ''' no link, or on failure.
    ''' </summary>
    Public Function GetTemplateForPricingCode(lPricingCodeID As Long) As Long

        Dim lTID As Long = 0
        Try
            If lPricingCodeID < 1 Then Exit Function
            Dim DS As DataSet = clsParamVar.GetDataset(_typConnection, "IMPORT_TEMPLATE_LINK_PRICING", ReturnTypes.NumField5, lPricingCodeID, False)

            If DS Is Nothing Then Exit Function

            '---empty only occurs if the sp has failed so do not show anything----
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(DS)
                ' -1 marks a failed query: the stored exception is reported, then cleared so later
                ' calls do not report it again. Case 1, an empty result, leaves lTID at 0 without
                ' a message.
                Case -1
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    _typConnection.dbcConnector.ClearErrorException()

                Case 0
                    '----as the import table may contain duplicates, pick only the most recently updated one
                    Dim dtvTable As DataView = DS.Tables(0).DefaultView
                    ' Sorting dtvTable sorts the table's DefaultView, which is the same view read
                    ' on the next line, so item 0 is the newest row.
                    dtvTable.Sort = "LastUpdated DESC"
                    lTID = Val(DS.Tables(0).DefaultView.Item(0).Item("Numfield1").ToString)

                Case 1
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lTID
    End Function

    ''' <summary>
    ''' Guards disposal so that repeated calls do nothing after the first.
    ''' </summary>
    Private _bDisposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' The error description column. Both view toggles skip it, and hiding working columns leaves
    ''' it visible.
    ''' </summary>
    Private _sErrDescColumnName As String = "_ErrDesc_"
    Private _bViewAllColumnsInFile As Boolean = False
    Private _bViewWorkingColumns As Boolean = False
    Private _clErrorRowBackColour As Color = Color.Salmon
    Private _clColumnNotInTemplateBackColour As Color = Color.LightYellow
    Private _clWorkingColumnBackColour As Color = Color.LightGray
    Private _clRecordInRowExistsColour As Color = Color.LightBlue

    Private _lstLegendItems As New List(Of LegendItem)

    Private _sFileNameOnly As String = String.Empty

    ''' <summary>
    ''' The destination and connection must be assigned before PerformPreliminaryChecks, which reads
    ''' both. Errors are reported through the typConnection parameter.
    ''' </summary>
    Public Sub New(ByVal eImportDestination As enumImportGenDestinationType, ByVal typConnection As clsConnectionVars)

        Try
            _eThisImportDestination = eImportDestination
            _dtImportedData = New DataTable("ImportedData")
            _typConnection = typConnection
            _bValidToImport = PerformPreliminaryChecks()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only fuel transaction imports have checks; every other destination continues. Fleet record
    ''' locks must pass first, then the GL location update runs. A positive result shows its count
    ''' and message and continues, 0 continues silently, and a negative result blocks the import.
    ''' </summary>
    Public Function PerformPreliminaryChecks() As Boolean
        Dim bContinue As Boolean = False
        Try
            '-----Put in some checks here, beofre we start the process--------
            '------If it is TMS Fuel, check to see if there is a vehicle record lock----
            Select Case ImportDestination
                Case enumImportGenDestinationType.TMS_FuelTransactions
                    If CheckFleetRecordLocks(_typConnection) = False Then Exit Function

                    Dim sMSG As String = ""
                    Dim lResult As Long = UpdateGLLocationInFleet(_typConnection, sMSG)
                    If lResult > 0 Then _typConnection.chlHandler.MLMsg_Handler("clsImport_9", MsgBoxStyle.Information, New String() {CStr(lResult), sMSG})
                    bContinue = lResult >= 0

                Case Else
                    bContinue = True
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bContinue
    End Function

    ''' <summary>
    ''' The ID of the import template (its IMPORT_TEMPLATE_NAMES row); 0 while none is loaded.
    ''' </summary>
    Public Property TemplateID As Long
        Set(value As Long)
            _lImportTemplateID = value
        End Set
        Get
            Return _lImportTemplateID
        End Get
    End Property

    Public Property ImportDestination As enumImportGenDestinationType
        Set(value As enumImportGenDestinationType)
            _eThisImportDestination = value
        End Set
        Get
            Return _eThisImportDestination
        End Get

    End Property

    Public Property ImportedTable() As DataTable
        Set(value As DataTable)
            _dtImportedData = value
            ' Assigning Nothing stores it but leaves _bDataOnlyImport unchanged.
            If _dtImportedData IsNot Nothing Then _bDataOnlyImport = InitializeDatatable()
        End Set
        Get
            Return _dtImportedData
        End Get
    End Property

    Public Property WorkingColumnNames() As List(Of String)
        Private Set(value As List(Of String))
            _lstWorkingColumns = value
        End Set
        Get
            Return _lstWorkingColumns
        End Get
    End Property

    Public Property ImportedEssentialColumnNames() As List(Of String)
        Private Set(value As List(Of String))
            _lstEssentialColumns = value
        End Set
        Get
            Return _lstEssentialColumns
        End Get
    End Property

    Public ReadOnly Property ImportValidRows As Long
        Get
            Return _lValidRows
        End Get
    End Property
    Public ReadOnly Property ImportSkippedRows As Long
        Get
            Return _lProblemRows
        End Get
    End Property

    Public Property ImportedClass As Object
        Private Set(value As Object)

            _ImportedClass = value
        End Set
        Get
            Return _ImportedClass
        End Get
    End Property

    Public ReadOnly Property CanImport As Boolean
        Get
            Return _bValidToImport
        End Get
    End Property
    ''' <summary>
    ''' Pricing imports may be saved despite problem rows. For example, 10 valid and 2 problem rows
    ''' give True for Pricing and False for any other destination.
    ''' </summary>
    Public ReadOnly Property CanSave As Boolean
        Get
            Select Case ImportDestination
                Case Is = enumImportGenDestinationType.Pricing
                    Return _lValidRows > 0 And _bValidToImport
                Case Else
                    Return _lProblemRows = 0 And _lValidRows > 0 And _bValidToImport
            End Select

        End Get
    End Property

    Public ReadOnly Property FileNameOnly As String
        Get
            Return _sFileNameOnly
        End Get
    End Property

    Public ReadOnly Property FileFilter As String
        Get
            ' Every destination currently gets the same file filter.
            Select Case ImportDestination
                Case Else
                    Return "Excel, Text or CSV (*.xls,*.xlsx,*.csv,*.txt)|*.xls;*.xlsx;*.csv;*.txt|CSV or Comma Delimited (*.csv)|*.csv|Text files (*.txt)|*.txt|Excel files *.xls|*.xls|Excel 2007 files *.xlsx|*.xlsx|All Files (*.*)|*.*"
            End Select

        End Get
    End Property

    Public Property LegendItems As List(Of LegendItem)
        Get
            Return _lstLegendItems
        End Get
        Set(value As List(Of LegendItem))
            _lstLegendItems = value
        End Set
    End Property

    ''' <summary>
    ''' True shows every file column that is neither a working column nor the error column, and
    ''' best-fits it. False shows only the essential columns and hides the rest. Either way, format
    ''' conditions and legend are refreshed afterwards.
    ''' </summary>
    Public Property ViewAllFileColumns(gdvImportedData As XtraDBGridView) As Boolean
        Set(value As Boolean)
            Try
                _bViewAllColumnsInFile = value
                If _bViewAllColumnsInFile Then
                    For Each dtcColumn As DataColumn In _dtImportedData.Columns
                        '---as the import data table contains columns for data that are not included in the template,
                        '----do not display the working data columns-------
                        If _lstWorkingColumns.Contains(dtcColumn.ColumnName) _
                            Or dtcColumn.ColumnName.Equals(_sErrDescColumnName) Then Continue For

                        Dim gcThis As DevExpress.XtraGrid.Columns.GridColumn = gdvImportedData.Columns.ColumnByFieldName(dtcColumn.ColumnName)
                        ' Data columns without a matching grid column are skipped.
                        If gcThis Is Nothing = False Then
                            clsCommonFunctions.MakeColumnVisible(gdvImportedData, dtcColumn.ColumnName, _typConnection)
                            gcThis.BestFit()
                        End If
                    Next
                Else
                    For Each dtcColumn As DataColumn In _dtImportedData.Columns

                        '---as the import data table contains columns for data that are not included in the template,
                        '----do not display the working data columns-------
                        If _lstWorkingColumns.Contains(dtcColumn.ColumnName) _
                            Or dtcColumn.ColumnName.Equals(_sErrDescColumnName) Then Continue For

                        If _lstEssentialColumns.Contains(dtcColumn.ColumnName) Then
                            clsCommonFunctions.MakeColumnVisible(gdvImportedData, dtcColumn.ColumnName, _typConnection)
                        Else
                            clsCommonFunctions.HideColumn(gdvImportedData, dtcColumn.ColumnName, _typConnection)
                        End If
                    Next
                End If

                SetFormatConditionsAndLegend(gdvImportedData)

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Set
        Get
            Return _bViewAllColumnsInFile
        End Get
    End Property
    ''' <summary>
    ''' DBGrid variant: columns are matched by Caption rather than by name, and shown columns get
    ''' width 90. The error column test still uses ColumnName. While a first error row index is
    ''' recorded, showing all adds nothing and no column is hidden.
    ''' </summary>
    Public Property ViewAllFileColumns(grdImportedData As DBGrid) As Boolean
        Set(value As Boolean)

            Try
                _bViewAllColumnsInFile = value

                If _bViewAllColumnsInFile Then
                    For Each dtcColumn As DataColumn In _dtImportedData.Columns
                        '---as the import data table contains columns for data that are not included in the template,
                        '----do not display the working data columns-------
                        If _lstWorkingColumns.Contains(dtcColumn.Caption) _
                            Or dtcColumn.ColumnName.Equals(_sErrDescColumnName) Then Continue For

                        '----this is an attemot to not display the full file data if there is a saving error. It does not work
                        ' properly because we do not know more than one thing is wrong.
                        If _lFirstRowIndexWithError <> -1 Then Continue For

                        clsCommonFunctions.MakeColumnVisible(grdImportedData, dtcColumn.Caption, _typConnection, 90, "")
                    Next
                Else
                    For Each dtcColumn As DataColumn In _dtImportedData.Columns

                        '---as the import data table contains columns for data that are not included in the template,
                        '----do not display the working data columns-------
                        If _lstWorkingColumns.Contains(dtcColumn.Caption) _
                            Or dtcColumn.ColumnName.Equals(_sErrDescColumnName) Then Continue For

                        If _lstEssentialColumns.Contains(dtcColumn.Caption) Then
                            clsCommonFunctions.MakeColumnVisible(grdImportedData, dtcColumn.Caption, _typConnection, 90, "")
                        Else
                            If _lFirstRowIndexWithError = -1 Then
                                clsCommonFunctions.HideColumn(grdImportedData, dtcColumn.Caption, _typConnection, "")
                            End If
                        End If

                    Next
                End If
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Set
        Get
            Return _bViewAllColumnsInFile
        End Get
    End Property
    ''' <summary>
    ''' True shows every working column, including the error column if listed, and best-fits it.
    ''' False hides all working columns except the error column. The flag is stored before the
    ''' Nothing check, so with no working list it changes without touching the grid or legend.
    ''' </summary>
    Public Property ViewWorkingColumns(gdvImportedData As XtraDBGridView) As Boolean
        Set(value As Boolean)
            _bViewWorkingColumns = value
            Try
                If _lstWorkingColumns Is Nothing Then Exit Property

                If _bViewWorkingColumns Then
                    For Each sColumn As String In _lstWorkingColumns
                        Dim gcThis As DevExpress.XtraGrid.Columns.GridColumn = gdvImportedData.Columns.ColumnByFieldName(sColumn)
                        clsCommonFunctions.MakeColumnVisible(gdvImportedData, sColumn, _typConnection)
                        If gcThis Is Nothing = False Then gcThis.BestFit()
                    Next
                Else
                    For Each sColumn As String In _lstWorkingColumns
                        If sColumn = _sErrDescColumnName Then Continue For
                        clsCommonFunctions.HideColumn(gdvImportedData, sColumn, _typConnection)
                    Next
                End If
                SetFormatConditionsAndLegend(gdvImportedData)

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Set
        Get
            Return _bViewWorkingColumns
        End Get
    End Property


End Class
