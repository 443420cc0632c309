' Holds one report definition, synchronised through cls_Sync, and builds the SQL that runs it.
' Report SQL starts from the linked builder's select in _DWZBuilder, adds this report's own
' criteria to the builder's WHERE clause, then either adds the builder's ORDER BY or wraps the
' query for paging. GetRecordCount reuses the same select and where inside a COUNT(*) query.
' AddWhereToSelect can check an edited statement with VerifySQL, which compiles it on the server
' without running it. The connection given to the constructor is used by every method, both for
' queries and for reporting errors.
Imports System.Diagnostics.CodeAnalysis
Imports DBConnector
Imports ICS_Security
Imports icsSync
Imports System.Data.SqlClient

<Serializable()>
<cls_Sync.Table("DWZ_Report", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_DWZ_Report
    Inherits cls_Sync

#Region "structs"

#Region "Enums"
    ''' <summary>
    ''' Picks the word that GenerateWhere puts between the FilterString values of the report
    ''' criteria; a value outside these two joins them with nothing.
    ''' </summary>
    Public Enum e_OperatorType
        OperatorAND = 0
        OperatorOR = 1
    End Enum
#End Region

#End Region

#Region "members"
    ''' <summary>
    ''' Fields marked Sync:=False stay out of synchronisation; this covers the local key, working
    ''' lists, cached objects and the _Orig_ snapshots.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long
    ''' <summary>
    ''' Stored as a local key, but the attribute marks it for lookup by GUID in DWZ_Builder when
    ''' synchronised, as with the user keys below.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Builder", GUIDLookup:=True,
                    GUIDLookupTable:="DWZ_Builder")>
    Public DWZBuilderID As Long
    <cls_Sync.Field(Sync:=True)>
    Public Name As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Description As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public OperatorType As e_OperatorType = e_OperatorType.OperatorAND
    <cls_Sync.Field(Sync:=True, DependantClass:="Param.ICS_FORMS_TYPE")>
    Public TypeID As Long
    <cls_Sync.Field(Sync:=True)>
    Public IsModified As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date ' date of the last modification or creation.
    <cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True,
                    GUIDLookupTable:="User")>
    Public LastUserID As Long
    <cls_Sync.Field(Sync:=True)>
    Public CreatedDate As Date
    <cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True,
                    GUIDLookupTable:="User")>
    Public CreatedByID As Long
    <cls_Sync.Field(Sync:=True)>
    Public ExportXLSX As YesNoType = YesNoType.No

    <cls_Sync.Field(Sync:=True)>
    Public ExportPDF As YesNoType = YesNoType.No

    <cls_Sync.Field(Sync:=True)>
    Public ExportHTML As YesNoType = YesNoType.No

    <cls_Sync.Field(Sync:=True)>
    Public ExportTXT As YesNoType = YesNoType.No

    ''' <summary>
    ''' Backing value for ExportFilePath. The property is the synchronised member, so the raw text
    ''' is excluded here.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Private _ExportFilePath As String
    <cls_Sync.Field(Sync:=True)>
    Public ExportFileName As String

    <cls_Sync.Field(Sync:=True)>
    Public ExportTXTFieldSeperator As String = ","

    <cls_Sync.Field(Sync:=True)>
    Public ExportFileExtension As String = "csv"

    <cls_Sync.Field(Sync:=True)>
    Public ExportTXTFileIncludesHeaders As YesNoType = YesNoType.Yes

    <cls_Sync.Field(Sync:=True)>
    Public Active As YesNoType = YesNoType.Yes

    <cls_Sync.Field(Sync:=True)>
    Public AutoRowHeight As YesNoType = YesNoType.Yes
    <cls_Sync.Field(Sync:=True)>
    Public FitColumnsToWindow As YesNoType = YesNoType.Yes
    <cls_Sync.Field(Sync:=True)>
    Public ShowGroupFooters As YesNoType = YesNoType.Yes

    ''' <summary>
    ''' Loaded and kept outside the sync fields. GenerateWhere reads these in list order, and
    ''' GetMainCriteria returns the first one flagged as main.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public ReportCriteria As New List(Of cls_DWZ_Report_Criteria)
    <cls_Sync.Field(Sync:=False)>
    Public DWZReportColumns As New List(Of cls_DWZ_Report_Column)

    ''' <summary>
    ''' Must be set before GenerateSelect, GenerateOrderBy, GenerateWhere or paging is used, since
    ''' each of them calls it directly.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public _DWZBuilder As cls_DWZ_Builder

    ''' <summary>
    ''' Filled by LoadCriteriaSearchType, but only when the constructor that takes a connection is
    ''' used.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public _CriteriaSearchType As List(Of cls_DWZ_Report_Criteria.CriteriaSearchType)
    <cls_Sync.Field(Sync:=False)>
    Public _TaskSchedule As cls_TaskSchedule

    <cls_Sync.Field(Sync:=False)>
    Public _Orig_TaskSchedule As cls_TaskSchedule

    <cls_Sync.Field(Sync:=False)>
    Private _typConnection As clsConnectionVars

    <cls_Sync.Field(Sync:=False)>
    Public _Orig_TypeID As Long

    <cls_Sync.Field(Sync:=False)>
    Public _Orig_ID As Long
    <cls_Sync.Field(Sync:=False)>
    Public _AffirmedSaveAsNew As Boolean = False

