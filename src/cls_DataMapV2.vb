Imports System.Globalization

''' <summary>
''' The mapping engine behind cls_DataMap.MapFromDatasetToDataset. It walks the source dataset row
''' by row (parents before their children, through the source relations) and applies the
''' definition's instruction list: each line "Dest.Field = expression" is evaluated against the
''' current source row and written into its destination table and column.
''' A destination table is fed by the deepest source table that its lines read; fields of the
''' source row's parent rows (and of the latest row of any other source table) are read as they
''' stand. A destination row is added for each feeding source row, except that rows whose key
''' fields (DestFileSchemaKeyFieldNames) equal those of the last row under the same parent are
''' merged into it. Each child row is linked to the latest row of its parent table, and the
''' parent-field definitions (DataMapParentFieldList) pass parent values down to child rows.
''' </summary>
Public Class cls_DataMapV2

    ''' <summary>One instruction line: its first instruction and the extra source fields the parser split off.</summary>
    Private Class MapLine
        Public Head As clsDataMapField
        Public Fields As New List(Of clsDataMapField)
        Public Expression As String = ""
        Public DestinationColumn As String = ""
    End Class

    Private ReadOnly _DataMap As cls_DataMap
    Private _Definition As clsDataMapDefinition
    Private _Connection As clsConnectionVars
    Private _Source As DataSet
    Private _Destination As DataSet

    ''' <summary>Lines per destination table, and the source table whose rows feed each destination table.</summary>
    Private ReadOnly _TableLines As New Dictionary(Of String, List(Of MapLine))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _TableDriver As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private _DestinationOrder As New List(Of DataTable)

    ''' <summary>The row being read in each source table (the current row and its parents).</summary>
    Private ReadOnly _CurrentSourceRow As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _TablesMet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _Counters As New List(Of clsSimpleCounter)

    ' The destination row being filled, for @LINCount.
    Private _DriverRow As DataRow
    Private _TargetTable As DataTable
    Private _TargetParentRelation As DataRelation
    Private _TargetParentKey As Object
    Private _TargetIsNew As Boolean

    Public Sub New(DataMap As cls_DataMap)
        _DataMap = DataMap
    End Sub

    Public Sub MapFromDatasetToDataset(ByRef typDataMapDef As clsDataMapDefinition,
                                       SourceDataset As DataSet,
                                       ByRef newDataset As DataSet,
                                       ByRef typConnection As clsConnectionVars)

        _Definition = typDataMapDef
        _Connection = typConnection
        _Source = SourceDataset
        _Destination = newDataset

        ' A definition built by hand from its text gets its instruction and parent-field lists here,
        ' as GetDataMapDefinition builds them.
        If typDataMapDef.DataMapInstructionList Is Nothing OrElse typDataMapDef.DataMapInstructionList.Count = 0 Then
            typDataMapDef.DataMapInstructionList = _DataMap.CreateDataMapInstructionList_FromMappingInstructionText(typDataMapDef)
            _DataMap.CreateParentFieldList_Definition(typDataMapDef)
        End If
        If typDataMapDef.DataMapParentFieldList Is Nothing Then typDataMapDef.DataMapParentFieldList = New List(Of clsDataMapField)
        For Each fld As clsDataMapField In typDataMapDef.DataMapParentFieldList
            fld.DestinationFieldValue = ""
        Next

        If SourceDataset Is Nothing OrElse newDataset Is Nothing Then Exit Sub

        If Not BuildLines() Then Exit Sub

        For Each tbl As DataTable In SourceDataset.Tables
            If tbl.ParentRelations.Count = 0 Then
                For Each row As DataRow In tbl.Rows
                    If row.RowState <> DataRowState.Deleted Then MapSourceRow(row)
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Groups the instruction list into lines (an instruction followed by the extra source fields
    ''' of the same line), checks each destination, and decides which source table feeds each
    ''' destination table.
    ''' </summary>
    Private Function BuildLines() As Boolean

        Dim current As MapLine = Nothing

        For Each fld As clsDataMapField In _Definition.DataMapInstructionList

            If current IsNot Nothing AndAlso fld.SourceSegmentNumber > 0 AndAlso
               fld.MapInstruction = current.Head.MapInstruction AndAlso
               fld.DestinationFieldName = current.Head.DestinationFieldName Then
                current.Fields.Add(fld)
                Continue For
            End If

            current = Nothing
            Dim sError As String = _DataMap.FindDestinationTableAndColumn(fld, _Destination)
            If sError <> "" Then
                _Connection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception("cls_DataMapV2 " & fld.MapInstruction & ": " & sError), MsgBoxStyle.Critical)
                Return False
            End If

            Dim sColumn As String = fld.DestinationFieldName.Substring(fld.DestinationFieldName.LastIndexOf(cls_DataMap._Sep) + 1).Trim
            If fld.DestinationTable = "" OrElse Not _Destination.Tables.Contains(fld.DestinationTable) OrElse
               Not _Destination.Tables(fld.DestinationTable).Columns.Contains(sColumn) Then
                ' The destination names a table, not a column: there is no value to write.
                Continue For
            End If

            current = New MapLine With {.Head = fld, .DestinationColumn = sColumn}
            current.Fields.Add(fld)
            Dim iEquals As Integer = fld.MapInstruction.IndexOf("=")
            current.Expression = If(iEquals >= 0, fld.MapInstruction.Substring(iEquals + 1), fld.MapInstruction).Trim

            Dim sTable As String = _Destination.Tables(fld.DestinationTable).TableName
            If Not _TableLines.ContainsKey(sTable) Then _TableLines.Add(sTable, New List(Of MapLine))
            _TableLines(sTable).Add(current)
        Next

        ' The deepest source table read by a destination table's lines feeds it; a table whose
        ' lines read no source field is fed by the first top-level source table.
        Dim sRootTable As String = ""
        For Each tbl As DataTable In _Source.Tables
            If tbl.ParentRelations.Count = 0 Then
                sRootTable = tbl.TableName
                Exit For
            End If
        Next

        For Each sTable As String In _TableLines.Keys
            Dim sDriver As String = ""
            For Each line As MapLine In _TableLines(sTable)
                For Each fld As clsDataMapField In line.Fields
                    Dim sSourceTable As String = FindSourceTableName(fld.SourceFieldName)
                    If sSourceTable <> "" AndAlso (sDriver = "" OrElse SourceDepth(_Source.Tables(sSourceTable)) > SourceDepth(_Source.Tables(sDriver))) Then
                        sDriver = sSourceTable
                    End If
                Next
            Next
            _TableDriver(sTable) = If(sDriver = "", sRootTable, sDriver)
        Next

        ' Parent destination tables are filled before their children.
        _DestinationOrder = _Destination.Tables.Cast(Of DataTable).OrderBy(Function(t) SourceDepth(t)).ToList
        Return True

    End Function

    ''' <summary>Number of parent tables above a table (through its first parent relation).</summary>
    Private Shared Function SourceDepth(tbl As DataTable) As Integer
        Dim iDepth As Integer = 0
        Dim seen As New HashSet(Of DataTable)
        While tbl IsNot Nothing AndAlso tbl.ParentRelations.Count > 0 AndAlso seen.Add(tbl)
            tbl = tbl.ParentRelations(0).ParentTable
            iDepth += 1
        End While
        Return iDepth
    End Function

    Private Sub MapSourceRow(row As DataRow)

        Dim tbl As DataTable = row.Table
        _CurrentSourceRow(tbl.TableName) = row

        cls_DataMap._iSourceRowCount += 1
        If _TablesMet.Add(tbl.TableName) Then cls_DataMap._iTableCount += 1
        cls_DataMap._iLineInTableCount = tbl.Rows.IndexOf(row) + 1

        For Each dt As DataTable In _DestinationOrder
            If _TableLines.ContainsKey(dt.TableName) AndAlso
               String.Equals(_TableDriver(dt.TableName), tbl.TableName, StringComparison.OrdinalIgnoreCase) Then
                MapDestinationRow(dt, _TableLines(dt.TableName), row)
            End If
        Next

        For Each rel As DataRelation In tbl.ChildRelations
            For Each childRow As DataRow In row.GetChildRows(rel)
                MapSourceRow(childRow)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Fills one destination row from the current source row: the last row under the same parent
    ''' when its key fields match, else a new row linked to the latest parent row.
    ''' </summary>
    Private Sub MapDestinationRow(dt As DataTable, lines As List(Of MapLine), sourceRow As DataRow)

        _DriverRow = sourceRow
        _TargetTable = dt
        _TargetParentRelation = If(dt.ParentRelations.Count > 0, dt.ParentRelations(0), Nothing)
        _TargetParentKey = Nothing

        Dim parentRow As DataRow = Nothing
        If _TargetParentRelation IsNot Nothing Then
            Dim parentTable As DataTable = _TargetParentRelation.ParentTable
            If parentTable.Rows.Count > 0 Then
                parentRow = parentTable.Rows(parentTable.Rows.Count - 1)
                _TargetParentKey = parentRow(_TargetParentRelation.ParentColumns(0))
            End If
        End If

        ' The last row under the same parent is reused when every mapped key field gives the same value.
        Dim values As New Dictionary(Of MapLine, String)
        Dim target As DataRow = Nothing
        Dim lastRow As DataRow = LastRowUnderParent(dt)
        If lastRow IsNot Nothing Then
            Dim bKeyFound As Boolean = False
            Dim bSameKey As Boolean = True
            For Each key As clsDataMapField In _Definition.ListDestFileSchemaKeyFieldName()
                If Not String.Equals(key.DestinationTable, dt.TableName, StringComparison.OrdinalIgnoreCase) Then Continue For
                For Each line As MapLine In lines.Where(Function(l) String.Equals(l.DestinationColumn, key.DestinationField, StringComparison.OrdinalIgnoreCase))
                    bKeyFound = True
                    _TargetIsNew = False
                    values(line) = EvaluateLine(line)
                    If lastRow(line.DestinationColumn).ToString.Trim <> values(line).Trim Then bSameKey = False
                Next
            Next
            If bKeyFound AndAlso bSameKey Then target = lastRow
        End If

        _TargetIsNew = (target Is Nothing)
        If _TargetIsNew Then
            ' A new row starts new values for the parent fields of its table.
            For Each fld As clsDataMapField In _Definition.DataMapParentFieldList
                If String.Equals(fld.DestinationTable, dt.TableName, StringComparison.OrdinalIgnoreCase) Then fld.DestinationFieldValue = ""
            Next
            target = dt.NewRow
            If _TargetParentRelation IsNot Nothing Then
                target(_TargetParentRelation.ChildColumns(0)) = If(parentRow Is Nothing, DBNull.Value, _TargetParentKey)
            End If
        End If

        For Each line As MapLine In lines
            Dim col As DataColumn = dt.Columns(line.DestinationColumn)
            ' A merged row keeps the values it already holds.
            If Not _TargetIsNew AndAlso Not IsEmptyValue(target(col)) Then Continue For
            Dim sValue As String
            If Not values.TryGetValue(line, sValue) Then sValue = EvaluateLine(line)
            SetColumnValue(target, col, sValue, line)
        Next

        _DataMap.GetAndSetDestinationRowParentValues(target, _Definition, _TargetIsNew)

        If _TargetIsNew Then
            dt.Rows.Add(target)
            cls_DataMap._iLineInTableAdded += 1
        End If

    End Sub

    ''' <summary>The table's last row, when it hangs under the current parent row.</summary>
    Private Function LastRowUnderParent(dt As DataTable) As DataRow
        If dt.Rows.Count = 0 Then Return Nothing
        Dim lastRow As DataRow = dt.Rows(dt.Rows.Count - 1)
        If _TargetParentRelation IsNot Nothing AndAlso Not Object.Equals(lastRow(_TargetParentRelation.ChildColumns(0)), If(_TargetParentKey, DBNull.Value)) Then
            Return Nothing
        End If
        Return lastRow
    End Function

    Private Shared Function IsEmptyValue(value As Object) As Boolean
        Dim s As String = If(value Is Nothing OrElse IsDBNull(value), "", value.ToString.Trim)
        Return s = "" OrElse s = "0"
    End Function

    Private Sub SetColumnValue(row As DataRow, col As DataColumn, sValue As String, line As MapLine)
        Try
            Dim typ As Type = col.DataType
            If typ Is GetType(String) Then
                row(col) = sValue
            ElseIf sValue.Trim = "" Then
                ' Nothing to write: the column keeps its default.
            ElseIf typ Is GetType(DateTime) Then
                row(col) = CDate(sValue)
            ElseIf typ Is GetType(Boolean) Then
                row(col) = IsTrueValue(sValue)
            ElseIf typ Is GetType(Decimal) OrElse typ Is GetType(Double) OrElse typ Is GetType(Single) OrElse
                   typ Is GetType(Integer) OrElse typ Is GetType(Long) OrElse typ Is GetType(Short) OrElse typ Is GetType(Byte) Then
                row(col) = Convert.ChangeType(ToNumber(sValue), typ, CultureInfo.InvariantCulture)
            Else
                row(col) = sValue
            End If
        Catch ex As Exception
            _Connection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception("cls_DataMapV2 " & line.Head.MapInstruction & ": value '" & sValue & "' for " & col.Table.TableName & cls_DataMap._Sep & col.ColumnName & ". " & ex.Message, ex), MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Function EvaluateLine(line As MapLine) As String
        Try
            Return Evaluate(line.Expression, line)
        Catch ex As Exception
            _Connection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception("cls_DataMapV2 " & line.Head.MapInstruction & ": " & ex.Message, ex), MsgBoxStyle.Critical)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Evaluates an expression: "@Keyword(arguments)", a quoted or plain fixed value, or a source
    ''' field ("Table.Field", "Field" or "GetColumnNo_n").
    ''' </summary>
    Private Function Evaluate(sExpression As String, line As MapLine) As String

        sExpression = sExpression.Trim
        If sExpression = "" Then Return ""

        If sExpression.Length >= 2 AndAlso (sExpression.StartsWith("'") AndAlso sExpression.EndsWith("'") OrElse
                                            sExpression.StartsWith("""") AndAlso sExpression.EndsWith("""")) Then
            Return sExpression.Substring(1, sExpression.Length - 2)
        End If

        If sExpression.StartsWith("@") Then
            Dim iOpen As Integer = sExpression.IndexOf("(")
            Dim sKeyword As String = If(iOpen < 0, sExpression, sExpression.Substring(0, iOpen)).Trim
            Dim args As New List(Of String)
            If iOpen >= 0 Then args = SplitArguments(sExpression.Substring(iOpen + 1))
            Return EvaluateKeyword(sKeyword, args, line)
        End If

        Dim row As DataRow = Nothing
        Dim sColumn As String = ""
        If FindSourceColumn(sExpression, row, sColumn) Then
            Return SourceValue(row, sColumn)
        End If

        Return sExpression

    End Function

    ''' <summary>The top-level arguments up to the bracket that closes the call; commas inside brackets or quotes do not split.</summary>
    Private Shared Function SplitArguments(sText As String) As List(Of String)
        Dim args As New List(Of String)
        Dim iDepth As Integer = 0
        Dim cQuote As Char = Nothing
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In sText
            If cQuote <> Nothing Then
                If c = cQuote Then cQuote = Nothing
            ElseIf c = "'"c OrElse c = """"c Then
                cQuote = c
            ElseIf c = "("c Then
                iDepth += 1
            ElseIf c = ")"c Then
                If iDepth = 0 Then Exit For
                iDepth -= 1
            ElseIf c = ","c AndAlso iDepth = 0 Then
                args.Add(sb.ToString)
                sb.Clear()
                Continue For
            End If
            sb.Append(c)
        Next
        If args.Count > 0 OrElse sb.ToString.Trim <> "" Then args.Add(sb.ToString)
        Return args
    End Function

    Private Function EvaluateKeyword(sKeyword As String, args As List(Of String), line As MapLine) As String

        Select Case sKeyword.ToLowerInvariant

            Case "@get", "@getdata", "@value", "@concatdata"
                ' One value, or several joined.
                Return String.Concat(args.Select(Function(a) Evaluate(a, line)))

            Case "@adddata"
                Dim dTotal As Decimal = 0
                For Each a As String In args
                    dTotal += ToNumber(Evaluate(a, line))
                Next
                Return dTotal.ToString(CultureInfo.InvariantCulture)

            Case "@getnumber"
                Dim dNumber As Decimal = ToNumber(If(args.Count > 0, Evaluate(args(0), line), ""))
                If args.Count > 1 AndAlso args(1).Trim <> "" Then Return Format(dNumber, Evaluate(args(1), line))
                Return dNumber.ToString(CultureInfo.InvariantCulture)

            Case "@substring"
                Dim sValue As String = If(args.Count > 0, Evaluate(args(0), line), "")
                Dim iStart As Integer = If(args.Count > 1, CInt(ToNumber(Evaluate(args(1), line))), 0)
                iStart = Math.Max(0, Math.Min(iStart, sValue.Length))
                Dim iLength As Integer = sValue.Length - iStart
                If args.Count > 2 Then iLength = Math.Max(0, Math.Min(iLength, CInt(ToNumber(Evaluate(args(2), line)))))
                Return sValue.Substring(iStart, iLength)

            Case "@replace"
                Dim sValue As String = If(args.Count > 0, Evaluate(args(0), line), "")
                If args.Count < 2 Then Return sValue
                Dim sOld As String = Evaluate(args(1), line)
                If sOld = "" Then Return sValue
                Return sValue.Replace(sOld, If(args.Count > 2, Evaluate(args(2), line), ""))

            Case "@ynflag"
                Return If(IsTrueValue(If(args.Count > 0, Evaluate(args(0), line), "")), "Y", "N")

            Case "@notynflag"
                Return If(IsTrueValue(If(args.Count > 0, Evaluate(args(0), line), "")), "N", "Y")

            Case "@today"
                Dim sFormat As String = line.Head.MapFormatCode
                If sFormat = "" OrElse sFormat = "#.#" Then sFormat = "dd/MM/yyyy"
                Return Format(Date.Today, sFormat)

            Case "@time"
                Return Format(Date.Now, "HHmm")

            Case "@date", "@getdate", "@formatdate"
                Return EvaluateDate(sKeyword, args, line)

            Case "@count"
                Return EvaluateCount(args, line)

            Case "@countlines"
                Dim sTable As String = If(args.Count > 0, args(0).Trim, "")
                If sTable <> "" AndAlso _Source.Tables.Contains(sTable) Then
                    For Each rel As DataRelation In _DriverRow.Table.ChildRelations
                        If String.Equals(rel.ChildTable.TableName, sTable, StringComparison.OrdinalIgnoreCase) Then
                            Return _DriverRow.GetChildRows(rel).Length.ToString
                        End If
                    Next
                    Return _Source.Tables(sTable).Rows.Count.ToString
                End If
                Return _DriverRow.Table.Rows.Count.ToString

            Case "@lincount"
                ' The number of the destination row being filled among the rows under its parent.
                Dim iCount As Integer
                If _TargetParentRelation Is Nothing Then
                    iCount = _TargetTable.Rows.Count
                Else
                    Dim childCol As DataColumn = _TargetParentRelation.ChildColumns(0)
                    Dim parentKey As Object = If(_TargetParentKey, DBNull.Value)
                    iCount = _TargetTable.Rows.Cast(Of DataRow).Count(Function(r) Object.Equals(r(childCol), parentKey))
                End If
                If _TargetIsNew Then iCount += 1
                Return iCount.ToString

            Case Else
                _Connection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Unknown keyword " & sKeyword), MsgBoxStyle.Critical)
                Return ""

        End Select

    End Function

    ''' <summary>
    ''' @Date, @GetDate and @FormatDate go through cls_DataMap.FormatDate, one call per argument as
    ''' that function expects: for @FormatDate(date, format) the first call reads the date and the
    ''' second takes the format from the second argument's value.
    ''' </summary>
    Private Function EvaluateDate(sKeyword As String, args As List(Of String), line As MapLine) As String

        If args.Count = 0 AndAlso String.Equals(sKeyword, "@Date", StringComparison.OrdinalIgnoreCase) Then
            Return Format(Date.Today, "yyyyMMdd")
        End If

        Dim segments As New ArrayList
        For Each a As String In args
            segments.Add(a.Trim)
        Next

        Dim dateRow As DataRow = Nothing
        Dim sDateColumn As String = ""
        If segments.Count > 0 Then FindSourceColumn(CStr(segments(0)), dateRow, sDateColumn)

        If args.Count = 0 Then
            Return _DataMap.FormatDate(New clsDataMapField With {.MapInstruction = line.Head.MapInstruction}, segments, dateRow, sDateColumn)
        End If

        Dim iLast As Integer = If(String.Equals(sKeyword, "@FormatDate", StringComparison.OrdinalIgnoreCase), args.Count - 1, 0)
        Dim sResult As String = ""
        For i As Integer = 0 To iLast
            Dim fld As New clsDataMapField With {.MapInstruction = line.Head.MapInstruction,
                                                 .SourceFieldName = CStr(segments(i)),
                                                 .SourceFieldValue = Evaluate(args(i), line)}
            Dim sDate As String = _DataMap.FormatDate(fld, segments, dateRow, sDateColumn)
            If sDate <> "" Then sResult = sDate
        Next
        Return sResult

    End Function

    ''' <summary>
    ''' @Count() counts the rows the line is applied to; @Count(Source.Field) counts the rows since
    ''' that field last changed value (1, 2, ... within each value); @Count(CODE), where CODE names no
    ''' source field, takes the next value of the system counter CODE.
    ''' </summary>
    Private Function EvaluateCount(args As List(Of String), line As MapLine) As String

        Dim sFieldName As String = line.Head.DestinationFieldName
        Dim sCurrentValue As String = ""

        If args.Count > 0 AndAlso args(0).Trim <> "" Then
            Dim row As DataRow = Nothing
            Dim sColumn As String = ""
            If FindSourceColumn(args(0), row, sColumn) Then
                sFieldName &= "|" & args(0).Trim
                sCurrentValue = SourceValue(row, sColumn)
            Else
                Return _DataMap.fncGetAndIncrementCounter(Evaluate(args(0), line), _Connection).ToString
            End If
        End If

        Dim counter As clsSimpleCounter = _Counters.FirstOrDefault(Function(c) c.FieldName = sFieldName)
        If counter Is Nothing Then
            counter = New clsSimpleCounter With {.FieldName = sFieldName, .CurrentValue = sCurrentValue}
            _Counters.Add(counter)
        End If
        If counter.CurrentValue = sCurrentValue Then
            counter.CounterValue += 1
        Else
            counter.CurrentValue = sCurrentValue
            counter.CounterValue = 1
        End If
        Return counter.CounterValue.ToString

    End Function

    ''' <summary>
    ''' Finds the source table and column a name refers to: "Table.Field" in that table, a bare
    ''' "Field" in the current row's table or else the first table that has it, and
    ''' "GetColumnNo_n" as the n-th column. The row is the one being read in that table.
    ''' </summary>
    Private Function FindSourceColumn(sName As String, ByRef row As DataRow, ByRef sColumn As String) As Boolean

        row = Nothing
        sColumn = ""
        Dim tbl As DataTable = FindSourceTable(sName, sColumn)
        If tbl Is Nothing Then Return False
        _CurrentSourceRow.TryGetValue(tbl.TableName, row)
        Return True

    End Function

    Private Function FindSourceTableName(sName As String) As String
        Dim tbl As DataTable = FindSourceTable(sName, "")
        Return If(tbl Is Nothing, "", tbl.TableName)
    End Function

    Private Function FindSourceTable(sName As String, ByRef sColumn As String) As DataTable

        sName = If(sName, "").Trim
        If sName = "" OrElse sName.StartsWith("@") OrElse _Source Is Nothing Then Return Nothing

        Dim candidates As New List(Of DataTable)
        Dim sField As String = sName
        Dim iSep As Integer = sName.LastIndexOf(cls_DataMap._Sep)
        If iSep > 0 Then
            Dim sTable As String = sName.Substring(0, iSep).Trim
            sTable = sTable.Substring(sTable.LastIndexOf(cls_DataMap._Sep) + 1).Trim
            If _Source.Tables.Contains(sTable) Then
                candidates.Add(_Source.Tables(sTable))
                sField = sName.Substring(iSep + 1).Trim
            End If
        End If
        If candidates.Count = 0 Then
            If _DriverRow IsNot Nothing Then candidates.Add(_DriverRow.Table)
            candidates.AddRange(_Source.Tables.Cast(Of DataTable))
        End If

        For Each tbl As DataTable In candidates
            If tbl.Columns.Contains(sField) Then
                sColumn = tbl.Columns(sField).ColumnName
                Return tbl
            End If
            Dim iColumn As Integer = _DataMap.CheckFor_GetColumnNo_InColumnName(sField, -1)
            If iColumn >= 0 AndAlso iColumn < tbl.Columns.Count Then
                sColumn = tbl.Columns(iColumn).ColumnName
                Return tbl
            End If
        Next

        Return Nothing

    End Function

    Private Shared Function SourceValue(row As DataRow, sColumn As String) As String
        If row Is Nothing OrElse IsDBNull(row(sColumn)) Then Return ""
        Return row(sColumn).ToString
    End Function

    ''' <summary>"Y", "Yes", "T", "True" or a non-zero number are true.</summary>
    Private Shared Function IsTrueValue(sValue As String) As Boolean
        sValue = sValue.Trim.ToUpperInvariant
        If sValue = "Y" OrElse sValue = "YES" OrElse sValue = "T" OrElse sValue = "TRUE" Then Return True
        Dim d As Decimal
        Return Decimal.TryParse(sValue, NumberStyles.Any, CultureInfo.InvariantCulture, d) AndAlso d <> 0
    End Function

    Private Shared Function ToNumber(sValue As String) As Decimal
        Dim d As Decimal
        If Decimal.TryParse(sValue.Trim, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d
        Return CDec(Val(sValue))
    End Function

End Class
