Imports CommonLibrary


Imports System.Data.DataTableExtensions
Imports System.Data.OleDb
Imports System.Drawing
Imports System.IO.File
Imports System.Reflection
Imports System.Windows.Forms
Imports DevExpress.XtraRichEdit
Imports Newtonsoft.Json
Imports Pricing
Imports DevExpress.XtraEditors

Partial Public Class clsImport
	Implements IDisposable

	Private _lImportTemplateID As Long ' link to the main template table

	Private _prgProgress As ProgressBar

	Private _dtvMAPPricingCode As DataView
	Private _dtvTemplateNames As DataView
	Private _dtvGeneralType As DataView
	Private _dtvTemplateFields As DataView
	Private _dtvColumnType As DataView
	Private _dtvDataType As DataView
	Private _dtvPricingLink As DataView
	Private _dtvOrder As DataView
	Private _dtvDirectValues As DataView
	Private _dtvPricingTTypeEnum As DataView
	Private _bImportLines As Boolean
	Private _bShowTaxInclusive As Boolean
	Private _bAutoInvoice As Boolean
    Private _typDefaultCreditorInvoice As clsDefaultValueVar

	Private _typTemplateName As ImportTemplateName 'A class that loads the details of the Template as passed in

	Private _eThisImportDestination As enumImportGenDestinationType

	Private _bValidToImport As Boolean
	Private _dtImportedData As DataTable

	Private _lstWorkingColumns As List(Of String)	'When you leave a column name blank it is treated as a working column - used in data validation but not stored in a DB table or posted
	Private _lstEssentialColumns As List(Of String)


	Private _lActualColumnsInFile As Integer
	Private _lValidRows As Long
	Private _lProblemRows As Long
	Private _lFirstRowIndexWithError As Long

    Friend _dtvFleet As DataView
    Friend _dtvCreditor As DataView
    Friend _dtvGLLocation As DataView
    Friend _dtvGLAccount As DataView
    Friend _dtvGLPeriod As DataView

    Friend _dtvParamTaxCode As DataView
    Friend _dtvParamBASCategory As DataView


    Private _ImportedClass As Object
    Private _lExtraID1 As Long
    Private _lExtraID2 As Long
    Private _sExtraText1 As String
    Private _sExtraText2 As String

    Private _typConnection As clsConnectionVars


