' Validates, parses and maps the cells of one import DataRow according to its TemplateMap entries,
' and builds helper strings and progress updates for the import run. ProcessDirectParsing decides
' for each destination whether a column needs typed checking, then parses numbers through
' TryParseDecimal and dates through ParseDate; parsed values go into the row's working field and
' problems go into its error column. ProcessSearchMappings and ProcessDirectMatching turn cell
' text into a mapped ID, and a Ratecard_Filter column chains a second lookup for its filter value.
' TryGetDirectValue finds the incoming field that feeds a given table and field, reads it through
' GetDirectValue and adds "name = value" pairs to a notes string. A ValidationVars passed ByRef
' carries bThisValueMatched and iNumIDFound between calls, so once a value is matched the later
' matching steps skip it. Each method catches its own exceptions and passes them to the
' connection's error handler instead of rethrowing them.
Imports ICS.ADT
Imports Pricing

Partial Public Class clsImport
    Implements IDisposable


#Region "Global Vars"
#End Region

#Region "Class Functions"

    ''' <summary>
    ''' Try and parse which ever datatype found
    ''' </summary>
    ''' <param name="drRow"></param>
    ''' <param name="typFieldMap"></param>
    ''' <param name="typValidationVars"></param>
    ''' <remarks></remarks>
    Private Function ProcessDirectParsing(ByVal drRow As DataRow, ByVal typFieldMap As TemplateMap, ByRef typValidationVars As ValidationVars)

        ' Results reach the caller only through the row, which gets a working-field value or error
        ' text, and through typValidationVars.iNumIDFound, which counts each successful number
        ' parse.
        Try
            ' Set once a "cannot be empty" error has been added, so that the number parse below
            ' does not add a second "not parsed" error for the same empty cell.
            Dim bMakeEmptyError As Boolean = False
            If typFieldMap Is Nothing Then Exit Function

            Dim bValidate As Boolean = False

            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.Pricing
                    ' For a Pricing import, a column with MainPricingCodePriority above 0 is
                    ' skipped. Otherwise a column is validated only if it has a ColumnType and no
                    ' pricing table, meaning Pricing is Nothing or PricingTableType is None. Any
                    ' destination other than Pricing, IMS_Product or WMS_Product leaves bValidate
                    ' False, so nothing is parsed.
                    If Not typFieldMap.Pricing Is Nothing AndAlso typFieldMap.Pricing.MainPricingCodePriority > 0 Then
                        '.. this is related to another record in the same import
                        bValidate = False
                    ElseIf Not typFieldMap.ColumnType Is Nothing Then
                        If typFieldMap.Pricing Is Nothing OrElse typFieldMap.Pricing.PricingTableType = enumPricingTableType.None Then
                            bValidate = True
                        End If
                    End If
                Case enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product
                    If typFieldMap.ColumnType Is Nothing Then
                        bValidate = False
                    Else
                        ' An empty cell in an AlwaysRequired column gets "<column> cannot be
                        ' empty" added to the row's errors. Validation still goes ahead
                        ' afterwards.
                        If typFieldMap.AlwaysRequired Then
                            If IsDBNull(drRow(typFieldMap.InColumnName).ToString) OrElse drRow(typFieldMap.InColumnName).ToString = "" Then
                                AppendErrorDescColumn(drRow, typFieldMap.InColumnName.ToString & " cannot be empty")
                                bMakeEmptyError = True
                            End If
                        End If

                        ' Free-text product columns (name, package description, size and the three
                        ' EPOS descriptions) are not type-checked. Every other column type is
                        ' checked by its WorkingFieldType.
                        Select Case typFieldMap.ColumnType.Type
                            Case enumImportTemplateColumnType.Product_Name,
                                enumImportTemplateColumnType.Product_Package_Description, enumImportTemplateColumnType.Product_Size,
                                enumImportTemplateColumnType.EPOS_Description1, enumImportTemplateColumnType.EPOS_Description2, enumImportTemplateColumnType.EPOS_Description3

                            Case Else
                                bValidate = True

                        End Select

                    End If
            End Select

            If bValidate Then

                ' String columns need no parsing. A Number column is parsed with an empty working
                ' field name, so the decimal is not written back and the parse only counts toward
                ' iNumIDFound. An error is raised only for a required column that has not already
                ' been flagged as empty.
                Select Case typFieldMap.ColumnType.WorkingFieldType
                    Case enumDataType.String

                    Case enumDataType.Number
                        If TryParseDecimal(drRow, typFieldMap.InColumnName.ToString, "", (typFieldMap.AlwaysRequired And Not bMakeEmptyError)) Then
                            typValidationVars.iNumIDFound += 1
                        End If
                    Case enumDataType.Date
                        ' Day-first formats with "/" or "-" separators and a two- or four-digit
                        ' year, for example "5/3/2024" or "05-03-24".
                        Dim sDateFormat(3) As String
                        sDateFormat(0) = "d/M/yyyy"
                        sDateFormat(1) = "d-M-yyyy"
                        sDateFormat(2) = "d-M-yy"
                        sDateFormat(3) = "d/M/yy"

                        Dim dtDate As Date
                        ' On success the Date is stored in the working column, and the raw text
                        ' column is left as imported.
                        If ParseDate(drRow(typFieldMap.InColumnName).ToString, dtDate, sDateFormat) Then
                            drRow(typFieldMap.ColumnType.WorkingFieldName) = dtDate
                        Else
                            ' A failed date is reported only for a required column, and only when
                            ' the column is used in a pricing code or has no pricing table
                            ' mapping.
                            If typFieldMap.AlwaysRequired Then
                                Dim bMakeError As Boolean = False
                                If typValidationVars.bColumnUsedInPricingCode Then bMakeError = True
                                If typFieldMap.Pricing Is Nothing OrElse typFieldMap.Pricing.PricingTableType = enumPricingTableType.None Then bMakeError = True

                                If bMakeError Then AppendErrorDescColumn(drRow, typFieldMap.Description.ToString & " '" & drRow(typFieldMap.InColumnName).ToString & "' not parsed")
                            End If
                        End If
                End Select
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Private Function ProcessDirectMatching(ByVal drRow As DataRow, ByRef typFieldMap As TemplateMap, ByRef typValidationVars As ValidationVars)
        ' The lookup runs only while the value is still unmatched. A hit sets bThisValueMatched
        ' and adds one to iNumIDFound, so any later matching call for the same value does nothing.
        Try

            If Not typValidationVars.bThisValueMatched Then
                typValidationVars.bThisValueMatched = TryMatchLookupDataGetID(typFieldMap, "Code", drRow, typValidationVars, "Description")
                If typValidationVars.bThisValueMatched Then typValidationVars.iNumIDFound += 1
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function SearchMappingsForValue(ByVal typFieldTemplateMap As TemplateMap, ByVal sSearchFor As String, ByRef lFoundID As Long, ByRef bThisValueMatched As Boolean)
        ' Scans FieldMaps for the first entry whose FieldValue equals sSearchFor exactly, so with
        ' duplicate entries the first one wins. lFoundID becomes that entry's MapToID, or stays 0
        ' when nothing matches. bThisValueMatched is set True whenever a matching entry exists,
        ' even one whose MapToID is 0.
        Try
            If typFieldTemplateMap Is Nothing OrElse typFieldTemplateMap.FieldMaps Is Nothing Then Exit Function

            ' The early exit comes before lFoundID is reset, so a value that is already matched
            ' leaves the caller's lFoundID unchanged.
            If bThisValueMatched Then Exit Function

            Dim bMapIsComplete As Boolean = False
            Dim bThisRecordBlank As Boolean = False
            lFoundID = 0

            '.. In some sections we don't check if this Map row has a value
            '.. Without a value then we cannot have an ID to search for ?
            For Each thisRecordMapping As TemplateMap.FieldMap In typFieldTemplateMap.FieldMaps
                If thisRecordMapping.FieldValue = sSearchFor Then
                    bThisRecordBlank = True
                    bMapIsComplete = (thisRecordMapping.MapToID <> 0)
                    lFoundID = thisRecordMapping.MapToID
                    Exit For
                End If
            Next

            If bThisRecordBlank Then bThisValueMatched = True


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function ProcessSearchMappings(ByVal drRow As DataRow, ByVal typFieldMap As TemplateMap, ByRef typValidationVars As ValidationVars)
        ' Looks up the cell text in this column's FieldMaps and writes the found ID to the working
        ' field. An unmatched value writes 0 there.
        Try
            Dim lFoundID As Long = 0

            If typValidationVars.bThisValueMatched Then Exit Function
            If typFieldMap Is Nothing OrElse typFieldMap.FieldMaps Is Nothing Then Exit Function

            Dim sLookupValue As String = drRow(typFieldMap.InColumnName).ToString

            SearchMappingsForValue(typFieldMap, sLookupValue, lFoundID, typValidationVars.bThisValueMatched)

            UpdateWorkingFieldValue(typFieldMap, drRow, lFoundID)

            If typFieldMap.ColumnType IsNot Nothing Then
                Select Case typFieldMap.ColumnType.Type
                    ' A Ratecard_Filter column maps to a filter ID, which then drives a second
                    ' lookup for that filter's value. The value map is the incoming field that
                    ' writes directly to RATECARD_FILTER_VALUES. If there is no such field, the
                    ' value map is the Ratecard_Filter_Value template map whose FilterID equals
                    ' the found ID.
                    Case enumImportTemplateColumnType.Ratecard_Filter
                        If lFoundID > 0 Then
                            Dim bMapIsComplete As Boolean = False

                            Dim filValueFieldDetails As IncomingField
                            filValueFieldDetails = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).
                                                                    Where(Function(x) x.MapMatrix.ValueDirectlyTo IsNot Nothing).
                                                                    FirstOrDefault(Function(x) x.MapMatrix.ValueDirectlyTo.TableName = "RATECARD_FILTER_VALUES")

                            Dim typFilterValueMap As TemplateMap
                            If filValueFieldDetails Is Nothing Then
                                typFilterValueMap = _TemplateMaps.FirstOrDefault(Function(x) x.ColumnType IsNot Nothing AndAlso
                                                                                        x.ColumnType.Type = enumImportTemplateColumnType.Ratecard_Filter_Value AndAlso
                                                                                        x.ColumnType.FilterID = lFoundID)
                            Else
                                typFilterValueMap = filValueFieldDetails.MapMatrix
                            End If

                            ' When no value map exists, the method returns without adding any
                            ' error.
                            If typFilterValueMap Is Nothing Then Exit Function
                            ' A parameter keyed by the cell text names the template map whose
                            ' column holds the value to search for. Val turns missing or
                            ' non-numeric text into 0, and 0 then finds no template map and
                            ' reports "Special Filter Value column not complete."
                            Dim lFilterValueListID As Long = Val(clsParamVar.GetValue(_typConnection, "IMPORT_MAP_SAPPHIRE_FILTER", ManageParameters.ReturnTypes.NumField1, sLookupValue).ToString)
                            Dim foundRecord As TemplateMap = _TemplateMaps.FirstOrDefault(Function(x) x.ID = lFilterValueListID)
                            If foundRecord Is Nothing Then
                                AppendErrorDescColumn(drRow, "Special Filter Value column not complete.")
                            Else
                                Dim sValueToFind As String = GetValueFromColumnType(drRow, foundRecord.ColumnType.Type)

                                ' bMapIsComplete starts False, so the scan always runs and resets
                                ' lFoundID to 0 first. The filter ID found above therefore cannot
                                ' carry over into the value result.
                                SearchMappingsForValue(typFilterValueMap, sValueToFind, lFoundID, bMapIsComplete)
                                If lFoundID <= 0 Then
                                    AppendErrorDescColumn(drRow, "Special Filter Value '" & sValueToFind & "' not matched.")
                                End If
                                ' The value ID goes into the value map's working field even when
                                ' it is 0, after the "not matched" error has been added.
                                UpdateWorkingFieldValue(typFilterValueMap, drRow, lFoundID)
                            End If

                        Else
                            ' Reached when the filter text had no mapping entry or mapped to ID 0.
                            AppendErrorDescColumn(drRow, "Special Filter column not complete.")
                        End If
                End Select
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes only when the map has a ColumnType with a non-empty WorkingFieldName. Otherwise it
    ''' does nothing and gives no error.
    ''' </summary>
    Private Function UpdateWorkingFieldValue(ByVal typFieldTemplateMap As TemplateMap, ByVal drRow As DataRow, objValue As Object)
        Try
            If typFieldTemplateMap Is Nothing Then Exit Function

            If Not typFieldTemplateMap.ColumnType Is Nothing Then
                If typFieldTemplateMap.ColumnType.WorkingFieldName <> "" Then
                    drRow(typFieldTemplateMap.ColumnType.WorkingFieldName) = objValue
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a comma-separated list of "Name = Value" pairs. For example, "" with ("Qty","5")
    ''' gives "Qty = 5", and then ("Rate","1.2") gives "Qty = 5,Rate = 1.2". Commas inside values
    ''' are not escaped.
    ''' </summary>
    Private Function AppendToSimpleNotes(ByVal sInNotes As String, ByVal ColName As String, ByVal ColValue As String) As String
        Dim sOutNotes As String = sInNotes
        Try

            If sOutNotes <> "" Then sOutNotes &= ","
            sOutNotes &= ColName & " = " & ColValue

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sOutNotes
    End Function

    Private Function GetDirectValue(ByVal drRow As DataRow, ByVal typTemplateMap As TemplateMap, ByVal eMatchDataType As enumDataType, Optional ByRef sNotes As String = "")
        ' Reads the working field when one is named, otherwise the raw input column, so it sees
        ' values parsed earlier, such as the Date stored by ProcessDirectParsing. The note always
        ' uses InColumnName as its label. A data type with no case here returns Nothing.
        Try

            Dim sColName As String = typTemplateMap.InColumnName
            If typTemplateMap.ColumnType.WorkingFieldName <> "" Then
                sColName = typTemplateMap.ColumnType.WorkingFieldName
            End If

            Select Case eMatchDataType
                ' A DBNull date returns Nothing and adds no note. A value that cannot convert to
                ' Date throws, is caught below, and the function returns Nothing.
                Case enumDataType.Date
                    If IsDBNull(drRow(sColName)) Then
                        Return Nothing
                    End If
                    Dim vbDate As Date = drRow(sColName)
                    sNotes = AppendToSimpleNotes(sNotes, typTemplateMap.InColumnName, vbDate.ToString("dd/MM/yyyy"))
                    Return vbDate

                Case enumDataType.Number
                    ' Val reads leading numeric text in invariant form: "12.5kg" gives 12.5, "1,5"
                    ' gives 1, and "" (including DBNull) gives 0. Comparing with Nothing means
                    ' comparing with 0, so a zero value is returned but not added to the notes.
                    Dim decValue As Decimal = Val(drRow(sColName).ToString)
                    If decValue <> Nothing Then sNotes = AppendToSimpleNotes(sNotes, typTemplateMap.InColumnName, decValue.ToString)
                    Return decValue

                Case enumDataType.String
                    Dim sValue As String = ""
                    ' A DBNull string returns an empty string with no note, and an empty value is
                    ' also left out of the notes.
                    If IsDBNull(drRow(sColName)) Then
                        Return String.Empty
                    Else
                        sValue = drRow(sColName).ToString
                        If sValue <> "" Then sNotes = AppendToSimpleNotes(sNotes, typTemplateMap.InColumnName, sValue)
                        Return sValue
                    End If

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Function TryGetDirectValue(ByVal sForTable As String, ByVal sForField As String, ByVal drRow As DataRow, ByVal typForPCVar As clsNewPricingCodeVariables, Optional ByRef sNotes As String = "")
        ' Finds the incoming field whose direct mapping targets sForTable and sForField, comparing
        ' both in upper case. When typForPCVar.IsQuantityBreak is set it uses the quantity-break
        ' table, field and type. The first pass only considers fields with ExtraChargeLinks, and
        ' the second considers any direct mapping filtered by column type. The first hit is
        ' returned, and no hit returns Nothing.
        Try
            '.. TryGet means we find a value from our 
            Dim sThisTable As String = ""
            Dim sThisField As String = ""
            Dim eThisDataType As enumDataType


            '.. Do exact table/field match
            For Each thisField As IncomingField In _lstInFields
                If thisField.MapMatrix IsNot Nothing AndAlso
                             thisField.MapMatrix.ValueDirectlyTo IsNot Nothing AndAlso
                             thisField.MapMatrix.Pricing IsNot Nothing AndAlso
                             thisField.MapMatrix.Pricing.ExtraChargeLinks IsNot Nothing Then

                    If typForPCVar.IsQuantityBreak Then
                        sThisTable = thisField.MapMatrix.ValueDirectlyTo.QtyBkTableName.ToUpper
                        sThisField = thisField.MapMatrix.ValueDirectlyTo.QtyBkFieldName.ToUpper
                        eThisDataType = thisField.MapMatrix.ValueDirectlyTo.QtyBkFieldType
                    Else
                        sThisTable = thisField.MapMatrix.ValueDirectlyTo.TableName.ToUpper
                        sThisField = thisField.MapMatrix.ValueDirectlyTo.FieldName.ToUpper
                        eThisDataType = thisField.MapMatrix.ValueDirectlyTo.FieldType
                    End If

                    If sThisTable = sForTable.ToUpper And sThisField = sForField.ToUpper Then
                        If thisField.MapMatrix.Pricing IsNot Nothing AndAlso thisField.MapMatrix.Pricing.ExtraChargeLinks IsNot Nothing Then
                            ' Skipped when every link lacks an IncomingField. For example, two
                            ' links with both unset gives a Count of 2 that equals 2, so the
                            ' search continues.
                            If thisField.MapMatrix.Pricing.ExtraChargeLinks.Where(Function(x) x.IncomingField Is Nothing).ToList.Count = thisField.MapMatrix.Pricing.ExtraChargeLinks.Count Then Continue For
                        End If

                        '.. make the value read
                        Return GetDirectValue(drRow, thisField.MapMatrix, eThisDataType, sNotes)
                    End If
                End If
            Next

            '.. Now if this is a extra charge go through all direct links
            For Each thisField As IncomingField In _lstInFields
                If thisField.MapMatrix IsNot Nothing AndAlso
                             thisField.MapMatrix.ValueDirectlyTo IsNot Nothing Then

                    If typForPCVar.IsQuantityBreak Then
                        sThisTable = thisField.MapMatrix.ValueDirectlyTo.QtyBkTableName.ToUpper
                        sThisField = thisField.MapMatrix.ValueDirectlyTo.QtyBkFieldName.ToUpper
                        eThisDataType = thisField.MapMatrix.ValueDirectlyTo.QtyBkFieldType
                    Else
                        sThisTable = thisField.MapMatrix.ValueDirectlyTo.TableName.ToUpper
                        sThisField = thisField.MapMatrix.ValueDirectlyTo.FieldName.ToUpper
                        eThisDataType = thisField.MapMatrix.ValueDirectlyTo.FieldType
                    End If

                    If sThisTable = sForTable.ToUpper And sThisField = sForField.ToUpper Then

                        ' In the second pass, Rate_Per_Unit and the four quantity-break from/to
                        ' types are accepted only for quantity-break codes. Fixed price, maximum
                        ' quantity and its type, charge per item, minimum charge, and the
                        ' effective, expiry and review dates are always accepted. Every other type
                        ' is skipped.
                        Select Case thisField.MapMatrix.ColumnType.Type
                            Case enumImportTemplateColumnType.Rate_Per_Unit
                                If typForPCVar.IsQuantityBreak Then
                                Else
                                    Continue For
                                End If
                            Case enumImportTemplateColumnType.Rate_Fixed_Price
                            Case enumImportTemplateColumnType.QtyBreakNumericFrom, enumImportTemplateColumnType.QtyBreakNumericTo, enumImportTemplateColumnType.QtyBreakTextFrom, enumImportTemplateColumnType.QtyBreakTextTo
                                If typForPCVar.IsQuantityBreak Then
                                Else
                                    Continue For
                                End If
                            Case enumImportTemplateColumnType.MaximumQty, enumImportTemplateColumnType.MaximumQtyType

                            Case enumImportTemplateColumnType.ChargePerEachitem, enumImportTemplateColumnType.MinimumCharge
                            Case enumImportTemplateColumnType.EffectiveDate, enumImportTemplateColumnType.ExpiryDate, enumImportTemplateColumnType.ReviewDate
                            Case Else
                                'These are all handled Extra Charges attached to their owning field !
                                Continue For
                        End Select

                        '.. make the value read
                        Return GetDirectValue(drRow, thisField.MapMatrix, eThisDataType, sNotes)
                    End If
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Automatic sort of data checking typFieldType.ImportOrder
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSortOrderString() As String

        Dim sOrderBy As String = ""
        Try

            Dim lstImportOrder As List(Of IncomingField)
            ' Columns with ImportOrder of 0 or more are sorted by ImportOrder and joined with
            ' commas, and a descending column gets " DESC " appended. For example, A at 0 and B at
            ' 1 descending gives "A,B DESC ". OrderBy is stable, so columns with equal ImportOrder
            ' keep their order in _lstInFields. Column names are not bracketed or quoted.
            lstImportOrder = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing AndAlso x.MapMatrix.ImportOrder >= 0).OrderBy(Function(x) x.MapMatrix.ImportOrder).ToList
            If lstImportOrder.Count > 0 Then
                For Each typFieldMap As IncomingField In lstImportOrder

                    If sOrderBy <> "" Then sOrderBy &= ","
                    sOrderBy &= typFieldMap.MapMatrix.InColumnName

                    If typFieldMap.MapMatrix.OrderDescending Then sOrderBy &= " DESC "
                Next
            Else
                sOrderBy = ""
            End If

        Catch ex As Exception
            ' After an error the string built so far is returned, which may cover only some of the
            ' columns.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sOrderBy
    End Function

    Private Function ProgressReset(ByVal lMax As Integer) As Boolean
        ' Returns the bar's Visible state from before the call, or False when there is no bar. It
        ' then shows the bar with its range reset to 0 through lMax and its value at 0.
        Dim bResult As Boolean = False

        Try
            If Not _prgProgress Is Nothing Then
                bResult = _prgProgress.Visible
                _prgProgress.Visible = True
                _prgProgress.Maximum = lMax
                _prgProgress.Minimum = 0
                _prgProgress.Value = 0
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    Private Function ProgressIncrement()
        ' Value never goes past Maximum. Below a Maximum of 100 every step repaints. Otherwise the
        ' bar repaints when Value is a multiple of CInt(Maximum / 100): a Maximum of 1000 repaints
        ' every 10 steps, and a Maximum of 250 gives 2.5, which rounds to 2, so it repaints every
        ' 2 steps.
        Try
            If Not _prgProgress Is Nothing Then
                If _prgProgress.Value < _prgProgress.Maximum Then _prgProgress.Value += 1
                If _prgProgress.Maximum < 100 OrElse _prgProgress.Value Mod CInt(_prgProgress.Maximum / 100) = 0 Then
                    _prgProgress.Invalidate()
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Try and parse the value to a decimal
    ''' </summary>
    ''' <param name="drRow"></param>
    ''' <param name="sImportedFieldName"></param>
    ''' <param name="sWorkingFieldName"></param>
    ''' <param name="bErrorIfNotParsed"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TryParseDecimal(ByVal drRow As DataRow, ByVal sImportedFieldName As String, ByVal sWorkingFieldName As String, ByVal bErrorIfNotParsed As Boolean) As Boolean
        Try
            Dim decTryParse As Decimal

            ' Decimal.TryParse uses the current culture, so the same text can parse differently on
            ' machines with other separators. The parsed value is stored only when a working field
            ' name is given.
            If Decimal.TryParse(drRow(sImportedFieldName).ToString, decTryParse) Then
                If sWorkingFieldName <> "" Then
                    drRow(sWorkingFieldName) = decTryParse
                End If
            Else
                If bErrorIfNotParsed Then
                    AppendErrorDescColumn(drRow, sImportedFieldName & " '" & drRow(sImportedFieldName) & "' not parsed")
                End If
                Return False
            End If
            ' Returns True only when the text parsed. A failed parse returns False and, when
            ' requested, is also noted in the error column.
            Return True

        Catch ex As Exception
            ' After a caught exception the result is False, the same as a failed parse.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

End Class
