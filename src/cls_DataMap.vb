' Turns incoming XML, CSV, EDIFACT, delimited text or HDS files, or SQL query results, into
' DataSets, maps them into a destination DataSet described by a map definition held in Param rows,
' and writes the result as XML, XSD, CSV or EDIFACT text. GetDataMapDefinition builds the
' definition, with its instruction, field and parent-field lists, before any mapping runs.
' SourceFileToMappedDataset moves the file into processing, picks a reader by source type, and
' calls MapFromDatasetToDataset, which hands the mapping to cls_DataMapV2. It then moves the file
' to the save or error folder. Text layouts use "[Table.Field]" placeholders both to parse input
' and to build output.
Imports System.IO
Imports System.Xml
Imports CentralHandlerLibrary
Imports System.Text.RegularExpressions
Imports DBConnector
Imports DBStructure.clsDataMapDefinition
Imports ICS_Enums

''' <summary>
''' Every field is Shared or a constant. The new instances created inside EDIFACTtoDataset,
''' HDStoDataset and TXTtoDataset therefore share the table separator, delimiter set and counters
''' with the calling instance.
''' </summary>
Public Class cls_DataMap

    ''' <summary>
    ''' TXTtoDataset puts this placeholder where its regular expression matched a quoted value
    ''' ending in the column separator, so the line split does not break there.
    ''' PopulateSourceDataset_FromTXT turns it back into the first separator when storing the field.
    ''' With "|" as separator, the quoted text "ab|" becomes ab&amp;delimiter; before the split.
    ''' </summary>
    Public Const DELIMITER_STRING As String = "&delimiter;"

#Region "Module Level Variables"
    ''' <summary>
    ''' Separator between table and field in names such as "Header.OrderNo". FirstSplitOf and
    ''' LastSplitOf cut at it, and because it is Public Shared, a change applies to every name
    ''' parsed afterwards.
    ''' </summary>
    Public Shared _Sep As String = "."   ' Table Separator

    ''' <summary>
    ''' These debug counters are reset to zero at the start of each MapFromDatasetToDataset call.
    ''' They are Public Shared, so code outside the class can read them after a run.
    ''' </summary>
    Public Shared _iSourceRowCount As Integer ' DEBUGGING
    Public Shared _iTableCount As Integer ' DEBUGGING
    Public Shared _iLineInTableCount As Integer ' DEBUGGING
    Public Shared _iLineInTableAdded As Integer ' DEBUGGING

    ''' <summary>
    ''' Element, component and segment-terminator characters used to split EDIFACT layout lines.
    ''' MapFromDatasetToDataset resets it before building an EDIFACT destination, and
    ''' GetEDIFactDataset reuses the current value when it turns destination rows into text.
    ''' </summary>
    Private Shared _SegmentDelimitors() As String = New String() {"+", ":", "'"}

    Private Shared KeyWords() As String = {"@AddData", "@ConcatData", "@Count", "@CountLines", "@Date", "@Get", "@GetData", "@GetDate", "@GetNumber", "@FormatDate", "@LINCount", "@NotYNFlag",
                        "@Substring", "@Time", "@Today", "@Value", "@YNFlag"}

    Private Shared lstSimpleCounter As List(Of clsSimpleCounter) = New List(Of clsSimpleCounter)

#End Region

    ''' <summary>
    ''' Builds an empty destination DataSet from the definition and passes it, with the source, to
    ''' cls_DataMapV2, which receives this instance; the same DataSet object is then returned.
    ''' EDIFACT destinations get their tables from the text layout in DestFileSchema, every other
    ''' type from the XML schema text. Any exception is rethrown as a plain Exception holding only
    ''' the original message, so callers see the text but not the original exception type.
    ''' </summary>
    Public Function MapFromDatasetToDataset(ByRef typDataMapDef As clsDataMapDefinition,
                                            SourceDataset As DataSet,
                                            ByRef typConnection As clsConnectionVars) As DataSet

        Dim newDataset As New DataSet
        Dim sMessage As String = ""

        Try

            ' assume mapping into an SQL table at the end..
            ' Create New Output File Dataset from destination file schema.

            If typDataMapDef.DestFileType = "EDIFACT" Then

                ' Resetting the shared delimiters here keeps the set later used by
                ' GetEDIFactDataset the same as the one used to lay out this destination.
                _SegmentDelimitors = New String() {"+", ":", "'"}
                ' With bIsSource False, the layout parse also adds the left-hand names of the
                ' mapping text and stores the resulting list in DestFileFieldList as a side
                ' effect. Tables are chained parent to child in order of first appearance.
                newDataset = CreateEmptyDataset_FromFileLayoutText(typDataMapDef, _SegmentDelimitors,, False)

            Else

                newDataset = CreateEmptyDataSet_FromSchema(typDataMapDef.DestFileSchema)

            End If
            ' The debug counters restart for every map run.
            _iSourceRowCount = 0             ' DEBUGGING
            _iTableCount = 0
            _iLineInTableCount = 0
            _iLineInTableAdded = 0
            Dim cls As New cls_DataMapV2(Me)
            cls.MapFromDatasetToDataset(typDataMapDef, SourceDataset, newDataset, typConnection)

            Return newDataset

        Catch ex As Exception
            Throw New Exception(sMessage & " " & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Turns a filled EDIFACT destination into message text, one row per message followed by an end
    ''' marker. For SQL sources with an UPDATE statement, it also marks each source row as processed
    ''' once the text exists. Returns Nothing for non-EDIFACT destinations or when the first
    ''' destination table has no rows. The condition uses And, so both sides are evaluated and
    ''' dsDestination needs at least one table even when the type is not EDIFACT.
    ''' </summary>
    Public Function GetEDIFactDataset(typConnection As clsConnectionVars,
                                        typDataMapDef As clsDataMapDefinition,
                                        dsDestination As DataSet,
                                        dsSource As DataSet) _
                                        As DataSet

        Try
            If typDataMapDef.DestFileType = "EDIFACT" And dsDestination.Tables(0).Rows.Count > 0 Then  ' writes out any complete rows or sections
                Dim dsText As DataSet
                dsText = CreateTextDataset_FromDestinationFileLayoutText(typDataMapDef, _SegmentDelimitors, dsDestination,
                                                                             typConnection)
                ' The update runs only after the text has been built, so an exception while
                ' building the text leaves the source rows unmarked.
                If Not typDataMapDef.SourceFileSQLUpdate.Trim = "" And typDataMapDef.SourceFileType = "SQL" Then

                    UpdateAsProcessedSQL(typDataMapDef.SourceFileSQLUpdate, dsSource, typConnection)

                End If

                Return dsText

            Else
                Return Nothing
            End If

        Catch ex As Exception

            Throw New Exception("GetEDIFactDataset " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Parses a text layout into field definitions. Each line holds a row identifier (everything
    ''' before the first "[") followed by elements containing "[Table.Field]" or
    ''' "[Table.Field,format]". The line is split on the delimiters, and each piece's 1-based
    ''' position becomes its segment number. For the layout line LIN+[Line.No]+[Line.Item]' the
    ''' pieces are LIN, [Line.No], [Line.Item] and an empty one. Line.No gets segment 2, Line.Item
    ''' segment 3, and both carry the identifier "LIN+".
    ''' </summary>
    Public Function CreateFieldList_FromSchemaText(sTextSchema As String,
                                                   SegmentDelimitors() As String,
                                                   bIsSource As Boolean,
                                                   sTextMapping As String) _
                                                    As List(Of clsDataMapField)

        Dim iStartPos As Integer
        Dim iEndPos As Integer
        Dim iEndPos2 As Integer
        Dim iStartPosSearch As Integer
        Dim iSegmentNo As Integer = 0
        Dim lstMapFields As New List(Of clsDataMapField)

        Try

            ' add any additional source fields from the mapping into the lstMapFields
            Dim sEqualFieldName As String
            Dim sEqualLeftField As String
            Dim sEqualRightField As String
            ' For destination layouts, the left side of each mapping line is added to the layout
            ' as an extra "[Table.Field]" line. Fields that are mapped but absent from the layout
            ' therefore still get a table and column. Such a line has an empty row identifier and
            ' segment 1, because it contains no delimiter.
            If Not bIsSource Then
                Dim saText() As String
                saText = sTextMapping.Split(vbCrLf)
                ' Lines are trimmed first, so surrounding spaces or stray line-break characters do
                ' not matter. Blank lines and lines starting with "-" are treated as comments.
                For Each sLine As String In saText
                    sLine = sLine.Trim

                    If Not sLine = "" AndAlso Not sLine.StartsWith("-") Then

                        ' iStartPosSearch is never changed, so the search starts at 0. A line
                        ' needs at least one character before its "=" to count.
                        iEndPos = sLine.IndexOf("=", iStartPosSearch)
                        If iEndPos > 0 Then

                            sEqualFieldName = sLine.Substring(0, iEndPos).Trim
                            ' Only the first and last dot-separated parts are kept, so
                            ' "Hdr.Sub.Ref" becomes "Hdr.Ref". A name without a dot gives an empty
                            ' table part and is skipped by the next test.
                            sEqualRightField = LastSplitOf(sEqualFieldName, cls_DataMap._Sep).Trim
                            sEqualLeftField = FirstSplitOf(sEqualFieldName, cls_DataMap._Sep).Trim
                            sEqualFieldName = sEqualLeftField & cls_DataMap._Sep & sEqualRightField

                            If Not (sEqualRightField = "" Or sEqualLeftField = "") Then

                                ' Contains is a plain substring test on the whole layout text. A
                                ' name that already appears anywhere is not added again, even
                                ' inside a longer name (Line.No inside Line.NoOfItems).
                                If Not sTextSchema.Contains(sEqualFieldName) Then
                                    sTextSchema = sTextSchema & "[" & sEqualFieldName & "]" & vbCrLf
                                End If

                            End If


                        End If
                    End If
                Next
            End If


            ' Lines starting with "-" are skipped here, which also drops section headings such as
            ' "-#Line" used by GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition. Only
            ' lines containing "[" produce fields.
            Dim saSchemaLines() As String = sTextSchema.Split(vbCrLf)
            For Each sLine As String In saSchemaLines
                sLine = sLine.Trim
                If Not sLine = "" AndAlso Not sLine.StartsWith("-") Then

                    iStartPos = sLine.IndexOf("[")
                    If iStartPos >= 0 Then

                        ' The identifier keeps any delimiter that precedes the first placeholder,
                        ' for example "LIN+". A line that starts directly with "[" gets an empty
                        ' identifier.
                        Dim sRowIdentifier As String = sLine.Substring(0, iStartPos)

                        Dim sSchemaFieldLines() As String = sLine.Split(SegmentDelimitors,
                                                                        StringSplitOptions.None)
                        ' Numbering restarts on each line and counts every split piece, including
                        ' the identifier and empty pieces between adjacent delimiters.
                        iSegmentNo = 0
                        For Each sSchemaField As String In sSchemaFieldLines


                            iSegmentNo += 1
                            iStartPos = sSchemaField.IndexOf("[")
                            If iStartPos >= 0 Then

                                iEndPos = sSchemaField.IndexOf("]", iStartPos)

                                If iEndPos > 0 Then

                                    ' A comma before the closing bracket ends the name, so
                                    ' "[Hdr.Date,yyyyMMdd]" gives Hdr.Date and the format part is
                                    ' ignored here.
                                    iEndPos2 = sSchemaField.IndexOf(",", iStartPos)
                                    If iEndPos2 > 1 And iEndPos2 < iEndPos Then

                                        iEndPos = iEndPos2

                                    End If

                                    Dim sFieldName As String = sSchemaField.Substring(iStartPos + 1,
                                                                        iEndPos - (iStartPos + 1)).Trim

                                    Dim typMapField As New clsDataMapField

                                    If bIsSource Then

                                        ' Source entries store the short field, its table (text
                                        ' before the first dot, empty if none) and the full name.
                                        ' They also carry the row identifier that
                                        ' PopulateSourceDataset_FromEDIFACT uses to recognise
                                        ' input lines.
                                        Dim sShortSourceFieldName As String = LastSplitOf(sFieldName,
                                                                                     cls_DataMap._Sep).Trim

                                        typMapField.SourceTable = FirstSplitOf(sFieldName, cls_DataMap._Sep).Trim

                                        typMapField.SourceField = sShortSourceFieldName
                                        typMapField.SourceFieldName = sFieldName
                                        typMapField.SourceRowIdentifier = sRowIdentifier
                                        typMapField.SourceSegmentNumber = iSegmentNo

                                        ' This replaces the segment number set just above. A field
                                        ' named GetColumnNo_n gets n-1; every other name keeps its
                                        ' 1-based position.
                                        typMapField.SourceSegmentNumber = CheckFor_GetColumnNo_InColumnName(sShortSourceFieldName, iSegmentNo)

                                    Else

                                        Dim sShortDestFieldName As String = LastSplitOf(sFieldName, cls_DataMap._Sep).Trim

                                        typMapField.DestinationTable = FirstSplitOf(sFieldName, cls_DataMap._Sep).Trim

                                        typMapField.DestinationField = sShortDestFieldName
                                        typMapField.DestinationFieldName = sFieldName

                                        typMapField.DestinationRowIdentifier = sRowIdentifier
                                        typMapField.DestinationSegmentNumber = iSegmentNo

                                    End If
                                    ' Duplicates are not removed: a field placed twice in the
                                    ' layout yields two entries with different segment numbers.
                                    lstMapFields.Add(typMapField)

                                End If

                            End If

                        Next
                    End If
                End If
            Next

        Catch ex As Exception

            Throw New Exception("DataMap.CreateFieldList_FromSchemaText " & ex.Message)
        End Try

        Return lstMapFields

    End Function

    ''' <summary>
    ''' Builds field definitions straight from the tables and columns of a DataSet, one per column,
    ''' numbering segments by zero-based column position within each table. Each entry's row
    ''' identifier is the fixed value the XSD text gives that column, or empty. For sources, only
    ''' SourceTable and SourceFieldName (the bare column name) are set, which is what
    ''' PopulateSourceDataset_FromTXT reads when it looks up columns.
    ''' </summary>
    Public Function CreateFieldList_FromDataset(dtsDataSet As DataSet,
                                                sTextSchemaXSD As String,
                                                bIsSource As Boolean) _
                                                As List(Of clsDataMapField)

        Dim sRowIdentifier As String = ""
        Dim lstMapFields As New List(Of clsDataMapField)
        Dim sFieldName As String
        Dim iSegmentNo As Integer
        Dim sValue As String

        Try
            sFieldName = ""
            sValue = ""
            For Each tblTable As DataTable In dtsDataSet.Tables
                sRowIdentifier = tblTable.TableName
                iSegmentNo = -1
                For Each col As DataColumn In tblTable.Columns
                    iSegmentNo += 1
                    sFieldName = col.ColumnName
                    ' find fixed value, if any
                    sValue = FindFixedValueForField_FromXSD(sTextSchemaXSD, sRowIdentifier, sFieldName)
                    Dim TypMapField As New clsDataMapField
                    If bIsSource Then
                        TypMapField.SourceTable = sRowIdentifier
                        TypMapField.SourceFieldName = col.ColumnName
                        TypMapField.SourceRowIdentifier = sValue
                        TypMapField.SourceSegmentNumber = iSegmentNo
                        ' As in the text-layout parse, a GetColumnNo_n column name overrides the
                        ' position with n-1.
                        TypMapField.SourceSegmentNumber = CheckFor_GetColumnNo_InColumnName(TypMapField.SourceFieldName, iSegmentNo)
                    Else
                        TypMapField.DestinationTable = sRowIdentifier
                        TypMapField.DestinationFieldName = sFieldName
                        TypMapField.DestinationRowIdentifier = sValue
                        TypMapField.DestinationSegmentNumber = iSegmentNo

                    End If
                    lstMapFields.Add(TypMapField)
                Next

            Next

        Catch ex As Exception

            Throw New Exception("DataMap.CreateFieldList_FromDataSet " & ex.Message)
        End Try

        Return lstMapFields

    End Function

    ''' <summary>
    ''' Scans the XSD as plain lines rather than parsing XML. An element line that does not end in
    ''' "/&gt;" starts a table context named by its first quoted value. Within the context for
    ''' sTableName, self-closed element lines are fields. For &lt;xs:element name="RecType"
    ''' type="xs:string" fixed="D" /&gt; inside the Detail context, the result for Detail and
    ''' RecType is D. Names compare case-insensitively, the fixed value keeps its case, and each
    ''' element must sit on its own line.
    ''' </summary>
    Public Function FindFixedValueForField_FromXSD(sTextSchemaXSD As String,
                                        sTableName As String,
                                        sFieldName As String) _
                                        As String

        Dim sFixedValue As String = ""
        Dim SchemaLines() As String

        Try


            SchemaLines = sTextSchemaXSD.Split(vbCrLf)

            Dim sTable As String = ""
            Dim sField As String = ""
            Dim iStartPos As Integer = 0
            Dim iEndPos As Integer = 0
            ' Both names are lowered once, so the comparisons below ignore case.
            sTableName = sTableName.Trim.ToLower
            sFieldName = sFieldName.Trim.ToLower

            For Each sLine As String In SchemaLines
                sLine = sLine.Trim

                If sLine.ToLower.Contains("<xs:element name=") And Not sLine.EndsWith("/>") Then

                    ' The first double quote on the line is taken as the start of the name, so
                    ' name must be the first quoted attribute.
                    iStartPos = sLine.IndexOf("""") + 1
                    iEndPos = sLine.IndexOf("""", iStartPos)
                    sTable = sLine.Substring(iStartPos, iEndPos - iStartPos).ToLower

                ElseIf sTable = sTableName Then

                    ' sField is reset on every line. Lines that are not self-closed elements leave
                    ' it empty and cannot match a non-empty field name.
                    sField = ""
                    If sLine.ToLower.Contains("<xs:element name=") And sLine.EndsWith("/>") Then

                        iStartPos = sLine.IndexOf("""") + 1
                        iEndPos = sLine.IndexOf("""", iStartPos)
                        sField = sLine.Substring(iStartPos, iEndPos - iStartPos).ToLower
                    End If

                    If sField = sFieldName Then

                        If sLine.ToLower.Contains("fixed=") Then

                            iStartPos = sLine.ToLower.IndexOf("fixed=")

                            iStartPos = sLine.IndexOf("""", iStartPos) + 1
                            iEndPos = sLine.IndexOf("""", iStartPos)
                            sFixedValue = sLine.Substring(iStartPos, iEndPos - iStartPos)

                        End If

                        ' The first matching field ends the search, returning empty if it has no
                        ' fixed attribute.
                        Return sFixedValue

                    End If

                End If

            Next

        Catch ex As Exception
            Throw New Exception("DataMap.CreateFieldList_FromDataSet " & ex.Message)

        End Try

        ' Empty when the table or field never appears.
        Return sFixedValue

    End Function

    ''' <summary>
    ''' Loads schema text through DataSet.ReadXml to obtain empty tables and columns, then relaxes
    ''' every column. All columns allow DBNull, string columns default to "", and other columns that
    ''' are neither auto-increment nor date types default to 0, so new rows start with usable
    ''' values. A default the column type cannot accept is skipped for that column only. sSchema is
    ''' ByRef but is not changed.
    ''' </summary>
    Public Function CreateEmptyDataSet_FromSchema(ByRef sSchema As String) As DataSet

        Dim newDataset As New DataSet
        Dim sDatatype As String
        Try
            sDatatype = ""

            Dim Settings = New XmlReaderSettings()

            newDataset.ReadXml(System.Xml.XmlReader.Create(New StringReader(sSchema), Settings))

            For Each tblTable As DataTable In newDataset.Tables
                For Each col As DataColumn In tblTable.Columns
                    col.AllowDBNull = True

                    If Not col.AutoIncrement Then

                        sDatatype = col.DataType.Name.ToLower

                        Try
                            ' Type names are matched by substring on the lowered type name:
                            ' "string" catches String and "date" catches DateTime. Date columns
                            ' get no default and stay DBNull until set.
                            If sDatatype.Contains("string") Then
                                col.DefaultValue = ""
                            ElseIf Not sDatatype.Contains("date") Then
                                col.DefaultValue = 0
                            End If

                        Catch ex As Exception
                            'keep going - metadata should be fixed by the saved XML
                        End Try
                    End If
                Next
            Next

        Catch ex As Exception

            Throw New Exception("DataMap.CreateEmptyDataSetOut_FromSchema " & ex.Message)
        End Try

        Return newDataset

    End Function

    ''' <summary>
    ''' Builds an empty DataSet from a text layout. It creates one table per distinct table name and
    ''' one String column per distinct field, in order of first appearance in the field list, then
    ''' chains the tables with CreateDataSetRelations. The field list is also stored on the
    ''' definition in SourceFileFieldList or DestFileFieldList, which
    ''' PopulateSourceDataset_FromEDIFACT then reads. SourceDataRows is only checked, never read,
    ''' and every path returns the same empty DataSet.
    ''' </summary>
    Public Function CreateEmptyDataset_FromFileLayoutText(typDataMapDef As clsDataMapDefinition,
                                                          SegmentDelimitors() As String,
                                                          Optional ByVal SourceDataRows() As String = Nothing,
                                                          Optional ByVal bIsSource As Boolean = True) _
                                                          As DataSet

        ' The DataSet name, SourceDataSet or DestinationDataSet, becomes the root element name if
        ' the set is written with WriteXml.
        Dim newDataset As New DataSet("SourceDataSet")
        Dim lstMapFields As New List(Of clsDataMapField)

        Try
            If bIsSource Then

                lstMapFields = CreateFieldList_FromSchemaText(typDataMapDef.SourceFileSchema, SegmentDelimitors, True, typDataMapDef.DataMapInstructionText)
                typDataMapDef.SourceFileFieldList = lstMapFields

            Else

                newDataset.DataSetName = "DestinationDataSet"
                lstMapFields = CreateFieldList_FromSchemaText(typDataMapDef.DestFileSchema, SegmentDelimitors, False, typDataMapDef.DataMapInstructionText)
                typDataMapDef.DestFileFieldList = lstMapFields

            End If

            For Each mapFld As clsDataMapField In lstMapFields

                Dim sColName As String

                If bIsSource Then

                    ' Entries with no table part, such as a placeholder without a dot, add
                    ' nothing.
                    If Not mapFld.SourceTable.Trim = "" Then

                        If Not newDataset.Tables.Contains(mapFld.SourceTable) Then

                            newDataset.Tables.Add(mapFld.SourceTable)
                        End If

                        sColName = mapFld.SourceField

                        If Not newDataset.Tables(mapFld.SourceTable).Columns.Contains(sColName) Then
                            ' Columns.Add with only a name creates a String column, so every
                            ' layout field is text.
                            newDataset.Tables(mapFld.SourceTable).Columns.Add(sColName)
                        End If

                    End If
                Else

                    If Not mapFld.DestinationTable.Trim = "" Then

                        If Not newDataset.Tables.Contains(mapFld.DestinationTable) Then

                            newDataset.Tables.Add(mapFld.DestinationTable)
                        End If

                        sColName = mapFld.DestinationField

                        If Not newDataset.Tables(mapFld.DestinationTable).Columns.Contains(sColName) Then
                            newDataset.Tables(mapFld.DestinationTable).Columns.Add(sColName)
                        End If

                    End If

                End If


            Next

            ' Relations are added after all columns, so the hidden _Id columns come last in each
            ' table and the first table becomes the top parent.
            CreateDataSetRelations(newDataset)

            '  If Not Nothing -- then we have just finished mapping to a dataset
            '  so SourceDataRows should be nothing in the existing logic.
            '  However, keep the option there in case the logic changes.
            If Not bIsSource Then
                Return newDataset
            ElseIf IsNothing(SourceDataRows) Then
                Return newDataset
            ElseIf SourceDataRows.Length = 0 Then
                Return newDataset
            End If

        Catch ex As Exception

            Throw New Exception("DataMap.CreateDataSet_FromSchemaText " & ex.Message)
        End Try

        Return newDataset

    End Function

    ''' <summary>
    ''' Fills a source DataSet built by CreateEmptyDataset_FromFileLayoutText from EDIFACT segment
    ''' lines already split at the segment terminator. Each line is matched to the first definition
    ''' whose row identifier is a case-insensitive prefix of it, then split on + : '. Each piece
    ''' goes to the definition with the same identifier and 1-based segment number. A piece
    ''' belonging to a field listed in SourceFileSchemaKeyFieldNames starts a new row; every other
    ''' value goes into the last row of its table.
    ''' </summary>
    Public Function PopulateSourceDataset_FromEDIFACT(typDataMapDef As clsDataMapDefinition,
                                                       SourceDataRows() As String,
                                                       newDataset As DataSet) _
                                                       As DataSet

        Try

            Dim lstMapFields As New List(Of clsDataMapField)
            Dim sTable As String

            Dim sShortFieldName As String
            Dim sFullFieldname As String
            Dim sRowIdentifier As String = ""

            lstMapFields = typDataMapDef.SourceFileFieldList

            Dim segDelimitors() As String = New String() {"+", ":", "'"}


            Dim iSegmentNo As Integer = 0

            If IsNothing(SourceDataRows) Then
                Return newDataset
            ElseIf SourceDataRows.Length = 0 Then
                Return newDataset
            End If

            ' Decide what fields will cause another row to be added.

            Dim lstKeyFieldNames As New List(Of String)
            ' Key names are upper-cased, trimmed and de-duplicated so they compare with the
            ' "TABLE.FIELD" text built below. Example: keys "Line.No" with the layout
            ' LIN+[Line.No]+[Line.Item]'. The input line LIN+1+ABC starts a new Line row on piece
            ' 2 and stores 1 there, then stores ABC in the same row.
            Dim saKeyFieldNames() As String = typDataMapDef.SourceFileSchemaKeyFieldNames.ToUpper.Split(",")


            For Each sKeyFieldName As String In saKeyFieldNames
                If Not lstKeyFieldNames.Contains(sKeyFieldName.ToUpper.Trim) Then
                    lstKeyFieldNames.Add(sKeyFieldName.ToUpper.Trim)
                End If

            Next


            For Each sInputDataLine As String In SourceDataRows

                sRowIdentifier = ""

                ' The first matching definition in list order wins. A layout line whose identifier
                ' is empty (it starts with "[") matches every input line if it comes first.
                For Each mapSourceFld As clsDataMapField In lstMapFields

                    If sInputDataLine.ToUpper.StartsWith(mapSourceFld.SourceRowIdentifier.ToUpper) Then

                        sRowIdentifier = mapSourceFld.SourceRowIdentifier

                        Exit For
                    End If

                Next


                ' Lines whose start matches no identifier are skipped entirely.
                If Not sRowIdentifier = "" Then


                    Dim saData() As String = sInputDataLine.Split(segDelimitors,
                                                            StringSplitOptions.None)

                    iSegmentNo = 0

                    For Each sField As String In saData

                        iSegmentNo = iSegmentNo + 1

                        Dim mapSourceFieldOut As clsDataMapField
                        Try
                            ' Pieces at positions with no definition for this identifier are
                            ' skipped, as is any lookup that throws.
                            mapSourceFieldOut = lstMapFields.FirstOrDefault(Function(SCH) SCH.SourceRowIdentifier = sRowIdentifier And SCH.SourceSegmentNumber = iSegmentNo)
                            If IsDBNull(mapSourceFieldOut) Then
                                Continue For
                            ElseIf IsNothing(mapSourceFieldOut) Then
                                Continue For
                            End If
                        Catch ex As Exception
                            Continue For
                        End Try

                        sShortFieldName = mapSourceFieldOut.SourceField
                        sTable = mapSourceFieldOut.SourceTable

                        sFullFieldname = sTable & "." & sShortFieldName

                        ' A definition without a table part cannot be stored, so it stops the
                        ' whole load with an exception.
                        If sTable.Trim = "" Then
                            Throw New Exception(" Table name is missing for field name " & sShortFieldName)
                        End If

                        If lstKeyFieldNames.Contains(sFullFieldname.ToUpper.Trim) Then

                            ' The new row is added before the value is written, so the key value
                            ' lands in a fresh row and child rows added later point at it through
                            ' the _Id columns.
                            CreateDataSetRelations_AddNextRow(newDataset, sTable)

                        End If


                        Dim iRowPos As Integer
                        Try
                            ' Values always go into the last row of the table. If no key field has
                            ' created a row yet, Rows(-1) throws and the load fails with the Row
                            ' Missing message. A table therefore needs a key field before its
                            ' first non-key value arrives.
                            iRowPos = newDataset.Tables(sTable).Rows.Count - 1
                            newDataset.Tables(sTable).Rows(iRowPos).Item(sShortFieldName) = sField

                        Catch ex As Exception
                            Throw New Exception(" Row Missing - Key field names should contain " & sShortFieldName & " " & ex.Message)
                        End Try
                    Next

                End If

            Next

        Catch ex As Exception

            Throw New Exception("DataMap.CreateDataSet_FromSchemaText " & ex.Message)
        End Try

        Return newDataset
    End Function

    ''' <summary>
    ''' Returns the DataSet it was given without reading the rows.
    ''' </summary>
    Public Function PopulateSourceDatatset_FromHDS(typDataMapDef As clsDataMapDefinition,
                                                   SourceDataRows() As String,
                                                   newDataset As DataSet) _
                                                   As DataSet

        ' Placeholder for incorporating HDS import processing into the data map.

        Return newDataset

    End Function

    ''' <summary>
    ''' Fills an XSD-based source DataSet from delimited text lines. A line's table defaults to the
    ''' last table. With several tables, the first piece whose text equals a definition's row
    ''' identifier at the same zero-based position chooses that definition's table. Pieces are then
    ''' stored by zero-based position into the matching columns of the last row of that table. Rows
    ''' are started by key fields, or once per input line when "Table.@LineNo" is a key.
    ''' </summary>
    Public Function PopulateSourceDataset_FromTXT(typDataMapDef As clsDataMapDefinition,
                                                  SourceDataRows() As String,
                                                  newDataset As DataSet,
                                                  saSegmentDelimitors() As String) _
                                                  As DataSet

        Try

            Dim lstMapFields As New List(Of clsDataMapField)

            lstMapFields = typDataMapDef.SourceFileFieldList

            Dim nSegmentNumber As Integer = 0

            Dim sShortFieldName As String
            Dim sTable As String
            Dim sRowIdentifier As String = ""
            Dim sTableAndLineNo As String

            Dim iRowPos As Integer
            Dim mapSourceFieldOut As clsDataMapField

            Dim bNewRow As Boolean = False
            Dim iRowNo As Integer = 0
            Dim iLastFullFieldRowNo As Integer = 0

            Dim sTodayDateString As String = Today

            If IsNothing(SourceDataRows) Then
                Return newDataset
            ElseIf SourceDataRows.Length = 0 Then
                Return newDataset
            End If

            ' Decide what fields will cause another row to be added.
            Dim lstKeyFieldNames As New List(Of String)
            Dim saKeyFieldNames() As String = typDataMapDef.SourceFileSchemaKeyFieldNames.ToUpper.Split(",")

            For Each sKeyFieldName As String In saKeyFieldNames
                If Not lstKeyFieldNames.Contains(sKeyFieldName.ToUpper.Trim) Then
                    lstKeyFieldNames.Add(sKeyFieldName.ToUpper.Trim)
                End If
            Next

            iRowNo = 0
            ' Zero-length lines are filtered here and whitespace-only lines just below; neither
            ' counts toward iRowNo.
            For Each sInputDataLine As String In SourceDataRows.Where(Function(f) (f.Length > 0))             ' for each line - cannot be any row headings

                If Not sInputDataLine.Trim = "" Then

                    ' When the first row holds headings, the first non-blank line is skipped and
                    ' iRowNo becomes 1, so data lines are numbered from 2.
                    If typDataMapDef.bFirstRowHasColumnHeadings And iRowNo = 0 Then
                        iRowNo = 1
                        Continue For
                    Else
                        iRowNo += 1
                    End If

                    ' Separators that TXTtoDataset replaced with DELIMITER_STRING do not split the
                    ' line here.
                    Dim saData As String() = sInputDataLine.Split(saSegmentDelimitors,
                                                 StringSplitOptions.None)

                    ' The default table is the last one in the collection, so a single-table
                    ' DataSet always uses it. The DataSet must have at least one table, or this
                    ' lookup throws.
                    sRowIdentifier = newDataset.Tables(newDataset.Tables.Count - 1).TableName

                    ' search for the sRowIdentifier that matches the current table


                    If newDataset.Tables.Count > 1 Then

                        nSegmentNumber = -1

                        For Each sField As String In saData

                            nSegmentNumber = nSegmentNumber + 1

                            If sField.Trim <> "" Then

                                Try


                                    ' The comparison is exact: case, spaces and position must all
                                    ' match the fixed value taken from the XSD. For example, a "D"
                                    ' in column 0 selects a Detail table whose first column is
                                    ' fixed to D.
                                    mapSourceFieldOut = lstMapFields.FirstOrDefault(Function(SCH) (SCH.SourceRowIdentifier = sField) And (SCH.SourceSegmentNumber = nSegmentNumber))

                                    If mapSourceFieldOut Is Nothing Then
                                        Continue For
                                    End If

                                    sTable = mapSourceFieldOut.SourceTable

                                Catch ex As Exception

                                    Continue For
                                End Try

                                ' sTable > "" is a string comparison that is true for any
                                ' non-empty name; the first hit ends the search.
                                If sTable > "" Then

                                    sRowIdentifier = sTable.Trim
                                    Exit For

                                End If

                            End If

                        Next


                    End If

                    ' Positions restart at 0 to match the zero-based segment numbers from
                    ' CreateFieldList_FromDataset.
                    nSegmentNumber = -1
                    For Each sField As String In saData

                        nSegmentNumber += 1
                        Dim sSearchKey As String

                        mapSourceFieldOut = Nothing

                        Try

                            ' Only the chosen table's definition at this position is used; pieces
                            ' beyond the last defined column find nothing and are skipped.
                            mapSourceFieldOut = lstMapFields.FirstOrDefault(Function(SCH) (SCH.SourceTable = sRowIdentifier) And (SCH.SourceTable = sRowIdentifier) And (SCH.SourceSegmentNumber = nSegmentNumber))

                            ' If the Schema fieldname is "TextFieldLine" then add a line number
                            ' As the key field has to be "Table.Field" only handle the case where the Line No.
                            ' is to be the final key.

                        Catch ex As Exception
                            Continue For
                        End Try

                        If Not IsDBNull(mapSourceFieldOut) Then


                            If Not mapSourceFieldOut Is Nothing Then

                                ' SourceFieldName is used as the column name, which for lists
                                ' built from a DataSet is the bare column name.
                                sShortFieldName = mapSourceFieldOut.SourceFieldName
                                sRowIdentifier = mapSourceFieldOut.SourceTable
                                sSearchKey = sRowIdentifier & "." & sShortFieldName

                                If sRowIdentifier.Trim = "" Then
                                    Throw New Exception(" Table name is missing for field name " & sSearchKey)
                                End If

                                bNewRow = False

                                ' A "Table.@LineNo" key starts one row per input line.
                                ' iLastFullFieldRowNo records the line that last started a row, so
                                ' only the first mapped piece of each line triggers it. A plain
                                ' "Table.Field" key starts a row every time that piece is seen.
                                sTableAndLineNo = sRowIdentifier & "." & "@LineNo"
                                'Test for the field name being in the list of key field names,
                                'covering the two cases sTableAndLineNo or sSearchKey
                                If lstKeyFieldNames.Contains(sTableAndLineNo.ToUpper.Trim) Then
                                    'If the LineNumber is to be part of the key but the LineNumber on the incoming file
                                    'is actually blank then we must detect change in the actual field
                                    'After creating the dataSetRelations we will have:
                                    '- a LineNumber defined
                                    '- a lineID.  Whether we use the iRowNo or the lineID as a proxy for the LineNumber
                                    'is a matter of indifference.
                                    If Not iLastFullFieldRowNo = iRowNo Then
                                        bNewRow = True
                                    End If
                                    'add another row
                                ElseIf lstKeyFieldNames.Contains(sSearchKey.ToUpper.Trim) Then
                                    bNewRow = True
                                End If

                                If bNewRow Then
                                    CreateDataSetRelations_AddNextRow(newDataset,
                                                                       sRowIdentifier)
                                    iLastFullFieldRowNo = iRowNo
                                End If

                                Try

                                    ' Writes go to the last row. If no key has created one yet,
                                    ' Rows(-1) throws and is reported as Row Missing.
                                    iRowPos = newDataset.Tables(sRowIdentifier).Rows.Count - 1

                                    ' Date columns accept only text that IsDate recognises,
                                    ' converted with CDate under the current culture; other text
                                    ' leaves the column unchanged.
                                    If newDataset.Tables(sRowIdentifier).Columns(sShortFieldName).DataType.Name = "DateTime" Then

                                        If Not sField = "" AndAlso IsDate(sField) Then
                                            newDataset.Tables(sRowIdentifier).Rows(iRowPos).Item(sShortFieldName) = CDate(sField)
                                        End If

                                    Else
                                        ' Other columns store the raw text, with DELIMITER_STRING
                                        ' turned back into the first separator.
                                        newDataset.Tables(sRowIdentifier).Rows(iRowPos).Item(sShortFieldName) = sField.Replace(cls_DataMap.DELIMITER_STRING, saSegmentDelimitors(0))

                                    End If

                                Catch ex As Exception
                                    Throw New Exception(" Row Missing - field names should contain " & sSearchKey & " " & ex.Message)
                                End Try

                            End If


                        End If
                    Next

                End If

            Next

        Catch ex As Exception

            Throw New Exception("DataMap.PopulateSourceDataSet_FromTXT " & ex.Message)
        End Try
        Return newDataset

    End Function

    ''' <summary>
    ''' Chains the tables in collection order, so each table after the first becomes a nested child
    ''' of the one before it. Each parent gets a hidden auto-increment column named Parent_Id, made
    ''' the primary key if missing. The child gets a hidden column of the same name, and a relation
    ''' named Parent_Child links them. With Header and Line, Header gets Header_Id as key, Line gets
    ''' Header_Id, and the relation is Header_Line. Returns True if any relation was added, or False
    ''' on an exception, keeping relations already added.
    ''' </summary>
    Private Function CreateDataSetRelations(ByRef newDataSet As DataSet) As Boolean

        Dim bRelationsChanged As Object = False

        Try
            Dim sParentIDcolumn As String = ""

            If newDataSet.Tables.Count > 1 Then
                ' Create relations
                Dim iTableNo As Integer = -1
                Dim sLastTable As String = ""
                Dim aPrimaryKeys(1) As DataColumn

                For Each tblTable As DataTable In newDataSet.Tables

                    iTableNo += 1

                    If iTableNo > 0 Then

                        sLastTable = newDataSet.Tables(iTableNo - 1).TableName
                        sParentIDcolumn = sLastTable & "_Id"

                        If Not newDataSet.Tables(sLastTable).Columns.Contains(sParentIDcolumn) Then
                            Dim dcNewParentIDcolumn As New DataColumn

                            dcNewParentIDcolumn.ColumnName = sParentIDcolumn
                            ' The child column is auto-increment too, but
                            ' CreateDataSetRelations_AddNextRow assigns explicit values to these
                            ' columns, replacing the generated ones.
                            dcNewParentIDcolumn.AutoIncrement = True
                            dcNewParentIDcolumn.AutoIncrementSeed = 1
                            dcNewParentIDcolumn.ColumnMapping = MappingType.Hidden

                            newDataSet.Tables(sLastTable).Columns.Add(dcNewParentIDcolumn)

                            aPrimaryKeys(0) = newDataSet.Tables(sLastTable).Columns(sParentIDcolumn)
                            newDataSet.Tables(sLastTable).PrimaryKey = aPrimaryKeys

                        End If

                        Dim dcNewColumn As New DataColumn
                        dcNewColumn.ColumnName = sParentIDcolumn
                        dcNewColumn.AutoIncrement = True
                        dcNewColumn.AutoIncrementSeed = 1
                        dcNewColumn.ColumnMapping = MappingType.Hidden

                        ' If the child already has a column with this name, Add throws and the
                        ' method returns False with earlier relations still in place.
                        newDataSet.Tables(iTableNo).Columns.Add(dcNewColumn)

                        Dim dataRelation As New DataRelation(sLastTable & "_" _
                                                             & tblTable.TableName,
                                                             newDataSet.Tables(sLastTable).Columns(sParentIDcolumn),
                                                             newDataSet.Tables(iTableNo).Columns(sParentIDcolumn))

                        ' Nested relations make WriteXml write child rows inside their parent
                        ' rows; the text and CSV writers follow the same relations through
                        ' GetChildRows.
                        dataRelation.Nested = True
                        newDataSet.Relations.Add(dataRelation)

                        bRelationsChanged = True

                    End If

                Next

            End If

        Catch ex As Exception

            Return False
        End Try

        Return bRelationsChanged
    End Function

    ''' <summary>
    ''' Appends one row to myTableName and sets its linking columns by position. Its own Table_Id
    ''' becomes the row count before the add, and each parent's Parent_Id becomes that parent's row
    ''' count minus one, the index of its last row. The first Header row gets Header_Id 0, and every
    ''' Line row added before the next Header row also gets Header_Id 0. Returns False instead of
    ''' throwing on any error; the callers shown ignore the result.
    ''' </summary>
    Private Function CreateDataSetRelations_AddNextRow(ByRef newDataSet As DataSet,
                                                      myTableName As String) _
                                                      As Boolean

        Dim bRelationsChanged As Object = False

        Dim sParentIDcolumn As String = ""
        Dim newRow As DataRow
        Dim iParentRowID As Integer

        Try
            '  myTableName : a child table and its parents

            newRow = newDataSet.Tables(myTableName).NewRow
            iParentRowID = newDataSet.Tables(myTableName).Rows.Count
            sParentIDcolumn = myTableName & "_Id"

            If newDataSet.Tables(myTableName).Columns.Contains(sParentIDcolumn) Then
                newRow.Item(sParentIDcolumn) = iParentRowID
            End If

            ' Only direct parent relations are filled; a grandparent is reached only through the
            ' parent row.
            For Each rel As DataRelation In newDataSet.Tables(myTableName).ParentRelations

                sParentIDcolumn = rel.ParentTable.TableName & "_Id"

                If newDataSet.Tables(myTableName).Columns.Contains(sParentIDcolumn) Then
                    ' The parent link is the index of the parent's last row, so input must add a
                    ' parent row before its children.
                    newRow.Item(sParentIDcolumn) = newDataSet.Tables(rel.ParentTable.TableName).Rows.Count - 1
                End If

            Next
            newDataSet.Tables(myTableName).Rows.Add(newRow)

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Builds output text, one DataSet row per message. For each row of the first table it takes
    ''' that table's "-#Table" section of DestFileSchema, filled from the row. It then appends the
    ''' sections of its child rows and their child rows (two levels down), then the "Table.Summary"
    ''' section filled from the top row. Message-wide tokens are filled last. Each message row is
    ''' followed by a "#EndOfFile" row that WriteDatasetAsEDIFACT uses to start a new file.
    ''' </summary>
    Public Function CreateTextDataset_FromDestinationFileLayoutText(typDataMapDef As clsDataMapDefinition,
                                                               SegmentDelimitors() As String,
                                                               dtsDataSet As DataSet,
                                                               ByRef typConnection As clsConnectionVars) _
                                                               As DataSet

        Dim newDataSet As New DataSet("TextDataSet")
        newDataSet.Tables.Add("TextTable")
        newDataSet.Tables(0).Columns.Add("TextColumn")

        Dim sEndOfRecord As String = "#EndOfFile"

        Dim lstMapFields As New List(Of clsDataMapField)
        Dim sTextSchemaSection As String = ""
        Dim sSourceTableRowIdentifier As String = ""
        Dim nCounter As Integer = 0

        Try

            newDataSet.DataSetName = "TextDataSet"

            lstMapFields = CreateFieldList_FromSchemaText(typDataMapDef.DestFileSchema, SegmentDelimitors, False, typDataMapDef.DataMapInstructionText)

            sSourceTableRowIdentifier = ""

            ' Only the first table's rows start messages; deeper tables are reached through
            ' relations.
            For Each sourceRow As DataRow In dtsDataSet.Tables(0).Rows

                ' For each line of the destination dataset we build up a text row
                Dim sTFS As String = ""

                sSourceTableRowIdentifier = sourceRow.Table.TableName

                sTextSchemaSection = GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition(sourceRow.Table.TableName, typDataMapDef.DestFileSchema)
                sTextSchemaSection = ReplaceTextSchemaWithFieldValues(sourceRow, sTextSchemaSection)
                sTFS &= sTextSchemaSection

                ' Child tables are taken relation by relation, so all rows of one child table are
                ' written before those of the next.
                For Each cRel As DataRelation In sourceRow.Table.ChildRelations

                    For Each cRow As DataRow In sourceRow.GetChildRows(cRel)

                        sTextSchemaSection = GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition(cRow.Table.TableName, typDataMapDef.DestFileSchema)

                        If Not sTextSchemaSection.Trim = "" Then

                            sTFS = sTFS & ReplaceTextSchemaWithFieldValues(cRow, sTextSchemaSection)

                        End If


                        For Each ccRel As DataRelation In cRow.Table.ChildRelations

                            For Each ccRow As DataRow In cRow.GetChildRows(ccRel)

                                ' NB GetTextSchemaSection once only returns the first instance

                                sTextSchemaSection = GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition(ccRow.Table.TableName, typDataMapDef.DestFileSchema)


                                If Not sTextSchemaSection.Trim = "" Then

                                    sTFS = sTFS & ReplaceTextSchemaWithFieldValues(ccRow, sTextSchemaSection)

                                End If

                            Next
                        Next
                    Next
                Next

                ' The summary section comes after all child sections and is filled from the
                ' top-level row's own columns.
                sTextSchemaSection = GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition(sourceRow.Table.TableName & ".Summary", typDataMapDef.DestFileSchema)
                If Not sTextSchemaSection.Trim = "" Then
                    sTFS = sTFS & ReplaceTextSchemaWithFieldValues(sourceRow, sTextSchemaSection)
                End If

                ' The counter is incremented in the database once per message, even when the text
                ' has no [@MessageNumber] token.
                nCounter = fncGetAndIncrementCounter("EDI_MESSAGE_NUMBER", typConnection) ' using an SQL function for now
                sTFS = sTFS.Replace("[@MessageNumber]", nCounter)
                ' Counts occurrences of "LIN+" by splitting on it: text containing it three times
                ' splits into four pieces, giving 3.
                Dim iLCount As Integer = sTFS.Split({"LIN+"}, StringSplitOptions.None).Length - 1
                sTFS = sTFS.Replace("[@LINCount]", iLCount)
                ' Date and time come from the local clock at the moment each message is built.
                sTFS = sTFS.Replace("[@Date]", Format(Date.Today, "yyyyMMdd"))
                sTFS = sTFS.Replace("[@Time]", Format(Date.Now, "HHmm"))

                ' The message's surrounding whitespace and line breaks are trimmed before storing.
                newDataSet.Tables(0).Rows.Add(sTFS.Trim)
                newDataSet.Tables(0).Rows.Add(sEndOfRecord)

            Next

            Return newDataSet

        Catch ex As Exception

            Throw New Exception("DataMap.CreateDataSet_FromSchemaText " & ex.Message)
        End Try

        Return newDataSet

    End Function

    ''' <summary>
    ''' Returns the lines of the first section whose heading contains "-#" followed by sTableName,
    ''' up to the next heading. A heading is a line starting with "-#", "--#", "---#" or "----#";
    ''' other lines starting with "-" inside a section are comments and dropped. Because the heading
    ''' test uses Contains, a lookup for Header also matches a "-#Header.Summary" heading if that
    ''' comes first, so a table's main section must precede its summary. Each kept line ends with
    ''' vbCrLf. Returns "" when nothing matches or on error.
    ''' </summary>
    Public Shared Function GetTextSchemaSection_FromMappingOutputTextOrEDIFACTDefinition(sTableName As String,
                                                                          sSchema As String) As String
        Try
            Dim sResult As String = ""

            Dim bIsSchemaSectionName As Boolean
            Dim bTargetLinesFound As Boolean = False

            Dim sSchemaSectionName As String = "-#"
            Dim sSchemaSectionNameTest As String = sSchemaSectionName & sTableName

            For Each sInputLine As String In sSchema.Split(vbCrLf)
                sInputLine = sInputLine.Trim

                If Not sInputLine = "" Then

                    bIsSchemaSectionName = False

                    If sInputLine.StartsWith(sSchemaSectionName) Or
                        sInputLine.StartsWith("-" & sSchemaSectionName) Or
                        sInputLine.StartsWith("--" & sSchemaSectionName) Or
                        sInputLine.StartsWith("---" & sSchemaSectionName) Then
                        bIsSchemaSectionName = True
                    End If

                    If bIsSchemaSectionName Then

                        ' Reaching any heading after the target section ends the result.
                        If bTargetLinesFound Then

                            Return sResult

                        Else

                            If sInputLine.Contains(sSchemaSectionNameTest) Then
                                bTargetLinesFound = True
                            End If

                        End If
                    Else
                        If bTargetLinesFound Then
                            If Not sInputLine.StartsWith("-") Then
                                sResult &= sInputLine & vbCrLf
                            End If
                        End If
                    End If

                End If

            Next

            Return sResult

        Catch ex As Exception

            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Increments NumField1 of the SYSTEM_COUNTERS Param row with this code, then reads it back and
    ''' returns the new value. If no such row exists, the update changes nothing and the read is
    ''' empty, so 0 is returned. CInt fails for values beyond the Integer range, which surfaces as a
    ''' CreateAndIncrementCounter error.
    ''' </summary>
    Public Function fncGetAndIncrementCounter(sCounterCode As String,
                                              ByRef typConnection As clsConnectionVars) _
                                                  As Integer

        Dim sSQL As String = ""
        Dim tblData As DataSet
        Dim lNextCount As Long = 0

        Try

            sSQL = " UPDATE Param set  NumField1 = Numfield1 + 1 "
            ' In both statements, the counter code is passed through Str2SQL before concatenation.
            sSQL = sSQL & " where Param.Param = 'SYSTEM_COUNTERS' AND Code = " & typConnection.dbcConnector.Str2SQL(sCounterCode)

            typConnection.dbcConnector.ExecSQL(sSQL)

            sSQL = "Select NumField1  from Param  "
            sSQL = sSQL & " where Param.Param = 'SYSTEM_COUNTERS' AND Code = " & typConnection.dbcConnector.Str2SQL(sCounterCode)

            tblData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty returns a three-state value; only a definite non-empty result is
            ' read.
            If typConnection.dbcConnector.DatasetIsEmpty(tblData) = TrueFalseErrorType.False Then

                lNextCount = CLng(tblData.Tables(0).Rows(0)("NumField1"))

            End If

            Return CInt(lNextCount)

        Catch ex As Exception

            Throw New Exception("CreateAndIncrementCounter " & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Replaces each "[Table.Column]" placeholder of the row's own table with the column's value.
    ''' Placeholders of other tables, and any with a format suffix such as "[Table.Column,fmt]", are
    ''' left as they are. CStr is evaluated for every column whether or not its placeholder occurs,
    ''' and CStr of DBNull throws, so every column of the row needs a value.
    ''' </summary>
    Public Function ReplaceTextSchemaWithFieldValues(tblRow As DataRow,
                                                     sTextSchemaSection As String) _
                                                     As String

        Dim sTableAndColumn As String = ""

        For Each col As DataColumn In tblRow.Table.Columns

            sTableAndColumn = "[" & tblRow.Table.TableName & "." & col.ColumnName & "]"
            sTextSchemaSection = sTextSchemaSection.Replace(sTableAndColumn,
                                      CStr(tblRow(col.ColumnName)))

        Next

        Return sTextSchemaSection

    End Function

    ''' <summary>
    ''' Normalises a destination row against the shared parent-field list. A new row whose own
    ''' Table_Id text sorts at or below "0" gets the table's row count plus one. Each column is then
    ''' offered to GetOrSetDestinationFieldParentValue. The first non-empty value seen for a parent
    ''' field is stored there and copied back into this and later rows, so parent-level fields stay
    ''' constant across the rows of a run.
    ''' </summary>
    Public Sub GetAndSetDestinationRowParentValues(ByRef myDataRow As DataRow,
                                                   ByRef typDataMapDef As clsDataMapDefinition,
                                                   bAddingARow As Boolean)

        Dim sTableAndFieldName As String = ""
        Dim sShortFieldName As String
        Dim sCurrentFieldValue As String
        Dim sParentFieldValue As String
        Dim sTableName As String

        Try
            sShortFieldName = ""
            sCurrentFieldValue = ""
            sParentFieldValue = ""
            sTableName = myDataRow.Table.TableName

            For Each col As DataColumn In myDataRow.Table.Columns


                sShortFieldName = col.ColumnName
                sTableAndFieldName = sTableName & _Sep & sShortFieldName

                ' The _Id test compares strings, so "", "0" and negative numbers qualify while
                ' "10" does not.
                sCurrentFieldValue = myDataRow(sShortFieldName).ToString

                ' this is data to be checked on output in schema order
                ' take the first value only (one entry per row)
                ' for fields more than one level of relationships away from their parent (E.g. grandparents)
                ' use the Parent table with the highest row number as the data may be out of order i.e.
                ' The destination file data has to be input sorted to appear in the correct final sequence

                If sShortFieldName = sTableName & "_Id" And bAddingARow AndAlso sCurrentFieldValue <= "0" Then

                    myDataRow(sShortFieldName) = myDataRow.Table.Rows.Count + 1

                End If

                ' Read again because the _Id step may have just changed it.
                sCurrentFieldValue = myDataRow(sShortFieldName).ToString
                sParentFieldValue = GetOrSetDestinationFieldParentValue(sTableAndFieldName, sCurrentFieldValue,
                                                                        typDataMapDef, False, True)

                If Not sParentFieldValue = "" Then

                    ' update the row value
                    myDataRow(sShortFieldName) = sParentFieldValue

                End If

            Next

        Catch ex As Exception

            Throw New Exception("GetandSetRow ParentValues for " & sTableAndFieldName & ". " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Looks up entries in DataMapParentFieldList whose last name part equals the short name of
    ''' sFieldName. For each entry that qualifies, it either records SetValue or returns the stored
    ''' value. With bCheckSourceName, the source name of the first instruction mapped to sFieldName
    ''' is also used for matching. When several entries qualify, the last one decides the result.
    ''' Exceptions are swallowed and the value found so far is returned.
    ''' </summary>
    Public Function GetOrSetDestinationFieldParentValue(sFieldName As String,
                                                       SetValue As String,
                                                       ByRef typDataMapDef As clsDataMapDefinition,
                                                       bGetOnly As Boolean,
                                                       bCheckSourceName As Boolean) _
                                                       As String
        Dim sDestinationFieldValue As String = ""
        Dim sSourceFieldName As String

        Try

            ' find the destination fieldvalue corresponding to the first incoming field mapped to table.field
            Dim sShortFieldName As String = LastSplitOf(sFieldName, cls_DataMap._Sep)
            sSourceFieldName = ""

            If bCheckSourceName Then

                Dim mapSourceField As clsDataMapField

                Try
                    ' Only the first instruction with this destination name is used.
                    mapSourceField = typDataMapDef.DataMapInstructionList.FirstOrDefault(Function(SCH) SCH.DestinationFieldName = sFieldName)
                    If Not mapSourceField Is Nothing Then
                        sSourceFieldName = mapSourceField.SourceFieldName.Trim
                    End If
                Catch ex As Exception
                    mapSourceField = Nothing
                    sSourceFieldName = ""
                End Try

            End If

            ' Example: entry Header.OrderNo holds "". A call with "A123" stores and returns
            ' "A123"; a later call with "B456" returns "A123", which
            ' GetAndSetDestinationRowParentValues writes back into the row. Stored values persist
            ' on the definition object between calls.
            For Each mapFld As clsDataMapField In typDataMapDef.DataMapParentFieldList
                If LastSplitOf(mapFld.DestinationFieldName, cls_DataMap._Sep) = sShortFieldName Then

                    ' AndAlso binds tighter than OrElse, so this reads: name ends in _Id, or full
                    ' names are equal, or (source names match and SetValue is blank). The blank
                    ' test applies only to the source-name clause.
                    If sShortFieldName.EndsWith("_Id") OrElse sFieldName = mapFld.DestinationFieldName OrElse
                          (bCheckSourceName And sSourceFieldName = mapFld.SourceFieldName) AndAlso
                         SetValue.Trim <= "" Then

                        ' A stored "" or "0" counts as unset, and an unset entry takes a SetValue
                        ' that is neither "" nor "0". In get-only mode, or once set, the stored
                        ' value is returned.
                        If Not bGetOnly AndAlso (mapFld.DestinationFieldValue = "" Or mapFld.DestinationFieldValue = "0") Then

                            If Not (SetValue = "" Or SetValue = "0") Then

                                mapFld.DestinationFieldValue = SetValue
                                sDestinationFieldValue = SetValue
                            End If

                        Else
                            sDestinationFieldValue = mapFld.DestinationFieldValue

                        End If

                    End If

                End If
            Next

        Catch ex As Exception
        End Try

        Return sDestinationFieldValue

    End Function

    Public Function FormatDate(DataMapField As clsDataMapField,
                               lstFieldNameSegments As ArrayList,
                               SourceRow As DataRow,
                               sShortSourceFieldName As String) _
                               As String

        Try

            Dim sInputDate As String = ""
            Dim sOutputDate As String = ""
            Dim sFormat As String = "dd/MM/yyyy"
            Dim sTimeFormat As String = "yyyy/MM/dd HH:mm:ss"


            sFormat = "dd/MM/yyyy"
            sTimeFormat = "yyyy/MM/dd HH:mm:ss"

            If DataMapField.MapInstruction.Contains("yyyy/MM/dd") Then
                sFormat = "yyyy/MM/dd"
                sTimeFormat = "yyyy/MM/dd HH:mm"
                If DataMapField.MapInstruction.Contains("HH:mm:ss") Then
                    sTimeFormat = "yyyy/MM/dd HH:mm:ss"
                End If
            End If

            ' The closing bracket in the test keeps "dd/MM/yyyy)" from matching the two-digit-year
            ' pattern, because "dd/MM/yy)" does not occur inside it.
            If DataMapField.MapInstruction.Contains("dd/MM/yy)") Then
                sFormat = "dd/MM/yy"
                sTimeFormat = "dd/MM/yy HH:mm"
                If DataMapField.MapInstruction.Contains("HH:mm:ss") Then
                    sTimeFormat = "dd/MM/yy HH:mm:ss"
                End If
            End If

            If DataMapField.MapInstruction.Contains("dd/MM/yyyy)") Then
                sFormat = "dd/MM/yyyy"
                sTimeFormat = "dd/MM/yyyy HH:mm"
                If DataMapField.MapInstruction.Contains("HH:mm:ss") Then
                    sTimeFormat = "dd/MM/yyyy HH:mm:ss"
                End If
            End If

            ' Current-time results return at once, skipping DataMapDate and leaving
            ' DestinationFieldValue unchanged.
            If DataMapField.MapInstruction.Contains("@GetDate()") Then
                sInputDate = Format(Date.Now, sTimeFormat)
                Return sInputDate
            ElseIf DataMapField.MapInstruction.Contains("@GetDate(@Today") Then
                sInputDate = Format(Date.Now, sFormat)
                Return sInputDate
            End If

            ' Need to store a value for the Date/Time
            If DataMapField.MapInstruction.Contains("@FormatDate(") Then
                ' With fewer than two named fields nothing is read, so sInputDate stays empty and
                ' DataMapDate returns "".
                If lstFieldNameSegments.Count > 1 Then

                    ' When this field is the first named one, its own value is used, falling back
                    ' to the trimmed source value if no destination value is set yet. Otherwise
                    ' the date is read from the source-row column named by the last part of the
                    ' first segment, if that column exists.
                    If DataMapField.SourceFieldName = lstFieldNameSegments(0) Then
                        'If the source data is already in the correct format yyyy/MM/dd
                        ' then return with no formatting change
                        If DataMapField.DestinationFieldValue.Trim = "" Then
                            ' need to check the source parent
                            DataMapField.DestinationFieldValue = DataMapField.SourceFieldValue.Trim
                        End If
                        sInputDate = DataMapField.DestinationFieldValue
                    Else
                        If Not SourceRow Is Nothing Then

                            sShortSourceFieldName = LastSplitOf(lstFieldNameSegments(0), _Sep)

                            If SourceRow.Table.Columns.Contains(sShortSourceFieldName) Then
                                sInputDate = SourceRow(sShortSourceFieldName)
                            End If
                        End If
                    End If

                    ' When this field is the second named one, its source value becomes the
                    ' pattern. That value may be a numeric code, which DataMapDate translates.
                    If DataMapField.SourceFieldName = lstFieldNameSegments(1) Then
                        sFormat = DataMapField.SourceFieldValue.Trim
                    End If

                End If

            Else
                'Return with no formatting change
                DataMapField.DestinationFieldValue = DataMapField.SourceFieldValue.Trim
                sInputDate = DataMapField.DestinationFieldValue

            End If

            ' DataMapDate returns the input unchanged, "" or a formatted date; only a non-empty
            ' result replaces DestinationFieldValue.
            sOutputDate = DataMapDate(sInputDate, sFormat)

            If sOutputDate > "" Then

                DataMapField.DestinationFieldValue = sOutputDate
                sInputDate = DataMapField.DestinationFieldValue

            End If

            Return sInputDate

        Catch ex As Exception
            Throw New Exception("MapField_GetDestinationValue. " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Normalises a date string and formats it with sFormat. Empty input gives "", and input
    ''' shorter than six characters is returned as is. Numeric codes become patterns first, for
    ''' example 102 becomes yyyyMMdd. Six- and eight-digit numbers become year/month/day text when
    ''' the year falls between eight years ago and next year. Hyphens and dots then become "/", and
    ''' anything IsDate accepts is formatted with sFormat. Otherwise a yyyy/MM/dd layout is rebuilt
    ''' by hand, giving "" if it is still invalid.
    ''' </summary>
    Public Function DataMapDate(sDateIn As String,
                                Optional sFormat As String = "dd/MM/yyyy") As String

        Dim sDateOut As String = sDateIn

        Try

            If sDateIn.Trim = "" Then
                Return ""
            End If


            Dim sDD As String = ""
            Dim sMM As String = ""
            Dim sYYYY As String = ""
            ' Century prefix (the first two digits of the current year) used to widen six-digit
            ' years.
            Dim sYY As String = Format(Date.Today, "yyyy").Substring(0, 2)

            Dim sSep As String = "/"

            If sDateIn.Length < 6 Then
                Return sDateIn
            End If

            ' Numeric format codes become .NET date patterns here, so callers can pass either a
            ' code or a pattern.
            If sFormat = "101" Then sFormat = "yyMMdd"
            If sFormat = "102" Then sFormat = "yyyyMMdd"

            If sFormat = "201" Then sFormat = "yyMMddHHmm"
            If sFormat = "202" Then sFormat = "yyMMddHHmmss"

            If sFormat = "203" Then sFormat = "yyyyMMddHHmm"
            If sFormat = "204" Then sFormat = "yyyyMMddHHmmss"

            If sFormat = "301" Then sFormat = "yyyyMMddHHmmZZZ"

            If IsNumeric(sDateOut) Then

                ' Six digits are first read as YYMMDD; if that year falls outside the window, they
                ' are read as DDMMYY. Either way the result is yyyy/MM/dd, or yyyy/dd/MM when the
                ' first order is not a valid date. The original text is restored if neither order
                ' is valid.
                If sDateOut.Length = 6 Then

                    sYYYY = sYY & sDateOut.Substring(0, 2)
                    ' The years are four-digit strings, so string comparison orders them like
                    ' numbers.
                    If sYYYY >= Format(Date.Today.AddYears(-8), "yyyy") And sYYYY <= Format(Date.Today.AddYears(1), "yyyy") Then
                        ' No further checks are done
                        sMM = sDateOut.Substring(2, 2)
                        sDD = sDateOut.Substring(4, 2)
                        sDateOut = sYYYY & sSep & sMM & sSep & sDD
                        If Not IsDate(sDateOut) Then
                            sDateOut = sYYYY & sSep & sDD & sSep & sMM

                        End If
                    Else
                        sYYYY = sYY & sDateOut.Substring(4, 2)
                        If sYYYY >= Format(Date.Today.AddYears(-8), "yyyy") And sYYYY <= Format(Date.Today.AddYears(1), "yyyy") Then
                            ' No further checks are done
                            ' Switch Day and Month
                            sDD = sDateOut.Substring(0, 2)
                            sMM = sDateOut.Substring(2, 2)
                            sDateOut = sYYYY & sSep & sMM & sSep & sDD
                            If Not IsDate(sDateOut) Then
                                sDateOut = sYYYY & sSep & sDD & sSep & sMM

                            End If

                        End If

                    End If

                    If Not IsDate(sDateOut) Then
                        sDateOut = sDateIn

                    End If

                End If

                ' A converted six-digit value is ten characters long by now, so this branch only
                ' handles input that was eight digits. It reads yyyyMMdd inside the year window,
                ' with the same day/month swap and fallback.
                If sDateOut.Length = 8 Then

                    sYYYY = sDateOut.Substring(0, 4)

                    If sYYYY >= Format(Date.Today.AddYears(-8), "yyyy") And sYYYY <= Format(Date.Today.AddYears(1), "yyyy") Then

                        sMM = sDateOut.Substring(4, 2)
                        sDD = sDateOut.Substring(6, 2)
                        sDateOut = sYYYY & sSep & sMM & sSep & sDD
                        If Not IsDate(sDateOut) Then
                            sDateOut = sYYYY & sSep & sDD & sSep & sMM

                        End If
                        If Not IsDate(sDateOut) Then
                            sDateOut = sDateIn

                        End If
                    End If
                End If
            End If

            ' All separators become "/" so IsDate and the manual split below see one form.
            sDateOut = sDateOut.Replace("-", sSep)
            sDateOut = sDateOut.Replace(".", sSep)
            sDateOut = sDateOut.Replace("/", sSep)

            If IsDate(sDateOut) Then

                ' CDate and IsDate follow the current culture, so how ambiguous day/month text is
                ' read depends on it.
                sDateOut = Format(CDate(sDateOut), sFormat)
                Return sDateOut

            Else
                '  Format ISO date - Other formats do not matter as useful only as legacy output
                '  This turns dates from exports back into correct dates
                ' format dd/MM/yyyy or MM/dd/yyyy to ddMMyyyy
                sYYYY = sDateOut.Substring(0, 4)

                ' Manual rebuild for text that IsDate rejected: a four-digit year, "/" at position
                ' 4, then two-digit month and day at positions 5 and 8. This needs at least ten
                ' characters, or Substring throws.
                If IsNumeric(sYYYY) And sDateOut.Substring(4, 1) = sSep Then

                    sMM = sDateOut.Substring(5, 2)
                    sDD = sDateOut.Substring(8, 2)

                End If

                ' Only dd/MM/yyyy patterns get day-first output; every other pattern gets
                ' yyyy/MM/dd. If any part is non-numeric, the input is returned unchanged.
                If IsNumeric(sYYYY) And IsNumeric(sMM) And IsNumeric(sDD) Then

                    If sFormat.ToLower.Contains("dd/mm/yyyy") Then
                        sDateOut = sDD & sSep & sMM & sSep & sYYYY
                    Else
                        sDateOut = sYYYY & sSep & sMM & sSep & sDD
                    End If

                    If IsDate(sDateOut) Then
                        Return sDateOut
                    Else
                        Return ""
                    End If

                End If

            End If

        Catch ex As Exception
            Throw New Exception("MapField.DataMapDate " & ex.Message)

        End Try

        Return sDateIn

    End Function

    ''' <summary>
    ''' Loads the map definition with this Code from Param in one query and derives everything
    ''' mapping needs. The map row (Param 'ICSDataMap_Select') links through NumField1 to the source
    ''' type, NumField2 to the output schema row and its type, and NumField3 to the input schema
    ''' row. That input schema row's NumField2 carries the heading flag. For SQL sources the schema
    ''' text is split into query, UPDATE, WHERE and ORDER BY parts. The instruction list, field-name
    ''' lists and parent-field list are built last, in that order.
    ''' </summary>
    Public Function GetDataMapDefinition(sCode As String,
                                         ByRef typConnection As clsConnectionVars,
                                         Optional sSQLWhereClause As String = "") _
                                     As clsDataMapDefinition

        Dim typDataMapDef As New clsDataMapDefinition
        typDataMapDef.DataMapCode = sCode

        Try

            Dim sSQL As String = ""

            Dim tblData As DataSet

            sSQL = "SELECT PRM.*, TYP.Code AS FileType "
            sSQL &= ", SchemaOut.Code as SchemaOutCode, SchemaOut.TextField1 as SchemaOutKey, SchemaOut.TextField2 as SchemaOut, SchemaOut.TextField4 as SchemaOutFieldNames "
            sSQL &= ", SchemaOut.TextField3 AS SchemaOutSep "
            sSQL &= ", TYPOUT.Code AS DestFileType "
            sSQL &= ", isnull(SchemaIn.Code, '') as SchemaInCode, isnull(SchemaIn.TextField1, '') as SchemaInKey "
            sSQL &= ", isnull(SchemaIn.TextField2, '') as SchemaIn"
            sSQL &= ", isnull(SchemaIn.TextField4, '') as SchemaInFieldNames  "
            sSQL &= ", isnull(SchemaIn.TextField3, '') as SchemaInFieldSeparator "
            sSQL &= ", isnull(SchemaIn.TextField6, '') as SchemaInPreProcessing "
            sSQL &= ", isnull(SchInHeadings.NumField1, 0) as SchemaInHasColumnHeadings "

            sSQL &= " FROM PARAM PRM "
            sSQL &= " LEFT JOIN PARAM as TYP ON TYP.ID = PRM.NumField1"
            '       PRM.NumField2 is the ID of the Output (eg SQL) schema

            '       This schema has a corresponding PARAM row, which itself is linked to
            '       another PARAM row for the Schema Format
            sSQL &= " LEFT JOIN PARAM as SchemaOut ON SchemaOut.ID = PRM.NumField2 "
            sSQL &= " LEFT JOIN PARAM as TYPOUT ON TYPOUT.ID = SchemaOut.NumField1"

            'ADD SourceFileSchema JOIN
            sSQL &= " LEFT JOIN PARAM as SchemaIn ON SchemaIn.ID = PRM.NumField3 "
            '       The source Datafile Schema has a key field names column which allows mapping to know where a new row is to be passed
            '       for example, in a return file the first file field designates whether the process is a modification or addition ("M" or "A").
            '       Multiple data fields can be keys
            '       It also has two extra columns TextField6 (preprocessing information) and Num1 (has column headers 0|1)

            ' NumField 2 of the Schema In tells whether the file has column headers.
            sSQL &= " LEFT JOIN PARAM as SchInHeadings ON SchInHeadings.ID = SchemaIn.NumField2 "


            sSQL &= " where PRM.Param = 'ICSDataMap_Select' AND PRM.Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            tblData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' When no row is found, the definition keeps only its code and defaults, and the
            ' building steps below still run on them.
            If typConnection.dbcConnector.DatasetIsEmpty(tblData) = TrueFalseErrorType.False Then

                ' Columns read without isnull in the query, such as FileType, TextField1,
                ' TextField2 and SchemaOut, must not be NULL, since assigning DBNull to a String
                ' throws.
                typDataMapDef.SourceFileType = tblData.Tables(0).Rows(0)("FileType")

                typDataMapDef.DataMapInstructionText = tblData.Tables(0).Rows(0)("TextField2")
                ' Keyword casing is normalised before anything parses the instructions.
                typDataMapDef.DataMapInstructionText = KeyWordCheckCase(typDataMapDef.DataMapInstructionText)

                typDataMapDef.SourceFileSchemaKeyFieldNames = tblData.Tables(0).Rows(0)("TextField1")
                ' A key-field list on the input schema row, when present, overrides the map row's
                ' own list.
                If Not tblData.Tables(0).Rows(0)("SchemaInKey") = "" Then
                    typDataMapDef.SourceFileSchemaKeyFieldNames = tblData.Tables(0).Rows(0)("SchemaInKey")
                End If

                typDataMapDef.SourceFileSchemaCode = tblData.Tables(0).Rows(0)("SchemaInCode")
                typDataMapDef.SourceFileSchema = tblData.Tables(0).Rows(0)("SchemaIn")
                typDataMapDef.SourceFilePreProcessing = tblData.Tables(0).Rows(0)("SchemaInPreProcessing")

                typDataMapDef.SourceFileFieldNames = tblData.Tables(0).Rows(0)("SchemaInFieldNames")
                typDataMapDef.SourceFileFieldSeparator = tblData.Tables(0).Rows(0)("SchemaInFieldSeparator")

                typDataMapDef.bFirstRowHasColumnHeadings = False
                ' The map row's FlagField1 drives bFirstRowHasColumnHeadings, read by the
                ' delimited-text loader. The schema row's flag drives SourceFileHasColumnHeadings,
                ' read by the CSV loader.
                If Val(tblData.Tables(0).Rows(0)("FlagField1")) = 1 Then
                    typDataMapDef.bFirstRowHasColumnHeadings = True
                End If

                ' New method uses schema files

                If Val(tblData.Tables(0).Rows(0)("SchemaInHasColumnHeadings")) = 1 Then
                    typDataMapDef.SourceFileHasColumnHeadings = True
                End If

                typDataMapDef.DestFileType = tblData.Tables(0).Rows(0)("DestFileType")
                typDataMapDef.DestFileSchemaCode = tblData.Tables(0).Rows(0)("SchemaOutCode")
                typDataMapDef.DestFileSchema = tblData.Tables(0).Rows(0)("SchemaOut")
                typDataMapDef.DestFileSchemaKeyFieldNames = tblData.Tables(0).Rows(0)("SchemaOutKey")
                typDataMapDef.DestFileFieldNames = tblData.Tables(0).Rows(0)("SchemaOutFieldNames")
                typDataMapDef.DestFileSeparator = tblData.Tables(0).Rows(0)("SchemaOutSep").ToString

            End If

            ' Cleared for every map and rebuilt only for SQL sources.
            typDataMapDef.SourceFileSQL = ""
            typDataMapDef.SourceFileSQLUpdate = ""

            Dim sSQLOrder As String = ""

            If typDataMapDef.SourceFileType = "SQL" Then
                sSQL = ""
                ' SQL schema text is processed line by line. Blank and dash-prefixed lines are
                ' skipped, and an UPDATE line is kept aside (the last one wins). Everything from
                ' the first ORDER BY line on goes into the ordering tail.
                Dim saSQL() As String = typDataMapDef.SourceFileSchema.Split(vbCrLf)
                For Each sSQLLine As String In saSQL

                    sSQLLine = sSQLLine.Trim

                    If Not sSQLLine = "" AndAlso Not sSQLLine.StartsWith("-") Then

                        If sSQLLine.ToUpper.Trim.StartsWith("UPDATE ") Then

                            typDataMapDef.SourceFileSQLUpdate = sSQLLine.Trim

                        ElseIf sSQLLine.ToUpper.Trim.StartsWith("WHERE ") Then

                            ' The schema's WHERE line leads and a caller clause is attached with
                            ' AND. With schema line WHERE Processed IS NULL and caller WHERE Batch
                            ' = 5, the result is WHERE Processed IS NULL AND Batch = 5. Without a
                            ' WHERE line in the schema, the caller clause is appended as given.
                            Dim sWhereClause As String = sSQLLine.Trim

                            If Not sSQLWhereClause.Trim = "" Then

                                If sSQLWhereClause.ToUpper.StartsWith("WHERE ") Then sSQLWhereClause = sSQLWhereClause.Replace("WHERE", "AND")
                                If Not sSQLWhereClause.ToUpper.StartsWith("AND ") Then sSQLWhereClause = "AND " & sSQLWhereClause.Trim

                            End If

                            sSQLWhereClause = sWhereClause & " " & sSQLWhereClause

                        Else

                            If sSQLLine.ToUpper.Trim.StartsWith("ORDER BY") Or sSQLOrder > "" Then
                                sSQLOrder = sSQLOrder & " " & sSQLLine.Trim

                            Else

                                sSQL &= sSQLLine & vbCrLf

                            End If

                        End If

                    End If

                Next

                If sSQLWhereClause.Trim > "" Then sSQL &= " " & sSQLWhereClause
                If sSQLOrder > "" Then sSQL = sSQL & " " & sSQLOrder

                typDataMapDef.SourceFileSQL = sSQL

            End If

            ' Built after the schemas and instruction text are set, because it creates the
            ' destination DataSet from them to resolve table names.
            typDataMapDef.DataMapInstructionList = CreateDataMapInstructionList_FromMappingInstructionText(typDataMapDef)
            '=================================================================================================================
            '    BUILD DESTINATION DATASET
            '=================================================================================================================

            '  DEFINE A NEW EMPTY DESTINATION DATASET, FOR NOW ONLY COLUMN NAMES - OR A COLLECTION OF COLUMN NAMES
            ' This becomes the destination dataset which is built up as a destination text dataset i.e. lines of text in
            ' text fields, one field per table.


            typDataMapDef.DestFileFieldList = New List(Of clsDataMapField)

            ' Field-name lines are "Table.Field" or "Field"; lines with more dots match neither
            ' case and are dropped.
            Dim saFieldnames() As String = typDataMapDef.DestFileFieldNames.Trim.Split(vbCrLf)
            For Each sFldName As String In saFieldnames

                Dim saSegment() As String = sFldName.Trim().Split(".")
                Select Case saSegment.Count
                    Case 1
                        typDataMapDef.DestFileFieldList.Add(New clsDataMapField With {.DestinationField = saSegment(0)})
                    Case 2
                        typDataMapDef.DestFileFieldList.Add(New clsDataMapField With {.DestinationTable = saSegment(0),
                                                                            .DestinationField = saSegment(1)})
                End Select

            Next

            '=================================================================================================================
            '            BUILD DESTINATION DATASET - END
            '=================================================================================================================


            typDataMapDef.SourceFileFieldList = New List(Of clsDataMapField)
            ' The same applies to source names; an empty names text still yields one entry with an
            ' empty field, from its single empty line.
            Dim SourceFileFieldNames() As String = typDataMapDef.SourceFileFieldNames.Split(vbCrLf)
            For Each sFldName As String In SourceFileFieldNames

                Dim saSegment() As String = sFldName.Trim().Split(".")

                Select Case saSegment.Count
                    Case 1
                        typDataMapDef.SourceFileFieldList.Add(New clsDataMapField With {.SourceField = saSegment(0)})
                    Case 2
                        typDataMapDef.SourceFileFieldList.Add(New clsDataMapField With {.SourceTable = saSegment(0),
                                                                            .SourceField = saSegment(1)})
                End Select

            Next

            ' Must follow the instruction list, because parent fields come from key fields that
            ' the instructions map.
            CreateParentFieldList_Definition(typDataMapDef)

        Catch ex As Exception

            Throw New Exception("DataMap.GetDataMapDefinition " & ex.Message)
        End Try

        Return typDataMapDef

    End Function

    Public Function KeyWordCheckCase(sInstruction As String) As String

        Dim sKeyword As String

        Try
            For Each sKeyword In KeyWords
                sInstruction = Replace(sInstruction, sKeyword.ToUpper, sKeyword, 1, -1, CompareMethod.Text)
            Next

        Catch ex As Exception

            Throw New Exception("DataMap.KeyWordCheckCase " & ex.Message)
        End Try

        Return sInstruction

    End Function

    ''' <summary>
    ''' Runs the UPDATE statement once per row of the first source table, after replacing "[Column]"
    ''' or "(Column)" markers with that row's value passed through Str2SQL. Markers are found by
    ''' splitting the statement at "]" and ")" and taking the text after the last "[" in each piece,
    ''' or after "(" when there is none. Only names that are columns of the first table are kept.
    ''' </summary>
    Public Function UpdateAsProcessedSQL(sSQLUpdate As String,
                                         dtsDataset As DataSet,
                                         typConnection As clsConnectionVars) As Boolean

        Try
            '   Here we want to update the records from the source data based on field names not based on
            '   what is displayed as mapped - it is possible to be reading in some fields that are not necessarily mapped.
            '  e.g. UPDATE t1 SET Processed = getdate() where t1.RefNo = [AsrMgmtRec.SchemeRef]

            '  We want to mark as processed any record within the otherwise valid locus that was in the input data
            '  Need to know which tablename.fieldname are updated at the end

            Dim sColumnName As String = ""
            Dim sColumnValue As String = ""
            Dim sTestPoint As String = ""
            Dim saTerminators() As String = New String() {"]", ")"}
            Dim alColumnNames = New ArrayList
            Dim sSQLUpdateWK As String = ""

            If sSQLUpdate.Trim = "" Then Return False

            Dim pos As Integer
            ' For UPDATE t SET Done = 1 WHERE t.Ref = [RefNo], the pieces are "UPDATE t SET Done =
            ' 1 WHERE t.Ref = [RefNo" and "", giving RefNo. A call such as getdate() leaves an
            ' empty name and is ignored.
            Dim saUpdateSQL() As String = sSQLUpdate.Split(saTerminators, StringSplitOptions.None)
            For Each sString As String In saUpdateSQL
                sString = sString.Trim
                pos = sString.LastIndexOf("[")
                If pos = -1 Then
                    pos = sString.LastIndexOf("(")
                End If
                If pos >= 0 Then

                    sString = sString.Substring(pos + 1)

                    ' list the fields that are to be updated
                    If dtsDataset.Tables(0).Columns.Contains(sString) AndAlso Not sString.Trim = "" Then

                        ' add to the list of fields found between markers
                        alColumnNames.Add(sString)

                    End If

                End If
            Next

            ' For each row, use the field names to create field values
            For Each sourceRow As DataRow In dtsDataset.Tables(0).Rows
                ' Each row starts from the original statement, so values from the previous row are
                ' not carried over.
                sSQLUpdateWK = sSQLUpdate
                For Each sColumnName In alColumnNames

                    sColumnValue = typConnection.dbcConnector.Str2SQL(sourceRow(sColumnName))

                    sTestPoint = "[" & sColumnName & "]"
                    sSQLUpdateWK = sSQLUpdateWK.Replace(sTestPoint, sColumnValue)

                    sTestPoint = "(" & sColumnName & ")"
                    sSQLUpdateWK = sSQLUpdateWK.Replace(sTestPoint, sColumnValue)

                Next

                ' A failing statement stops the loop with the connector's error. Updates for
                ' earlier rows remain applied.
                If Not typConnection.dbcConnector.ExecSQL(sSQLUpdateWK) Then
                    Throw New Exception("cls_DataMap.UpdateAsProcessedSQL " & typConnection.dbcConnector.GetErrorException.Message)
                End If

            Next

            Return True

        Catch ex As Exception

            Throw New Exception("cls_DataMap.UpdateAsProcessedSQL " & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Lists every column of every table as "Table.Column" lines. On error the handler is called
    ''' and the function returns Nothing.
    ''' </summary>
    Public Function GetSourceFileFieldNames(typDataMapDef As clsDataMapDefinition,
                                            dtsSourceDataset As DataSet,
                                            typConnection As clsConnectionVars) _
                                            As String

        Try

            Dim sFieldNames As String = ""


            For Each tblTable As DataTable In dtsSourceDataset.Tables

                For Each col As DataColumn In tblTable.Columns

                    sFieldNames = sFieldNames & tblTable.TableName & _Sep & col.ColumnName & vbCrLf

                Next

            Next

            Return sFieldNames

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                ex,
                                                MsgBoxStyle.Critical)
        End Try

    End Function

    Public Function CreateDataMapInstructionList_FromMappingInstructionText(ByRef typDataMapDef As clsDataMapDefinition) _
                                                                 As List(Of clsDataMapField)

        ' Assume mapping into an SQL table at the end..
        ' Reads the instructions from the Datamap instructions and creates a list of the mapfields
        ' If we know the DestTable and the DestField for each instruction line then we can populate the dataset from label data and automatically create
        ' the relationship object

        Dim alMapFields As New List(Of clsDataMapField)

        Try

            Dim saInstructions() As String

            Dim alValueFieldNames As ArrayList = Nothing
            Dim sValue As String = ""

            If typDataMapDef.DataMapInstructionText Is Nothing Then Return alMapFields


            saInstructions = typDataMapDef.DataMapInstructionText.Split(vbCrLf)

            Dim sDestTableName As String
            Dim sDestColumnName As String
            Dim sSourceTableName As String

            Dim iEndPos As Integer
            Dim iStartPos As Integer
            Dim iEndPos2 As Integer
            Dim bIsReplace As Boolean = False

            Dim newDataset As DataSet

            If typDataMapDef.DestFileType = "EDIFACT" Then
                Dim segDelimitors = New String() {"+", ":", "'"}
                newDataset = CreateEmptyDataset_FromFileLayoutText(typDataMapDef, segDelimitors,, False)

            Else
                newDataset = CreateEmptyDataSet_FromSchema(typDataMapDef.DestFileSchema)

            End If

            For Each sInputLine As String In saInstructions

                Dim MapField As New clsDataMapField
                bIsReplace = False

                sInputLine = sInputLine.Trim

                If Not sInputLine = "" AndAlso Not sInputLine.StartsWith("-") Then

                    ' Example: the line Hdr.Ref becomes Hdr.Ref = @GetData(Hdr.Ref).
                    If Not sInputLine.Contains("=") Then

                        sInputLine = sInputLine.Trim & " = @GetData(" & sInputLine.Trim & ")"
                    End If

                    ' Example: Hdr.Type = A becomes Hdr.Type = @GetData(A). A line ending in "="
                    ' is left unchanged, and lines that already use a keyword keep their text.
                    If Not sInputLine.Contains("@") And sInputLine.Contains("=") Then

                        iStartPos = sInputLine.IndexOf("=")

                        ' Does the value extend beyond the equals sign
                        If sInputLine.Length > iStartPos + 1 Then

                            ' If the value is just a fixed literal then replace it with the @GetData function

                            sInputLine = sInputLine.Substring(0, iStartPos + 1).Trim & " @GetData(" & sInputLine.Substring(iStartPos + 1).Trim & ")"

                        End If

                    End If

                    MapField.MapInstruction = sInputLine
                    ' Populate runs on the normalised instruction before the destination and
                    ' source names are worked out below.
                    MapField.Populate()
                    ' The first listed pattern found as a whole token on the line, or empty.
                    MapField.MapFormatCode = CheckForFormatCode_InString(MapField.MapInstruction)


                    ' Find the Destination Field Name i.e. Usually table.fieldname
                    iStartPos = sInputLine.IndexOf("=")
                    If iStartPos > 0 Then

                        MapField.DestinationFieldName = sInputLine.Substring(0, iStartPos).Trim

                        sInputLine = sInputLine.Substring(iStartPos + 1).Trim

                    End If

                    ' Table and field are the first and last dot parts of the destination name.
                    ' FindDestinationTableAndColumn may then replace both or set DestinationError.
                    sDestColumnName = LastSplitOf(MapField.DestinationFieldName, _Sep).Trim
                    sDestTableName = FirstSplitOf(MapField.DestinationFieldName, _Sep).Trim

                    MapField.DestinationTable = sDestTableName
                    MapField.DestinationField = sDestColumnName

                    ' This sub also simultaneously updates the table name
                    ' in the case where the schema has only field names and not table names

                    FindDestinationTableAndColumn(MapField, newDataset)

                    ' Look for a fixed value

                    iStartPos = sInputLine.IndexOf("=")

                    ' After the destination is removed, a further "=" cuts the text again, so only
                    ' what follows it is searched for the source.
                    If iStartPos > 0 Then

                        sInputLine = sInputLine.Substring(iStartPos + 1).Trim

                    End If

                    ' For @Value( the position of its own bracket is recorded (index plus 6), so
                    ' the bracket search below skips it and uses the next one;
                    ' @Value(@GetData(Src.Ref)) yields Src.Ref. @REPLACE( works the same way and
                    ' switches to the replace branch.
                    iStartPos = sInputLine.IndexOf("@Value(", StringComparison.CurrentCultureIgnoreCase)

                    If iStartPos >= 0 Then
                        iStartPos = iStartPos + 6

                    Else
                        iStartPos = sInputLine.IndexOf("@REPLACE(", StringComparison.CurrentCultureIgnoreCase)

                        If iStartPos >= 0 Then
                            iStartPos = iStartPos + 8
                            bIsReplace = True

                        End If
                    End If

                    ' Without those functions iStartPos is 0, so only a bracket at position 0 is
                    ' skipped; otherwise the first bracket is used.
                    If iStartPos < 0 Then
                        iStartPos = 0
                    End If

                    sValue = "" : alValueFieldNames = Nothing
                    iEndPos = sInputLine.IndexOf("(")

                    If iEndPos = iStartPos Then
                        iEndPos = sInputLine.IndexOf("(", iStartPos + 1)
                    End If

                    If iEndPos > 0 Then

                        iEndPos2 = sInputLine.IndexOf(")", iEndPos)
                        iStartPos = sInputLine.IndexOf(",", iEndPos)
                        ' A comma before the closing bracket ends the name.
                        ' @FormatDate(Src.Date,yyyyMMdd) gives Src.Date, and the rest of the line
                        ' from the comma is kept for the multi-field scan.
                        If iStartPos > 1 And iStartPos < iEndPos2 Then
                            iEndPos2 = iStartPos
                        End If
                        ' Without a closing bracket, the name runs to the end of the line.
                        If iEndPos2 < 0 Then
                            iEndPos2 = sInputLine.Length
                        End If

                        MapField.SourceFieldName = sInputLine.Substring(iEndPos + 1, iEndPos2 - (iEndPos + 1)).Trim

                        sValue = sInputLine.Substring(iEndPos2).Trim

                        ' Extra names are searched only when the rest of the line contains the
                        ' definition's current SourceTable text.
                        If sValue.Trim > "" And sValue.Contains(MapField.SourceTable) Then
                            alValueFieldNames = CheckForMultipleSourceFields_InString(sValue, MapField.SourceTable)
                        End If

                    End If

                    If Not bIsReplace Then

                        ' The source name is split at its last dot and only the table's last part
                        ' is kept. Order.Lines.Qty gives SourceTable Order.Lines, SourceFieldName
                        ' Lines.Qty and SourceField Qty.
                        iStartPos = MapField.SourceFieldName.LastIndexOf(_Sep)

                        If iStartPos > 0 Then

                            MapField.SourceTable = MapField.SourceFieldName.Substring(0, iStartPos).Trim
                            MapField.SourceFieldName = MapField.SourceFieldName.Substring(iStartPos + 1).Trim

                        End If

                        sSourceTableName = LastSplitOf(MapField.SourceTable, _Sep)

                        If sSourceTableName > "" Then
                            MapField.SourceFieldName = sSourceTableName & _Sep & MapField.SourceFieldName.Trim
                            MapField.SourceField = LastSplitOf(MapField.SourceFieldName.Trim, _Sep)
                        End If

                    Else

                        ' Replace instructions build the source name from SourceTable and
                        ' SourceField as they stand on the definition.
                        MapField.SourceFieldName = MapField.SourceTable & _Sep & MapField.SourceField.Trim

                    End If

                    ' Only lines with a destination produce definitions; the main one gets segment
                    ' 0.
                    If Not MapField.DestinationFieldName = "" Then

                        MapField.SourceSegmentNumber = 0
                        alMapFields.Add(MapField)

                        ' Add in extra multiple fields from the line
                        If Not alValueFieldNames Is Nothing Then

                            If alValueFieldNames.Count > 0 Then


                                iStartPos = 0
                                For Each sValueFieldName As String In alValueFieldNames

                                    If sValueFieldName.Trim <> "" Then

                                        Dim MapField2 As New clsDataMapField

                                        MapField2.DestinationParentRow = MapField.DestinationParentRow
                                        MapField2.DestinationFieldName = MapField.DestinationFieldName
                                        MapField2.DestinationTable = MapField.DestinationTable
                                        MapField2.DestinationField = MapField.DestinationField
                                        MapField2.MapInstruction = MapField.MapInstruction

                                        iStartPos = iStartPos + 1
                                        ' Extra fields are numbered 1, 2, and so on in the order
                                        ' found, unless named GetColumnNo_n.
                                        MapField2.SourceSegmentNumber = iStartPos

                                        MapField2.SourceSegmentNumber = CheckFor_GetColumnNo_InColumnName(sValueFieldName, iStartPos)

                                        MapField2.SourceFieldName = sValueFieldName
                                        MapField2.SourceTable = FirstSplitOf(sValueFieldName, cls_DataMap._Sep)

                                        alMapFields.Add(MapField2)

                                    End If

                                Next

                            End If

                        End If
                    End If

                End If

            Next

        Catch ex As Exception

            Throw New Exception("DataMap.CreateMapFieldList_FromMappingText " & ex.Message)
        End Try

        Return alMapFields

    End Function

    ''' <summary>
    ''' Returns n-1 for a column named GetColumnNo_n with numeric n, so GetColumnNo_3 gives 2; any
    ''' other name returns the default. The prefix test is case-sensitive.
    ''' </summary>
    Public Function CheckFor_GetColumnNo_InColumnName(sColumnName As String,
                                                      iDefaultColumnNumber As Integer) As Integer

        Dim iReturn As Integer = iDefaultColumnNumber

        Try
            Dim sFieldNumber As String = ""

            If sColumnName.StartsWith("GetColumnNo_") Then

                sFieldNumber = sColumnName.Substring(12, sColumnName.Length - 12)

                If IsNumeric(sFieldNumber) Then

                    iReturn = CInt(sFieldNumber)
                    iReturn = iReturn - 1

                End If

            End If

        Catch ex As Exception
            Throw New Exception("DataMap.CheckFor_GetColumnNo_InColumnName " & ex.Message)
        End Try


        Return iReturn

    End Function

    Public Function CheckForFormatCode_InString(sInstruction As String) As String

        ' Look for instructions embedded in the mapping files.
        ' They are part of the instruction code within brackets
        ' it could be the format of a date or a special format or reconstruction format for dates etc

        Dim saFormats() As String = {"#.#", "dd/MM/yyyy", "ddMMyyyy", "ddMMyy", "dd/MM/yy", "yyyyMMdd", "yyyy/MM/dd"}
        Dim iPos As Integer = 0

        Dim saSplitters() As String = New String() {"(", ")", ",", "+", ":", "'", "[", "]", "="}


        Try
            Dim sa() As String = sInstruction.Split(saSplitters, StringSplitOptions.None)

            For Each s As String In sa
                s = s.Trim

                iPos = Array.IndexOf(saFormats, s)

                If iPos >= 0 Then
                    Return saFormats(iPos)
                End If

            Next

        Catch ex As Exception

        End Try


        Return ""

    End Function

    ''' <summary>
    ''' Collects every piece of the instruction that contains sSourceTable, cut from where the table
    ''' name starts. The split removes brackets and commas, so no piece contains ")" and each name
    ''' runs to the end of its piece. For ",Src.Qty+Src.Unit)" and table Src, the result is Src.Qty
    ''' and Src.Unit. An empty table name gives an empty list; on error the names found so far are
    ''' returned.
    ''' </summary>
    Public Function CheckForMultipleSourceFields_InString(sInstruction As String,
                                                          sSourceTable As String) As ArrayList

        Dim alSourceFields As New ArrayList

        Dim saSplitters() As String = New String() {"(", ")", ",", "+", ":", "'", "[", "]", "="}

        Dim iCount As Integer = 0
        Dim iStartPos As Integer = 0
        Dim iEndPos As Integer = 0
        Dim iEndPos2 As Integer = 0

        Try
            If sSourceTable.Trim = "" Then
                Return alSourceFields
            End If
            Dim sa() As String = sInstruction.Split(saSplitters, StringSplitOptions.None)

            iCount = -1
            For Each s As String In sa
                iCount = iCount + 1

                s = s.Trim

                iStartPos = s.IndexOf(sSourceTable)
                If iStartPos >= 0 Then

                    ' if a string does not end with a close bracket use the position of the first comma after the string

                    iEndPos = s.IndexOf(")", iStartPos)

                    iEndPos2 = sInstruction.IndexOf(",", iStartPos)

                    If iEndPos2 > 1 And iEndPos2 < iEndPos Then
                        iEndPos = iEndPos2
                    End If

                    If iEndPos < 0 Then
                        iEndPos = s.Length
                    End If

                    s = s.Substring(iStartPos, iEndPos - iStartPos).Trim

                    If Not s.Trim = "" Then
                        alSourceFields.Add(s)
                    End If

                End If

            Next

        Catch ex As Exception
            Return alSourceFields
        End Try

        Return alSourceFields

    End Function

    ''' <summary>
    ''' Checks a destination name against the destination DataSet and completes it. If its table
    ''' part names a table, the column must exist there; a missing column sets DestinationError
    ''' without searching other tables. Otherwise, including names without a dot, the tables are
    ''' searched in order. The first table with a column of that name supplies the table, making the
    ''' name Table.Field; a table whose name equals the field name becomes the whole name. Returns
    ''' "" on success, otherwise the error text it stored.
    ''' </summary>
    Public Function FindDestinationTableAndColumn(ByRef typMapField As clsDataMapField,
                                                  ByRef dtsDestinationDataset As DataSet) As String
        Try
            Dim sShortFieldName As String = LastSplitOf(typMapField.DestinationFieldName, cls_DataMap._Sep)
            Dim sDestinationTableName As String = FirstSplitOf(typMapField.DestinationFieldName, cls_DataMap._Sep)

            If dtsDestinationDataset.Tables.Contains(sDestinationTableName) Then
                If dtsDestinationDataset.Tables(sDestinationTableName).Columns.Contains(sShortFieldName) Then
                    Return ""

                Else
                    typMapField.DestinationError = "Field Name " & sShortFieldName & " not found in table " & sDestinationTableName
                    Return typMapField.DestinationError
                End If
            Else
                For Each DT As DataTable In dtsDestinationDataset.Tables

                    If DT.Columns.Contains(sShortFieldName) Then

                        '  CHANGE fields names to tablename.fieldname if they are for a table
                        'and they have missing table names
                        typMapField.DestinationTable = DT.TableName
                        typMapField.DestinationFieldName = DT.TableName & _Sep & sShortFieldName
                        Return ""

                    End If

                    If DT.TableName = sShortFieldName Then
                        ' CHANGE field names that are table names
                        typMapField.DestinationTable = DT.TableName
                        typMapField.DestinationFieldName = DT.TableName
                        Return ""

                    End If

                Next

                typMapField.DestinationError = "Column Name " & sShortFieldName & " not found in Dataset " & dtsDestinationDataset.DataSetName

                Return typMapField.DestinationError

            End If

        Catch ex As Exception
            Throw New Exception("DataMap.FindDestinationTableAndColumn " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds DataMapParentFieldList, the list GetOrSetDestinationFieldParentValue uses to hold
    ''' parent values. First, for each comma-separated destination key field that an instruction
    ''' maps, one entry per destination table is added. Each entry copies the source name, table and
    ''' instruction from that instruction. Then entries are added for the _Id columns linking
    ''' related destination tables. The destination DataSet is built before the Try, so failures
    ''' there propagate without the method-name prefix.
    ''' </summary>
    Public Function CreateParentFieldList_Definition(ByRef typDataMapDef As clsDataMapDefinition) _
                                                      As Boolean

        Dim lstMapFields As New List(Of clsDataMapField)
        Dim bFieldListOK As Boolean = True

        Dim dtsDestinationDataset As DataSet
        If typDataMapDef.DestFileType = "EDIFACT" Then
            Dim segDelimitors = New String() {"+", ":", "'"}
            dtsDestinationDataset = CreateEmptyDataset_FromFileLayoutText(typDataMapDef, segDelimitors,, False)

        Else
            dtsDestinationDataset = CreateEmptyDataSet_FromSchema(typDataMapDef.DestFileSchema)

        End If

        Try
            Dim sParentTableName As String = ""
            Dim sParentFieldKeyName As String = ""
            Dim sDestFieldName As String = ""

            Dim sChildTableName As String = ""

            Dim typDefaultRelationMapField As New clsDataMapField

            ' create the fixed fields listed in the keys

            Dim myDefaultParentField As clsDataMapField
            Dim mapParentField As clsDataMapField

            Dim sFullDestinationFieldName As String

            ' Example: keys "Hdr.OrderNo, Hdr.Date", both mapped, give one entry, for Hdr.OrderNo,
            ' since the second key's table already has one.
            Dim sShortTableNameSegments() As String = typDataMapDef.DestFileSchemaKeyFieldNames.Split(",")

            For Each sFlatKey As String In sShortTableNameSegments

                sFullDestinationFieldName = sFlatKey
                myDefaultParentField = New clsDataMapField

                sFullDestinationFieldName = sFullDestinationFieldName.Trim

                ' if the destination table name is blank then create it
                sParentTableName = FirstSplitOf(sFullDestinationFieldName, cls_DataMap._Sep)

                ' A key without a table part is completed through FindDestinationTableAndColumn,
                ' which may turn OrderNo into Hdr.OrderNo.
                If (sParentTableName.Trim = "") Then

                    typDefaultRelationMapField.DestinationFieldName = sFullDestinationFieldName
                    FindDestinationTableAndColumn(typDefaultRelationMapField, dtsDestinationDataset)
                    sFullDestinationFieldName = typDefaultRelationMapField.DestinationFieldName

                End If

                myDefaultParentField.DestinationFieldName = sFullDestinationFieldName

                Try

                    ' test if it already exists as a new parent field

                    If lstMapFields.Count > 0 Then
                        ' FirstOrDefault may set the variable to Nothing; the check further down
                        ' recreates it before use.
                        myDefaultParentField = lstMapFields.FirstOrDefault(Function(SCH) (SCH.DestinationFieldName = sFullDestinationFieldName))

                        If Not myDefaultParentField Is Nothing Then

                            If myDefaultParentField.DestinationFieldName = sFullDestinationFieldName Then
                                Continue For

                            End If
                        End If

                    End If

                Catch ex As Exception
                    ' Continue as before
                End Try


                mapParentField = New clsDataMapField

                Try

                    'test if it is explicitly mapped in the instruction list
                    mapParentField = typDataMapDef.DataMapInstructionList.FirstOrDefault(Function(SCH) (SCH.DestinationFieldName = sFullDestinationFieldName))

                    ' Keys that no instruction maps are skipped.
                    If mapParentField Is Nothing Then
                        Continue For

                    End If
                Catch ex As Exception
                    Continue For

                End Try

                If lstMapFields.Where(Function(f) f.DestinationTable = mapParentField.DestinationTable).Count <= 0 Then

                    If myDefaultParentField Is Nothing Then
                        myDefaultParentField = New clsDataMapField
                    End If

                    With myDefaultParentField
                        If .DestinationFieldName = "" Then
                            .DestinationFieldName = sFullDestinationFieldName
                        End If
                        .DestinationTable = mapParentField.DestinationTable
                        .SourceFieldName = mapParentField.SourceFieldName
                        .SourceTable = mapParentField.SourceTable
                        .MapInstruction = mapParentField.MapInstruction
                        .Populate()

                    End With
                    lstMapFields.Add(myDefaultParentField)
                End If
            Next

            ' Add Table Nos
            For Each dtsDestinationDataSetTable As DataTable In dtsDestinationDataset.Tables
                For Each rel As DataRelation In dtsDestinationDataSetTable.ParentRelations

                    Dim myParentIdField As New clsDataMapField

                    sParentTableName = rel.ParentTable.TableName

                    sParentFieldKeyName = sParentTableName & "_Id"
                    sDestFieldName = sParentTableName & _Sep & sParentFieldKeyName
                    ' For each parent relation whose Parent_Id column is present in the child, an
                    ' entry with DestinationTable set to the parent is added, unless an entry
                    ' named Parent.Parent_Id already exists.
                    If dtsDestinationDataSetTable.Columns.Contains(sParentFieldKeyName) Then

                        Try
                            myParentIdField = lstMapFields.Where(Function(SCH) (SCH.DestinationFieldName = sDestFieldName)).FirstOrDefault
                            If Not myParentIdField Is Nothing Then
                                If myParentIdField.DestinationFieldName = sDestFieldName Then

                                    Continue For

                                End If
                            End If
                        Catch ex As Exception
                            ' Continue as before
                        End Try

                        If myParentIdField Is Nothing Then
                            myParentIdField = New clsDataMapField
                        End If

                        myParentIdField.DestinationTable = sParentTableName

                        lstMapFields.Add(myParentIdField)

                    End If
                Next

                ' for the child and parent relationships
                ' one to more than one "_Id" of each table

                For Each rel As DataRelation In dtsDestinationDataSetTable.ChildRelations

                    Dim myChildIdField As New clsDataMapField

                    sChildTableName = rel.ChildTable.TableName
                    sParentFieldKeyName = sChildTableName & "_Id"

                    If dtsDestinationDataSetTable.Columns.Contains(sParentFieldKeyName) Then

                        sDestFieldName = sChildTableName & _Sep & sParentFieldKeyName

                        Try
                            ' First throws when nothing matches. The catch leaves the object from
                            ' the Dim above in place, which is then named and added.
                            myChildIdField = lstMapFields.First(Function(SCH) (SCH.DestinationFieldName = sDestFieldName))

                            If myChildIdField.DestinationFieldName = sDestFieldName Then

                                Continue For

                            End If

                        Catch ex As Exception
                            ' Continue as before
                        End Try

                        myChildIdField.DestinationFieldName = sDestFieldName
                        myChildIdField.DestinationTable = sChildTableName

                        lstMapFields.Add(myChildIdField)

                    End If

                Next

            Next

            ' Replaces any previous parent list, so values stored during an earlier run are
            ' dropped when the definition is rebuilt.
            typDataMapDef.DataMapParentFieldList = lstMapFields

            Return True

        Catch ex As Exception

            Throw New Exception("DataMap.CreateParentFieldList_Definition " & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns the trimmed text after the last SplitChar, or the whole trimmed string when there is
    ''' none: "A.B.C" gives "C", and "Field" gives "Field". A Nothing input throws before the Try.
    ''' </summary>
    Private Function LastSplitOf(sString As String,
                                 SplitChar As String) _
                            As String

        LastSplitOf = sString.Trim

        Try

            Dim i As Integer = LastSplitOf.LastIndexOf(SplitChar)
            If i >= 0 Then
                LastSplitOf = LastSplitOf.Substring(i + 1)
            End If

            LastSplitOf = LastSplitOf.Trim

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed text before the first SplitChar, or "" when there is none: "A.B.C" gives
    ''' "A", and "Field" gives "". Callers rely on the empty result to detect names without a table
    ''' part.
    ''' </summary>
    Private Shared Function FirstSplitOf(sString As String,
                                         SplitChar As String) _
                                        As String

        FirstSplitOf = sString.Trim

        Try

            Dim i As Integer = FirstSplitOf.IndexOf(SplitChar)
            If i >= 0 Then
                FirstSplitOf = FirstSplitOf.Substring(0, i)
            Else
                FirstSplitOf = ""
            End If

            FirstSplitOf = FirstSplitOf.Trim

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Loads an XML file and applies renaming rules. Each line of sPreProcessingReplacements is
    ''' "XPath:NewName". Every node the XPath selects is replaced by a new element with that name
    ''' and the same inner XML, placed where the old one was; attributes of the replaced element are
    ''' not carried over. Every line, trailing ones included, needs a ":", and the XPath cannot
    ''' contain one, since the line is split at each colon and only the first two parts are used.
    ''' </summary>
    Public Function GetXMLDocument(sFileName As String,
                                   sPreProcessingReplacements As String) _
                                   As XmlDocument

        ' If no replacements have been done in the XML file return the file in a document object

        Dim xmlPreProcessed As New XmlDocument()
        ' With no resolver, external resources referenced by the file, such as DTDs, are not
        ' fetched.
        xmlPreProcessed.XmlResolver = Nothing

        xmlPreProcessed.Load(sFileName)

        If sPreProcessingReplacements <> "" Then

            Dim lstPreProcessing As List(Of String) = sPreProcessingReplacements.Split(vbCrLf).ToList

            For Each sPreProcessingStrings As String In lstPreProcessing

                Dim lstPreProcessingString As List(Of String) = sPreProcessingStrings.Split(":").ToList

                Dim sTestString As String = lstPreProcessingString(0)  ' xleft
                Dim sReplacementString As Object = lstPreProcessingString(1)   ' xright

                Dim docPreProcessingNodes As XmlNodeList = xmlPreProcessed.SelectNodes(sTestString)

                For Each nodeDocPrePreporcess As XmlNode In docPreProcessingNodes

                    Dim nodeCurrentDoc As XmlNode = xmlPreProcessed.CreateElement(sReplacementString)

                    Dim nodeParent As XmlNode = nodeDocPrePreporcess.ParentNode

                    nodeCurrentDoc.InnerXml = nodeDocPrePreporcess.InnerXml
                    ' Inserting before removing keeps the new element at the old element's
                    ' position among its siblings.
                    nodeParent.InsertBefore(nodeCurrentDoc, nodeDocPrePreporcess)

                    nodeParent.RemoveChild(nodeDocPrePreporcess)

                Next

            Next

        End If

        Return xmlPreProcessed

    End Function

    ''' <summary>
    ''' Reads an XML file into a DataSet after the definition's preprocessing. When schema text is
    ''' available, from the argument or the definition, the tables come from it and ReadXml fills
    ''' them; otherwise ReadXml builds the tables from the data. Errors go to the connection's
    ''' handler, and the DataSet built so far, possibly empty, is returned.
    ''' </summary>
    Public Function XMLtoDataset(sFileAndPath As String,
                                 typConnection As clsConnectionVars,
                                 typDataMapDefinition As clsDataMapDefinition,
                                 sSchema As String) _
                                 As DataSet

        Dim newDataset As New DataSet("SourceDataSet")

        Try

            '  Destination file Schema
            Dim sPreProcessingReplacements As String = ""

            If Not typDataMapDefinition Is Nothing Then

                sPreProcessingReplacements = typDataMapDefinition.SourceFilePreProcessing

                If sSchema = "" Then
                    sSchema = typDataMapDefinition.SourceFileSchema
                End If
            End If


            Using reader As XmlReader = New XmlNodeReader(GetXMLDocument(sFileAndPath, sPreProcessingReplacements))

                ' The schema-built DataSet replaces the empty one so ReadXml fills the existing
                ' tables.
                If Not sSchema = "" Then newDataset = CreateEmptyDataSet_FromSchema(sSchema)

                newDataset.ReadXml(reader)

            End Using

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                ex,
                                                MsgBoxStyle.Critical)
        End Try

        Return newDataset

    End Function

    ''' <summary>
    ''' Loads a CSV file through clsImport and adds its imported table. Without a definition the
    ''' file is assumed to have a heading row; with one, SourceFileHasColumnHeadings decides, and
    ''' table and column names are then taken from the schema.
    ''' </summary>
    Public Function CSVtoDataset(sIncomingFileAndPath As String,
                                 typConnection As clsConnectionVars,
                                 Optional typDataMapDef As clsDataMapDefinition = Nothing) _
                                 As DataSet

        Dim newDataset As New DataSet("SourceDataSet")

        Try

            Dim bSourceHasColumnHeadings As Boolean = True

            If Not typDataMapDef Is Nothing Then
                bSourceHasColumnHeadings = typDataMapDef.SourceFileHasColumnHeadings
            End If


            Dim objImport As New clsImport(clsImport.enumImportGenDestinationType.Unknown, typConnection)
            objImport.ImportDestination = clsImport.enumImportGenDestinationType.GenericNonSpecific
            ' LoadCSVFile's result decides whether the imported table is used; on False the
            ' DataSet stays empty.
            Dim BLN As Boolean = objImport.LoadCSVFile(sIncomingFileAndPath, bSourceHasColumnHeadings)
            If BLN Then
                newDataset.Tables.Add(objImport.ImportedTable)
                If Not typDataMapDef Is Nothing Then
                    ApplySchemaTableNamesToDataset(typConnection, typDataMapDef, newDataset)
                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                ex,
                                                MsgBoxStyle.Critical)
        End Try

        Return newDataset

    End Function

    ''' <summary>
    ''' Reads an EDIFACT file, splits its text at the definition's SourceFileFieldSeparator into
    ''' segment lines and trims each. It then builds the source tables from the layout and fills
    ''' them. The layout step stores SourceFileFieldList on the definition, which the fill step
    ''' reads, so the two calls must stay in this order. With bSaveDatasetXML, the result is also
    ''' written as TestEDIFACT.XML and its XSD in a Save folder next to the input, and any error
    ''' there is ignored.
    ''' </summary>
    Public Function EDIFACTtoDataset(sIncomingFileAndPath As String,
                                     typDataMapDef As clsDataMapDefinition,
                                     typConnection As clsConnectionVars,
                                     Optional bSaveDatasetXML As Boolean = False) _
                                     As DataSet

        Dim newDataset As New DataSet("SourceDataSet")

        Dim segDelimitors = New String() {"+", ":", "'"}
        Dim sSepList As String = typDataMapDef.SourceFileFieldSeparator
        Dim nLine As Integer = 0
        Dim cls_DM As New cls_DataMap

        Try

            Dim sSplitters() As String = File.ReadAllText(sIncomingFileAndPath).ToString.Split(sSepList)

            nLine = -1
            For Each sLine As String In sSplitters
                nLine = nLine + 1
                ' Trimming removes the line breaks that follow each terminator, so identifiers
                ' match at the start of each line.
                sSplitters(nLine) = sLine.Trim
            Next

            ' The split lines are only checked for presence here; the layout alone defines the
            ' tables.
            newDataset = cls_DM.CreateEmptyDataset_FromFileLayoutText(typDataMapDef, segDelimitors, sSplitters)

            newDataset = cls_DM.PopulateSourceDataset_FromEDIFACT(typDataMapDef, sSplitters, newDataset)

            Try
                If bSaveDatasetXML Then

                    Dim sTestFileFolder As String = ""
                    Dim sTestFileName As String
                    ' The Save folder sits beside the input file, so the path must contain a
                    ' backslash.
                    nLine = sIncomingFileAndPath.LastIndexOf("\")
                    sTestFileFolder = sIncomingFileAndPath.Substring(0, nLine) & "\Save"

                    If Not Directory.Exists(sTestFileFolder) Then
                        Directory.CreateDirectory(sTestFileFolder)
                    End If

                    sTestFileName = sTestFileFolder & "\TestEDIFACT.XML"

                    If File.Exists(sTestFileName) Then
                        File.Delete(sTestFileName)
                    End If

                    sTestFileName = EnsureUniqueFile(sTestFileName)

                    SaveDatasetAsFile(newDataset, sTestFileName, "XML")
                    SaveDatasetXSD(newDataset, sTestFileName)

                End If

            Catch ex As Exception
                ' ignore error if only testing code.
            End Try

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                ex,
                                                MsgBoxStyle.Critical)
        End Try

        Return newDataset

    End Function

    ''' <summary>
    ''' Reads HDS lines into tables keyed by their first piece. Starting from the tables in the
    ''' source schema, each line is split at the separator. A table named by the first piece is
    ''' added if missing, columns named "0", "1" and so on are added up to the line's piece count,
    ''' and the pieces are stored by position as one new row. For a table from the schema, positions
    ''' address its existing columns first, so those fill before the numbered ones.
    ''' </summary>
    Public Function HDStoDataset(sIncomingFileAndPath As String,
                                 typDataMapDef As clsDataMapDefinition,
                                 typConnection As clsConnectionVars,
                                 Separator As String) _
                                 As DataSet

        Dim newDataset As New DataSet

        Try

            Dim cls_DM As New cls_DataMap
            Dim lstMapFields As New List(Of clsDataMapField)
            ' Destination file Schema
            newDataset = CreateEmptyDataSet_FromSchema(typDataMapDef.SourceFileSchema)

            ' The definition's separator, when set, overrides the argument.
            If typDataMapDef.SourceFileFieldSeparator > "" Then Separator = typDataMapDef.SourceFileFieldSeparator

            Dim sFullFile As String = File.ReadAllText(sIncomingFileAndPath)

            Dim HDSLines As IEnumerable(Of String) = File.ReadLines(sIncomingFileAndPath)

            For Each sLine As String In HDSLines

                Dim sColumns = sLine.Split(Separator)

                If newDataset.Tables.Count = 0 OrElse Not newDataset.Tables.Contains(sColumns(0)) Then
                    newDataset.Tables.Add(New DataTable With {.TableName = sColumns(0)})
                End If

                Dim stableHDS As DataTable = newDataset.Tables(sColumns(0))

                For i = 0 To sColumns.Count - 1
                    If Not stableHDS.Columns.Contains(i) Then
                        stableHDS.Columns.Add(New DataColumn With {.ColumnName = i})
                    End If

                    Dim scolumnHDS As DataColumn = stableHDS.Columns(i)

                Next

                Dim dtRow As DataRow = stableHDS.NewRow

                For i = 0 To sColumns.Count - 1
                    dtRow(i) = sColumns(i)
                Next

                stableHDS.Rows.Add(dtRow)

            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                ex,
                                                MsgBoxStyle.Critical)
        End Try

        Return newDataset

    End Function

    ''' <summary>
    ''' Reads a delimited text file into the source DataSet described by an XML source schema, with
    ''' "|" as separator unless the definition sets one. Quoted values ending in the separator are
    ''' protected with DELIMITER_STRING, and lines are split on vbCrLf and trimmed. For an XML
    ''' schema, the tables and a field list with fixed-value identifiers are built, and field names
    ''' are saved to Param before PopulateSourceDataset_FromTXT fills the rows. Without an XML
    ''' schema the DataSet has no tables, so a file with data lines fails into the error handler.
    ''' </summary>
    Public Function TXTtoDataset(sIncomingFileAndPath As String,
                                 typDataMapDef As clsDataMapDefinition,
                                 typConnection As clsConnectionVars,
                                 Optional bSaveDatasetTXT As Boolean = False) _
                                 As DataSet

        Dim newDataset As New DataSet("SourceDataSet")

        Try
            Dim cls_DM As New cls_DataMap
            '  Default column separator for delimited text interfaces
            Dim aryColumnSplitters() As String = New String() {"|"}
            Dim sLineDelimiter As String = vbCrLf
            Dim nRow As Integer = 0
            Dim nColumn As Integer = 0
            Dim nColumnMax As Integer = 0
            Dim nParameters As Integer = 0
            Dim sColumnName As String
            Dim lstMapFields As New List(Of clsDataMapField)

            If Not typDataMapDef.SourceFileFieldSeparator = "" Then aryColumnSplitters(0) = typDataMapDef.SourceFileFieldSeparator

            Dim sFullFile As String = File.ReadAllText(sIncomingFileAndPath)
            ' replace quoted values followed by the separator with a delimiter placeholder
            Dim re = New Regex("""(.*?)\" & aryColumnSplitters(0) & """")
            ' The pattern is a quote, the shortest possible text, the separator escaped with a
            ' backslash, and a quote. The captured text is kept, and the separator with both
            ' quotes becomes the placeholder.
            sFullFile = re.Replace(sFullFile, "$1" & DELIMITER_STRING)

            ' Read the text file into an array that forms each line, later to populate to a dataset
            Dim sLines() As String = sFullFile.ToString.Split(sLineDelimiter)
            nRow = -1
            For Each sLine In sLines
                nRow += 1
                sLines(nRow) = sLine.Trim
                ' Counts separators per line; the widest line sets how many generic columns
                ' dtDetails gets.
                nParameters = (sLine.Split(aryColumnSplitters(0)).Length - 1)
                If nParameters > nColumnMax Then nColumnMax = nParameters
            Next

            '      Below is a standard process to create a datatable that can be used to populate a dataset
            Dim dtDetails As New DataTable("Details")
            nColumn = 0
            While nColumn < nColumnMax
                nColumn = nColumn + 1
                sColumnName = "Column" & Format(nColumn, "#")
                dtDetails.Columns.Add(sColumnName, GetType(String))
                dtDetails.Columns(nColumn - 1).AllowDBNull = True
                dtDetails.Columns(nColumn - 1).DefaultValue = ""
            End While

            If Not typDataMapDef.SourceFileSchema.Trim = "" Then
                If typDataMapDef.SourceFileSchema.Contains("<?xml version") Then

                    newDataset = cls_DM.CreateEmptyDataSet_FromSchema(typDataMapDef.SourceFileSchema)

                    lstMapFields = cls_DM.CreateFieldList_FromDataset(newDataset, typDataMapDef.SourceFileSchema, True)

                    typDataMapDef.SourceFileFieldList = lstMapFields

                    ' Field names are cleared so SaveSourceFileFieldNames regenerates them from
                    ' the new DataSet.
                    typDataMapDef.SourceFileFieldNames = ""
                    SaveSourceFileFieldNames(typDataMapDef, newDataset, typConnection)

                End If
            End If

            ' The column separators are passed on so the fill step splits lines the same way and
            ' restores protected separators.
            newDataset = cls_DM.PopulateSourceDataset_FromTXT(typDataMapDef, sLines, newDataset, aryColumnSplitters)

            Try
                If bSaveDatasetTXT Then

                    Dim sTestFileFolder As String = ""
                    Dim sTestFileName As String
                    nRow = sIncomingFileAndPath.LastIndexOf("\")
                    sTestFileFolder = sIncomingFileAndPath.Substring(0, nRow) & "\Save"

                    If Not Directory.Exists(sTestFileFolder) Then
                        Directory.CreateDirectory(sTestFileFolder)
                    End If

                    sTestFileName = sTestFileFolder & "\TestTEXT.XML"

                    If File.Exists(sTestFileName) Then
                        File.Delete(sTestFileName)
                    End If
                    sTestFileName = EnsureUniqueFile(sTestFileName)

                    SaveDatasetAsFile(newDataset, sTestFileName, "XML")
                    SaveDatasetXSD(newDataset, sTestFileName)

                End If

            Catch ex As Exception
                ' ignore error if only testing code.
            End Try

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                ex,
                                                MsgBoxStyle.Critical)
        End Try

        Return newDataset

    End Function

    ''' <summary>
    ''' Runs SQL text after removing blank, dash-prefixed and UPDATE lines. Lines from the first
    ''' ORDER BY on are moved to the end, after any WHERE clause. Errors go to the handler and an
    ''' empty DataSet is returned.
    ''' </summary>
    Public Function SQLToDataset(typConnection As clsConnectionVars,
                                 SQL As String) _
                                 As DataSet

        Dim newDataset As New DataSet

        Try


            Dim sSQL As Object = ""
            Dim sSQLWhereClause As String = ""
            Dim sSQLOrder As String = ""

            Dim saSQL() As String = SQL.Split(vbCrLf)

            For Each sSQLLine As String In saSQL

                sSQLLine = sSQLLine.Trim

                If (Not sSQLLine = "") AndAlso (Not sSQLLine.StartsWith("-")) AndAlso (Not sSQLLine.ToUpper.Trim.StartsWith("UPDATE ")) Then

                    If sSQLLine.ToUpper.Trim.StartsWith("WHERE ") Then

                        Dim sWhereClause As String = sSQLLine.Trim

                        If Not sSQLWhereClause.Trim = "" Then

                            If sSQLWhereClause.ToUpper.StartsWith("WHERE ") Then sSQLWhereClause = sSQLWhereClause.Replace("WHERE", "AND")
                            If Not sSQLWhereClause.ToUpper.StartsWith("AND ") Then sSQLWhereClause = "AND " & sSQLWhereClause.Trim

                        End If

                        ' Each new WHERE line leads and the earlier clause is demoted to AND. With
                        ' WHERE a on one line and WHERE b on a later one, the result is WHERE b
                        ' AND a.
                        sSQLWhereClause = sWhereClause & " " & sSQLWhereClause

                    Else

                        If sSQLLine.ToUpper.Trim.StartsWith("ORDER BY") Or sSQLOrder > "" Then
                            sSQLOrder = sSQLOrder & " " & sSQLLine.Trim

                        Else

                            sSQL &= sSQLLine & vbCrLf

                        End If

                    End If

                End If

            Next

            If sSQLWhereClause.Trim > "" Then sSQL &= " " & sSQLWhereClause
            If sSQLOrder > "" Then sSQL = sSQL & " " & sSQLOrder

            newDataset = typConnection.dbcConnector.GetDataSet(CStr(sSQL))

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                ex,
                                                MsgBoxStyle.Critical)
        End Try

        Return newDataset

    End Function

    ''' <summary>
    ''' Runs the query that GetDataMapDefinition assembled in SourceFileSQL; errors go to the
    ''' handler and an empty DataSet is returned.
    ''' </summary>
    Private Function SQLToDataset(typDataMapDef As clsDataMapDefinition,
                                  typConnection As clsConnectionVars) _
                                  As DataSet

        Dim newDataSet As New DataSet

        Try

            newDataSet = typConnection.dbcConnector.GetDataSet(typDataMapDef.SourceFileSQL)

        Catch ex As Exception


            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                            ex,
                                            MsgBoxStyle.Critical)
        End Try

        Return newDataSet

    End Function

    ''' <summary>
    ''' Reads a file into a DataSet and records its schema. The type comes from sFileType, else the
    ''' definition, else the file extension; only XML, CSV and EDIFACT are read, and other types
    ''' yield an empty DataSet. Unless bGetSchemaOnly is set, the data and its XSD are saved under
    ''' unique names in sDoneFolder; otherwise the XSD text is returned through sSchema. bFileInOK,
    ''' sLogMessage and sJobDescription are passed by value, so changes to them stay inside this
    ''' method.
    ''' </summary>
    Public Function FileToDatasetAndXSD(typConnection As clsConnectionVars,
                                        fliFile As FileInfo,
                                        typDataMapDef As clsDataMapDefinition,
                                        bFileInOK As Boolean,
                                        sLogMessage As String,
                                        sJobDescription As String,
                                        sIncomingFolder As String,
                                        sDoneFolder As String,
                                        lstAddedOK As List(Of clsResult),
                                        lstError As List(Of clsResult),
                                        bGetSchemaOnly As Boolean,
                                        ByRef sSchema As String,
                                        sFileType As String) _
                                        As DataSet

        Dim clsDataMap = New cls_DataMap

        Dim dsSource As New DataSet
        Try
            Dim saSplitters(1) As String
            Dim sIncomingFileAndPath As String = ""
            Dim sSourceFile As String = ""   ' Source File
            Dim sDoneFile As String = ""

            Try
                ' If the definition has no source type, the resulting error is ignored and
                ' sFileType stays as it was.
                If sFileType = "" AndAlso Not IsNothing(typDataMapDef) Then
                    sFileType = typDataMapDef.SourceFileType.ToUpper
                End If
            Catch ex As Exception

            End Try

            If sFileType.Trim = "" Then
                ' The type comes from the extension: ".xml" gives XML. A file without an extension
                ' ends processing with an empty DataSet.
                sFileType = fliFile.Extension.ToUpper
                If sFileType.StartsWith(".") Then sFileType = sFileType.Substring(1)
                If sFileType.Trim = "" Then
                    Return dsSource
                End If
            End If

            sSourceFile = fliFile.Name
            bFileInOK = True 'Assume file is OK to be picked up and converted
            sLogMessage = ""
            sJobDescription = "Filename:" & sSourceFile
            sIncomingFileAndPath = sIncomingFolder & fliFile.Name

            Select Case sFileType.ToUpper

                Case "XML"
                    ' Passing Nothing as the definition means no preprocessing is applied on this
                    ' path.
                    dsSource = XMLtoDataset(sIncomingFileAndPath, typConnection, Nothing, sSchema)

                Case "CSV"
                    dsSource = CSVtoDataset(sIncomingFileAndPath, typConnection)

                Case "EDIFACT"
                    dsSource = EDIFACTtoDataset(sIncomingFileAndPath, typDataMapDef, typConnection)

                Case "TXT"
                    ' presumably it is a one column dataset
            End Select

            Dim sDoneFileName As String = ""

            If Not bGetSchemaOnly Then

                If Not Directory.Exists(sDoneFolder) Then Directory.CreateDirectory(sDoneFolder)

                ' The source name must contain a dot; its extension is replaced by .XML, then by
                ' .XSD.
                sDoneFileName = sSourceFile.Substring(0, sSourceFile.LastIndexOf(".")) & ".XML"
                sDoneFile = sDoneFolder & sDoneFileName
                sDoneFile = EnsureUniqueFile(sDoneFile)

                SaveDatasetAsFile(dsSource, sDoneFile, "XML")

                sDoneFileName = sSourceFile.Substring(0, sSourceFile.LastIndexOf(".")) & ".XSD"
                sDoneFile = sDoneFolder & sDoneFileName
                sDoneFile = EnsureUniqueFile(sDoneFile)

            End If

            If Not bGetSchemaOnly Then

                ' SaveDatasetXSD replaces the extension again and picks its own unique name, so
                ' the final path can differ from sDoneFile.
                SaveDatasetXSD(dsSource, sDoneFile)

            Else
                sSchema = ReadDatasetXSD(dsSource)
            End If

            If Not typDataMapDef Is Nothing Then
                ' Clearing DestFileSchemaCode makes SaveSourceFileFieldNames skip the destination
                ' schema update.
                typDataMapDef.DestFileSchemaCode = ""

                ' if the source schemacode exists then first time truth - it is possible to regenerate this value
                ' so if a tmp value is used then application must clear schemacode.
                If typDataMapDef.SourceFileSchemaCode <> "" Then
                    SaveSourceFileFieldNames(typDataMapDef, dsSource, typConnection)
                End If
            End If

            If bFileInOK Then
                sLogMessage = "OK file converted to DataSet."
                lstAddedOK.Add(New clsResult(sJobDescription, True, sLogMessage))

            Else
                If sLogMessage <= Space(1) Then
                    sLogMessage = "Invalid file to convert to dataset."
                End If
                lstError.Add(New clsResult(sJobDescription, False, sLogMessage))

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)

        End Try

        Return dsSource

    End Function

    ''' <summary>
    ''' Runs one incoming file end to end. Unless bValidateOnly is set, the file is moved from
    ''' sIncomingFolder to sProcessingFolder and read there; in validate mode it is read in place.
    ''' The reader is chosen by the definition's source type, and an empty or unreadable result
    ''' sends the file to sErrorFolder. Otherwise missing field names are saved, the map runs when
    ''' instructions exist, and the file moves to sSaveFolder or sErrorFolder by outcome. Returns
    ''' dsDestination, replaced only when mapping succeeds; the source comes back through dsSource.
    ''' </summary>
    Public Function SourceFileToMappedDataset(typConnection As clsConnectionVars,
                                              fliFile As FileInfo,
                                              ByRef bFileInOK As Boolean,
                                              sLogMessage As String,
                                              sJobDescription As String,
                                              sProcessingFolder As String,
                                              sIncomingFolder As String,
                                              sErrorFolder As String,
                                              lstError As List(Of clsResult),
                                              typDataMapDef As clsDataMapDefinition,
                                              dsDestination As DataSet,
                                              sSaveFolder As String,
                                              ByRef dsSource As DataSet,
                                              bValidateOnly As Boolean _
                                            ) _
                                            As DataSet

        Dim sAddedFile As String

        Try

            Dim saSplitters(1) As String
            Dim sIncomingFileAndPath As String = ""
            Dim sSourceFile As String = ""   ' Source File

            sSourceFile = fliFile.Name
            bFileInOK = True 'Assume file is OK to be picked up and converted
            sLogMessage = ""
            sJobDescription = "Filename:" & sSourceFile
            '         Moved the file
            sIncomingFileAndPath = sProcessingFolder & fliFile.Name

            ' Folder arguments are joined directly to the file name, so each must end with a path
            ' separator.
            If Not bValidateOnly Then

                ' Move file incoming from incoming to processing folder
                If Not (MoveFile(typConnection, sIncomingFolder, sProcessingFolder, sSourceFile, sSourceFile, True)) Then
                    '  Move the file from the incoming folder to the error folder.
                    MoveFile(typConnection, sIncomingFolder, sErrorFolder, sSourceFile, sSourceFile)
                    ' If the move fails, the file is sent to the error folder and the passed-in
                    ' dsSource is returned instead of a destination.
                    bFileInOK = False
                    lstError.Add(New clsResult(sJobDescription, False, "Cannot move file to ProcessingFolder: " & sProcessingFolder))

                    ' Exit immediately
                    Return dsSource

                End If
            Else
                sIncomingFileAndPath = sIncomingFolder & fliFile.Name

            End If

            ' Source types not listed leave dsSource as it was passed in.
            Select Case typDataMapDef.SourceFileType.ToUpper

                Case "XML"

                    dsSource = XMLtoDataset(sIncomingFileAndPath, typConnection, typDataMapDef, "")

                Case "CSV"
                    dsSource = CSVtoDataset(sIncomingFileAndPath, typConnection, typDataMapDef)

                Case "EDIFACT"
                    dsSource = EDIFACTtoDataset(sIncomingFileAndPath, typDataMapDef, typConnection)

                Case "TXT"
                    dsSource = TXTtoDataset(sIncomingFileAndPath, typDataMapDef, typConnection)
                Case "HDS"
                    dsSource = HDStoDataset(sIncomingFileAndPath, typDataMapDef, typConnection, ",")
                Case "SQL"   ' source file is an SQL table
                    dsSource = SQLToDataset(typDataMapDef, typConnection)
            End Select


            ' DatasetIsEmpty reports empty, error or data; only the data case continues to
            ' mapping.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsSource)

                Case TrueFalseErrorType.True

                    ' This is a warning not a bad file
                    bFileInOK = False
                    MoveFile(typConnection, sProcessingFolder, sErrorFolder, sSourceFile, sSourceFile)
                    lstError.Add(New clsResult(sJobDescription, False, "Empty Source File:- " & sSourceFile))

                Case TrueFalseErrorType.Error

                    '   There is a problem with reading the source
                    bFileInOK = False
                    MoveFile(typConnection, sProcessingFolder, sErrorFolder, sSourceFile, sSourceFile)
                    lstError.Add(New clsResult(sJobDescription, False, "Error processing Source File:- " & sSourceFile))
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)

                Case Else


                    sJobDescription = "Mapping from " & fliFile.FullName & " into dataset Table Rows:"

                    For Each DRW As DataTable In dsSource.Tables

                        sJobDescription = sJobDescription & DRW.TableName & " " & DRW.Rows.Count & ", "

                    Next

                    ' Field names are saved when either the source or the destination list text is
                    ' empty, so a first run records them in Param.
                    If typDataMapDef.SourceFileFieldNames.Trim = "" Or typDataMapDef.DestFileFieldNames.Trim = "" Then

                        SaveSourceFileFieldNames(typDataMapDef, dsSource, typConnection)

                    End If

                    If typDataMapDef.DataMapInstructionText > "" And bFileInOK Then

                        Try
                            ' A mapping error is recorded and marks the file as failed; it is not
                            ' rethrown.
                            dsDestination = MapFromDatasetToDataset(typDataMapDef, dsSource, typConnection)


                        Catch ex As Exception

                            lstError.Add(New clsResult(sJobDescription, False, ex.Message))
                            bFileInOK = False

                        End Try

                    End If

                    ' In validate mode the file is not moved after processing. If moving a good
                    ' file to the save folder fails, it is sent to the error folder and the source
                    ' DataSet is returned in place of the destination.
                    If Not (bValidateOnly) AndAlso Not _
                    MoveFileAfterProcessing(typConnection, bFileInOK, sSourceFile, sProcessingFolder, sSaveFolder,
                                            sErrorFolder, sLogMessage) Then
                        If bFileInOK Then
                            MoveFile(typConnection, sProcessingFolder, sErrorFolder, sSourceFile, sSourceFile)
                            sLogMessage = "Cannot move file to SaveFolder: " & sSaveFolder
                            bFileInOK = False
                            lstError.Add(New clsResult(sJobDescription, False, sLogMessage))

                            ' Exit immediately but return the dataset of the source for inspection.
                            Return dsSource

                        End If

                    End If

                    ' Failed files get an error entry, with a default message when none was set.
                    If Not bFileInOK Then
                        If sLogMessage <= Space(1) Then
                            sLogMessage = "Invalid file to convert to dataset."
                        End If
                        lstError.Add(New clsResult(sJobDescription, False, sLogMessage))

                    End If

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(
                                                 System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                ex,
                                                MsgBoxStyle.Critical)
        End Try

        Return dsDestination

    End Function

    ''' <summary>
    ''' Maps an already loaded source DataSet and records the outcome. bFileInOK is passed by value,
    ''' so its incoming value alone decides which list receives the entry, and sJobDescription is
    ''' cleared, so the entry's description is empty. A mapping exception is recorded in lstError
    ''' and an empty DataSet is returned; the exception is not rethrown.
    ''' </summary>
    Public Function SourceDatasetToMappedDataset(typConnection As clsConnectionVars,
                                                 dtsSourceDataset As DataSet,
                                                 bFileInOK As Boolean,
                                                 lstAddedOK As List(Of clsResult),
                                                 lstError As List(Of clsResult),
                                                 sLogMessage As String,
                                                 sJobDescription As String,
                                                 typDataMapDef As clsDataMapDefinition) _
                                                 As DataSet

        ' This is a cut down version that assumes that the Source Dataset has already been loaded
        Dim dsDestination As New DataSet

        Try

            sLogMessage = ""
            sJobDescription = ""
            dsDestination = MapFromDatasetToDataset(typDataMapDef, dtsSourceDataset, typConnection)

            If bFileInOK Then
                sLogMessage = "OK file converted to DataSet."
                lstAddedOK.Add(New clsResult(sJobDescription, True, sLogMessage))

            Else
                If sLogMessage <= Space(1) Then
                    sLogMessage = "Invalid attempt to map dataset."
                End If
                lstError.Add(New clsResult(sJobDescription, False, sLogMessage))

            End If

        Catch ex As Exception
            lstError.Add(New clsResult(sJobDescription, False, ex.Message))
            bFileInOK = False

        End Try

        Return dsDestination

    End Function

    ''' <summary>
    ''' Writes the destination in the requested format under a unique name, returned through
    ''' sFileAndPath. EDIFACT output is first turned into message text by GetEDIFactDataset, which
    ''' also marks SQL source rows as processed. GetEDIFactDataset returns Nothing when the
    ''' destination has no rows, and the writer then fails, so EDIFACT output needs at least one
    ''' row.
    ''' </summary>
    Public Function SaveDatasetAsFile(typConnection As clsConnectionVars,
                                      typDataMapDef As clsDataMapDefinition,
                                      dsDestination As DataSet,
                                      dsSource As DataSet,
                                      ByRef sFileAndPath As String,
                                      sFileFormat As String,
                                      Optional sCommaSep As String = ",") As Boolean
        Dim bOK As Boolean = True

        Try


            sFileAndPath = EnsureUniqueFile(sFileAndPath)
            ' Distinguish between CSV and EDIFACT option - it is about how the file is written

            If sFileFormat = "EDIFACT" Then

                Dim dtsEDIFact As DataSet = GetEDIFactDataset(typConnection, typDataMapDef, dsDestination, dsSource)

                Return WriteDatasetAsEDIFACT(dtsEDIFact, sFileAndPath, "'")

            Else

                Return SaveDatasetAsFile(dsDestination, sFileAndPath, sFileFormat, sCommaSep)

            End If

        Catch ex As Exception

            Throw New Exception("SaveDatasetAsFile " & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Writes XML, XSD, CSV or TXT; CSV and TXT share the delimited writer. Any other format
    ''' returns True without writing a file.
    ''' </summary>
    Public Function SaveDatasetAsFile(dsDestination As DataSet,
                                      ByRef sFileAndPath As String,
                                      sFileFormat As String,
                                      Optional sCommaSep As String = ",") As Boolean

        Dim bOK As Boolean = True

        Try

            sFileAndPath = EnsureUniqueFile(sFileAndPath)

            If sFileFormat = "XML" Then

                ' WriteXml writes the data without an inline schema; the XSD is written separately
                ' where needed.
                dsDestination.WriteXml(sFileAndPath)
                Return True

            ElseIf sFileFormat = "XSD" Then
                bOK = SaveDatasetXSD(dsDestination, sFileAndPath)
                Return bOK

            ElseIf sFileFormat = "CSV" Then
                Return WriteDatasetAsCSV(dsDestination, sFileAndPath, sCommaSep)

            ElseIf sFileFormat = "TXT" Then
                Return WriteDatasetAsCSV(dsDestination, sFileAndPath, sCommaSep)

            End If

        Catch ex As Exception

            Throw New Exception("SaveDatasetAsFile " & ex.Message)

        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Writes the DataSet's schema next to sFileAndPath with the extension replaced by .XSD,
    ''' creating the folder and deleting an existing file of that name first. The path must contain
    ''' a backslash and the file name a dot; otherwise Substring fails. Any failure returns False
    ''' rather than throwing.
    ''' </summary>
    Public Function SaveDatasetXSD(dtsDataSet As DataSet, sFileAndPath As String) As Boolean

        Dim bOK As Boolean = True

        Try
            Dim sFileName As String = ""
            Dim sFilePath As String = ""

            Dim iPos As Integer = sFileAndPath.LastIndexOf("\")

            sFileName = sFileAndPath.Substring(iPos + 1)
            sFilePath = sFileAndPath.Substring(0, iPos)
            iPos = sFileName.LastIndexOf(".")
            sFileName = sFileName.Substring(0, iPos) & ".XSD"
            If Not Directory.Exists(sFilePath) Then
                Directory.CreateDirectory(sFilePath)
            End If
            sFileAndPath = sFilePath & "\" & sFileName
            If File.Exists(sFileAndPath) Then
                File.Delete(sFileAndPath)
            End If
            sFileAndPath = EnsureUniqueFile(sFileAndPath)

            Dim objStreamWriter = New StreamWriter(sFileAndPath)
            dtsDataSet.WriteXmlSchema(objStreamWriter)
            objStreamWriter.Close()

            Return True

        Catch ex As Exception

            bOK = False
            Return bOK
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Returns the DataSet's schema as text by writing it to memory and reading it back; returns
    ''' Nothing on error.
    ''' </summary>
    Public Function ReadDatasetXSD(dtsDataSet As DataSet) As String

        Try

            Dim ms = New MemoryStream
            dtsDataSet.WriteXmlSchema(ms)
            ' The stream is rewound because WriteXmlSchema leaves it positioned at the end.
            ms.Position = 0
            Dim str As String = New StreamReader(ms).ReadToEnd
            Return str

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns the path unchanged if no file exists there; otherwise inserts 1, 2 and so on before
    ''' the extension until the name is free, so Out.XML becomes Out1.XML, then Out2.XML. The path
    ''' needs a dot, or Substring fails and the error is rethrown.
    ''' </summary>
    Public Function EnsureUniqueFile(sFileAndPath As String) As String

        Try

            Dim i As Integer = 0
            Dim sExt As String = ""
            Dim sRoot As String = ""

            i = sFileAndPath.LastIndexOf(".")
            sExt = sFileAndPath.Substring(i)
            sRoot = sFileAndPath.Substring(0, i)

            i = 0
            While File.Exists(sFileAndPath)
                i = i + 1
                sFileAndPath = sRoot & i & sExt
            End While

        Catch ex As Exception
            Throw New Exception("EnsureUniqueFile " & ex.Message)

        End Try

        Return sFileAndPath

    End Function

    ''' <summary>
    ''' Writes one unquoted heading line per table, then, for each row of the first table, a quoted
    ''' value line followed by lines for its child rows through the first child relation only.
    ''' Columns ending in _Id are left out everywhere. The table-count check runs after the file is
    ''' written and closed, so a DataSet with more than two tables leaves the two-level file in
    ''' place and then throws.
    ''' </summary>
    Public Function WriteDatasetAsCSV(dtsDataset As DataSet,
                                      sFileAndPAth As String,
                                      Optional sCommaSep As String = ",") As Boolean
        '   Writes out the master and detail records
        '   Writes out headings
        '   Doesn't need the relations to be populated

        Try
            Dim objStreamWriter As StreamWriter
            objStreamWriter = New StreamWriter(sFileAndPAth)
            Dim sDelimiter As String = """"
            Dim bIsFirstColHeader As Boolean
            ' A blank separator falls back to a comma.
            If sCommaSep.Trim = "" Then sCommaSep = ","   ' default to comma if nothing inputted

            For Each tblTable As DataTable In dtsDataset.Tables
                bIsFirstColHeader = True
                For Each col As DataColumn In tblTable.Columns
                    If Not col.ColumnName.EndsWith("_Id") Then
                        If bIsFirstColHeader = False Then
                            objStreamWriter.Write(sCommaSep)
                        End If
                        objStreamWriter.Write(col.ColumnName)
                        bIsFirstColHeader = False
                    End If
                Next
                objStreamWriter.WriteLine()

            Next


            For Each masterrow As DataRow In dtsDataset.Tables(0).Rows
                bIsFirstColHeader = True
                For Each col As DataColumn In dtsDataset.Tables(0).Columns
                    If Not col.ColumnName.EndsWith("_Id") Then
                        If bIsFirstColHeader = False Then
                            objStreamWriter.Write(sCommaSep)
                        End If
                        objStreamWriter.Write(sDelimiter)
                        objStreamWriter.Write(masterrow.Item(col.ColumnName).ToString)
                        objStreamWriter.Write(sDelimiter)
                        bIsFirstColHeader = False
                    End If
                Next

                objStreamWriter.WriteLine()

                ' Only the first child relation is followed, so rows of any further child table
                ' are not written as data lines.
                If dtsDataset.Tables(0).ChildRelations.Count > 0 Then

                    Dim cRelation As DataRelation = dtsDataset.Tables(0).ChildRelations(0)
                    For Each detailrow As DataRow In masterrow.GetChildRows(cRelation)

                        bIsFirstColHeader = True

                        For Each col As DataColumn In detailrow.Table.Columns
                            If Not col.ColumnName.EndsWith("_Id") Then
                                If bIsFirstColHeader = False Then
                                    objStreamWriter.Write(sCommaSep)
                                End If
                                objStreamWriter.Write(sDelimiter)
                                objStreamWriter.Write(detailrow.Item(col.ColumnName).ToString)
                                objStreamWriter.Write(sDelimiter)
                                bIsFirstColHeader = False
                            End If
                        Next

                        objStreamWriter.WriteLine()
                    Next
                End If
            Next

            objStreamWriter.Close()

            If dtsDataset.Tables.Count > 2 Then
                Throw New Exception("WriteDatasetAsCSV currently only supports 2 table datasets, not " & dtsDataset.Tables.Count)
            End If

            Return True

        Catch ex As Exception

            Throw New Exception("WriteDatasetAsCSV " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes the first column of each row of the first table as lines, ending each with
    ''' sEndOfRecord unless it is already there. A row containing "#EndOfFile" closes the current
    ''' file, deleting it if nothing was written. The next content opens a new file named by
    ''' EnsureUniqueFile from the initial path. The rows msgA, #EndOfFile, msgB, #EndOfFile give
    ''' Out.EDI holding msgA and Out1.EDI holding msgB. Returns False, after writing, when the
    ''' DataSet has more than one table.
    ''' </summary>
    Public Function WriteDatasetAsEDIFACT(dtsDataset As DataSet,
                                          sFileAndPAthInitial As String,
                                          Optional sEndOfRecord As String = "'") _
                                          As Boolean

        Dim objStreamWriter As StreamWriter = Nothing
        Try

            objStreamWriter = New StreamWriter(sFileAndPAthInitial)
            Dim sFileAndPAth As String = sFileAndPAthInitial
            Dim sInfo As String = ""
            Dim sEndOfFile As String = "#EndOfFile"
            Dim nOutputLineNo As Integer = 0
            Dim bIsFirstColHeader As Boolean = True
            bIsFirstColHeader = True

            For Each masterrow As DataRow In dtsDataset.Tables(0).Rows

                If Not masterrow(0).ToString = "" Then
                    '  First column holds the data

                    sInfo = masterrow(0).ToString.Trim

                    If Not sInfo = "" Then

                        ' masterrow(0) is an Object, so Contains is bound at run time to the
                        ' string value.
                        If masterrow(0).contains(sEndOfFile) Then
                            objStreamWriter.Close()
                            ' A file is removed only when no line was written to it since it was
                            ' opened.
                            If File.Exists(sFileAndPAth) And nOutputLineNo = 0 Then
                                File.Delete(sFileAndPAth)
                            End If
                            nOutputLineNo = 0
                        Else


                            ' bIsFirstColHeader turns False after the first written line. Together
                            ' with nOutputLineNo = 0, it shows that a previous file was closed and
                            ' a new one is needed.
                            If nOutputLineNo = 0 And Not bIsFirstColHeader Then
                                sFileAndPAth = EnsureUniqueFile(sFileAndPAthInitial)
                                objStreamWriter = New StreamWriter(sFileAndPAth)
                            End If
                            ' Now this is a special case where there are multiple line output lines
                            ' there may be no need for an endofrecord

                            If sEndOfRecord > "" And Not sInfo.Trim.EndsWith(sEndOfRecord) Then
                                sInfo = sInfo & sEndOfRecord
                            End If
                            nOutputLineNo += 1
                            objStreamWriter.Write(sInfo)
                            objStreamWriter.WriteLine()
                            bIsFirstColHeader = False
                        End If
                    End If
                End If

            Next

            objStreamWriter.Close()

            If dtsDataset.Tables.Count > 1 Then

                Return False

            Else

                Return True

            End If

        Catch ex As Exception

            If objStreamWriter IsNot Nothing Then objStreamWriter.Close()
            Throw New Exception("WriteDatasetAsEDIFACT " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Records field names in Param without overwriting existing values, because each UPDATE only
    ''' touches rows whose TextField4 is empty. It fills the map row and the source schema row from
    ''' the source field names. When DestFileSchemaCode is set, it also fills the destination schema
    ''' row from a freshly built destination DataSet. Returns the result of the last update run, or
    ''' False when none runs.
    ''' </summary>
    Public Function SaveSourceFileFieldNames(typDataMapDef As clsDataMapDefinition,
                                             dtsSourceDataset As DataSet,
                                             typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim bOK As Boolean

        ' xsd information much easier

        If typDataMapDef.SourceFileType.ToUpper = "XML" Then
            ' For XML sources the definition's schema text is replaced by the loaded DataSet's
            ' schema, in memory only. This sits outside the Try, so an error here propagates to
            ' the caller.
            typDataMapDef.SourceFileSchema = dtsSourceDataset.GetXmlSchema

        End If

        Try

            ' Names are generated only when none are set, so names already loaded from Param take
            ' precedence.
            If typDataMapDef.SourceFileFieldNames.Trim = "" Then

                typDataMapDef.SourceFileFieldNames = ""
                typDataMapDef.SourceFileFieldNames = GetSourceFileFieldNames(typDataMapDef, dtsSourceDataset, typConnection)

            End If


            ' Updates Datamap schemas if they have a code
            ' and updates SourceFile schemas - Schema Codes are not used
            '   until the second use
            If typDataMapDef.DataMapCode.Trim > "" Then

                ' TextField4 holds the field names, and the empty-value condition keeps the first
                ' names ever recorded.
                sSQL = "UPDATE Param set TextField4 = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.SourceFileFieldNames)
                sSQL = sSQL & " WHERE Param.Param = 'ICSDataMap_Select' AND Code = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.DataMapCode)
                sSQL = sSQL & " AND cast(TextField4 as nvarchar(max)) = '' "

                bOK = typConnection.dbcConnector.ExecSQL(sSQL)

            End If

            If typDataMapDef.SourceFileFieldNames.Trim > "" And
               typDataMapDef.SourceFileSchemaCode.Trim > "" Then


                sSQL = "UPDATE Param set TextField4 = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.SourceFileFieldNames)
                sSQL = sSQL & " WHERE Param.Param = 'ICSDataMap_Schema' AND Code = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.SourceFileSchemaCode)
                sSQL = sSQL & " AND cast(TextField4 as nvarchar(max)) = '' "

                bOK = typConnection.dbcConnector.ExecSQL(sSQL)

            End If


            If Not (typDataMapDef.DestFileSchemaCode.Trim = "") Then

                '  return existing destination file schema field names

                Dim dtsDestinationDataset As DataSet
                If typDataMapDef.DestFileType = "EDIFACT" Then
                    Dim segDelimitors = New String() {"+", ":", "'"}
                    dtsDestinationDataset = CreateEmptyDataset_FromFileLayoutText(typDataMapDef, segDelimitors,, False)

                Else
                    dtsDestinationDataset = CreateEmptyDataSet_FromSchema(typDataMapDef.DestFileSchema)

                End If
                typDataMapDef.DestFileFieldNames = ""


                For Each tblTable As DataTable In dtsDestinationDataset.Tables
                    For Each col As DataColumn In tblTable.Columns
                        ' Table prefixes are written only when the destination has several tables;
                        ' a single-table destination stores bare column names.
                        If dtsDestinationDataset.Tables.Count > 1 Then
                            typDataMapDef.DestFileFieldNames &= tblTable.TableName & _Sep & col.ColumnName & vbCrLf
                        Else
                            typDataMapDef.DestFileFieldNames &= col.ColumnName & vbCrLf
                        End If

                    Next

                Next


                sSQL = "UPDATE Param set TextField4 = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.DestFileFieldNames)
                sSQL = sSQL & " WHERE Param.Param = 'ICSDataMap_Schema' AND Code = " & typConnection.dbcConnector.Str2SQL(typDataMapDef.DestFileSchemaCode)
                sSQL = sSQL & " AND cast(TextField4 as nvarchar(max)) = '' "

                bOK = typConnection.dbcConnector.ExecSQL(sSQL)


            End If


            Return bOK


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
            bOK = False
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Renames a single-table source, as loaded by CSVtoDataset, to match a single-table source
    ''' schema. The table takes the schema table's name. Each source column absent from the schema
    ''' whose name contains "Col_" takes the name and caption of the schema column at the same
    ''' position. Positions beyond the schema's columns raise errors that are skipped per column.
    ''' With any other table counts, no names are changed.
    ''' </summary>
    Public Sub ApplySchemaTableNamesToDataset(typConnection As clsConnectionVars,
                                              typDataMapDef As clsDataMapDefinition,
                                              ByRef SourceDataset As DataSet)


        Try

            Dim SchemaDataset As DataSet = CreateEmptyDataSet_FromSchema(typDataMapDef.SourceFileSchema)

            ' Not A Or Not B is true unless both sets have exactly one table.
            If Not SchemaDataset.Tables.Count = 1 Or Not SourceDataset.Tables.Count = 1 Then

                For Each DT As DataTable In SourceDataset.Tables

                    For Each dtStruct As DataTable In SchemaDataset.Tables
                        Continue For
                    Next

                Next

            Else
                SourceDataset.Tables(0).TableName = SchemaDataset.Tables(0).TableName ' change DataTable.Name to dtStruct.Name
                For i As Integer = 0 To SourceDataset.Tables(0).Columns.Count - 1
                    Try
                        If SchemaDataset.Tables(0).Columns.Contains(SourceDataset.Tables(0).Columns(i).ColumnName) Then
                            Continue For
                        Else

                            ' Only generic names containing "Col_" are renamed; other unmatched
                            ' names stay as they are.
                            If SourceDataset.Tables(0).Columns(i).ColumnName.Contains("Col_") Then
                                ' use column number for any column that has a column name of "Col_"
                                SourceDataset.Tables(0).Columns(i).ColumnName = SchemaDataset.Tables(0).Columns(i).ColumnName
                                SourceDataset.Tables(0).Columns(i).Caption = SchemaDataset.Tables(0).Columns(i).Caption

                            End If
                        End If

                    Catch ex As Exception
                        ' keep going if the CSV metadata is unusable
                    End Try
                Next

                Exit Sub
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                        ex,
                                        MsgBoxStyle.Critical)


        End Try

    End Sub

    ''' <summary>
    ''' Moves sOldFilename from sSourcePath to sTargetPath as sNewFileName, creating the target
    ''' folder and deleting any file already at the target. Paths are joined by plain concatenation.
    ''' Moving a file onto itself returns True without touching it. Errors are reported unless
    ''' bIgnoreError is set, and the result is then False.
    ''' </summary>
    Private Function MoveFile(typConnection As clsConnectionVars,
                              sSourcePath As String,
                              sTargetPath As String,
                              sOldFilename As String,
                              sNewFileName As String,
                              Optional bIgnoreError As Boolean = False) As Boolean

        Dim bMoveFileOK As Boolean = False

        Try
            If Not Directory.Exists(sTargetPath) Then

                Directory.CreateDirectory(sTargetPath)

            End If

            ' Checking for the same path and name first prevents the file from being deleted as
            ' the existing target before being moved onto itself.
            If sSourcePath = sTargetPath AndAlso sOldFilename = sNewFileName Then

                Return True
            End If

            ' An existing target is deleted first because File.Move does not overwrite.
            If File.Exists(sTargetPath & sNewFileName) Then
                File.Delete(sTargetPath & sNewFileName)
            End If

            File.Move(sSourcePath & sOldFilename, sTargetPath & sNewFileName)

            bMoveFileOK = True

        Catch ex As Exception

            If Not bIgnoreError Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                       ex,
                                                       MsgBoxStyle.Critical)
            End If

        End Try

        Return bMoveFileOK

    End Function

    ''' <summary>
    ''' Moves a processed file to sSaveFolder when bAllOK is set, otherwise to sErrorFolder, and
    ''' returns MoveFile's result. sLogMessage is passed by value, so the message set on failure is
    ''' not seen by the caller.
    ''' </summary>
    Private Function MoveFileAfterProcessing(typConnection As clsConnectionVars,
                                             bAllOK As Boolean,
                                             sFile As String,
                                             sProcessingFolder As String,
                                             sSaveFolder As String,
                                             sErrorFolder As String,
                                             sLogMessage As String) _
                                             As Boolean
        Dim bOK As Boolean = True
        Try

            If bAllOK Then

                ' Save processed file if OK
                bOK = MoveFile(typConnection, sProcessingFolder, sSaveFolder, sFile, sFile)

            Else
                ' Quarantine file if not OK
                bOK = MoveFile(typConnection, sProcessingFolder, sErrorFolder, sFile, sFile)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
            sLogMessage = "Cannot move file " & ex.Message

            bOK = False

        End Try

        Return bOK

    End Function

End Class