#Region "Primary Functions & Sub"
    ''' <summary>
    ''' The order matters. Pass one rebuilds _lstInFields, which later steps read, and pass two
    ''' clears old errors, so neither may move after step 4.
    ''' </summary>
    Public Function ProcessTemplateImportDataValidation() As Boolean
		Dim bReturn As Boolean
		bReturn = False
		Try

			'Reset Counts
			_lValidRows = 0
			_lProblemRows = 0

			' A TemplateID of 0 or below returns False with both counts at 0 and leaves
			' _bValidToImport unchanged.
			If Me.TemplateID > 0 Then

                Dim typValidationVars As New ValidationVars

                '1. STEP PASS ONE
                'Loop through all the source columns and setup a list of incoming fields that contain the map matrix for each (so we don't find it later)					
                MainPreProcessingPassOne()

                '2. STEP PASS TWO
                'Loop through every row of the data and reset the error column to "".  Also, reset working columns to DBnull
                MainPreProcessingPassTwo()

                '3. STEP PASS THREE
                'Loop through every row of the data and collect any info we will need to validate
                MainPreProcessingSpecific()


                '4. STEP 4 - FINALLY & AT LAST
                'Loop through every row of the data and collect any specific validation errors
                Me.ProgressReset(_dtImportedData.Rows.Count)
                For Each drRow As DataRow In _dtImportedData.Rows

                    Dim bSpecificValidationIssue As Boolean = False
                    Dim bPhantomWasUsed As Boolean = False

                    ' This reset happens once per row. ResetForColumn is called for each column
                    ' below so per-column match flags are cleared between columns.
                    typValidationVars.ResetForRow()

                    typValidationVars.typPCVar = Me.GetPricingCodeVars(drRow)
                    If typValidationVars.typPCVar Is Nothing Then
                        'Ooops we couldn't get the PC vars
                    End If

                    For Each column As DataColumn In _dtImportedData.Columns
                        Dim typFieldInfo As New IncomingField
                        typValidationVars.ResetForColumn()

                        ' Working columns hold derived values rather than file data, so they are
                        ' not matched here. Phantom processing fills them after the column loop.
                        If Not (_lstWorkingColumns.Contains(column.ColumnName)) Then

                            If Me.FindColumnImMapMatrix(column.ColumnName, typFieldInfo, True, True) Then

                                If typFieldInfo.MapMatrix IsNot Nothing AndAlso typFieldInfo.MapMatrix.ColumnType IsNot Nothing Then
                                    Select Case typFieldInfo.MapMatrix.ColumnType.Type
                                        Case enumImportTemplateColumnType.DebtorName
                                        Case enumImportTemplateColumnType.ChargeTypeCode
                                    End Select
                                End If


                                ' Columns that ProcessDelayValidation marks as delayed are skipped
                                ' here. They run in ProcessDelayedColumns after every other column
                                ' of the row.
                                If typFieldInfo.MapMatrix IsNot Nothing AndAlso Not Me.ProcessDelayValidation(typFieldInfo) Then

                                    Me.ProcessSpecialCasesForPricing(drRow, typFieldInfo.MapMatrix, typValidationVars)
                                    Me.ProcessSearchMappings(drRow, typFieldInfo.MapMatrix, typValidationVars)
                                    Me.ProcessDirectMatching(drRow, typFieldInfo.MapMatrix, typValidationVars)

                                    If Not typValidationVars.bThisValueMatched Then
                                        Me.ProcessNotMatchedMessages(drRow, typFieldInfo.MapMatrix, typValidationVars)

                                        Me.ProcessDirectParsing(drRow, typFieldInfo.MapMatrix, typValidationVars)
                                    Else
                                        Me.WasMainPricingCodeMatched(typFieldInfo.MapMatrix, bSpecificValidationIssue)
                                    End If

                                    If typFieldInfo.MapMatrix.Pricing IsNot Nothing AndAlso typFieldInfo.MapMatrix.Pricing.ExtraChargeLinks IsNot Nothing Then
                                        Select Case typFieldInfo.MapMatrix.ColumnType.Type
                                            Case enumImportTemplateColumnType.ChargeTypeCode, enumImportTemplateColumnType.ChargeTypeDesc
                                                If typFieldInfo.MapMatrix.Pricing.ExtraChargeLinks.Where(Function(x) x.SearchValue = drRow.Field(Of String)(typFieldInfo.MapMatrix.InColumnName)).Count > 0 Then
                                                    bPhantomWasUsed = True
                                                End If
                                        End Select
                                    End If
                                End If

                            End If
                        End If


                    Next

                    'Now process all the stuff we left to the end (or that might not get found unless they are ran here.
                    Me.ProcessPhantomEntries(drRow)

                    'Do we have any delayed ones that are effectively bonus column that contribute to the final validation? 
                    'Only 1 example right now - Pricing
                    Me.ProcessDelayedColumns(drRow)


                    ' If any extra-charge column value matched one of its ExtraChargeLinks, the
                    ' main pricing code check is skipped for the whole row.
                    If Not bPhantomWasUsed Then

                        ' Not binds looser than Is, so this passes True only when a specific issue
                        ' was flagged and pricing code vars were found for the row.
                        Me.ProcessPricingCodeMatches(drRow, bSpecificValidationIssue And Not typValidationVars.typPCVar Is Nothing)
                    End If


                    'Pass 5 - String Length Max checks
                    Me.ProcessMaxStringSize(drRow)


                    ''****************************************************************************************************
                    'Test for duplicated records
                    Me.ProcessDuplicatedRecords(drRow)

                    ''****************************************************************************************************
                    ' Extra Validation by destination type

                    Select Case _eThisImportDestination
                        Case enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product
                            Me.CheckUnitsOfMeasure(drRow)
                            Me.CheckScanTypes(drRow)
                            Me.CheckShortDesc(drRow)
                    End Select

                    Me.ProgressIncrement()
                Next

                '5. STEP FIVE
                'All completed, update internal counts
                _lProblemRows = _dtImportedData.AsEnumerable().Count(Function(x) (x.Field(Of String)(_sErrDescColumnName) <> ""))	'ID3-2817
                ' Field(Of String) gives Nothing for a null error cell, and VB compares Nothing
                ' equal to "". A null cell therefore counts as valid, and the two counts together
                ' always equal the row count.
                _lValidRows = _dtImportedData.AsEnumerable().Count(Function(x) (x.Field(Of String)(_sErrDescColumnName) = ""))		'ID3-2817

                ' This is set whenever validation finishes, even when problem rows exist. It means
                ' the pass completed, not that every row passed.
                _bValidToImport = True

                bReturn = True
            End If

        Catch ex As Exception
            ' Each pass catches its own exceptions, so a failure inside one pass does not stop the
            ' later ones. An exception that reaches here returns False and skips the counts in
            ' step 5.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function
