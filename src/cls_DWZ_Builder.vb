' Builds SQL Server SELECT text from a model of views and fields that a tree of database objects
' and a grid preview edit, or from a hand-written SQL string when UseManualSQLString is Yes.
' Callers normally read SQLString, which calls GenerateSQLSelect; that method calls
' WrapSQLInSelectDatatable for manual SQL or composes the column list and FROM/JOIN clause itself,
' and both paths draw on GenerateSQLWhere and GenerateSQLSortBy. The Views and Fields lists are
' the shared state: tree-node and grid helpers add and remove entries, keep FieldOrder and
' ViewOrder gap-free, and keep aliases unique. Every catch block reports through the connection
' passed to the first constructor.
Imports System.Reflection
Imports System.Windows.Forms
Imports DBConnector

<icsSync.cls_Sync.Table("DWZ_Builder", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_DWZ_Builder
    Inherits icsSync.cls_Sync
    Implements ICloneable

    ''' <summary>
    ''' Object kept in a TreeNode's Tag so that AddField and GetFieldUsingNode can read the column's
    ''' SQL type when a field node is added or looked up.
    ''' </summary>
    Public Class nodeExtraInfo
        Public SQLDataType As cls_DWZ_Builder_Field.enumSQLDataType
    End Class

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public Name As String = ""
    <icsSync.cls_Sync.Field(sync:=True)>
    Public Description As String = ""

    <icsSync.cls_Sync.Field(sync:=True)>
    Public UseManualSQLString As DBConnector.YesNoType = YesNoType.No
    <icsSync.cls_Sync.Field(sync:=True)>
    Public ManualSQLString As String = ""

    <icsSync.cls_Sync.Field(sync:=False)>
    Public Views As New List(Of cls_DWZ_Builder_View)
    <icsSync.cls_Sync.Field(sync:=False)>
    Public Fields As New List(Of cls_DWZ_Builder_Field)
    ''' <summary>
    ''' Only sqlFilterString feeds the generated SQL; GenerateSQLWhere reads it.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=True)>
    Public dxFilterString As String
    <icsSync.cls_Sync.Field(sync:=True)>
    Public sqlFilterString As String

    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.ICS_FORMS_TYPE")>
    Public TypeID As Long

    <icsSync.cls_Sync.Field(sync:=True)>
    Public IsModified As YesNoType = YesNoType.No
    <icsSync.cls_Sync.Field(sync:=True)>
    Public LastUpdated As Date

    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public LastUserID As Long
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public CreatedDate As Date
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public CreatedByID As Long

    <icsSync.cls_Sync.Field(sync:=True)>
    Public Active As DBConnector.YesNoType = YesNoType.Yes
    <icsSync.cls_Sync.Field(sync:=False)>
    Private _typConnection As clsConnectionVars

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _Orig_TypeID As Long
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _Orig_ID As Long

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _AffirmedSaveAsNew As Boolean = False

    ''' <summary>
    ''' Stores the connection whose chlHandler receives the errors caught by every method of this
    ''' class.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New()
        _typConnection = typConnection
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' When manual SQL is combined with bIncludeWhere, GenerateSQLSelect has already appended ORDER
    ''' BY on both of its manual paths, so this getter does not append a second one.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SQLString(bIncludeWhere As Boolean, bIncludeOrder As Boolean, Optional iTopRows As Integer = 0, Optional IncludeNaturalDisplayOrder As Boolean = False, Optional bDontWrapInSelectTop As Boolean = False) As String
        Get
            Dim s As String = GenerateSQLSelect(iTopRows, IncludeNaturalDisplayOrder, bDontWrapInSelectTop, bIncludeWhere)
            If bIncludeOrder AndAlso Not (Me.UseManualSQLString = YesNoType.Yes AndAlso bIncludeWhere) Then
                s &= vbNewLine & GenerateSQLSortBy()
            End If

            Return s
        End Get
    End Property

    ''' <summary>
    ''' Returns the literal "Error" when a join has no target, returns an empty string if an
    ''' exception occurs, and may set DefaultSearch on the first field as a side effect.
    ''' </summary>
    Private Function GenerateSQLSelect(iTopRows As Integer, bIncludeNaturalDisplayOrder As Boolean, Optional bDontWrapInSelectTop As Boolean = False, Optional bIncludeWhere As Boolean = False) As String
        Dim sSQL As String = String.Empty
        Dim bDefaultFieldFound As Boolean

        Try

            If Me.UseManualSQLString = YesNoType.Yes Then
                sSQL = Me.ManualSQLString
                ' Manual SQL is wrapped as a derived table named dt unless the caller asks for the
                ' raw text, in which case WHERE and ORDER BY are simply appended when
                ' bIncludeWhere is set.
                If Not bDontWrapInSelectTop Then
                    sSQL = WrapSQLInSelectDatatable(sSQL, "dt", iTopRows, bIncludeWhere)
                Else
                    If bIncludeWhere Then
                        sSQL &= vbNewLine & GenerateSQLWhere()
                        sSQL &= vbNewLine & GenerateSQLSortBy()
                    End If

                End If
                Exit Try
            End If

            'check for undefined join
            For Each v In Views
                ' Any view that declares a join but has JoinToViewID 0 cannot produce an ON
                ' clause, so generation stops and the caller receives "Error" in place of SQL.
                If v.JoinType <> cls_DWZ_Builder_View.eJoinType.None And v.JoinToViewID = 0 Then
                    sSQL = "Error"
                    Exit Try
                End If
            Next


            sSQL = "SELECT "
            ' Columns are emitted by FieldOrder, not by their position in the list; the first
            ' column gets a four-space indent and each later one starts with "  , ".
            Dim lstOrderedFields As List(Of cls_DWZ_Builder_Field) = (From x As cls_DWZ_Builder_Field In Fields Order By x.FieldOrder).ToList
            For Each fld As cls_DWZ_Builder_Field In lstOrderedFields

                sSQL &= vbNewLine
                If fld.Equals(lstOrderedFields.First) Then
                    sSQL &= "    " & fld.GetSQLColumnContent
                Else
                    sSQL &= "  , " & fld.GetSQLColumnContent
                End If
                If fld.DefaultSearch = YesNoType.Yes Then bDefaultFieldFound = True
            Next

            ' With no fields, only "SELECT" has been written, so the method returns that text
            ' without a FROM clause and before Fields(0) is read.
            If sSQL.Trim = "SELECT" Then
                Exit Try
            End If

            ' Ensures one field is flagged as default search: when none is, the first field in
            ' list order (not FieldOrder) is flagged.
            If Not bDefaultFieldFound Then
                Fields(0).DefaultSearch = YesNoType.Yes
            End If

            sSQL &= vbNewLine & "FROM "
            ' Views are written by ViewOrder; a view with no join is written as a plain table, and
            ' each joined view adds an ON clause comparing its own JoinFromField with JoinToField
            ' on the target view's alias. AS is left out when the alias equals the name, ignoring
            ' case.
            For Each dv In (From x As cls_DWZ_Builder_View In Views Order By x.ViewOrder).ToList

                If dv.JoinType = cls_DWZ_Builder_View.eJoinType.None Then
                    If dv.ViewAlias.ToUpper = dv.Name.ToUpper Then
                        sSQL &= " [" & dv.Name & "] "
                    Else
                        sSQL &= " [" & dv.Name & "] AS [" & dv.ViewAlias & "] "
                    End If
                Else
                    Select Case dv.JoinType
                        Case cls_DWZ_Builder_View.eJoinType.LeftJoin
                            sSQL &= " LEFT JOIN "
                        Case cls_DWZ_Builder_View.eJoinType.InnerJoin
                            sSQL &= " INNER JOIN "
                    End Select

                    If dv.ViewAlias.ToUpper = dv.Name.ToUpper Then
                        sSQL &= " [" & dv.Name & "] ON "
                    Else
                        sSQL &= " [" & dv.Name & "] AS [" & dv.ViewAlias & "] ON "
                    End If
                    sSQL &= " [" & dv.ViewAlias & "].[" & dv.JoinFromField & "] = "
                    sSQL &= " [" & dv.JoinToDBObject.ViewAlias & "].[" & dv.JoinToField & "] "
                End If
                sSQL &= vbNewLine
            Next

            Dim sStarSelect As String
            ' NaturalDisplayOrder is selected from the derived table's ID column, so this option
            ' needs the field list to produce a column named ID.
            If bIncludeNaturalDisplayOrder Then
                sStarSelect = " *" & vbNewLine
                sStarSelect &= ", ID AS NaturalDisplayOrder" & vbNewLine
                sStarSelect &= " "
            Else
                sStarSelect = " * "
            End If

            ' The sStarSelect text begins with a space, so iTopRows 50 gives "SELECT TOP 50 *
            ' FROM (...) AS dt", and 0 means TOP 100 PERCENT.
            If Not bDontWrapInSelectTop Then
                If iTopRows = 0 Then
                    sSQL = "SELECT TOP 100 PERCENT " & sStarSelect & " FROM (" & vbNewLine & sSQL & ") AS dt"
                Else
                    sSQL = "SELECT TOP " & iTopRows & sStarSelect & " FROM (" & vbNewLine & sSQL & ") AS dt"
                End If
            End If

            If bIncludeWhere Then
                sSQL &= vbNewLine & GenerateSQLWhere()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Finds where the outermost SELECT starts, inserts "SELECT TOP ... * FROM (" there and appends
    ''' ") AS " plus the table name, so any text before that point, such as a WITH clause, stays in
    ''' front of the wrapper.
    ''' </summary>
    Private Function WrapSQLInSelectDatatable(sSQL As String, sDataTableName As String, Optional iTopRows As Integer = -1, Optional bIncludeWhereAndOrder As Boolean = False, Optional sWhereClause As String = "") As String

        Try
            Dim i As Integer = 0
            Dim bFoundTstSelect As Boolean = False
            sSQL = sSQL.Trim()
            Dim sSqlSansBrackets As String = sSQL.ToUpper
            Dim sGrabString As String
            Dim iPos As Integer = -1

            ' An empty sWhereClause is replaced by the filter-based WHERE clause; the sort clause
            ' is always built but only appended when bIncludeWhereAndOrder is set.
            If sWhereClause.Trim() = "" Then
                sWhereClause = GenerateSQLWhere()
            End If
            Dim sSortByClause As String = GenerateSQLSortBy()

            ' The scan runs on an upper-cased copy so "select" matches too; a SELECT with "(" or
            ' "=" in the up to three characters before it is taken as a subquery and skipped.
            ' Example: in "WITH x AS (SELECT 1 AS a) SELECT * FROM x" the first SELECT follows "S
            ' (" and is skipped; the second follows ") " and becomes the insert point.
            While i >= 0
                i = sSqlSansBrackets.IndexOf("SELECT", i)
                If i < 0 Then Exit While 'found no select so don't wrap
                If i >= 2 Then
                    'check for x( by referencing backwards by two chars
                    sGrabString = sSQL.Substring(Math.Max(i - 3, 0), Math.Min(i, 3))
                    If sGrabString.Contains("(") Or sGrabString.Contains("=") Then
                        'not select insert top statement, continue look for better SELECT
                        i = i + 1
                        Continue While
                    End If
                End If
                bFoundTstSelect = True
                iPos = sSqlSansBrackets.IndexOf("(", i)
                Exit While
            End While

            ' Text already ending in ") AS dt" is treated as wrapped, so running the method twice
            ' does not nest a second TOP.
            If sSQL.EndsWith(") AS " & sDataTableName) Then
                'already wrapped in SELECT TOP NNN
                'do nothing
            Else
                ' With no SELECT found, i is -1 after the scan, so it is reset to 0 to insert at
                ' the start of the string.
                If Not bFoundTstSelect Then i = 0 'if no select found, then use start of string for top
                If iTopRows <= 0 Then
                    sSQL = sSQL.Insert(i, "SELECT TOP 100 PERCENT * FROM (")
                Else
                    sSQL = sSQL.Insert(i, "SELECT TOP " & iTopRows.ToString() & " * FROM (")
                End If
                sSQL &= ") AS " & sDataTableName
            End If

            If bIncludeWhereAndOrder Then
                sSQL &= vbNewLine & sWhereClause
            End If

            If bIncludeWhereAndOrder Then
                sSQL &= vbNewLine & sSortByClause
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns an empty string when the filter is empty or Nothing (VB compares Nothing equal to
    ''' ""), keeps a filter already starting with WHERE, and otherwise prefixes it. Example: "Status
    ''' = 1" gives " WHERE" + newline + "Status = 1 ".
    ''' </summary>
    Public Function GenerateSQLWhere() As String
        Dim sWhere As String = String.Empty

        Try
            If sqlFilterString = "" Then Return ""
            If sqlFilterString.ToUpper.Trim.StartsWith("WHERE") Then
                sWhere = " " & Me.sqlFilterString & " "
            Else
                sWhere = " WHERE" & vbNewLine & Me.sqlFilterString & " "
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sWhere

    End Function

    Public Function GenerateSQLSortBy() As String
        Dim sSQL As String = ""

        Try
            Dim intSort As New List(Of Integer)
            For Each fld In Fields
                If fld.SortBy = YesNoType.Yes Then
                    intSort.Add(fld.SortOrder)
                End If
            Next
            intSort.Sort()

            ' Sorted fields are written in SortOrder sequence; nText columns are cast to
            ' NVARCHAR(MAX) because SQL Server cannot order by text or ntext. Example: A ascending
            ' at order 1 and B descending at order 2 give " ORDER BY  [A]  ASC, [B]  DESC ".
            For Each fld In (From x In Fields Where x.SortBy = YesNoType.Yes Order By x.SortOrder).ToList
                Select Case fld.SqlDataType
                    Case cls_DWZ_Builder_Field.enumSQLDataType.nText
                        sSQL &= " CAST([" & fld.FieldAlias & "] AS NVARCHAR(MAX)) " & IIf(fld.SortAscending = YesNoType.Yes, " ASC,", " DESC,")
                    Case Else
                        sSQL &= " [" & fld.FieldAlias & "] " & IIf(fld.SortAscending = YesNoType.Yes, " ASC,", " DESC,")
                End Select
            Next

            ' Each entry ends with a comma, so the last one is trimmed before ORDER BY is
            ' prefixed; with no sorted fields the result stays empty.
            If sSQL <> "" Then sSQL = " ORDER BY " & sSQL.TrimEnd(CChar(",")) & " "

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Maps a SQL Server type name, ignoring case, onto the field type enum: varchar is grouped
    ''' with nvarchar, text with ntext, numeric with decimal, and varbinary, image and filestream
    ''' with Binary. Unknown names, and a Nothing argument (which throws and is caught), give
    ''' Unknown.
    ''' </summary>
    Public Function GetSQLDataType(sDataType As String) As cls_DWZ_Builder_Field.enumSQLDataType
        Try

            Select Case sDataType.ToLower
                Case "int" : Return cls_DWZ_Builder_Field.enumSQLDataType.int
                Case "decimal" : Return cls_DWZ_Builder_Field.enumSQLDataType.decimalNumber
                Case "numeric" : Return cls_DWZ_Builder_Field.enumSQLDataType.decimalNumber
                Case "datetime" : Return cls_DWZ_Builder_Field.enumSQLDataType.dateTime
                Case "bit" : Return cls_DWZ_Builder_Field.enumSQLDataType.bit
                Case "nvarchar" : Return cls_DWZ_Builder_Field.enumSQLDataType.nVarChar
                Case "varchar" : Return cls_DWZ_Builder_Field.enumSQLDataType.nVarChar
                Case "text" : Return cls_DWZ_Builder_Field.enumSQLDataType.nText
                Case "ntext" : Return cls_DWZ_Builder_Field.enumSQLDataType.nText
                Case "bigint" : Return cls_DWZ_Builder_Field.enumSQLDataType.bigInt
                Case "smallint" : Return cls_DWZ_Builder_Field.enumSQLDataType.smallInt
                Case "varbinary" : Return cls_DWZ_Builder_Field.enumSQLDataType.Binary
                Case "image" : Return cls_DWZ_Builder_Field.enumSQLDataType.Binary
                Case "filestream" : Return cls_DWZ_Builder_Field.enumSQLDataType.Binary
                Case Else : Return cls_DWZ_Builder_Field.enumSQLDataType.Unknown
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return cls_DWZ_Builder_Field.enumSQLDataType.Unknown

    End Function

    Public ReadOnly Property AnyVirtualFields As Boolean
        Get
            If Me.Fields Is Nothing Then Return False
            For Each fld In Me.Fields
                If fld.IsVirtual = YesNoType.Yes Then Return True
            Next
            Return False
        End Get
    End Property

    Public Sub CheckFieldAliasIsValid(ByRef typFieldToCheck As cls_DWZ_Builder_Field, Optional iIncrement As Integer = 0)
        'This function could probably get caught in a loop if a high recursion is
        'required. Recursion is required to ensure it checks previously checked names
        'ie: fieldname, FieldName1, Fieldname2 etc. If the first item has a 1 appended to it
        'it can collide with a preexisting 1

        Try
            ' Each collision raises iIncrement and appends it to the alias as it now stands, then
            ' rescans from the start. Example: "Name" clashing becomes "Name1"; if "Name1" also
            ' exists it becomes "Name12".
            For Each fld As cls_DWZ_Builder_Field In Fields
                If Not fld.Equals(typFieldToCheck) Then
                    If fld.FieldAlias.ToLower = typFieldToCheck.FieldAlias.ToLower Then
                        iIncrement = iIncrement + 1
                        typFieldToCheck.FieldAlias &= iIncrement.ToString
                        CheckFieldAliasIsValid(typFieldToCheck, iIncrement)
                    End If
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Compares against field Name, case-sensitively, and returns the first free VirtualFieldN
    ''' counting from 1. Example: with VirtualField1 and VirtualField2 taken, it returns
    ''' VirtualField3.
    ''' </summary>
    Public Function GetUniqueVirtualFieldName() As String
        Dim sFieldName As String = ""
        Try
            Dim AddSuffix As Integer = 1
            sFieldName = "VirtualField" & AddSuffix.ToString
            While (From x As cls_DWZ_Builder_Field In Fields Where x.Name = sFieldName).ToList.Count > 0
                AddSuffix += 1
                sFieldName = "VirtualField" & AddSuffix.ToString
            End While
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sFieldName
    End Function

    ''' <summary>
    ''' The alias match ignores case and returns the first match, or Nothing when no field has that
    ''' alias.
    ''' </summary>
    Public Function GetFieldUsingAlias(sAlias As String) As cls_DWZ_Builder_Field
        Try
            For Each fld In Me.Fields
                If fld.FieldAlias.ToUpper = sAlias.ToUpper Then Return fld
            Next
            Return Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only child nodes count as fields; a top-level node gives Nothing. The node's Tag must be a
    ''' nodeExtraInfo.
    ''' </summary>
    Public Function GetFieldUsingNode(node As TreeNode) As cls_DWZ_Builder_Field
        Dim pfldFound As cls_DWZ_Builder_Field = Nothing

        Try
            'Values stored in node tree include what? (Node text is good enough) all we confirm here
            'is that it is a field not a view.
            If node.Parent IsNot Nothing Then
                Dim nei As nodeExtraInfo = CType(node.Tag, nodeExtraInfo)
                ' A name match (ignoring case) copies the node's SQL type onto that field before
                ' ownership is checked, and the field is returned only if its parent view's name
                ' equals the name of the view behind the node's parent. A match belonging to
                ' another view is dropped and the search goes on.
                For Each pfld In Me.Fields
                    If pfld.Name.ToUpper = node.Text.ToUpper Then
                        Dim pVw As cls_DWZ_Builder_View = GetViewUsingNode(node.Parent)
                        'Now maybe set y-SQLDataType
                        pfld.SqlDataType = nei.SQLDataType

                        pfldFound = pfld
                        If pVw IsNot Nothing AndAlso pfld._ParentObject IsNot Nothing Then
                            If pfld._ParentObject.Name.ToUpper = pVw.Name.ToUpper Then
                                Return pfldFound
                            Else
                                pfldFound = Nothing
                            End If
                        ElseIf pfld._ParentObject.Name.ToUpper = pVw.Name.ToUpper Then
                        End If
                    End If

                Next
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return pfldFound
    End Function

    Public Function AddField(node As TreeNode) As Boolean
        Try
            ' GetFieldUsingNode returns Nothing when no field matches, and Contains(Nothing) is
            ' False, so only a field already present for this exact view and column stops the add.
            If Me.Fields.Contains(GetFieldUsingNode(node)) Then Return False

            Dim fld As New cls_DWZ_Builder_Field
            Dim nei As nodeExtraInfo = CType(node.Tag, nodeExtraInfo)
            fld.Name = node.Text
            fld.FieldAlias = node.Text
            fld._ParentObject = GetViewUsingNode(node.Parent)
            fld.SqlDataType = nei.SQLDataType

            fld.IncludeInSearch = YesNoType.No
            ' The new field goes last in display order because FieldOrder stays 0-based and
            ' gap-free; the very first field added also becomes the default search field and is
            ' included in search.
            fld.FieldOrder = Me.Fields.Count
            If Me.Fields.Count = 0 Then
                fld.DefaultSearch = YesNoType.Yes
                fld.IncludeInSearch = YesNoType.Yes
            End If
            ' Alias uniqueness is enforced before the field joins the list, so the suffixing in
            ' CheckFieldAliasIsValid only alters the new field's alias.
            Me.CheckFieldAliasIsValid(fld)
            Me.Fields.Add(fld)
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a field from a preview grid column, refusing one whose FieldName already matches an
    ''' alias (ignoring case), and attaches it to the first view, or to Nothing when there are no
    ''' views.
    ''' </summary>
    Public Function AddField(colGrid As DevExpress.XtraGrid.Columns.GridColumn, Optional lstSortFields As List(Of cls_DWZ_Builder_Field) = Nothing) As Boolean
        Try
            If (From fldSearch In Fields Where fldSearch.FieldAlias.ToUpper = colGrid.FieldName.ToUpper).ToList.Count > 0 Then Return False

            Dim fld As New cls_DWZ_Builder_Field()
            fld.Name = colGrid.FieldName
            fld.FieldAlias = colGrid.FieldName
            fld._ParentObject = (From x In Views).FirstOrDefault()
            fld.SetSqlDataType(colGrid.ColumnType)

            fld.IncludeInSearch = YesNoType.No
            fld.FieldOrder = Me.Fields.Count
            If Me.Fields.Count = 0 Then
                fld.DefaultSearch = YesNoType.Yes
                fld.IncludeInSearch = YesNoType.Yes
            End If

            fld.SortBy = YesNoType.No
            fld.SortOrder = 0
            fld.SortAscending = YesNoType.No
            ' Sort settings are taken from the entry in lstSortFields with the same Name (compared
            ' with case), so a column keeps its earlier sort; other columns are added unsorted.
            If lstSortFields IsNot Nothing AndAlso lstSortFields.Count > 0 Then
                For Each fldSort In lstSortFields
                    If fld.Name = fldSort.Name Then
                        fld.SortBy = YesNoType.Yes
                        fld.SortOrder = fldSort.SortOrder
                        fld.SortAscending = fldSort.SortAscending
                    End If
                Next
            End If

            Me.Fields.Add(fld)
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

    Public Function RemoveField(node As TreeNode) As Boolean
        Try
            Dim fldToRemove As cls_DWZ_Builder_Field = GetFieldUsingNode(node)
            If fldToRemove Is Nothing Then Return False

            ' Closes the gap left in FieldOrder. Example: orders 0,1,2,3 with 1 removed become
            ' 0,1,2.
            Dim iOrder As Integer = fldToRemove.FieldOrder
            Me.Fields.Remove(fldToRemove)

            'Set Field Order For remaining
            For Each pfld In Me.Fields
                If pfld.FieldOrder > iOrder Then
                    pfld.FieldOrder -= 1
                End If
            Next

            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

    Public Function GetDefaultSearchField() As cls_DWZ_Builder_Field
        Try
            For Each fld In Me.Fields
                If fld.DefaultSearch = YesNoType.Yes Then Return fld
            Next

            Return Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resets all three sort settings on every field, so GenerateSQLSortBy then returns an empty
    ''' string.
    ''' </summary>
    Public Sub ClearSorting()
        'Exercised when hoving between condensed / brief / detail view
        Try
            For Each fld In Me.Fields
                fld.SortOrder = 0
                fld.SortAscending = YesNoType.No
                fld.SortBy = YesNoType.No
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Only top-level nodes are views, and the node text must equal ViewAlias exactly, with case,
    ''' unlike the case-insensitive match in GetFieldUsingNode.
    ''' </summary>
    Public Function GetViewUsingNode(node As TreeNode) As cls_DWZ_Builder_View
        Try
            'Values stored in node tree include what? (Node text is good enough) all we confirm here
            'is that it is a view not a field.
            If node.Parent IsNot Nothing Then Return Nothing
            For Each pVw In Me.Views
                If pVw.ViewAlias = node.Text Then Return pVw
            Next
            Return Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends "1" on each collision and rescans. Example: "Orders" becomes "Orders1", then
    ''' "Orders11" if "Orders1" is also taken.
    ''' </summary>
    Public Sub CheckViewAliasIsValid(ByRef typViewToCheck As cls_DWZ_Builder_View)
        'See note above in CheckFieldAliasIsValid about the recursion used in this scenario
        Try
            For Each pVw As cls_DWZ_Builder_View In Me.Views
                If Not pVw.Equals(typViewToCheck) Then
                    If pVw.ViewAlias.ToLower = typViewToCheck.ViewAlias.ToLower Then
                        typViewToCheck.ViewAlias &= "1"
                        CheckViewAliasIsValid(typViewToCheck)
                    End If
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Public Function AddView(sName As String, Optional iViewOrder As Integer = 0) As cls_DWZ_Builder_View
        Try
            Dim pVw As New cls_DWZ_Builder_View
            pVw.Name = sName
            pVw.ViewAlias = pVw.Name
            ' A ViewOrder of 0, passed or defaulted, means "append last" and takes the current
            ' view count; the view is added before its alias is checked, which is fine because the
            ' check skips the view itself.
            pVw.ViewOrder = CInt(IIf(iViewOrder = 0, Me.Views.Count, iViewOrder))
            Me.Views.Add(pVw)
            Me.CheckViewAliasIsValid(pVw)
            Return pVw
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the view is not in the list; otherwise it removes the view's fields,
    ''' detaches joins that pointed to it and renumbers ViewOrder.
    ''' </summary>
    Public Function RemoveView(ByRef typViewToRemove As cls_DWZ_Builder_View) As Boolean
        Try
            Dim iOrder As Integer = typViewToRemove.ViewOrder
            If Not Me.Views.Remove(typViewToRemove) Then Return False

            'Remove any attached fields in other views
            For intIndex = Me.Fields.Count - 1 To 0 Step -1
                If Me.Fields.Item(intIndex)._ParentObject.Equals(typViewToRemove) Then
                    Me.Fields.Remove(Me.Fields(intIndex))
                End If
            Next

            'Update ViewOrder for remaining
            For Each dvw As cls_DWZ_Builder_View In Me.Views
                If dvw.JoinType <> cls_DWZ_Builder_View.eJoinType.None Then
                    If dvw.JoinToDBObject.Equals(typViewToRemove) Then
                        dvw.JoinToDBObject = Nothing
                        dvw.JoinType = cls_DWZ_Builder_View.eJoinType.None
                    End If
                End If
                ' Views after the removed one move up by one; a view that reaches order 0 loses
                ' its join because the first FROM entry is written as a plain table. Example:
                ' orders 0,1,2 with 0 removed become 0 (join cleared) and 1.
                If dvw.ViewOrder > iOrder Then
                    dvw.ViewOrder -= 1
                    If dvw.ViewOrder = 0 Then
                        'Rid its linkage as it is now first
                        dvw.JoinToDBObject = Nothing
                        dvw.JoinType = DBStructure.cls_DWZ_Builder_View.eJoinType.None
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone copies scalars and references; the two lists are then replaced with
        ' lists of per-item clones, so adding to or removing from the copy's lists leaves this
        ' instance's lists unchanged.
        Dim xDWZ As cls_DWZ_Builder = DirectCast(MyBase.MemberwiseClone, cls_DWZ_Builder)
        Try
            xDWZ.Views = (From x In Me.Views Select xClone = x.Clone).Cast(Of cls_DWZ_Builder_View)().ToList()
            xDWZ.Fields = (From x In Me.Fields Select xClone = x.Clone).Cast(Of cls_DWZ_Builder_Field)().ToList()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return xDWZ
    End Function

    ''' <summary>
    ''' Rebuilds the grid's sort from the fields marked SortBy, in SortOrder sequence, finding each
    ''' column by FieldAlias, which is the column name GenerateSQLSelect gives it.
    ''' </summary>
    Public Sub UpdateGridSortFields(gdvPreview As ICSGrid.XtraDBGridView)

        Try
            Dim lstSortInfoAdd As New List(Of DevExpress.XtraGrid.Columns.GridColumnSortInfo)
            Dim lstSortFields As New List(Of cls_DWZ_Builder_Field)
            lstSortFields = (From x In Fields Where x.SortBy = YesNoType.Yes Order By x.SortOrder).ToList()

            gdvPreview.BeginSort()

            gdvPreview.SortInfo.Clear()
            ' Leaving here still runs the Finally block, so EndSort is called and the grid ends up
            ' with no sorting when no field is sorted.
            If lstSortFields Is Nothing OrElse lstSortFields.Count = 0 Then Exit Sub

            For Each fldSort As cls_DWZ_Builder_Field In lstSortFields
                Dim col As DevExpress.XtraGrid.Columns.GridColumn = gdvPreview.Columns(fldSort.FieldAlias)
                Dim cinf As DevExpress.XtraGrid.Columns.GridColumnSortInfo
                If fldSort.SortAscending = YesNoType.Yes Then
                    cinf = New DevExpress.XtraGrid.Columns.GridColumnSortInfo(col, DevExpress.Data.ColumnSortOrder.Ascending)
                Else
                    cinf = New DevExpress.XtraGrid.Columns.GridColumnSortInfo(col, DevExpress.Data.ColumnSortOrder.Descending)
                End If
                lstSortInfoAdd.Add(cinf)
            Next

            ' All sort columns are applied in one call, inside the BeginSort/EndSort pair, so the
            ' grid sorts once rather than once per column.
            gdvPreview.SortInfo.ClearAndAddRange(lstSortInfoAdd.ToArray)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        Finally
            gdvPreview.EndSort()
        End Try

    End Sub

End Class
