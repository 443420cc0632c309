' Matches imported row values against lookup tables or parameter lists and writes the found ID, or
' a converted raw value, into each row's working field, appending error text to the row when no
' single match is found. TryMatchLookupDataGetID filters the column type's lookup DataTable
' through a DataView. It tries the main match field, then an optional second field, then a LIKE
' search when the transform script is CONTAINS, and asks ReportErrorForColumn whether a failure
' should be reported. TryMatchParamMapping resolves a value through the connection's parameter
' manager instead. ProcessDuplicatedRecords checks the whole imported table for rows sharing a
' principal and product code. All of them share the connection object, the import destination and
' AppendErrorDescColumn.
Imports System.ComponentModel

Partial Public Class clsImport

    Implements IDisposable

#Region "Member Variables"

#End Region

#Region "Functions used to Import and Match dta"
    ''' <summary>
    ''' Returns True only when exactly one lookup row matched and its ID was stored in the working
    ''' field; every other path, including early exits, returns False.
    ''' </summary>
    Public Function TryMatchLookupDataGetID(ByRef typTemplateMap As TemplateMap,
                                               sMatchField As String,
                                               drRow As DataRow,
                                               typValidationVars As ValidationVars,
                                               Optional sMatchSecondField As String = "") As Boolean
        Dim bReturn As Boolean = False

        Try

            'Reset 
            typValidationVars.bSearchedDirectLookup = False

            ' The searched flag is cleared before these guards so an early exit leaves it False;
            ' it is set True only once the template map, column type and working column are all
            ' present.
            If typTemplateMap Is Nothing = True Then Exit Function
            If typTemplateMap.ColumnType Is Nothing = True Then Exit Function
            If drRow.Table.Columns.Contains(typTemplateMap.ColumnType.WorkingFieldName) = False Then Exit Function

            Dim sImportedValue As String = drRow(typTemplateMap.InColumnName).ToString
            Dim sWhere As String = ""
            Dim sAddtoWhere As String = ""

            typValidationVars.bSearchedDirectLookup = True

            Select Case typTemplateMap.ColumnType.Type
                Case enumImportTemplateColumnType.ProdScanType_In
                    If sImportedValue = "Serial Only" Then
                    End If
            End Select

            'If we're looking for code based lookups then limit to a single principal

            Select Case typTemplateMap.ColumnType.Type
                ' For product, unit of measure and scan type codes, matches are limited to the
                ' row's matched principal. Val turns the matched value into a number, so "17"
                ' gives " AND PrincipalID = 17" and a non-numeric value gives 0. With no principal
                ' match, no limit is added.
                Case = enumImportTemplateColumnType.ProductCode, enumImportTemplateColumnType.UnitOfMeasureCode, enumImportTemplateColumnType.ProdScanType_In
                    GetTemplateEntry(enumImportTemplateColumnType.PrincipalCode, True)
                    Dim oPrinMatch As Object = GetMatchedValueFromColumnType(drRow, enumImportTemplateColumnType.PrincipalCode, True)
                    If oPrinMatch Is Nothing = False Then
                        sAddtoWhere = " AND PrincipalID = " & Val(oPrinMatch.ToString)
                    End If
            End Select


            ' With no lookup data loaded, a column that defines a lookup query is reported as an
            ' error. A column without a query has its value written straight into the working
            ' field.
            If typTemplateMap.ColumnType.LookupData Is Nothing = True Then
                If typTemplateMap.ColumnType.LookupQuery <> "" Then
                    AppendErrorDescColumn(drRow, typTemplateMap.Description & " '" & drRow(typTemplateMap.InColumnName) & "' No Lookup data loaded.")
                    Exit Function
                End If

                'Direct write to Table. i.e. not done by lookup								
                If typTemplateMap.ColumnType.WorkingFieldName = "" Then Exit Function
                Dim bParseOK As Boolean, dConverted As Double

                'Transform the data
                Select Case typTemplateMap.TransformScript.ToUpper
                    Case "CONTAINS"
                    ' DIV1000 stores the parsed number divided by 1000, so "2500" becomes 2.5. The
                    ' field is preset to 0, so a failed parse leaves 0. Here bParseOK ends True
                    ' only when the parse failed on non-blank text, and the error is added only
                    ' then and when errors are not suppressed.
                    Case "DIV1000"
                        bParseOK = False
                        drRow(typTemplateMap.ColumnType.WorkingFieldName) = 0
                        If Double.TryParse(sImportedValue, dConverted) Then
                            drRow(typTemplateMap.ColumnType.WorkingFieldName) = dConverted / 1000
                        Else
                            bParseOK = (sImportedValue.Trim <> "")
                        End If
                        If bParseOK = True AndAlso typValidationVars.bSuppressErrors = False Then
                            AppendErrorDescColumn(drRow, typTemplateMap.Description & " '" & drRow(typTemplateMap.InColumnName) & "' cannot Parse / Transform by " & typTemplateMap.TransformScript)
                        End If
                    Case Else

                        ' Other scripts copy the raw text into string fields or Val of it into
                        ' numeric fields, so "12abc" becomes 12 and "abc" becomes 0; any other
                        ' field type writes nothing.
                        Select Case typTemplateMap.ColumnType.WorkingFieldType
                            Case enumDataType.String
                                drRow(typTemplateMap.ColumnType.WorkingFieldName) = sImportedValue
                            Case enumDataType.Number
                                drRow(typTemplateMap.ColumnType.WorkingFieldName) = Val(sImportedValue)
                        End Select
                End Select
                Exit Function
            End If


            'When not transformed by contains or by a valus store in a string based import template.. call that
            Dim dvLookup As New DataView(typTemplateMap.ColumnType.LookupData)
            ' The imported value passes through the connector's Str2RowFilter before being placed
            ' in the filter expression, and the principal limit built above is appended.
            sWhere = sMatchField & " = " & _typConnection.dbcConnector.Str2RowFilter(sImportedValue) & sAddtoWhere
            dvLookup.RowFilter = sWhere

            'If we can't find by the first filter () then then use a second filed to match ie. reverse match.. 
            'used on Import Status code matching data fields Code and External Code Ref (could also use Code2)

            If dvLookup.Count = 0 AndAlso sMatchSecondField <> "" Then
                ' The second field is tried only when the first filter found nothing, and it
                ' replaces the first filter rather than combining with it.
                sWhere = sMatchSecondField & " = " & _typConnection.dbcConnector.Str2RowFilter(sImportedValue) & sAddtoWhere
                dvLookup.RowFilter = sWhere
            End If

            If dvLookup.Count = 0 Then
                Select Case typTemplateMap.TransformScript.ToUpper
                    ' As a last resort, CONTAINS does a substring search. DataView LIKE treats [,
                    ' ], * and % specially, so each is wrapped in brackets to match literally:
                    ' "A*B" becomes "%A[*]B%".
                    Case "CONTAINS"
                        'Any [ characters cause problems magically in some part of DV processing. so just replace them
                        sImportedValue = String.Concat(sImportedValue.Select(Function(c) If(c = "["c, "[[]", If(c = "]"c, "[]]", c.ToString))))
                        ' Brackets are escaped first so that the brackets added here around * and
                        ' % are not escaped again.
                        sImportedValue = sImportedValue.Replace("*", "[*]")
                        sImportedValue = sImportedValue.Replace("%", "[%]")

                        ' Wildcards on both sides make this a substring match, and the principal
                        ' limit still applies, so several rows can match and be reported as
                        ' ambiguous.
                        sWhere = sMatchField & " LIKE " & _typConnection.dbcConnector.Str2RowFilter("%" & sImportedValue & "%") & sAddtoWhere
                        dvLookup.RowFilter = sWhere
                End Select
            End If

            'Now process the lookup.. 
            If dvLookup.Count = 1 Then
                'Set Mapped Field to be the ID of the item when found
                drRow(typTemplateMap.ColumnType.WorkingFieldName) = dvLookup.Item(0)("ID")
                bReturn = True
            Else
                ' Zero or several matches both set the working field to 0 so no earlier ID
                ' remains. Error text is added only when ReportErrorForColumn agrees and the value
                ' is non-blank. The message names the description, or the match field when there
                ' is none, and shows the count when there is more than one match.
                drRow(typTemplateMap.ColumnType.WorkingFieldName) = 0

                If ReportErrorForColumn(typTemplateMap.ColumnType, typValidationVars, sImportedValue, dvLookup.Count) Then
                    If sImportedValue.Trim <> "" Then
                        If dvLookup.Count > 1 Then
                            If typTemplateMap.Description <> "" Then
                                AppendErrorDescColumn(drRow, typTemplateMap.Description & " '" & drRow(typTemplateMap.InColumnName) & "' matched more than one entry (" & dvLookup.Count.ToString & ")")
                            Else
                                AppendErrorDescColumn(drRow, sMatchField & " '" & drRow(typTemplateMap.InColumnName) & "'matched more than one entry (" & dvLookup.Count.ToString & ")")
                            End If
                        Else
                            If typTemplateMap.Description <> "" Then
                                AppendErrorDescColumn(drRow, typTemplateMap.Description & " '" & drRow(typTemplateMap.InColumnName) & "' not matched")
                            Else
                                AppendErrorDescColumn(drRow, sMatchField & " '" & drRow(typTemplateMap.InColumnName) & "' not matched")
                            End If
                        End If
                    End If
                End If
            End If
            dvLookup.RowFilter = ""			'Remove row filter
        Catch ex As Exception
            ' Any exception is passed to the connection's error handler with this method's name,
            ' and the function then returns whatever bReturn holds.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Decides whether a failed lookup is reported. For product imports, a product code is reported
    ''' only when it matched more than one row, so an unmatched new code is not an error: "X1" with
    ''' 0 matches gives False, with 2 gives True. Other columns are reported when used in the
    ''' pricing code, when non-blank, or when ambiguous.
    ''' </summary>
    Private Function ReportErrorForColumn(ByRef typTemplateColumn As TemplateColumnType, _
                typValidationVars As ValidationVars, _
                                          sValue As String, _
                                          iNumFound As Integer) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim bUsePricingID As Boolean = typValidationVars.bColumnUsedInPricingCode

            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.IMS_Product, enumImportGenDestinationType.WMS_Product

                    Select Case typTemplateColumn.Type
                        Case enumImportTemplateColumnType.ProductCode
                            If iNumFound > 1 Then bReturn = True
                        Case Else
                            bReturn = bUsePricingID Or (sValue.Trim <> "") Or (iNumFound > 1)
                    End Select

                Case Else
                    bReturn = bUsePricingID Or (sValue.Trim <> "") Or (iNumFound > 1)
            End Select

            ' Suppressing errors overrides every case above and forces False.
            bReturn = bReturn And typValidationVars.bSuppressErrors = False

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns 1 when the parameter manager finds an ID greater than zero and writes it to the
    ''' working field, otherwise 0. A row without the working column returns 0 with no error text.
    ''' </summary>
    Public Function TryMatchParamMapping(sMappingParamName As String,
                                      sMatchField As String,
                                      drRow As DataRow,
                                      sImportedFieldName As String,
                                      sWorkingFieldName As String,
                                      Optional bMatchByDescription As Boolean = False) As Integer
        Dim iMatched As Integer = 0

        Try

            If drRow.Table.Columns.Contains(sWorkingFieldName) = False Then Exit Function

            Dim iID As Long
            ' The search is by description when requested and by code otherwise, sorted by value.
            ' Val turns the returned ID into a number, so empty or non-numeric results give 0 and
            ' count as not matched.
            If bMatchByDescription = True Then
                iID = Val(_typConnection.prmParameters.GetParamID(sMappingParamName, ManageParameters.SearchParam_Types.Description, _
                                              drRow(sImportedFieldName).ToString, ManageParameters.SearchParam_SortByTypes.Value))
            Else
                iID = Val(_typConnection.prmParameters.GetParamID(sMappingParamName, ManageParameters.SearchParam_Types.Code, _
                                              drRow(sImportedFieldName).ToString, ManageParameters.SearchParam_SortByTypes.Value))
            End If

            Dim sWhere As String = ""
            If iID > 0 Then
                'Set Mapped Field to be the ID of the item when found
                drRow(sWorkingFieldName) = iID
                iMatched += 1
            Else
                If sWhere <> "" Then
                    AppendErrorDescColumn(drRow, sWhere & " '" & drRow(sImportedFieldName) & "' not matched")
                Else
                    AppendErrorDescColumn(drRow, sImportedFieldName & " '" & drRow(sImportedFieldName) & "' not matched")
                End If
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return iMatched
    End Function

