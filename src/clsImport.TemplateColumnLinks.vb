' Links an imported data table to a column-mapping template and reads mapped values back out of
' its rows; it can also write a sample spreadsheet for the template and remove rows flagged with
' errors. CheckTemplateWithMessage validates the template and then calls
' LinkIncomingDataToTemplate. That call rebuilds the shared lists _lstInFields,
' _lstEssentialColumns and _lstWorkingColumns from the table's columns and appends the working
' columns the maps need. The value readers search _lstInFields, so they find nothing until linking
' has run on the current table. In every method except GetInField, an exception goes to the
' connection's error handler and the method returns False, Nothing or an empty string instead of
' throwing.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS.ICSEnums

Partial Public Class clsImport
    Inherits Object
    Implements IDisposable

    ''' <summary>
    ''' Writes an Excel workbook through late-bound COM with two sheets. "Sample template" gets each
    ''' map's XLSColumnHeader as a bold row-1 header, one column per map in _TemplateMaps order.
    ''' "Column definitions" lists each map's header, type description and ICS description from row
    ''' 2 down. A cancelled dialog or blank filename returns False before Excel is started.
    ''' </summary>
    Public Function SaveSampleTemplateFormat(Optional ByRef sSavedToFile As String = "") As Boolean
        Dim bSuccess As Boolean = False
        Try
            If (Me.TemplateID <= 0) Or (_TemplateMaps.Count = 0) Then
                Dim sTName As String = _typTemplateName.Code
                _typConnection.chlHandler.MLMsg_Handler("clsImport_25", MsgBoxStyle.Exclamation, sTName)
                Return False
            End If
            sSavedToFile = ""
            Dim sTemplateFilename As String = _typTemplateName._TypeDesc
            sTemplateFilename &= " import template - "
            sTemplateFilename &= _typTemplateName.Description
            sTemplateFilename &= ".xls"
            ' sTemplateFilename is checked and used as the save path after this call, so it serves
            ' as both the suggested name and the chosen one; a type description "Stock" and
            ' description "Main" suggest "Stock import template - Main.xls".
            Dim bRes As Boolean = gcmlFunction.GetSaveAsFilename(New SaveFileDialog, sTemplateFilename, sTemplateFilename,
                                                       "Excel document *.xls|*.xls")
            If bRes = False Then Return False
            If sTemplateFilename.Trim = "" Then Return False
            ' The output path is set before the workbook is built, so a failure while writing
            ' still leaves the chosen path here alongside a False result.
            sSavedToFile = sTemplateFilename
            'Save it
            Dim oMissing As Object = System.Reflection.Missing.Value

            Dim row As Integer = 1
            Dim col As Integer = 1

            Dim oXLApp As Object
            Dim oXLBooks As Object
            Dim oXLSheets As Object
            Dim oXLBook As Object = Nothing

            oXLApp = CreateObject("Excel.Application")
            Try
            oXLApp.Visible = False
            oXLBooks = oXLApp.Workbooks
            oXLBook = oXLBooks.Add(oMissing)
            oXLSheets = oXLBook.Worksheets
            ' The third argument of Add is a count, so two sheets are added; the first two are
            ' renamed and the loop below deletes every other sheet the new workbook started with.
            oXLSheets.Add(, , 2)
            oXLSheets(1).Name = "Sample template"
            oXLSheets(2).Name = "Column definitions"

            Dim oXLSheet As Object
            For Each currWorsheet In oXLBook.Sheets
                'Reset worksheet
                If currWorsheet.Name <> "Sample template" And currWorsheet.Name <> "Column definitions" Then
                    currWorsheet.Delete
                End If
            Next

            'Apply readymade list, 1st sheet
            oXLSheet = oXLBook.Sheets("Sample template")
            For Each Map In _TemplateMaps
                oXLSheet.Cells(1, col).Value = Map.XLSColumnHeader
                oXLSheet.Cells(1, col).Font.Bold = True
                oXLSheet.Cells(1, col).EntireColumn.ColumnWidth = 12
                col += 1
            Next
            '2nd sheet
            oXLSheet = oXLBook.Sheets("Column definitions")
            oXLSheet.Cells(1, 1).Value = "Column name"
            oXLSheet.Cells(1, 1).EntireColumn.ColumnWidth = 20
            oXLSheet.Cells(1, 1).Font.Bold = True
            oXLSheet.Cells(1, 2).Value = "Column Type Description"
            oXLSheet.Cells(1, 2).Font.Bold = True
            oXLSheet.Cells(1, 2).EntireColumn.ColumnWidth = 50
            oXLSheet.Cells(1, 3).Value = "Column ICS Description"
            oXLSheet.Cells(1, 3).Font.Bold = True
            oXLSheet.Cells(1, 3).EntireColumn.ColumnWidth = 150
            row = 2
            For Each Map In _TemplateMaps
                oXLSheet.Cells(row, 1).Value = Map.XLSColumnHeader
                oXLSheet.Cells(row, 2).Value = Map.XLSColumnDesc
                oXLSheet.Cells(row, 3).Value = Map.XLSColumnICSDesc
                row += 1
            Next

            'Save sheet
            oXLBook.SaveAs(sTemplateFilename, 56)
            Finally
                ' This runs even when a cell write or SaveAs throws: the workbook is closed
                ' without saving changes and Excel quits, then the exception reaches the outer
                ' Catch and the method returns False.
                If oXLBook IsNot Nothing Then oXLBook.Close(False)
                oXLApp.Quit()
            End Try

            GC.Collect()
            bSuccess = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Removes every row whose error description column is non-empty, after the user confirms a
    ''' message showing how many there are. Field(Of String) gives Nothing for a DBNull cell, and
    ''' VB's &lt;&gt; treats Nothing as equal to "", so rows with a null error cell are kept.
    ''' Returns True only when at least one row was removed.
    ''' </summary>
    Public Function DeleteErrorRows() As Boolean
        Dim bSuccess As Boolean = False
        Try
            If Me.TemplateID <= 0 Then Return False
            Dim iTotTemp As Integer = (_dtImportedData.AsEnumerable.
                                       Where(Function(x) x.Field(Of String)(_sErrDescColumnName) <> "")
                                      ).ToList.Count
            If iTotTemp <= 0 Then Return False
            Dim intMBoxRes As MsgBoxResult = _typConnection.chlHandler.MLMsg_Handler("clsImport_17", MsgBoxStyle.YesNo Or MsgBoxStyle.Information, CStr(iTotTemp))
            If intMBoxRes = MsgBoxResult.No Then Return False
            iTotTemp = 0
            ' Committing first makes every row Unchanged, so Delete only marks rows (an Added row
            ' would be removed at once) and the second AcceptChanges removes them together; ToList
            ' takes a snapshot so the loop never enumerates the query it changes.
            _dtImportedData.AcceptChanges()
            For Each row In (_dtImportedData.AsEnumerable.
                                       Where(Function(x) x.Field(Of String)(_sErrDescColumnName) <> "")
                                      ).ToList
                row.Delete()
                iTotTemp += 1
            Next
            _dtImportedData.AcceptChanges()
            If iTotTemp > 0 Then Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Records a map's working field name in _lstWorkingColumns and queues a WorkingField in
    ''' lstWorkingColsToAdd, which LinkIncomingDataToTemplate turns into real columns. A map without
    ''' a ColumnType, or with an empty WorkingFieldName, adds nothing.
    ''' </summary>
    Private Sub GenerateAddWorkingColumns(ByVal typMapping As TemplateMap, ByVal lstWorkingColsToAdd As Collections.Generic.List(Of WorkingField))
        Try
            If typMapping.ColumnType Is Nothing Then Exit Sub
            With typMapping.ColumnType
                If .WorkingFieldName <> "" Then
                    If _lstWorkingColumns.Contains(.WorkingFieldName) = False Then
                        _lstWorkingColumns.Add(.WorkingFieldName)
                    End If
                    ' A column that already exists in the imported table, or that another map
                    ' has already queued, is not queued again.
                    If _dtImportedData.Columns.Contains(.WorkingFieldName) = False AndAlso lstWorkingColsToAdd.Exists(Function(x) String.Compare(x.ColumnName, typMapping.ColumnType.WorkingFieldName, True) = 0) = False Then
                        Dim nFld As New WorkingField
                        nFld.ColumnName = .WorkingFieldName
                        nFld.Type = .WorkingFieldType
                        ' A working field with no assigned type is queued as String, so the
                        ' column-adding Select in LinkIncomingDataToTemplate has a case for it.
                        If .WorkingFieldType = enumDataType.NotAssigned Then nFld.Type = enumDataType.String
                        lstWorkingColsToAdd.Add(nFld)
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Checks that a template is loaded (a TemplateID with column maps) and, with
    ''' bCheckTemplateType, that it is made for this import's destination (a generic import takes
    ''' any template). On a failed check the user is told, unless bSuppressWarningMessage, and
    ''' False is returned. Otherwise the incoming data is linked to the template, which adds the
    ''' working columns the maps need, and the result of that is returned. bCheckEventEnabled is
    ''' taken in the callers' form; this class raises no check event.
    ''' </summary>
    Private Function CheckTemplateWithMessage(ByVal bSuppressWarningMessage As Boolean, Optional ByVal bCheckEventEnabled As Boolean = False, Optional ByVal bCheckTemplateType As Boolean = True) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sTemplateCode As String = ""
            If _typTemplateName IsNot Nothing Then sTemplateCode = _typTemplateName.Code

            If Me.TemplateID <= 0 Or _TemplateMaps.Count = 0 Then
                If Not bSuppressWarningMessage Then _typConnection.chlHandler.MLMsg_Handler("clsImport_25", MsgBoxStyle.Exclamation, sTemplateCode)
                Return False
            End If

            If bCheckTemplateType AndAlso _eThisImportDestination <> enumImportGenDestinationType.GenericNonSpecific AndAlso
               (_typTemplateName Is Nothing OrElse _typTemplateName.Type <> _eThisImportDestination) Then
                If Not bSuppressWarningMessage Then _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Import template " & sTemplateCode & " is not made for a " & _eThisImportDestination.ToString & " import.", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Each successful check relinks, so the incoming, essential and working lists are
            ' rebuilt from the table's current columns every time.
            bSuccess = LinkIncomingDataToTemplate()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Rebuilds _lstInFields with one entry per table column, mapped or not, and
    ''' _lstEssentialColumns with the mapped column names, then appends each queued working column
    ''' to _dtImportedData. A table with no columns still returns True; False comes only from a
    ''' missing TemplateID or an exception.
    ''' </summary>
    Private Function LinkIncomingDataToTemplate() As Boolean
        Dim bSuccess As Boolean = False

        Try
            If Me.TemplateID <= 0 Then Return False
            'first of all, calculate the amount of working columns that needs to be added to the incoming datatable
            Dim lstRequiredColumnsToAdd As New Collections.Generic.List(Of WorkingField)
            ' Clearing first makes the lists describe only this table; on a later call the working
            ' columns added here are enumerated as incoming columns too, since they now belong to
            ' _dtImportedData.
            _lstWorkingColumns.Clear()
            _lstEssentialColumns.Clear()
            _lstInFields.Clear()
            For Each col As DataColumn In _dtImportedData.Columns
                Dim nIncomingField As New IncomingField
                ' With bAddToInFields True, FindColumnImMapMatrix adds and reports every column,
                ' so this If skips a column only when the lookup throws; an unmapped column enters
                ' _lstInFields with a Nothing MapMatrix and is not essential.
                If FindColumnImMapMatrix(col.ColumnName, nIncomingField, False, True) Then
                    If nIncomingField.MapMatrix IsNot Nothing Then GenerateAddWorkingColumns(nIncomingField.MapMatrix, lstRequiredColumnsToAdd)
                    If nIncomingField.Essential Then
                        If _lstEssentialColumns.Contains(col.ColumnName) = False Then
                            _lstEssentialColumns.Add(col.ColumnName)
                        End If
                    End If
                End If
            Next
            'now add again all Always columns that may be not listed in the import file
            For Each ItemTemplate In _TemplateMaps
                ' A map counts as present when any incoming column's map has the same
                ' ColumnType.Type. Every map without one has its working column queued, whatever
                ' its AlwaysRequired value. ToList never returns Nothing, so only the Count test
                ' decides.
                Dim lstInData As List(Of IncomingField) = (From p In _lstInFields
                                                           Where p.MapMatrix IsNot Nothing AndAlso p.MapMatrix.ColumnType IsNot Nothing AndAlso p.MapMatrix.ColumnType.Type = ItemTemplate.ColumnType.Type).ToList
                If (lstInData Is Nothing) OrElse (lstInData.Count = 0) Then
                    Dim bReq As Boolean = ItemTemplate.AlwaysRequired
                    GenerateAddWorkingColumns(ItemTemplate, lstRequiredColumnsToAdd)
                End If
            Next

            'Columns has to be assigned to the datatable, still empty
            For Each colToAdd As WorkingField In lstRequiredColumnsToAdd
                Select Case colToAdd.Type
                    Case enumDataType.String
                        _dtImportedData.Columns.Add(New DataColumn(colToAdd.ColumnName, GetType(String)))
                    Case enumDataType.Number
                        _dtImportedData.Columns.Add(New DataColumn(colToAdd.ColumnName, GetType(Decimal)))
                    Case enumDataType.Date
                        _dtImportedData.Columns.Add(New DataColumn(colToAdd.ColumnName, GetType(DateTime)))
                End Select
            Next
            bSuccess = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' The current runtime type of oFieldToSet picks the path. Numbers, dates and YesNoType take
    ''' the typed value from GetMatchedValueFromColumnType, with the twin fallback. Strings take
    ''' trimmed text from GetValueFromColumnType, with no twin. A field that is Nothing or of
    ''' another type is left unchanged and False is returned.
    ''' </summary>
    Private Function SetValueToDatabaseField(ByRef oFieldToSet As Object, ByVal drRow As DataRow, ByVal eFromColumn As enumImportTemplateColumnType, Optional ByVal bAlsoCheckTwin As Boolean = True) As Boolean
        Dim bSuccess As Boolean = False
        Try
            If TypeOf oFieldToSet Is Integer Or
               TypeOf oFieldToSet Is Long Or
               TypeOf oFieldToSet Is Decimal Or
               TypeOf oFieldToSet Is Double Or
               TypeOf oFieldToSet Is Date Or
               TypeOf oFieldToSet Is YesNoType Then
                'these are all numerical fields or dates; only empty if NULL is returned
                Dim oRes As Object = GetMatchedValueFromColumnType(drRow, eFromColumn, bAlsoCheckTwin)
                If oRes Is Nothing Then
                    ' With no value, a Date field becomes New Date (01/01/0001) and any other
                    ' becomes a boxed Integer 0, so a Decimal field holding 12.5 with no matching
                    ' column comes back as Integer 0.
                    If TypeOf oFieldToSet Is Date Then
                        oFieldToSet = New Date
                    Else
                        oFieldToSet = 0
                    End If
                Else
                    oFieldToSet = oRes
                End If
                bSuccess = True
            ElseIf TypeOf oFieldToSet Is String Then
                Dim sRes As String = GetValueFromColumnType(drRow, eFromColumn)
                oFieldToSet = sRes
                bSuccess = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Scans all of _lstInFields without stopping, so when several incoming columns map to the same
    ''' column type, the last one in the list wins. A DBNull cell, no match or Unknown all give an
    ''' empty string.
    ''' </summary>
    Private Function GetValueFromColumnType(ByVal drRow As DataRow, ByVal eFindColumn As enumImportTemplateColumnType) As String
        Dim sReturn As String = String.Empty
        Try
            If eFindColumn = enumImportTemplateColumnType.Unknown Then Return sReturn
            'Cycle all incoming fields until we find a field we are searching for
            For Each imField In _lstInFields
                If imField.MapMatrix IsNot Nothing Then
                    With imField.MapMatrix
                        If .ColumnType IsNot Nothing Then
                            If .ColumnType.Type = eFindColumn Then
                                sReturn = drRow.Item(imField.InColumnName).ToString.Trim
                            End If
                        End If
                    End With
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Searches _TemplateMaps rather than the incoming columns, so it finds a map even when the
    ''' file lacks that column. The last map with the type wins. Only when none has it is the twin
    ''' type from GetObviousTwinColumn tried, again keeping the last match; otherwise Nothing is
    ''' returned.
    ''' </summary>
    Private Function GetTemplateEntry(ByVal eFindColumn As enumImportTemplateColumnType, ByVal bAlsoCheckTwin As Boolean) As TemplateMap
        Dim typRes As TemplateMap = Nothing
        Dim eTwin As enumImportTemplateColumnType
        Try
            'Cycle all incoming fields until we find a field we are searching for
            For Each Map In _TemplateMaps
                If Map.ColumnType IsNot Nothing Then
                    If Map.ColumnType.Type = eFindColumn Then
                        typRes = Map
                    End If
                End If
            Next
            If typRes Is Nothing And bAlsoCheckTwin Then
                eTwin = GetObviousTwinColumn(eFindColumn)
                For Each Map In _TemplateMaps
                    If Map.ColumnType IsNot Nothing Then
                        If Map.ColumnType.Type = eTwin Then
                            typRes = Map
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRes
    End Function

    ''' <summary>
    ''' Finds the template map of an incoming column (its InColumnName, compared without case or
    ''' outer spaces) and fills typField with the column name, the map (Nothing for a column the
    ''' template lacks) and Essential (True when the template holds the column). With
    ''' bUseKnownFields an entry already in _lstInFields is handed back as it is; otherwise, with
    ''' bAddToInFields, the new entry is added to _lstInFields. Returns True when the column was
    ''' found or added.
    ''' </summary>
    Private Function FindColumnImMapMatrix(ByVal sColumnName As String, ByRef typField As IncomingField, ByVal bUseKnownFields As Boolean, ByVal bAddToInFields As Boolean) As Boolean
        Dim bFound As Boolean = False
        Try
            ' An entry already known is returned as stored, and the template lookup below is
            ' skipped.
            If bUseKnownFields Then
                Dim typKnown As IncomingField = GetInField(sColumnName)
                If typKnown IsNot Nothing Then
                    typField = typKnown
                    Return True
                End If
            End If

            Dim sFind As String = sColumnName.Trim.ToUpper
            ' IncomingField is tested with IsNot Nothing, so it is a reference type: these
            ' assignments change the caller's object, and that same instance is what gets added to
            ' _lstInFields. A Nothing typField throws here, and the method returns False.
            typField.InColumnName = sColumnName
            ' FirstOrDefault keeps the first map with this name, unlike the type lookups in this
            ' file, which keep the last match.
            typField.MapMatrix = _TemplateMaps.FirstOrDefault(Function(x) x.InColumnName IsNot Nothing AndAlso x.InColumnName.Trim.ToUpper = sFind)
            typField.Essential = typField.MapMatrix IsNot Nothing
            bFound = typField.Essential

            If bAddToInFields Then
                _lstInFields.Add(typField)
                ' With bAddToInFields the result is True even for an unmapped column, so a caller
                ' that needs a real match must test MapMatrix or Essential.
                bFound = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bFound
    End Function

    ''' <summary>
    ''' The entry of _lstInFields for an incoming column (name compared without case or outer
    ''' spaces), or Nothing.
    ''' </summary>
    Private Function GetInField(ByVal sColumnName As String) As IncomingField
        Dim sFind As String = sColumnName.Trim.ToUpper
        Return _lstInFields.FirstOrDefault(Function(x) x.InColumnName IsNot Nothing AndAlso x.InColumnName.Trim.ToUpper = sFind)
    End Function

    ''' <summary>
    ''' As in GetValueFromColumnType, the last incoming column of the type wins, but the cell is
    ''' converted by GetDirectValue using the map's WorkingFieldType instead of being read as text.
    ''' Unknown, no match, or a Nothing from GetDirectValue leave the result Nothing.
    ''' </summary>
    Private Function GetMatchedValueFromColumnType(ByVal drRow As DataRow, ByVal eFindColumn As enumImportTemplateColumnType, ByVal bAlsoCheckTwin As Boolean) As Object
        Dim oReturn As Object = Nothing
        Try
            Dim eTwin As enumImportTemplateColumnType
            If eFindColumn = enumImportTemplateColumnType.Unknown Then Return oReturn
            'Cycle all incoming fields until we find a field we are searching for
            For Each imField In _lstInFields
                If imField.MapMatrix IsNot Nothing Then
                    With imField.MapMatrix
                        If .ColumnType IsNot Nothing Then
                            If .ColumnType.Type = eFindColumn Then
                                oReturn = GetDirectValue(drRow, imField.MapMatrix, imField.MapMatrix.ColumnType.WorkingFieldType, "")
                            End If
                        End If
                    End With
                End If
            Next
            'Column not found in the import template, but the column may be piloted by another column. Force checking
            If bAlsoCheckTwin And oReturn Is Nothing Then
                eTwin = GetObviousTwinColumn(eFindColumn)
                oReturn = GetMatchedValueFromColumnType(drRow, eTwin, False)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return oReturn
    End Function

End Class