#End Region
#Region "Initial Pre-processing for changes"
    Private Sub MainPreProcessingPassOne()
        'Loop through all the source columns and setup a list of incoming fields that contain the map matrix for each (so we don't find it later)
        Try

            Dim NewFieldInfo As IncomingField

            '1. STEP ONE - BUILD LIST OF ALL INCOMING COLUMN (AND FIND DB CONNECTION)
            _lstInFields.Clear()	'Clear the main data variable

            ' The progress count is the column count because pass one walks the columns only once.
            Me.ProgressReset(_dtImportedData.Columns.Count)
            For Each dr As DataRow In _dtImportedData.Rows
                For Each column As DataColumn In _dtImportedData.Columns

                    'Create new variable (datatype as structure below)
                    NewFieldInfo = New IncomingField
                    Me.FindColumnImMapMatrix(column.ColumnName, NewFieldInfo, True, True)
                    Me.ProgressIncrement()

                Next
                ' Only the first row is visited, so the columns are walked exactly once, which
                ' matches the progress count set above. With no rows at all the column pass never
                ' runs and _lstInFields stays empty.
                Exit For
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Private Sub MainPreProcessingPassTwo()
        'Loop through every row of the data and reset the error column to "".  Also, reset working columns to DBnull
        Try

            Dim drRow As DataRow


            'Loop through every column of every row
            Me.ProgressReset(_dtImportedData.Rows.Count)
            For Each drRow In _dtImportedData.Rows

                '1. STEP ONE - RESET ERROR COLUMN ALSO REMOVE OLD ERRORS
                drRow.Item(_sErrDescColumnName) = ""

                '2. STEP TWO - RESET WORKING COLUMNS SO WE DON'T GET OLD DATA
                For Each column As DataColumn In _dtImportedData.Columns
                    ' Phantom processing writes into these columns. Clearing them stops a value
                    ' from an earlier validation being kept when the lookup now finds nothing.
                    If _lstWorkingColumns.Contains(column.ColumnName) Then
                        'Working column so reset the contents to null
                        drRow.Item(column.ColumnName) = DBNull.Value
                    End If
                Next

                Me.ProgressIncrement()
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub MainPreProcessingSpecific()
        'Loop through every row of the data and collect any info we will need to validate
        Try

            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product
                    'Do nothing
                Case enumImportGenDestinationType.Pricing

                    '3. STEP THREE - POPULATE ANY EXTRA RECORD NUMBERS I.E. PRICING IDs, FLEET IDs, ETC WE WILL NEED
                    'Loop through every row of the data and collect any info we will need to validate
                    Dim typValidationVars As New ValidationVars

                    Me.ProgressReset(_dtImportedData.Rows.Count)
                    For Each drRow As DataRow In _dtImportedData.Rows
                        typValidationVars.typPCVar = Me.GetPricingCodeVars(drRow)
                        typValidationVars.ResetForRow()

                        For Each column As DataColumn In _dtImportedData.Columns

                            Dim typFieldInfo As New IncomingField

                            If Not (_lstWorkingColumns.Contains(column.ColumnName)) Then
                                typValidationVars.ResetForColumn()
                                ' Errors are suppressed because this pass only collects matched
                                ' record numbers for a pricing import. The same columns are
                                ' checked again with errors on in step 4.
                                typValidationVars.bSuppressErrors = True

                                Me.FindColumnImMapMatrix(column.ColumnName, typFieldInfo, True, True)

                                Me.ProcessSpecialCasesForPricing(drRow, typFieldInfo.MapMatrix, typValidationVars)
                                Me.ProcessSearchMappings(drRow, typFieldInfo.MapMatrix, typValidationVars)
                                Me.ProcessDirectMatching(drRow, typFieldInfo.MapMatrix, typValidationVars)
                            End If
                        Next
                        Me.ProgressIncrement()
                    Next
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Does work only for product imports. Each delayed map gets fresh ValidationVars, so typPCVar
    ''' is not assigned for these calls. Other destinations return True without doing anything.
    ''' </summary>
    Private Function ProcessDelayedColumns(drRow As DataRow) As Boolean
		Dim bReturn As Boolean
		bReturn = False

		Try
			Select Case _eThisImportDestination
				Case enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product

                    For Each map As TemplateMap In (From x As IncomingField In _lstInFields
                                                    Where Not x.MapMatrix Is Nothing AndAlso Not x.MapMatrix.ColumnType Is Nothing
                                                    Select x.MapMatrix).ToList

                        Dim typValidationVars As New ValidationVars

                        Select Case map.ColumnType.Type
                            Case enumImportTemplateColumnType.DebtorAddressLink, enumImportTemplateColumnType.CreditorAddressLink, enumImportTemplateColumnType.ChargeTypeCode
                                Me.ProcessSpecialCasesForPricing(drRow, map, typValidationVars)
                                Me.ProcessSearchMappings(drRow, map, typValidationVars)
                                Me.ProcessDirectMatching(drRow, map, typValidationVars)

                                If Not typValidationVars.bThisValueMatched Then
                                    Me.ProcessNotMatchedMessages(drRow, map, typValidationVars)
                                    Me.ProcessDirectParsing(drRow, map, typValidationVars)
                                Else
                                    Me.WasMainPricingCodeMatched(map, Nothing)
                                End If
                        End Select

                    Next

                    bReturn = True
                Case Else 'ALL OTHER Import
                    bReturn = True
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bReturn
    End Function
    ''' <summary>
    ''' Only maps with MaxStringSize above 0 are checked; 0 or below means no limit.
    ''' </summary>
    Private Function ProcessMaxStringSize(drRow As DataRow) As Boolean
        Dim bReturn As Boolean

        bReturn = False

        Try
            'Get all incoming field marked with a string length
            For Each maptTheMap As TemplateMap In (From x As IncomingField In _lstInFields
                                                  Where Not x.MapMatrix Is Nothing AndAlso x.MapMatrix.MaxStringSize > 0
                                                  Select x.MapMatrix).ToList()

                Dim iActualStringLen As Integer

                ' DBNull.ToString gives "", so a null cell measures 0 and never exceeds the limit.
                ' Length counts UTF-16 characters.
                iActualStringLen = drRow.Item(maptTheMap.InColumnName).ToString.Length
                ' Example: with a limit of 30, a 42-character value adds "Col - Desc, length of 42
                ' exceeds the Max Length set to 30".
                If iActualStringLen > maptTheMap.MaxStringSize Then _
                AppendErrorDescColumn(drRow, maptTheMap.InColumnName & " - " & maptTheMap.Description & ", length of " & iActualStringLen.ToString & " exceeds the Max Length set to " & maptTheMap.MaxStringSize)

            Next

            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bReturn
    End Function
#End Region

    ''' <summary>
    ''' Returns True only for product imports on the two address link types or charge type code. A
    ''' missing field, map or column type means the column is not delayed.
    ''' </summary>
    Private Function ProcessDelayValidation(ByRef typFieldInfo As IncomingField) As Boolean
        Dim bReturn As Boolean
        bReturn = False

        Try
            If typFieldInfo Is Nothing Then Exit Try
            If typFieldInfo.MapMatrix Is Nothing Then Exit Try
            If typFieldInfo.MapMatrix.ColumnType Is Nothing Then Exit Try
            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product
                    Select Case typFieldInfo.MapMatrix.ColumnType.Type
                        Case enumImportTemplateColumnType.DebtorAddressLink, enumImportTemplateColumnType.CreditorAddressLink, enumImportTemplateColumnType.ChargeTypeCode
                            bReturn = True
                    End Select
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bReturn
    End Function

    Private Function ProcessPhantomEntries(drRow As DataRow)
		Try
			' A function to check if we have columns that would form part of a key but don't exist. E.g. ToZone and ToArea are key but ToZone doesn't exist, yet ToArea returns ToZone.  
			' This is only relevant to IMS Pricing databases but can used as a template for other areas. 

            Dim typValidationVars As New ValidationVars

            typValidationVars.typPCVar = Me.GetPricingCodeVars(drRow)


            For Each typMap As TemplateMap In _TemplateMaps
				If typMap.ColumnType IsNot Nothing Then

                    ' This list holds the incoming columns that found no template map. The phantom
                    ' block below runs only when the list is empty, so a single unmapped column in
                    ' the file skips every phantom lookup on every row.
                    Dim lstMapMatrix As List(Of IncomingField) = (From x As IncomingField In _lstInFields Where x.MapMatrix Is Nothing Select x).ToList

                    If lstMapMatrix Is Nothing OrElse lstMapMatrix.Count = 0 Then

                        ' The zone or warehouse result is written to the working field, so a map
                        ' without one is skipped.
                        If Not typMap.ColumnType.WorkingFieldName = "" Then

                            typValidationVars.ResetForColumn()

                            Me.IsRequiredByPricingCode(typValidationVars, typMap)
                            If typValidationVars.bColumnUsedInPricingCode = True Then

                                If Not typMap.Pricing Is Nothing Then

                                    Select Case typMap.Pricing.PricingTableType
                                        Case enumPricingTableType.ToZone

                                            'Pricing Table Type is ToZone
                                            'Does the opposite field exist in inFields
                                            'If not then we assume the record is like the primary key only.
                                            'e.g. From_Area, From_Zone key but only From_Area was supplied.

                                            Dim FromArea As String = (From x In _lstInFields
                                                                      Where x.MapMatrix IsNot Nothing AndAlso Not x.MapMatrix.Pricing Is Nothing
                                                                      Where x.MapMatrix.Pricing.PricingTableType = enumPricingTableType.fromArea
                                                                      Select x.MapMatrix.ColumnType.WorkingFieldName).FirstOrDefault

                                            ' The first fromArea and toArea maps are used. If
                                            ' either is absent, its name is Nothing and the test
                                            ' below treats it as empty.
                                            Dim ToArea As String = (From x In _lstInFields
                                                                    Where x.MapMatrix IsNot Nothing AndAlso Not x.MapMatrix.Pricing Is Nothing
                                                                    Where x.MapMatrix.Pricing.PricingTableType = enumPricingTableType.toArea
                                                                    Select x.MapMatrix.ColumnType.WorkingFieldName).FirstOrDefault

                                            Dim lFromAreaValue As Long = 0
                                            Dim lToAreaValue As Long = 0

                                            ' Val reads the leading number and gives 0 for blank
                                            ' or non-numeric text, e.g. "12 North" gives 12. A
                                            ' missing area column also leaves the value at 0.
                                            If Not FromArea = "" Then lFromAreaValue = Val(drRow(FromArea).ToString())
                                            If Not ToArea = "" Then lToAreaValue = Val(drRow(ToArea).ToString())

                                            Dim oZone As cls_ChargeZone = clsChargeZone.GetChargeZoneByArea(lFromAreaValue, lToAreaValue, _typConnection)

                                            'Pass the reult of the Charge Zone changes here
                                            drRow(typMap.ColumnType.WorkingFieldName) = oZone.ID

                                            ' The zone ID is written even when it is 0. An error
                                            ' is raised only for a required map when at least one
                                            ' area was supplied, so a row with both areas blank
                                            ' passes this check.
                                            If typMap.AlwaysRequired AndAlso oZone.ID = 0 AndAlso (lToAreaValue > 0 Or lFromAreaValue > 0) Then
                                                AppendErrorDescColumn(drRow, "Phantom column " & typMap.InColumnName & " not matched")
                                            End If

                                        Case enumPricingTableType.Arrive_DepFrom

                                            ' Only the first DepotFromCode map is used if the
                                            ' template has several.
                                            Dim sArrivalDepot As String = (From x In _TemplateMaps
                                                                           Where x.ColumnType IsNot Nothing AndAlso x.ColumnType.Type = enumImportTemplateColumnType.DepotFromCode
                                                                           Select x.ColumnType.WorkingFieldName).FirstOrDefault

                                            Dim lArrivalDepot As Long
                                            Dim lWarehouseID As Long

                                            If Not sArrivalDepot = "" Then lArrivalDepot = Val(drRow(sArrivalDepot).ToString)

                                            ' With no depot, the working field keeps the DBNull
                                            ' set in pass two and lWarehouseID stays 0, so a
                                            ' required map reports it as not matched.
                                            If lArrivalDepot > 0 Then
                                                lWarehouseID = clsWarehouse_Cached.GetWarehouse_ByDepot(lArrivalDepot, _typConnection).ID
                                                drRow(typMap.ColumnType.WorkingFieldName) = lWarehouseID
                                            End If

                                            If typMap.AlwaysRequired AndAlso (lWarehouseID = 0 Or lArrivalDepot = 0) Then
                                                AppendErrorDescColumn(drRow, "Phantom column " & typMap.InColumnName & " not matched")
                                            End If

                                    End Select

                                End If
                            End If
                        End If
                    End If
                End If

            Next

		Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' A value is reported only when no direct lookup was searched, the map is matchable and the
    ''' trimmed value is not blank. Blank cells are never reported here.
    ''' </summary>
    Private Function ProcessNotMatchedMessages(drRow As DataRow, typFieldMap As TemplateMap, ByRef typValidationVars As ValidationVars)
        Try
            'Show error message the value could not be matched by any process

            If Not typValidationVars.bSearchedDirectLookup Then
                'Only report if a direct lookup exists in the database
                If typValidationVars.bColumnUsedInPricingCode OrElse typFieldMap.Pricing Is Nothing OrElse typFieldMap.Pricing.PricingTableType = enumPricingTableType.Pricing_Codes_Main Then
                    'ProcessPhantomEntries already does this for all columns that are useful Pricing columns - PLS do not delete
                    If typFieldMap.IsMatchAble AndAlso Not drRow.Item(typFieldMap.InColumnName).ToString.Trim = "" Then

                        ' Columns with a main pricing code priority above 0, or with extra-charge
                        ' links, get no message here even when unmatched.
                        If typFieldMap.Pricing Is Nothing OrElse (typFieldMap.Pricing.MainPricingCodePriority <= 0 And (typFieldMap.Pricing.ExtraChargeLinks Is Nothing OrElse typFieldMap.Pricing.ExtraChargeLinks.Count = 0)) Then
                            ' Example message: "<Description> 'ABC1' not matched", quoting the raw
                            ' cell value.
                            AppendErrorDescColumn(drRow, typFieldMap.Description & " '" & drRow.Item(typFieldMap.InColumnName) & "' not matched")
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

End Class
