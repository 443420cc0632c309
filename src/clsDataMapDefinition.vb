Option Compare Text

''' <summary>
''' Describes one data map. The key-field name properties are comma lists of Table.Field pairs,
''' which the two List methods turn into lists.
''' </summary>
Public Class clsDataMapDefinition
    Public Property DataMapCode As String
    Public Property DataMapInstructionText As String
    Public Property SourceFileType As String
    Public Property DataMapInstructionList As New List(Of clsDataMapField) ' All destination/source field in the DataMap
    Public Property SourceFileSchemaCode As String ' Schema code, if available
    Public Property SourceFileSchema As String ' used when creating the out file.
    Public Property SourceFileFieldNames As String
    Public Property SourceFileSchemaKeyFieldNames As String
    Public Property SourceFileHasColumnHeadings As Boolean = False ' True if first line of SorceFile contains column Names
    Public Property SourceFileFieldSeparator As String = ""
    Public Property SourceFilePreProcessing As String = "" ' Preprocessing required for the input file, using a stored procedure. Must have a single parameters: @p_BatchID; the stored procedure has to populate the SourceFileSQL field and any related table.
    Public Property bFirstRowHasColumnHeadings As Boolean = False
    Public Property SourceFileSQL As String = "" ' Identifies the SQL statement to populate the source table with data. By default, the source data is populated from the input Batch File.
    Public Property SourceFileSQLUpdate As String = "" ' Identifies the update SQL statement to perform post populating the SourceTables collection with data from the input File. To be null if nothing is required.
    Public Property SourceFileFieldList As List(Of clsDataMapField) 'Not populated

    Public Property DestFileType As String 
    Public Property DestFileSchemaCode As String ' Schema code, if available
    Public Property DestFileSchema As String ' used when creating the out file.
    Public Property DestFileSchemaKeyFieldNames As String
    Public Property DestFileFieldNames As String
    Public Property DestFileSeparator As String

    Public Property DestFileFieldList As New List(Of clsDataMapField) 'Not populated
    ' Now the datamap may normalised several Xml Lines into a single Destination Line.
    ' The Schema Key Field Names contains the names of the different KeyFields used to perform the group:
    ' when instantiate, create also a list from the key field names
    Public Function ListDestFileSchemaKeyFieldName() As List(Of clsDataMapField)
        Dim sKeyFields As String
        Dim lstKeyFields As List(Of String)
        Dim lstKeyTableField As List(Of String)

        ' Each call assigns a fresh list, so lists returned earlier are not changed by later
        ' calls.
        DataMapSchemaKeyList = New List(Of clsDataMapField)
        Try
            ' "Order.ID, Line.No" gives two entries; the spaces are trimmed only after the dot
            ' split. An empty name string yields one empty entry, which the check below turns into
            ' an empty list.
            lstKeyFields = Split(DestFileSchemaKeyFieldNames, ",").ToList ' This splits all the key fields into their respective field list

            For Each sKeyFields In lstKeyFields 'For each field in the list of key fields
                lstKeyTableField = Split(sKeyFields, ".").ToList ' Split the key fields into table and field
                ' Returns only the pairs read before the first entry with no dot: "A.X,B,C.Y"
                ' gives just A.X. Parts past the second are dropped, so "db.A.X" gives table db,
                ' field A.
                If lstKeyTableField.Count < 2 Then 'Then the full name is not available
                    Return DataMapSchemaKeyList
                End If
                ' Then populate the key table and field
                DataMapSchemaKeyList.Add(New clsDataMapField With {.DestinationTable = lstKeyTableField(0).Trim, .DestinationField = lstKeyTableField(1).Trim})
            Next
        Catch
            Return DataMapSchemaKeyList
        End Try

        Return DataMapSchemaKeyList
    End Function

    ' Now the datamap populates the source file and lines.
    ' We want to verify that the key fields match the specification in the file. The Schema Key Field Names contains the names of the different KeyFields used to perform the group:
    ' when instantiate, create also a list from the key field names
    Public Function ListSourceFileSchemaKeyFieldName() As List(Of clsDataMapField)
        Dim sKeyFields As String
        Dim lstKeyFields As List(Of String)
        Dim lstKeyTableField As List(Of String)

        DataMapSchemaKeyList = New List(Of clsDataMapField)
        Try
            lstKeyFields = Split(SourceFileSchemaKeyFieldNames, ",").ToList ' This splits all the key fields into their respective field list
            For Each sKeyFields In lstKeyFields 'For each field in the list of key fields
                lstKeyTableField = Split(sKeyFields, ".", 0, CompareMethod.Binary).ToList ' Split the key fields into table and field
                ' There is no dot check here. An entry with no dot throws on index 1, and the
                ' Catch returns the pairs added so far.
                DataMapSchemaKeyList.Add(New clsDataMapField With {.SourceTable = lstKeyTableField(0).Trim, .SourceField = lstKeyTableField(1).Trim})
            Next
        Catch
            Return DataMapSchemaKeyList
        End Try

        Return DataMapSchemaKeyList
    End Function
    ''' <summary>
    ''' Shared by both List methods and holds only the latest result.
    ''' </summary>
    Private Property DataMapSchemaKeyList As New List(Of clsDataMapField)
    Public Property DataMapParentFieldList As New List(Of clsDataMapField)

End Class
