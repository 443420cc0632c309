''' <summary>How many rows SearchParamID found.</summary>
Public Enum RecordsFound
    NoRecords = 0
    OneOnly = 1
    One = 1
    OneRecord = 1
    rfOneRecord = 1
    SingleRecord = 1
    FOUND_RECORDS = 1
    MoreThanOne = 2
End Enum

''' <summary>
''' The parameter manager a connection holds (clsConnectionVars.prmParameters). Every call reads the
''' PARAM table afresh through CentralHandler.DatabaseObject (callers such as clsParamVar keep their
''' own cache), puts each row's Code and Description in the user's language from PARAM_ML where a
''' translation exists, and picks the rows of one list (the Param column). Failures go to
''' CentralHandler.Err_Handler and give the empty result of the call.
''' </summary>
Public Class clsManageParameters

    ''' <summary>The handler that gives the database and the user's language and that takes the errors.</summary>
    Public Property CentralHandler As CentralHandlerLibrary.Handler

    Private Shared ReadOnly _TextColumns As String() = {"Param", "Code", "Description", "Value"}

    ''' <summary>Every PARAM row, Code and Description translated for the current language.</summary>
    Private Function LoadParams() As DataTable
        Dim dbcDatabase = CentralHandler.DatabaseObject
        Dim dtbParams As DataTable = dbcDatabase.GetDataTable("SELECT * FROM [Param]")
        If dtbParams Is Nothing Then
            Report("LoadParams", "PARAM could not be read: " & ErrorText(dbcDatabase))
            Return Nothing
        End If
        ' The base rows hold the default language; PARAM_ML is read only for another language.
        Dim typLanguage As CentralHandlerLibrary.clsLanguage = CentralHandler.Language
        Dim lLanguageID As Long = If(typLanguage Is Nothing, 0, typLanguage.CurrentLanguageID)
        If typLanguage IsNot Nothing AndAlso lLanguageID <> typLanguage.DefaultLanguageID Then
            Dim dtbParamsML As DataTable = dbcDatabase.GetDataTable("SELECT [ParamID], [LanguageID], [Code], [Description] FROM [Param_ML]")
            If dtbParamsML Is Nothing Then
                Report("LoadParams", "PARAM_ML could not be read: " & ErrorText(dbcDatabase))
                Return Nothing
            End If
            Dim dicRows As New Dictionary(Of Long, DataRow)
            For Each rowParam As DataRow In dtbParams.Rows
                dicRows(CLng(rowParam("ID"))) = rowParam
            Next
            For Each rowML As DataRow In dtbParamsML.Rows
                If IsDBNull(rowML("LanguageID")) OrElse CLng(rowML("LanguageID")) <> lLanguageID Then Continue For
                Dim rowParam As DataRow = Nothing
                If Not dicRows.TryGetValue(CLng(rowML("ParamID")), rowParam) Then Continue For
                If Not IsDBNull(rowML("Code")) AndAlso CStr(rowML("Code")) <> "" Then rowParam("Code") = rowML("Code")
                If Not IsDBNull(rowML("Description")) AndAlso CStr(rowML("Description")) <> "" Then rowParam("Description") = rowML("Description")
            Next
            dtbParams.AcceptChanges()
        End If
        Return dtbParams
    End Function

    Private Shared Function ErrorText(ByVal db As Object) As String
        Dim ex As Exception = db.GetErrorException()
        If ex Is Nothing Then Return "no rows returned"
        Return ex.Message
    End Function

    ''' <summary>A RowFilter literal: text quoted with quotes doubled.</summary>
    Private Shared Function Quote(ByVal sValue As String) As String
        Return "'" & sValue.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' A RowFilter clause comparing sColumn with vValue: as text for a text column, otherwise as a
    ''' number. Nothing when the value can't be a number of a numeric column (so nothing matches),
    ''' when PARAM could not be read, and when it has no such column (reported).
    ''' </summary>
    Private Function Condition(ByVal tbl As DataTable, ByVal sColumn As String, ByVal vValue As Object) As String
        If tbl Is Nothing Then Return Nothing
        If Not tbl.Columns.Contains(sColumn) Then
            Report("Condition", "PARAM has no column " & sColumn)
            Return Nothing
        End If
        Dim sValue As String = If(vValue Is Nothing OrElse IsDBNull(vValue), "", CStr(vValue))
        If tbl.Columns(sColumn).DataType Is GetType(String) Then Return "[" & sColumn & "] = " & Quote(sValue)
        If Not IsNumeric(sValue) Then Return Nothing
        Return "[" & sColumn & "] = " & CDec(sValue).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The rows of list sParamName matching sCondition (a RowFilter, "" for all).</summary>
    Private Function ListView(ByVal sParamName As String, ByVal bActiveOnly As Boolean, ByVal sCondition As String, ByVal sSort As String) As DataView
        Dim tbl As DataTable = LoadParams()
        If tbl Is Nothing Then Return Nothing
        Dim sFilter As String = "[Param] = " & Quote(If(sParamName, ""))
        If bActiveOnly Then sFilter &= " AND [Active] = 1"
        If sCondition <> "" Then sFilter &= " AND (" & sCondition & ")"
        Dim dv As New DataView(tbl, sFilter, sSort, DataViewRowState.CurrentRows)
        Return dv
    End Function

    Private Sub Report(ByVal sMethod As String, ByVal ex As Exception)
        If CentralHandler Is Nothing Then Throw New InvalidOperationException("clsManageParameters." & sMethod & ": no CentralHandler", ex)
        CentralHandler.Err_Handler("clsManageParameters." & sMethod, ex, MsgBoxStyle.Critical)
    End Sub

    Private Sub Report(ByVal sMethod As String, ByVal sMessage As String)
        CentralHandler.Err_Handler("clsManageParameters." & sMethod, sMessage, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>The rows of one list, as a view of a table of their own; sorted by Code when asked.</summary>
    Public Function GetParamDataView(ByVal sParamName As String, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bIncludeSorting As Boolean = False) As DataView
        Try
            Dim dtsParams As DataSet = GetParamDataset(sParamName, bActiveOnly, bIncludeSorting)
            If dtsParams IsNot Nothing Then Return dtsParams.Tables(0).DefaultView
        Catch ex As Exception
            Report("GetParamDataView", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The rows of one list as table 0 of a new DataSet; sCondition is a further WHERE clause on the
    ''' PARAM table (for example "FlagField1 = 1", or one with a subquery over PARAM), which the
    ''' database evaluates. Sorted by Code when asked, otherwise by ID.
    ''' </summary>
    Public Function GetParamDataset(ByVal sParamName As String, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bIncludeSorting As Boolean = False, Optional ByVal sCondition As String = "") As DataSet
        Try
            Dim sFilter As String = If(sCondition, "").Trim()
            If sFilter <> "" Then
                Dim tblIDs As DataTable = CentralHandler.DatabaseObject.GetDataTable("SELECT [ID] FROM [Param] WHERE " & sFilter)
                If tblIDs Is Nothing Then
                    Report("GetParamDataset", "PARAM could not be read: " & ErrorText(CentralHandler.DatabaseObject))
                    Return Nothing
                End If
                sFilter = "[ID] IN (0"
                For Each rowID As DataRow In tblIDs.Rows
                    sFilter &= "," & CLng(rowID(0))
                Next
                sFilter &= ")"
            End If
            Dim dv As DataView = ListView(sParamName, bActiveOnly, sFilter, If(bIncludeSorting, "Code", "ID"))
            If dv Is Nothing Then Return Nothing
            Dim ds As New DataSet
            ds.Tables.Add(dv.ToTable("Table"))
            Return ds
        Catch ex As Exception
            Report("GetParamDataset", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The first row of list sParamName whose search column (SearchColumn of eSearchType) equals
    ''' vSearchValue, taking rows in the order of SortColumn(eSortBy); returns its ReturnColumn(eSortBy)
    ''' column, the ID unless the sort type names another. No match gives 0 for a numeric column and
    ''' "" for a text column. The TRANSLATIONS list holds texts (Code the English text, Description
    ''' the text in the user's language): any argument form returns the Description, and the search
    ''' text itself when no row holds one.
    ''' </summary>
    Public Function GetParamID(ByVal sParamName As String, Optional ByVal eSearchType As SearchParam_Types = SearchParam_Types.NumField1, Optional ByVal vSearchValue As Object = Nothing, Optional ByVal eSortBy As SearchParam_SortByTypes = SearchParam_SortByTypes.None) As Object
        Dim bTranslation As Boolean = String.Equals(sParamName, "TRANSLATIONS", StringComparison.OrdinalIgnoreCase)
        Dim sReturn As String = If(bTranslation, "Description", ReturnColumn(eSortBy))
        Dim bText As Boolean = Array.IndexOf(_TextColumns, sReturn) >= 0 OrElse sReturn.StartsWith("TextField")
        Try
            Dim tbl As DataTable = LoadParams()
            Dim sCondition As String = Condition(tbl, SearchColumn(eSearchType), vSearchValue)
            If sCondition IsNot Nothing Then
                Dim dv As New DataView(tbl, "[Param] = " & Quote(If(sParamName, "")) & " AND " & sCondition, SortColumn(eSortBy) & ", ID", DataViewRowState.CurrentRows)
                If dv.Count > 0 Then
                    Dim v As Object = dv(0)(sReturn)
                    If Not IsDBNull(v) Then Return v
                End If
            End If
        Catch ex As Exception
            Report("GetParamID", ex)
        End Try
        If bTranslation Then Return If(vSearchValue Is Nothing OrElse IsDBNull(vSearchValue), "", CStr(vSearchValue))
        If bText Then Return ""
        Return 0L
    End Function

    ''' <summary>The parameter with this ID in list sParamName; an empty cls_Param (ID 0) when none.</summary>
    Public Function GetParamClass(ByVal sParamName As String, ByVal lParamID As Long, Optional ByVal bForceReload As Boolean = False) As cls_Param
        Return FindClass("GetParamClass", sParamName, "ID", lParamID)
    End Function

    ''' <summary>
    ''' The first parameter (lowest ID) of list sParamType whose column SearchColumn(typSortBy) equals
    ''' sValue; an empty cls_Param (ID 0) when none.
    ''' </summary>
    Public Function GetParamClass(ByVal sParamType As String, ByVal typSortBy As SearchParam_SortByTypes, ByVal sValue As Object) As cls_Param
        Return FindClass("GetParamClass", sParamType, SearchColumn(typSortBy), sValue)
    End Function

    ''' <summary>The first parameter (lowest ID) of list sParamName with this Code; an empty cls_Param when none.</summary>
    Public Function GetParamClass_Code(ByVal sParamName As String, ByVal sCode As String) As cls_Param
        Return FindClass("GetParamClass_Code", sParamName, "Code", sCode)
    End Function

    ''' <summary>
    ''' Shows in ctlText the row ctlText.ID of a table that is not a parameter list. The PARAM row
    ''' lReferenceTableID names it: Description is the table and TextField3 the (code) column shown.
    ''' An ID with no row there leaves ctlText empty.
    ''' </summary>
    Public Sub GetNonParamDetails(ByVal lReferenceTableID As Long, ByVal ctlText As Object)
        Try
            Dim tbl As DataTable = LoadParams()
            If tbl Is Nothing Then Exit Sub
            Dim rows As DataRow() = tbl.Select("[ID] = " & lReferenceTableID)
            If rows.Length = 0 Then
                Report("GetNonParamDetails", "No PARAM row " & lReferenceTableID & " names a reference table")
                Exit Sub
            End If
            Dim sTable As String = rows(0)("Description").ToString(), sColumn As String = rows(0)("TextField3").ToString()
            Dim db = CentralHandler.DatabaseObject
            Dim tblRef As DataTable = db.GetDataTable("SELECT [ID], [" & sColumn.Replace("]", "]]") & "] FROM [" & sTable.Replace("]", "]]") & "]")
            If tblRef Is Nothing Then
                Report("GetNonParamDetails", sTable & " could not be read: " & ErrorText(db))
                Exit Sub
            End If
            Dim found As DataRow() = tblRef.Select("[ID] = " & CLng(ctlText.ID))
            ctlText.Text = If(found.Length = 0, "", found(0)(1).ToString())
        Catch ex As Exception
            Report("GetNonParamDetails", ex)
        End Try
    End Sub

    Private Function FindClass(ByVal sMethod As String, ByVal sParamName As String, ByVal sColumn As String, ByVal vValue As Object) As cls_Param
        Try
            Dim tbl As DataTable = LoadParams()
            Dim sCondition As String = Condition(tbl, sColumn, vValue)
            If sCondition Is Nothing Then Return New cls_Param
            Dim dv As DataView = ListView(sParamName, False, sCondition, "ID")
            If dv.Count = 0 Then Return New cls_Param
            Dim ds As New DataSet
            ds.Tables.Add(dv.ToTable("Table"))
            Return PopulateParam(ds, 0)
        Catch ex As Exception
            Report(sMethod, ex)
        End Try
        Return New cls_Param
    End Function

    ''' <summary>
    ''' Row iRow of table 0 of ds as a cls_Param: each column named like a property of cls_Param
    ''' (ID, Param, Code, Description, Value, Active, TextField1...) sets it; DBNull leaves the default.
    ''' </summary>
    Public Function PopulateParam(ByVal ds As DataSet, ByVal iRow As Integer) As cls_Param
        Dim typParam As New cls_Param
        Try
            Dim row As DataRow = ds.Tables(0).Rows(iRow)
            For Each col As DataColumn In row.Table.Columns
                If IsDBNull(row(col)) Then Continue For
                Dim prop = GetType(cls_Param).GetProperty(col.ColumnName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase, Nothing, Nothing, Type.EmptyTypes, Nothing)
                If prop Is Nothing OrElse Not prop.CanWrite Then Continue For
                prop.SetValue(typParam, Convert.ChangeType(row(col), prop.PropertyType, Globalization.CultureInfo.InvariantCulture), Nothing)
            Next
        Catch ex As Exception
            Report("PopulateParam", ex)
        End Try
        Return typParam
    End Function

    ''' <summary>
    ''' Looks for the active rows of list sParamName whose search column equals sSearchValue (and
    ''' each column = value of hshSearchFields, if given). With exactly one, sets lID to its ID.
    ''' </summary>
    Public Function SearchParamID(ByVal sParamName As String, ByVal eSearchType As SearchParam_Types, ByVal sSearchValue As Object, ByRef lID As Long, ByVal hshSearchFields As Hashtable) As RecordsFound
        Dim sCode As String = "", sDescription As String = ""
        Return SearchParamID(sParamName, eSearchType, sSearchValue, lID, sCode, sDescription, Nothing, hshSearchFields)
    End Function

    ''' <summary>As above, and with exactly one row also sets sCode and sDescription.</summary>
    Public Function SearchParamID(ByVal sParamName As String, ByVal eSearchType As SearchParam_Types, ByVal sSearchValue As Object, ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal oOwner As Object, ByVal hshSearchFields As Hashtable) As RecordsFound
        Try
            Dim dv As DataView = SearchRows(sParamName, eSearchType, sSearchValue, hshSearchFields)
            If dv Is Nothing OrElse dv.Count = 0 Then Return RecordsFound.NoRecords
            If dv.Count > 1 Then Return RecordsFound.MoreThanOne
            lID = CLng(dv(0)("ID"))
            sCode = dv(0)("Code").ToString()
            sDescription = dv(0)("Description").ToString()
            Return RecordsFound.OneOnly
        Catch ex As Exception
            Report("SearchParamID", ex)
        End Try
        Return RecordsFound.NoRecords
    End Function

    ''' <summary>
    ''' As above, putting the ID, Code and Description of the row found, when there is exactly one,
    ''' into ctlText (a lookup text box).
    ''' </summary>
    Public Function SearchParamID(ByVal sParamName As String, Optional ByVal eSearchType As SearchParam_Types = SearchParam_Types.NumField1, Optional ByVal ctlText As Object = Nothing, Optional ByVal vSearchValue As Object = Nothing) As RecordsFound
        Try
            Dim dv As DataView = SearchRows(sParamName, eSearchType, vSearchValue, Nothing)
            If dv Is Nothing OrElse dv.Count = 0 Then Return RecordsFound.NoRecords
            If dv.Count > 1 Then Return RecordsFound.MoreThanOne
            Dim ds As New DataSet
            ds.Tables.Add(dv.ToTable("Table"))
            Dim typParam As cls_Param = PopulateParam(ds, 0)
            If ctlText IsNot Nothing Then
                ctlText.ID = typParam.ID
                ctlText.Code = typParam.Code
                ctlText.Description = typParam.Description
            End If
            Return RecordsFound.OneOnly
        Catch ex As Exception
            Report("SearchParamID", ex)
        End Try
        Return RecordsFound.NoRecords
    End Function

    Private Function SearchRows(ByVal sParamName As String, ByVal eSearchType As SearchParam_Types, ByVal vSearchValue As Object, ByVal hshSearchFields As Hashtable) As DataView
        Dim tbl As DataTable = LoadParams()
        Dim sCondition As String = Condition(tbl, SearchColumn(eSearchType), vSearchValue)
        If sCondition Is Nothing Then Return Nothing
        If hshSearchFields IsNot Nothing Then
            For Each k As DictionaryEntry In hshSearchFields
                Dim sMore As String = Condition(tbl, CStr(k.Key), k.Value)
                If sMore Is Nothing Then Return Nothing
                sCondition &= " AND " & sMore
            Next
        End If
        Return ListView(sParamName, True, sCondition, "ID")
    End Function

    ''' <summary>
    ''' Lets the user pick an active row of list sParamName in a dialog, starting from the rows whose
    ''' Code or Description begins with sSearch. A pick sets lID, puts its Code in ctlText and, when
    ''' ctlText has an ID property, its ID there too. Cancel leaves lID at 0. Returns Nothing.
    ''' </summary>
    Public Function BrowseParameter(ByVal sParamName As String, ByVal ctlText As Object, Optional ByVal oOwner As Object = Nothing, Optional ByRef lID As Long = 0, Optional ByVal sSearch As String = "", Optional ByVal oExtra As Object = Nothing) As Object
        lID = 0
        Try
            Dim dv As DataView = ListView(sParamName, True, "", "Code")
            If dv Is Nothing Then Return Nothing
            Dim s As String = If(sSearch, "").Trim()
            Using frm As New Windows.Forms.Form, lst As New Windows.Forms.ListBox
                frm.Text = sParamName
                frm.StartPosition = Windows.Forms.FormStartPosition.CenterParent
                lst.Dock = Windows.Forms.DockStyle.Fill
                Dim lstIDs As New List(Of Long)
                For Each r As DataRowView In dv
                    Dim sCode As String = r("Code").ToString(), sDesc As String = r("Description").ToString()
                    If s = "" OrElse sCode.StartsWith(s, StringComparison.OrdinalIgnoreCase) OrElse sDesc.StartsWith(s, StringComparison.OrdinalIgnoreCase) Then
                        lstIDs.Add(CLng(r("ID")))
                        lst.Items.Add(sCode & " - " & sDesc)
                    End If
                Next
                AddHandler lst.DoubleClick, Sub() If lst.SelectedIndex >= 0 Then frm.DialogResult = Windows.Forms.DialogResult.OK
                frm.Controls.Add(lst)
                If frm.ShowDialog() <> Windows.Forms.DialogResult.OK OrElse lst.SelectedIndex < 0 Then Return Nothing
                lID = lstIDs(lst.SelectedIndex)
            End Using
            For Each r As DataRowView In dv
                If CLng(r("ID")) <> lID Then Continue For
                If ctlText IsNot Nothing Then
                    ctlText.Text = r("Code").ToString()
                    If ctlText.GetType().GetProperty("ID") IsNot Nothing Then ctlText.ID = lID
                End If
                Exit For
            Next
        Catch ex As Exception
            Report("BrowseParameter", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>How many TextFieldN columns PARAM has.</summary>
    Public Function GetNumberTextFields() As Integer
        Return CountFields("GetNumberTextFields", "TextField")
    End Function

    ''' <summary>How many NumFieldN columns PARAM has.</summary>
    Public Function GetNumberNumFields() As Integer
        Return CountFields("GetNumberNumFields", "NumField")
    End Function

    ''' <summary>How many FlagFieldN columns PARAM has.</summary>
    Public Function GetNumberFlagFields() As Integer
        Return CountFields("GetNumberFlagFields", "FlagField")
    End Function

    ''' <summary>How many DateFieldN columns PARAM has.</summary>
    Public Function GetNumberDateFields() As Integer
        Return CountFields("GetNumberDateFields", "DateField")
    End Function

    ''' <summary>The largest N with a column sPrefix1 ... sPrefixN in PARAM.</summary>
    Private Function CountFields(ByVal sMethod As String, ByVal sPrefix As String) As Integer
        Try
            Dim tbl As DataTable = CentralHandler.DatabaseObject.GetDataTable("SELECT * FROM [Param] WHERE 1 = 0")
            If tbl Is Nothing Then
                Report(sMethod, "PARAM could not be read: " & ErrorText(CentralHandler.DatabaseObject))
                Return 0
            End If
            Dim n As Integer = 0
            While tbl.Columns.Contains(sPrefix & (n + 1))
                n += 1
            End While
            Return n
        Catch ex As Exception
            Report(sMethod, ex)
        End Try
        Return 0
    End Function

End Class
