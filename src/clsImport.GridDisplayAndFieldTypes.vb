' Displays imported rows in a DevExpress grid and colours them, and defines the template model
' that drives an import. DisplayInGrid builds one grid column per imported DataColumn, makes
' working and error-description columns read-only, binds a sorted DataView and moves focus near
' the first error row. SetFormatConditionsAndLegend colours rows and columns and fills LegendItems
' to match. Validation messages are collected per row in the error-description column by
' AppendErrorDescColumn, and that same column drives the error filter and the error row colouring.
' The nested classes model a template, where a TemplateMap ties an incoming file column to a
' TemplateColumnType, field maps and pricing links, and their Clone methods copy most nested
' objects so that a copied map can be edited on its own.
Imports System.Globalization
Imports System.Math
Imports CommonLibrary.IEExtensions
Imports Pricing
Imports DevExpress.XtraEditors.Mask.Design
Imports CommonLibrary
Imports ICSGrid
Imports System.Reflection

Partial Public Class clsImport
    Implements IDisposable

    ''' <summary>
    ''' Rebuilds every grid column from ImportedTable and then rebinds the data. The two optional
    ''' flags are applied through ViewAllFileColumns and ViewWorkingColumns only after binding, so
    ''' column visibility is decided after the columns exist.
    ''' </summary>
    Public Sub DisplayInGrid(ByVal grdImportedData As XtraDBGrid, Optional ByVal bShowAllFileColumns As Boolean = False, Optional ByVal bShowWorkingColumns As Boolean = False)
        Dim gdvImportedData As XtraDBGridView
        Dim iWidth As Integer
        Dim gcColumn As DevExpress.XtraGrid.Columns.GridColumn
        Dim bReadOnly As Boolean
        Try
            gdvImportedData = CType(grdImportedData.MainView, XtraDBGridView)
            ' The columns are cleared and DataSource is set to Nothing before rebinding, so the
            ' columns built below replace any columns left from an earlier display instead of
            ' being added to them.
            gdvImportedData.Columns.Clear()
            grdImportedData.BeginUpdate()
            grdImportedData.DataSource = Nothing

            ' The starting width depends on ImportDestination. Fuel transactions get 90 and
            ' pricing gets 100. Product imports get 150 for the first two columns (index 0 and 1)
            ' and 70 for the rest. Anything else gets 90. The error-column rule below and
            ' BestFitColumns can still change these widths.
            For Each dcColumn As DataColumn In ImportedTable.Columns
                Select Case ImportDestination
                    Case enumImportGenDestinationType.TMS_FuelTransactions
                        iWidth = 90
                    Case enumImportGenDestinationType.Pricing
                        iWidth = 100
                    Case enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product
                        If ImportedTable.Columns.IndexOf(dcColumn) < 2 Then
                            iWidth = 150
                        Else
                            iWidth = 70
                        End If
                    Case Else
                        iWidth = 90
                End Select

                ' AddVisible takes a field name, and the caption is passed to it. Cells fill from
                ' the data only when the caption equals the column name, which is the DataColumn
                ' default.
                gcColumn = gdvImportedData.Columns.AddVisible(dcColumn.Caption)
                bReadOnly = False
                ' Working columns are matched to column names case-insensitively. A match makes
                ' the column read-only and shades it with the working-column colour.
                For Each sWorkingColumn As String In _lstWorkingColumns
                    If sWorkingColumn.ToUpper = dcColumn.ColumnName.ToUpper Then
                        bReadOnly = True
                        gcColumn.AppearanceCell.BackColor = _clWorkingColumnBackColour
                        Exit For
                    End If
                Next
                ' The error-description column sets the width to 200, is read-only and shares the
                ' working-column colour. This test uses Caption, while the working-column test
                ' above uses ColumnName.
                If _sErrDescColumnName.ToUpper = dcColumn.Caption.ToUpper Then
                    iWidth = 200
                    bReadOnly = True
                    gcColumn.AppearanceCell.BackColor = _clWorkingColumnBackColour
                End If
                gcColumn.Width = iWidth
                gcColumn.MinWidth = 40
                gcColumn.OptionsColumn.ReadOnly = bReadOnly
            Next

            ' Binds through a DataView with no row filter, sorted by GetSortOrderString and
            ' showing current rows only, so rows that are deleted but not yet accepted are hidden.
            grdImportedData.DataSource = New DataView(ImportedTable, "", GetSortOrderString(), DataViewRowState.CurrentRows)

            ' A value of -1 means there is no error row. For example, with the first error at
            ' index 5, focus is set to handle 5 and then to handle 4. At index 0, focus is set to
            ' handle 1.
            If _lFirstRowIndexWithError > -1 Then
                If _lFirstRowIndexWithError > 0 Then
                    gdvImportedData.FocusedRowHandle = CInt(_lFirstRowIndexWithError)
                    gdvImportedData.FocusedRowHandle = CInt(_lFirstRowIndexWithError - 1)
                Else
                    gdvImportedData.FocusedRowHandle = CInt(_lFirstRowIndexWithError + 1)
                End If
            End If

            ' These property setters take the view as an argument and apply column visibility to
            ' the grid that has just been bound.
            ViewAllFileColumns(gdvImportedData) = bShowAllFileColumns
            ViewWorkingColumns(gdvImportedData) = bShowWorkingColumns

            ' The first update block is closed and the grid is refreshed so that the bound rows
            ' exist before best-fit. A second block turns off ColumnAutoWidth, which lets
            ' BestFitColumns size each column to its content instead of squeezing every column
            ' into the view width. MinWidth 40 still acts as the floor.
            grdImportedData.EndUpdate()
            grdImportedData.Refresh()
            grdImportedData.BeginUpdate()
            gdvImportedData.OptionsView.ColumnAutoWidth = False
            gdvImportedData.BestFitColumns()
            grdImportedData.EndUpdate()
        Catch ex As Exception
            ' Any failure is reported through the connection's handler and is not rethrown, so the
            ' caller receives no error from this Sub.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds row-filter text that matches rows whose error-description column is not empty. The
    ''' column name is inserted without quoting, so it has to be a plain name that the DataView
    ''' expression syntax accepts.
    ''' </summary>
    Public ReadOnly Property GetFilterStringForErrors As String
        Get
            Return _sErrDescColumnName & " <> ''"
        End Get
    End Property

    ''' <summary>
    ''' Reapplies column colours, row format conditions and legend entries from scratch. Existing
    ''' conditions and LegendItems are cleared first, so a repeat call does not duplicate them. The
    ''' method returns at once when the view is Nothing.
    ''' </summary>
    Private Sub SetFormatConditionsAndLegend(ByVal gdvImportedData As XtraDBGridView)
        Dim sfcCondition As DevExpress.XtraGrid.StyleFormatCondition
        Try
            If gdvImportedData Is Nothing Then
                Exit Sub
            End If

            sfcCondition = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            gdvImportedData.FormatConditions.Clear()
            LegendItems.Clear()

            ' Only file columns are recoloured here, and working and error columns keep the colour
            ' set in DisplayInGrid. Columns missing from _lstEssentialColumns get the
            ' not-in-template colour, while essential columns get Color.Empty, which resets any
            ' colour left by an earlier call. These Contains and Equals tests are case-sensitive.
            For Each dcColumn As DataColumn In _dtImportedData.Columns
                If Not (_lstWorkingColumns.Contains(dcColumn.ColumnName) Or dcColumn.ColumnName.Equals(_sErrDescColumnName)) Then
                    Dim gcColumn As DevExpress.XtraGrid.Columns.GridColumn = gdvImportedData.Columns.ColumnByFieldName(dcColumn.ColumnName)
                    ' ColumnByFieldName returns Nothing for a table column that has no grid
                    ' column, and such columns are skipped.
                    If Not gcColumn Is Nothing Then
                        If Not _lstEssentialColumns.Contains(dcColumn.ColumnName) Then
                            gcColumn.AppearanceCell.BackColor = _clColumnNotInTemplateBackColour
                        Else
                            gcColumn.AppearanceCell.BackColor = Color.Empty
                        End If
                    End If
                End If
            Next

            ' Sizes the error column to fit the widest content currently in it.
            gdvImportedData.Columns(_sErrDescColumnName).Width = gdvImportedData.Columns(_sErrDescColumnName).GetBestWidth

            ' Rows with any error text get the error back colour. This is the same test that
            ' GetFilterStringForErrors builds.
            sfcCondition = clsCommonFunctions.GetExpressionCondition(_sErrDescColumnName & " <>'' ", _clErrorRowBackColour, Color.Empty, _typConnection, True)
            gdvImportedData.FormatConditions.Add(sfcCondition)
            LegendItems.Add(New LegendItem(_clErrorRowBackColour, "Errors in the row, unable to import row", ""))
            LegendItems.Add(New LegendItem(_clWorkingColumnBackColour, "Column with Error description (if any)", ""))

            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product
                    ' For product imports, the first template map whose column type is ProductCode
                    ' names a working field. Rows with no error text and a nonzero value in that
                    ' field are coloured, and the legend text says such a product already exists
                    ' and will be updated.
                    If _TemplateMaps.Any(Function(x) x.ColumnType IsNot Nothing AndAlso x.ColumnType.Type = enumImportTemplateColumnType.ProductCode) Then
                        Dim sProductIDColumn As String = _TemplateMaps.Where(Function(x) x.ColumnType IsNot Nothing AndAlso x.ColumnType.Type = enumImportTemplateColumnType.ProductCode).First.ColumnType.WorkingFieldName
                        ' An empty WorkingFieldName leaves nothing to test, so neither a condition
                        ' nor a legend entry is added.
                        If sProductIDColumn <> "" Then
                            sfcCondition = clsCommonFunctions.GetExpressionCondition(_sErrDescColumnName & " ='' AND " & sProductIDColumn & " <> 0 ", _clRecordInRowExistsColour, Color.Empty, _typConnection, True)
                            gdvImportedData.FormatConditions.Add(sfcCondition)
                            LegendItems.Add(New LegendItem(_clRecordInRowExistsColour, "Product code already exists, data will be updated", ""))
                        End If
                    End If
            End Select

            ' The legend entries for these two colours are added only when the matching view flags
            ' are set.
            With LegendItems
                If _bViewAllColumnsInFile Then
                    .Add(New LegendItem(_clColumnNotInTemplateBackColour, "Column in the input file, but not matched to a column in the template", ""))
                End If
                If _bViewWorkingColumns Then
                    .Add(New LegendItem(_clWorkingColumnBackColour, "Column used for storing working/temporary/validation values or information. ", ""))
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Appends sDescText to the row's error text with ", " between entries, and ignores empty text.
    ''' For example, an existing "Bad date" plus "Unknown code" gives "Bad date, Unknown code". Any
    ''' non-empty value marks the row for both the error filter and the error colouring.
    ''' </summary>
    Private Function AppendErrorDescColumn(ByRef drRow As DataRow, ByVal sDescText As String) As Object
        Try
            If sDescText <> "" Then
                ' A DBNull cell gives an empty string from ToString, so the first message gets no
                ' leading separator.
                If drRow(_sErrDescColumnName).ToString <> "" Then
                    drRow(_sErrDescColumnName) &= ", "
                End If
                drRow(_sErrDescColumnName) &= sDescText
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the OrderType of the template map matched to sColName. When there is no template
    ''' (TemplateID 0 or less), no match, or an extra column whose MapMatrix is Nothing, the default
    ''' zero value of the enum is returned.
    ''' </summary>
    Private Function GetColumnForcedDataType(ByVal sColName As String) As enumDataType
        Dim eType As enumDataType
        Try
            If TemplateID <= 0 Then
                Return eType
            End If
            Dim ifField As New IncomingField
            If FindColumnImMapMatrix(sColName, ifField, False, False) AndAlso Not ifField.MapMatrix Is Nothing Then
                eType = ifField.MapMatrix.OrderType
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eType
    End Function

    ''' <summary>
    ''' Deletes the grid's selected rows and commits the deletion in the table with AcceptChanges,
    ''' so RejectChanges can no longer bring the rows back. Returns a boxed Boolean, which is False
    ''' when nothing is selected or an error occurs and True otherwise.
    ''' </summary>
    Public Function DeleteSelectedRows(ByVal gdvImportedData As XtraDBGridView) As Object
        Dim bResult As Boolean = False
        Try
            If gdvImportedData.SelectedRowsCount < 1 Then
                Return bResult
            End If
            gdvImportedData.DeleteSelectedRows()
            _dtImportedData.AcceptChanges()
            bResult = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Tries each supplied format in order with the invariant culture and stops at the first exact
    ''' match, so an earlier format wins when the text fits several formats. When nothing matches,
    ''' dtDateFound is left at DateTime.MinValue by TryParseExact.
    ''' </summary>
    Private Function ParseDate(ByVal sTextToParse As String, ByRef dtDateFound As Date, ByVal ParamArray DateFormats() As String) As Boolean
        Dim bFound As Boolean = False
        Try
            For Each sFormat As String In DateFormats
                If Date.TryParseExact(sTextToParse, sFormat, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, dtDateFound) Then
                    bFound = True
                    Exit For
                End If
            Next
            ' This fallback is tried only after every supplied format has failed. It puts the day
            ' before the month, accepts one or two digits for each, and requires a time part.
            If Not bFound AndAlso Date.TryParseExact(sTextToParse, "d/M/yyyy hh:mm", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, dtDateFound) Then
                bFound = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bFound
    End Function

    ''' <summary>
    ''' Follows the standard dispose pattern, where managed members are released only when disposing
    ''' is True and the guard flag turns repeat calls into no-ops. Lists are cleared, while the
    ''' DataTable and the lookup DataViews are disposed, so none of them can be used afterwards.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not _bDisposedValue Then
            If disposing Then
                If Not ImportedClass Is Nothing Then
                    ImportedClass = Nothing
                End If
                If Not _dtImportedData Is Nothing Then
                    _dtImportedData.Dispose()
                End If
                If Not _lstEssentialColumns Is Nothing Then
                    _lstEssentialColumns.Clear()
                End If
                If Not _lstWorkingColumns Is Nothing Then
                    _lstWorkingColumns.Clear()
                End If
                If Not _dtvGLLocation Is Nothing Then
                    _dtvGLLocation.Dispose()
                End If
                If Not _dtvGLAccount Is Nothing Then
                    _dtvGLAccount.Dispose()
                End If
                If Not _dtvGLPeriod Is Nothing Then
                    _dtvGLPeriod.Dispose()
                End If
                If Not _dtvFleet Is Nothing Then
                    _dtvFleet.Dispose()
                End If
                If Not _dtvCreditor Is Nothing Then
                    _dtvCreditor.Dispose()
                End If
                If Not _TemplateMaps Is Nothing Then
                    _TemplateMaps.Clear()
                End If
                If Not _lstInFields Is Nothing Then
                    _lstInFields.Clear()
                End If
            End If
        End If
        ' The flag is set even when disposing is False.
        _bDisposedValue = True
    End Sub

    ''' <summary>
    ''' Releases the managed members and tells the garbage collector to skip finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Holds validation state shared between the validation steps. ResetForRow is meant for the
    ''' start of each row and ResetForColumn for each column. Neither reset touches typPCVar or
    ''' bSuppressErrors, so those keep their values across rows until they are assigned again.
    ''' </summary>
    Public Class ValidationVars
        Public bThisValueMatched As Boolean = False
        Public bSearchedDirectLookup As Boolean = False
        Public iNumIDFound As Integer = 0
        Public bColumnUsedInPricingCode As Boolean = False
        ''' <summary>
        ''' Assigning Nothing to an enum field gives it the enum's zero value.
        ''' </summary>
        Public eIndirectlyRequiredTableType As enumPricingTableType = Nothing
        'Holds a common variable passed through lots of the functions - to be populated and used for both validation and creation 
        Public typPCVar As Pricing.clsNewPricingCodeVariables = Nothing
        Public bSuppressErrors As Boolean = False

        ''' <summary>
        ''' Reset ready for most columns
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ResetForColumn()
            ' Clears only the per-column flags, so iNumIDFound and eIndirectlyRequiredTableType
            ' keep accumulating across the columns of a row.
            bColumnUsedInPricingCode = False
            bThisValueMatched = False
            bSearchedDirectLookup = False
        End Sub

        ''' <summary>
        ''' Call at start of row
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ResetForRow()
            ' bColumnUsedInPricingCode is cleared here as well as in ResetForColumn.
            ' bThisValueMatched and bSearchedDirectLookup are left for ResetForColumn to clear.
            iNumIDFound = 0
            eIndirectlyRequiredTableType = Nothing
            bColumnUsedInPricingCode = False
        End Sub

    End Class


    Public Class WorkingField
        Public ColumnName As String
        Public Type As enumDataType
    End Class

    ''' <summary>
    ''' Represents a column found in the incoming file, together with the template map that matched
    ''' it, if there is one.
    ''' </summary>
    Public Class IncomingField
        Implements ICloneable
        Public InColumnName As String
        Public Essential As Boolean 'This field may or may not be present in the template..
        Public MapMatrix As TemplateMap 'NB This is Nothing if the IncomingField is NOT present in the Import Template - as it is an extra and unknown incoming field in the file
        ''' <summary>
        ''' Copies the fields and gives the copy its own TemplateMap clone, so editing the copy's
        ''' map leaves the original's map unchanged.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim Result As IncomingField
            Result = CType(Me.MemberwiseClone, IncomingField)
            If Not Me.MapMatrix Is Nothing Then
                Result.MapMatrix = CType(Me.MapMatrix.Clone(), TemplateMap)
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Returns False for an extra column with no map, and otherwise follows the map's own
        ''' IsMatchAble rule.
        ''' </summary>
        Public ReadOnly Property IsMatchAble As Boolean
            Get
                If Not MapMatrix Is Nothing Then
                    Return MapMatrix.IsMatchAble
                Else
                    Return False
                End If
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Describes one kind of template column, including an optional lookup query whose result table
    ''' supplies ID and Code values.
    ''' </summary>
    Public Class TemplateColumnType
        Implements ICloneable
        Public ID As Long
        Public Code As String ' eg. GROSS_WEIGHT
        Public Description As String
        Public InternalNotes As String
        Public Type As clsImport.enumImportTemplateColumnType
        Public WorkingFieldName As String 'Only used for Working types!!! 
        Public WorkingFieldType As enumDataType
        Public LookupQuery As String = String.Empty
        Public LookupData As DataTable
        Public CanBeCreated As Boolean 'public value, only used when used in a template column
        Public FilterID As Long 'the ratecard filter whose values this column holds
        ''' <summary>
        ''' Makes a shallow copy, so the copy and the original share the same LookupData table
        ''' object. CreateLookupList on either one disposes that shared table before it loads a new
        ''' one.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim Result As TemplateColumnType
            Result = CType(Me.MemberwiseClone, TemplateColumnType)
            Return Result
        End Function

        ''' <summary>
        ''' Runs LookupQuery and keeps the result as LookupData only when it has both an ID and a
        ''' Code column. An empty or blank query returns True and leaves LookupData untouched. Any
        ''' old table is disposed first, so after a failure LookupData is Nothing. A missing column
        ''' also clears LookupQuery, and the exception thrown for it is reported by the Catch below,
        ''' which returns False.
        ''' </summary>
        Public Function CreateLookupList(ByVal typConnection As clsConnectionVars) As Boolean
            Dim bSuccess As Boolean = True
            Try
                If LookupQuery.ToString.Trim <> "" Then
                    If Not LookupData Is Nothing Then
                        LookupData.Dispose()
                        LookupData = Nothing
                    End If

                    Dim dtTest As DataTable = typConnection.dbcConnector.GetDataTable(LookupQuery)
                    ' A Nothing result means the connector failed, and the exception it stored is
                    ' reported.
                    If dtTest Is Nothing Then
                        bSuccess = False
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Else
                        If dtTest.Columns.Contains("ID") And dtTest.Columns.Contains("Code") Then
                            LookupData = dtTest
                        Else
                            LookupQuery = ""
                            LookupData = Nothing
                            bSuccess = False
                            Throw New Exception("Lookup table Query must contain ID and Code at least")
                        End If
                    End If
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return bSuccess
        End Function

    End Class

    Partial Public Class TemplateMap
        Implements ICloneable

        Public ID As Long 'the IMPORT_TEMPLATE_FIELDS row
        Public InColumnName As String
        Public Description As String
        Public ColumnType As clsImport.TemplateColumnType  ' ie. :Wellanex Field names!!!
        Public MapUsingParamName As String 'This column is used to map to a column in the ICS database using a paramater
        Public FieldMaps As List(Of FieldMap)

        Public AlwaysRequired As Boolean  'For Such as ENFORCED, LINK  - that are always required but not a mapped field
        Public ValueDirectlyTo As ValueDirect

        Public ImportOrder As Integer = -1
        Public OrderType As enumDataType
        Public OrderDescending As Boolean

        Public Pricing As PricingLinks
        Public TransformScript As String

        Public MaxStringSize As Integer

        ''' <summary>
        ''' Copies the nested objects so that the clone can be edited on its own. Each FieldMap is
        ''' cloned, as are ValueDirectlyTo, ColumnType and Pricing. The empty list created first is
        ''' replaced straight away by the list of clones.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim Result As TemplateMap
            Result = CType(Me.MemberwiseClone, TemplateMap)
            If Not Me.FieldMaps Is Nothing Then
                Result.FieldMaps = New List(Of FieldMap)
                Result.FieldMaps = Me.FieldMaps.Select(Function(x) x.Clone).Cast(Of FieldMap).ToList
            End If
            If Not Me.ValueDirectlyTo Is Nothing Then
                Result.ValueDirectlyTo = CType(Me.ValueDirectlyTo.Clone, ValueDirect)
            End If
            If Not Me.ColumnType Is Nothing Then
                Result.ColumnType = CType(Me.ColumnType.Clone, TemplateColumnType)
            End If
            If Not Me.Pricing Is Nothing Then
                Result.Pricing = CType(Me.Pricing.Clone, PricingLinks)
            End If
            Return Result
        End Function

        ''' <summary>
        ''' A map with ValueDirectlyTo set is matchable only through FieldMaps or MapUsingParamName,
        ''' while a map without it is also matchable through Pricing. For example, a map with only
        ''' Pricing set gives True when ValueDirectlyTo is Nothing, but False when ValueDirectlyTo
        ''' is set. An empty MapUsingParamName and one that is Nothing both count as having no
        ''' parameter.
        ''' </summary>
        Public ReadOnly Property IsMatchAble As Boolean
            Get
                Dim bIs As Boolean = False

                If Not Me.ValueDirectlyTo Is Nothing Then
                    bIs = False
                    If Not FieldMaps Is Nothing Or MapUsingParamName <> "" Then
                        bIs = True
                    End If
                Else
                    If Not Me.FieldMaps Is Nothing Or MapUsingParamName <> "" Then
                        bIs = True
                    End If
                    If Not Me.Pricing Is Nothing Then
                        bIs = True
                    End If
                End If
                Return bIs
            End Get
        End Property


        ''' <summary>
        ''' These three properties supply the header, the description and the ICS description for
        ''' spreadsheet column output. The description is empty when no ColumnType is set.
        ''' </summary>
        Public ReadOnly Property XLSColumnHeader As String
            Get
                Return Me.InColumnName
            End Get
        End Property

        Public ReadOnly Property XLSColumnDesc As String
            Get
                If Not Me.ColumnType Is Nothing Then
                    Return Me.ColumnType.Description
                Else
                    Return ""
                End If

            End Get
        End Property

        Public ReadOnly Property XLSColumnICSDesc As String
            Get
                Return Me.Description
            End Get
        End Property


        Partial Public Class PricingLinks
            Implements ICloneable

            Public MainPricingCodePriority As Integer = 0
            Public PricingTableType As enumPricingTableType
            Public ExtraChargeLinks As List(Of ExtraCharge)
            Public PricingCodeID As Long


            ''' <summary>
            ''' The copy gets a new ExtraChargeLinks list, but the ExtraCharge objects in it are the
            ''' same instances as in the original, so a change to a charge through one copy shows in
            ''' the other.
            ''' </summary>
            Public Function Clone() As Object Implements System.ICloneable.Clone
                Dim Result As PricingLinks = CType(Me.MemberwiseClone, PricingLinks)
                If Not Me.ExtraChargeLinks Is Nothing Then
                    Result.ExtraChargeLinks = Me.ExtraChargeLinks.Select(Function(x) x).ToList
                End If
                Return Result
            End Function

            Public Class ExtraCharge
                Implements ICloneable
                Public PricingCodeID As Long
                Public RestrictiveFilter As String = ""
                Public SearchValue As String = ""
                Public IncomingField As IncomingField
                ''' <summary>
                ''' Makes a shallow copy, so the IncomingField is shared with the original.
                ''' </summary>
                Public Function Clone() As Object Implements System.ICloneable.Clone
                    Return Me.MemberwiseClone
                End Function

                Public Sub New(ByVal lPricingCodeID As Long)
                    PricingCodeID = lPricingCodeID
                End Sub

                ''' <summary>
                ''' Checks the ExtraMatchValue to see if values in the current row meet the requirements
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Function CheckRestrictiveFilter(ByVal typConnection As clsConnectionVars, ByRef drCheckRow As DataRow) As Boolean
                    Dim bResult As Boolean = False
                    Try
                        ' An empty filter passes every row.
                        If RestrictiveFilter = "" Then
                            bResult = True
                        Else
                            Dim sCheck As String = RestrictiveFilter
                            Dim sBefore As String = ""
                            Dim sAfter As String = ""

                            ' The filter has the form Column, operator, Value. The text is split
                            ' on ">" first, then on "<", then on "=", and the first split that
                            ' succeeds decides the operator. For example, "Zone = North" does not
                            ' split on ">" or "<", but splits on "=" into "Zone " and " North", so
                            ' the column Zone is compared with "North" ignoring case.
                            Dim arrParts() As String = sCheck.Split(">")
                            Dim eSymbol As CalcSymbol = CalcSymbol.GreaterThan

                            If arrParts.Length < 2 Then
                                arrParts = sCheck.Split("<")
                                eSymbol = CalcSymbol.LessThan
                                If arrParts.Length < 2 Then
                                    arrParts = sCheck.Split("=")
                                    eSymbol = CalcSymbol.Equal
                                End If
                            End If

                            ' The result stays False when the text has no operator, the left side
                            ' is empty, or the left side is not a column of the row.
                            If arrParts.Length >= 2 Then
                                sBefore = arrParts(0).Trim
                                ' Only leading spaces are trimmed from the value, so trailing
                                ' spaces remain part of it and affect the comparison.
                                sAfter = arrParts(1).TrimStart
                                If sBefore <> "" Then
                                    If drCheckRow.Table.Columns.Contains(sBefore) Then
                                        Select Case eSymbol
                                            Case CalcSymbol.Equal
                                                If sAfter.ToUpper = (drCheckRow(sBefore).ToString.ToUpper) Then
                                                    bResult = True
                                                End If
                                            Case CalcSymbol.GreaterThan
                                                ' The ">" and "<" cases compare the cell object with
                                                ' the text using Visual Basic's late-bound
                                                ' operators, so the outcome depends on the cell's
                                                ' runtime type. A conversion failure is reported by
                                                ' the Catch below and leaves the result False.
                                                If drCheckRow.Item(sBefore) > sAfter Then
                                                    bResult = True
                                                End If
                                            Case CalcSymbol.LessThan
                                                If drCheckRow.Item(sBefore) < sAfter Then
                                                    bResult = True
                                                End If
                                        End Select

                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                    End Try
                    Return bResult
                End Function

                Private Enum CalcSymbol
                    LessThan
                    GreaterThan
                    Equal
                End Enum

            End Class
        End Class

    End Class


End Class