#End Region

#Region "Scalar Properties"

    ''' <summary>
    ''' Returns the first criterion whose IsMainCriteria is Yes, or Nothing if the list has none.
    ''' </summary>
    Public Function GetMainCriteria() As cls_DWZ_Report_Criteria
        Try
            For Each criteria In ReportCriteria
                If criteria.IsMainCriteria = YesNoType.Yes Then
                    GetMainCriteria = criteria
                    Exit For
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

    ''' <summary>
    ''' True when the current task schedule differs from the snapshot in _Orig_TaskSchedule. The
    ''' comparison skips _typConnection, so a different connection object alone does not count as a
    ''' change.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property IsDirty_Schedule() As Boolean
        Get
            Dim tList As New List(Of String)
            Dim tSkipList() As String = {"_typConnection"}
            If Not clsCommonFunctions.EqualClassValues(_typConnection, _TaskSchedule, _Orig_TaskSchedule, tList, tSkipList) Then
                Return True
            End If
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Whenever the value is non-empty, the getter returns it with exactly one trailing backslash.
    ''' For example, "C:\out\\" and "C:\out" both come back as "C:\out\". An empty or Nothing value
    ''' returns "".
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public Property ExportFilePath() As String
        Get
            If _ExportFilePath <> "" Then
                Return _ExportFilePath.TrimEnd("\"c) & "\"
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            _ExportFilePath = Value
        End Set
    End Property

    <cls_Sync.Field(Sync:=False)>
    Public Const ExportFilenameVariableDate As String = "<<DATE>>"
    <cls_Sync.Field(Sync:=False)>
    Public Const ExportFilenameVariableTime As String = "<<TIME>>"

    ''' <summary>
    ''' Replaces &lt;&lt;DATE&gt;&gt; with the current date as yyyyMMdd and &lt;&lt;TIME&gt;&gt;
    ''' with the time as HHmmss. Appending "" first turns a Nothing ExportFileName into an empty
    ''' string.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property ExportFileNameWithReplacements() As String
        Get
            ' Now is read once for each token, so if the clock crosses midnight between the two
            ' calls, the date and time come from different moments.
            Return (ExportFileName & "").Replace(ExportFilenameVariableDate, Format(Now, "yyyyMMdd")).Replace(
                ExportFilenameVariableTime, Format(Now, "HHmmss"))
        End Get
    End Property


#Region "Initialization / Destruction"

    ''' <summary>
    ''' Saves the connection first, because LoadCriteriaSearchType and the error handler both depend
    ''' on it.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            Call LoadCriteriaSearchType()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                  MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Leaves the connection and the search-type list unset. Members that query the database or
    ''' report errors need the other constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds one CriteriaSearchType for each row of the DWZ_CRITERIA_SEARCH_TYPE parameter set, in
    ''' Numfield2 order. Textfield1 to 3 hold the tooltips, Flagfield1 to 3 say which data types
    ''' apply, and Numfield1 gives the enum value.
    ''' </summary>
    Private Function LoadCriteriaSearchType()
        Try
            Dim dsCST As DataSet
            Dim dsView As DataView

            _CriteriaSearchType = New List(Of cls_DWZ_Report_Criteria.CriteriaSearchType)
            dsCST = clsParamVar.GetDataset(_typConnection, "DWZ_CRITERIA_SEARCH_TYPE", True, True, False)
            dsView = dsCST.Tables(0).DefaultView
            dsView.Sort = "Numfield2"

            For Each rowView As DataRowView In dsView
                Dim obj As New cls_DWZ_Report_Criteria.CriteriaSearchType
                obj.Code = rowView.Item("Code").ToString
                obj.Description = rowView.Item("Description").ToString
                obj.TextTooltip = rowView.Item("Textfield1").ToString
                obj.NumberTooltip = rowView.Item("Textfield2").ToString
                obj.DateTooltip = rowView.Item("Textfield3").ToString

                ' A flag counts as applying only when the column equals YesNoType.Yes; every other
                ' value gives False.
                obj.AppliesToText = (rowView.Item("Flagfield1") = YesNoType.Yes)
                obj.AppliesToNumber = (rowView.Item("Flagfield2") = YesNoType.Yes)
                obj.AppliesToDate = (rowView.Item("Flagfield3") = YesNoType.Yes)

                obj.SearchTypeEnum = rowView.Item("Numfield1")
                _CriteriaSearchType.Add(obj)
            Next
            dsCST.Dispose()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                  MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

    <SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
    Public Function GenerateSelect(ByVal bIncludeNaturalDisplayOrder As Boolean, Optional lTopRows As Long = 0,
                                   Optional bIncludeWhere As Boolean = False) As String
        ' Starts as an empty string, so a failure in the builder returns "" after the error is
        ' reported.
        GenerateSelect = String.Empty

        Try
            ' The builder produces the whole select; this report only passes on the top-rows
            ' count, the natural-order flag and whether the builder's own WHERE should be
            ' included.
            GenerateSelect = _DWZBuilder.SQLString(bIncludeWhere, False, lTopRows, bIncludeNaturalDisplayOrder, False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                  MsgBoxStyle.Critical)
        End Try
    End Function

    Public Function GenerateOrderBy() As String
        GenerateOrderBy = String.Empty
        Try
            GenerateOrderBy = _DWZBuilder.GenerateSQLSortBy()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                  MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Joins every non-empty criterion filter with the AND/OR operator, then merges the result with
    ''' the builder's WHERE. With no report filters, the builder's WHERE is returned as it is.
    ''' </summary>
    Public Function GenerateWhere() As String
        Dim strOperator As String
        GenerateWhere = String.Empty
        Try
            strOperator = ""
            Select Case OperatorType
                Case e_OperatorType.OperatorAND
                    strOperator = " AND "
                Case e_OperatorType.OperatorOR
                    strOperator = " OR "
                Case Else
                    strOperator = ""
            End Select

            For Each criteria In ReportCriteria
                Dim sCriteria As String
                sCriteria = criteria.FilterString
                If sCriteria <> "" Then
                    ' Each filter is added with the operator in front, so the text always starts
                    ' with a leading " AND " or " OR " that the branches below remove.
                    GenerateWhere = GenerateWhere & strOperator & sCriteria
                End If
            Next
            If GenerateWhere.Trim <> "" Then
                If _DWZBuilder.GenerateSQLWhere() = "" Then
                    ' The builder has no WHERE, so this one starts the clause. TrimStart removes
                    ' leading characters from the sets A, N, D and then O, R, which removes the
                    ' first operator.
                    GenerateWhere = " WHERE " & GenerateWhere.Trim.TrimStart("AND".ToArray()).TrimStart("OR".ToArray())
                Else
                    ' Cutting off strOperator.Length characters removes the leading operator. The
                    ' report filters are then wrapped in parentheses so that OR joins cannot widen
                    ' the builder's own conditions. For example, " OR a=1 OR b=2" becomes
                    ' "<builder where> AND (a=1 OR b=2)".
                    GenerateWhere = _DWZBuilder.GenerateSQLWhere() & vbCrLf & " AND (" & GenerateWhere.Substring(strOperator.Length) & ")"
                End If
            Else
                GenerateWhere = _DWZBuilder.GenerateSQLWhere
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                  MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Special case: when the select ends in ") AS dt", the alias is taken off, the where is put
    ''' inside, and the alias is added back. The result is kept only if the server accepts it.
    ''' </summary>
    Public Function AddWhereToSelect(ByVal sSelect As String, ByVal sWhere As String) As String
        ' If sQuery does not end with "AS dt" then the original sql statement
        ' must be enclosed in parentheses and aliased as dt.
        ' Criteria for restricting results will be added to the end of the query
        AddWhereToSelect = ""
        Try

            Dim sDataTableConst As String = ""
            Dim iDataTableConst As Integer = -1

            ' Drops one trailing CRLF, so the EndsWith test is not thrown off by the line break
            ' that GetSQLStatement adds.
            If sSelect.EndsWith(vbCrLf) Then
                sSelect = sSelect.Substring(0, sSelect.Length - 2)
            End If
            AddWhereToSelect = sSelect
            If AddWhereToSelect.EndsWith(") AS dt") Then
                sDataTableConst = ") AS dt"
                iDataTableConst = AddWhereToSelect.LastIndexOf(sDataTableConst)
                ' A match at index 0 would mean the whole string is the alias text, so only a
                ' later match is stripped.
                If iDataTableConst > 0 Then
                    AddWhereToSelect = AddWhereToSelect.Substring(0, AddWhereToSelect.Length - sDataTableConst.Length)
                End If
            End If

            AddWhereToSelect = AddWhereToSelect & vbCrLf & sWhere

            If iDataTableConst > 0 And sDataTableConst > "" Then
                AddWhereToSelect = AddWhereToSelect & vbCrLf & sDataTableConst
                If VerifySQL(AddWhereToSelect) = False Then
                    ' When the placement inside the parentheses does not compile, the where is
                    ' appended after the alias instead.
                    AddWhereToSelect = sSelect & vbCrLf & sWhere
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                  MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Compiles the statement on the server with SET NOEXEC ON, so nothing runs. A SqlException
    ''' from compiling gives False. Any other failure, such as a connector that is not SQLServer, is
    ''' reported and also gives False.
    ''' </summary>
    Public Function VerifySQL(ByVal sSQL As String)
        Try
            Dim dt As DataTable = New DataTable

            sSQL = "SET NOEXEC ON" & vbCrLf & sSQL & vbCrLf & "SET NOEXEC OFF"
            ' After NOEXEC is switched off, SELECT 1 gives the adapter a result set to fill when
            ' the check passes.
            sSQL = sSQL & vbCrLf & "SELECT 1"

            Try
                Using conn As SqlConnection =
                              New SqlConnection("Server=" & CType(_typConnection.dbcConnector, SQLServer).IPAddress & "," &
                                                CType(_typConnection.dbcConnector, SQLServer).PortNo & ";Database=" &
                                                CType(_typConnection.dbcConnector, SQLServer).DatabaseName & ";User Id=" &
                                                CType(_typConnection.dbcConnector, SQLServer).UserName & ";Password=" &
                                                CType(_typConnection.dbcConnector, SQLServer).Password)
                    conn.Open()

                    Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sSQL, conn)
                        da.Fill(dt)
                    End Using

                    conn.Close()
                End Using
                Return True

            Catch sqlEx As SqlException
                Return False
            End Try

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                  MsgBoxStyle.Critical)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Builds the full report query as select, then where, then either the order or paging.
    ''' iPageNumber counts from 1; a value of 0 or 1 returns the first page.
    ''' </summary>
    <SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
    Public Function GetSQLStatement(Optional ByVal iTopRows As Integer = 0, Optional ByVal iPageNumber As Integer = 0) As String
        GetSQLStatement = String.Empty

        Try
            Dim sWhere As String = ""

            GetSQLStatement = GenerateSelect(False)
            GetSQLStatement = GetSQLStatement & vbCrLf
            'My function for generating where statement from column filters
            sWhere = GenerateWhere()
            ' The where goes in through AddWhereToSelect rather than plain concatenation, so
            ' selects wrapped as "AS dt" still get their filters inside the parentheses.
            GetSQLStatement = AddWhereToSelect(GetSQLStatement, sWhere)


            GetSQLStatement = GetSQLStatement & vbCrLf

            'if To return top x rows, job statistics grid will call this sub to set a page in the grid
            If iTopRows > 0 Then
                ' The return value is passed by reference, so SetSQLToPage rewrites it in place.
                ' In this branch the paging query supplies its own ordering.
                SetSQLToPage(GetSQLStatement, iTopRows, iPageNumber)
            Else
                GetSQLStatement = GetSQLStatement & GenerateOrderBy()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                  MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Counts the rows the report would return, using the same select and where as GetSQLStatement
    ''' but with no ordering or paging. It returns 0 for empty SQL, an empty result or an error.
    ''' </summary>
    Public Function GetRecordCount() As Long
        Dim sSQL As String = ""
        Try
            Dim dsData As DataSet
            Dim sb As New Text.StringBuilder

            sSQL = GenerateSelect(False)
            sSQL = sSQL & GenerateWhere()

            If sSQL.Trim = "" Then
                Return 0
            End If

            'Remove Select and columns
            Dim iColumnEndIndex As Integer
            iColumnEndIndex = InStr(sSQL, "*")
            If iColumnEndIndex > 1 Then
                ' InStr counts from 1, so Substring(index - 2) starts one character before the
                ' "*". For "SELECT * FROM t", InStr gives 8 and the text kept is " * FROM t".
                sSQL = sSQL.Substring(iColumnEndIndex - 2)
            Else
                ' When there is no usable "*", the text after the first "SELECT" is kept: position
                ' + 5 in 0-based terms is just past the keyword.
                sSQL = sSQL.Substring(InStr(sSQL.ToUpper, "SELECT") + 5)
            End If

            'Add Select and where
            sb.Append("SELECT COUNT(*) AS NumRecords FROM (SELECT")
            sb.Append(sSQL)
            sb.Append(") AS Records")
            sSQL = sb.ToString

            ' The count runs on a connector obtained through Clone, which is opened and closed
            ' here.
            Dim cn As iDatabaseInterface = _typConnection.dbcConnector.Clone
            cn.OpenConnection()
            dsData = cn.GetDataSet(sSQL)
            cn.CloseDatabase()

            If cn.DatasetIsEmpty(dsData) = TrueFalseErrorType.False Then
                Return dsData.Tables(0).Rows(0)(0)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                  MsgBoxStyle.Critical)
            Return 0

        End Try
        Return 0

    End Function


    ''' <summary>
    ''' Rewrites sSQL into a TOP query for page 1, or a ROW_NUMBER window query for later pages. It
    ''' cuts off the leading SELECT the same way GetRecordCount does.
    ''' </summary>
    Private Sub SetSQLToPage(ByRef sSQL As String, ByVal iTopRows As Integer, ByVal iPageNumber As Integer)
        Try
            If sSQL.Trim = "" Then Exit Sub
            Dim sbwhere As String = ""
            'Remove Select and columns
            Dim iColumnEndIndex As Integer
            iColumnEndIndex = InStr(sSQL, "*")
            If iColumnEndIndex > 1 Then
                sbwhere = sSQL.Substring(iColumnEndIndex - 2)
            Else
                sbwhere = sSQL.Substring(InStr(sSQL.ToUpper, "SELECT") + 5)
            End If

            If iTopRows > 0 Then
                Dim sb As New Text.StringBuilder

                If iPageNumber > 1 Then
                    sb.Append("SELECT * FROM (SELECT ROW_NUMBER() OVER ( ")

                    If GenerateOrderBy() = "" Then
                        ' ROW_NUMBER needs an ORDER BY. When the builder has none, ordering by
                        ' @@rowcount lets the query compile without setting a real order.
                        sb.Append("ORDER BY @@rowcount")
                    Else
                        sb.Append(GenerateOrderBy)
                    End If
                    sb.Append(") AS _icsOrderByForPaging, ")
                    sb.Append(sbwhere)
                    ' Row numbers start at 1, so page 3 with 20 rows selects 41 through 60.
                    sb.Append(") AS DBGridLines WHERE _icsOrderByForPaging BETWEEN " & ((iPageNumber - 1) * iTopRows) + 1)
                    sb.Append(" AND " & (iPageNumber * iTopRows))
                    sb.Append(" ORDER BY _icsOrderByForPaging")
                Else
                    ' Page 1 (or a page number of 0) needs no window: TOP plus the builder's order
                    ' returns the first iTopRows rows.
                    sb.Append("SELECT TOP " & iTopRows & " ")
                    sb.Append(sbwhere & GenerateOrderBy)
                End If
                sSQL = sb.ToString
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex,
                                                  MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