#End Region

#Region "Private support functions"

    ''' <summary>
    ''' Marks a row whose principal and product code pair occurs more than once in the imported
    ''' table. Only WMS product imports are checked; for IMS products the filter is just cleared.
    ''' </summary>
    Private Sub ProcessDuplicatedRecords(drRow As DataRow)
        Try
            Dim dvCheckDuplicates As DataView = _dtImportedData.DefaultView
            Dim sFilter As String = ""

            Select Case _eThisImportDestination
                Case enumImportGenDestinationType.IMS_Product

                    dvCheckDuplicates.RowFilter = ""

                Case enumImportGenDestinationType.WMS_Product

                    ' These find the incoming fields mapped to the principal and product code
                    ' columns. FirstOrDefault gives Nothing when a column is not mapped, and then
                    ' the check is skipped.
                    Dim iddVendor As IncomingField = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing). _
                        Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.PrincipalCode).ToList.FirstOrDefault
                    Dim iddProdCode As IncomingField = _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing).Where(Function(x) x.MapMatrix.ColumnType IsNot Nothing). _
                        Where(Function(x) x.MapMatrix.ColumnType.Type = enumImportTemplateColumnType.ProductCode).ToList.FirstOrDefault

                    If iddVendor IsNot Nothing And iddProdCode IsNot Nothing Then
                        sFilter = iddVendor.MapMatrix.InColumnName & " = " & _typConnection.dbcConnector.Str2RowFilter(drRow(iddVendor.MapMatrix.InColumnName))
                        sFilter &= " AND " & iddProdCode.MapMatrix.InColumnName & " = " & _typConnection.dbcConnector.Str2RowFilter(drRow(iddProdCode.MapMatrix.InColumnName))
                        dvCheckDuplicates.RowFilter = sFilter
                        ' The threshold is more than one because the row being checked also passes
                        ' the filter. Each row of a duplicated pair gets its own message when this
                        ' runs for it.
                        If dvCheckDuplicates.Count > 1 Then
                            AppendErrorDescColumn(drRow, "Product details " & iddVendor.MapMatrix.InColumnName & ", " & iddProdCode.MapMatrix.InColumnName & " duplicated in this file")
                        End If
                        ' The table's DefaultView is shared with other code, so its filter is
                        ' cleared again after the count.
                        dvCheckDuplicates.RowFilter = ""
                    End If
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region


End Class
