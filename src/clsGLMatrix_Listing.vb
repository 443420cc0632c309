' Builds the SQL text, datasets and DataGrid table styles for three GL matrix views: the list of
' matrix names, the detail rows of one matrix header, and a wide listing that joins header,
' detail, account, location and cost centre rows with up to five lookup tables chosen at run time.
' The detail and wide views follow one chain: a GetSQL_ function concatenates the query, a Get
' function runs it through typConnection.dbcConnector, and an InitialiseDataset_ schema is
' substituted when the connector reports an error. A SetGrid_ sub then binds the result with
' DataMember "Table", and a SetTableStyle_ sub maps column styles to that same table name. Every
' member is Shared and keeps no state between calls. In the wide listing, order matters:
' SetDynamicColumns must append to the SELECT, FROM and GROUP BY fragments before the WHERE and
' GROUP BY are attached, and it restyles the grid as a side effect of building the SQL.
Imports DBConnector
Imports CentralHandlerLibrary

''' <summary>
''' Holds only Shared helpers, so callers use the class name directly. Each helper receives its
''' connection, parameter manager and error handler through typConnection and no instance is needed.
''' </summary>
Public Class clsGLMatrix_Listing

#Region "GLMatrix Name Listing"

    ''' <summary>
    ''' Returns one row per GLMatrixCodeID with its code and description text. The inner query
    ''' yields a row for every GLMatrixHeader joined to its Param row. The outer GROUP BY over the
    ''' three output columns then collapses the repeats that arise when several headers share one
    ''' code ID.
    ''' </summary>
    Public Shared Function GetSQL_GLMatrixNameListing(ByVal typConnection As clsConnectionVars) As String
        ' Starting with an empty string means a caller gets "" rather than Nothing when an
        ' exception is caught below.
        GetSQL_GLMatrixNameListing = ""
        Try
            Dim sSQL As String
            Dim sCondition As String

            sCondition = ""

            sSQL = " SELECT "
            sSQL &= " * "
            sSQL &= " FROM  "
            sSQL &= "( "
            sSQL &= "   SELECT "
            ' No comma is written between these three pieces, so the text generated for the two
            ' multilingual fields is relied on to carry its own separator before
            ' PH.[GLMatrixCodeID].
            sSQL &= "       " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "PC", "PC_ML", "GLMatrixCode")
            sSQL &= "       " & typConnection.chlHandler.GenerateMLFieldStatement("Description", "PC", "PC_ML", "GLMatrixDesc")
            sSQL &= "       PH.[GLMatrixCodeID] "
            sSQL &= "   FROM "
            sSQL &= "       [GLMatrixHeader] AS [PH] "
            sSQL &= "       INNER JOIN "
            sSQL &= "       ( "
            ' The parentheses make Param LEFT JOIN Param_ML a single unit. Params without a
            ' Param_ML row are kept, while the outer INNER JOIN still drops headers whose
            ' GLMatrixCodeID has no Param row.
            sSQL &= "           [Param] AS [PC] "
            sSQL &= "           LEFT JOIN "
            sSQL &= "           [Param_ML] AS [PC_ML] "
            sSQL &= "           ON PC.ID = PC_ML.ParamID "
            sSQL &= "       ) "
            sSQL &= "       ON PH.GLMatrixCodeID = PC.ID "
            sSQL &= sCondition
            ' A derived table in the FROM clause must have an alias, so [TB] is required even
            ' though nothing refers to it.
            sSQL &= ") AS [TB] "
            ' The GROUP BY uses the aliases produced inside the derived table. Changing the alias
            ' passed to GenerateMLFieldStatement means changing this list too.
            sSQL &= " GROUP BY "
            sSQL &= " [GLMatrixCodeID], [GLMatrixCode], [GLMatrixDesc] "

            GetSQL_GLMatrixNameListing = sSQL

        Catch ex As Exception
            ' Errors are reported by method name through the shared handler, and the function then
            ' returns its "" default.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' ********************************************************************************
    ''' <summary> Get Dataset from the database for Listing
    ''' </summary>
    ''' *******************************************************************************
    Public Shared Function GetGLMatrixNameListing(ByVal bActiveOnly As Boolean, ByVal typConnection As clsConnectionVars) As DataSet
        ' If GetParamDataset throws, this empty DataSet is what the caller receives.
        GetGLMatrixNameListing = New DataSet
        Try
            ' The names come from the parameter manager's "GL_MATRIX_NAME" group, not from the SQL
            ' built above. bActiveOnly is passed straight through.
            GetGLMatrixNameListing = typConnection.prmParameters.GetParamDataset("GL_MATRIX_NAME", bActiveOnly, True)

            ' Same post-processing as the wide listing applies. Here the table name is empty,
            ' where the detail listing passes "Table".
            gcmlFunction.SetDefault(GetGLMatrixNameListing, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' DataMember "Table" has to name a table inside the returned dataset and equal the MappingName
    ''' set in SetTableStyle_GLMatrixName. Otherwise the style is not applied to the bound rows.
    ''' </summary>
    Public Shared Sub SetGrid_GLMatrixName(ByVal grdGrid As ICSGrid.DBGrid, ByVal bActiveOnly As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            ' DataSource is assigned before DataMember so that the member name is resolved against
            ' the new dataset.
            grdGrid.DataSource = GetGLMatrixNameListing(bActiveOnly, typConnection)
            grdGrid.DataMember = "Table"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' ********************************************************************************
    ''' <summary> Sets the Style of the Grid 
    ''' </summary>
    ''' *******************************************************************************
    Public Shared Sub SetTableStyle_GLMatrixName(ByVal grdGrid As DataGrid, ByVal typConnection As clsConnectionVars)
        ' Builds a three-column style for the name grid. Go by the mapped field names rather than
        ' the variable names: colCode maps "Description", colDescription maps "Active", and colId
        ' maps "ID".
        Dim tsTableStyle As DataGridTableStyle
        Try
            tsTableStyle = New DataGridTableStyle
            Dim colCode As ICSGrid.DataGridSelectFullRow
            Dim colDescription As ICSGrid.DataGridSelectFullRow
            Dim colId As ICSGrid.DataGridSelectFullRow
            colCode = New ICSGrid.DataGridSelectFullRow
            colDescription = New ICSGrid.DataGridSelectFullRow
            colId = New ICSGrid.DataGridSelectFullRow

            ''Code
            gcmlFunction.SetGridCol(colCode, "Description", "Description", 200, HorizontalAlignment.Left, "", 1)
            ' Active and ID get an empty header and 0 where the Description column gets 200. They
            ' stay in the style so their values travel with each row without being shown as text.
            gcmlFunction.SetGridCol(colDescription, "Active", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colId, "ID", "", 0, HorizontalAlignment.Left, "", 1)

            ' MappingName "Table" ties this style to the table chosen by SetGrid_GLMatrixName's
            ' DataMember. Columns appear in the order they are added.
            With tsTableStyle
                .MappingName = "Table"
                .RowHeadersVisible = False
                'add columns to the grid
                .GridColumnStyles.Add(colCode)
                .GridColumnStyles.Add(colDescription)
                .GridColumnStyles.Add(colId)
                'allow sorting
                .AllowSorting = True
            End With

            ' A DataGrid's table style collection refuses a second style with the same
            ' MappingName. Clearing first lets this sub be called again on the same grid.
            If grdGrid.TableStyles.Count > 0 Then
                grdGrid.TableStyles.Clear()
            End If

            grdGrid.TableStyles.Add(tsTableStyle)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' ************************************************************************
    ''' <summary> Returns Dataset used for GLMatrix Name
    ''' </summary>
    ''' ************************************************************************
    Public Shared Function InitialiseDataset_GLMatrixCode() As DataSet
        ' Empty schema for the name view, with ID, code, description and Active columns in a table
        ' named "Table". There is no Try block, so an exception here reaches the caller.
        InitialiseDataset_GLMatrixCode = New DataSet

        ' The table is named "Table" so that it matches the DataMember and MappingName used by the
        ' binding and style subs.
        InitialiseDataset_GLMatrixCode.Tables.Add("Table")

        With InitialiseDataset_GLMatrixCode.Tables(0).Columns
            .Add(New DataColumn("ID", GetType(Long)))
            .Add(New DataColumn("GLMatrixCode", GetType(String)))
            .Add(New DataColumn("GLMatrixDesc", GetType(String)))
            .Add(New DataColumn("Active", GetType(Int32)))
        End With

    End Function

#End Region 'GLMatrix Name Listing

#Region "GLMatrix Detail Listing"

    ''' ********************************************************************************
    ''' <summary> SQL Statement for the GLMatrix Detail Listing
    ''' </summary>
    ''' *******************************************************************************
    Public Shared Function GetSQL_GLMatrixDetailListing(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        ' Base query for detail rows. The two overloads below build sCondition and pass it in. The
        ' condition is inserted verbatim after the joins, so it must be empty or begin with WHERE,
        ' and any ORDER BY has to be inside it.
        GetSQL_GLMatrixDetailListing = ""

        Try
            Dim sSQL As String = ""


            sSQL &= "   SELECT " & vbNewLine
            sSQL &= "       PED.ID " & vbNewLine
            ' Detail is renamed DateFrom and EndDate is renamed DateTo, which are the names that
            ' SetTableStyle_Detail and InitialiseDataset_Detail use.
            sSQL &= "       ,PED.Detail AS [DateFrom] " & vbNewLine
            sSQL &= "       ,PED.EndDate AS [DateTo] " & vbNewLine
            sSQL &= "       ,PED.AccountID " & vbNewLine
            sSQL &= "       ,PED.LocationID " & vbNewLine
            sSQL &= "       ,PED.GLMatrixHeaderID " & vbNewLine
            sSQL &= "   FROM " & vbNewLine
            sSQL &= "       [GLMatrixHeader] AS [PH] " & vbNewLine
            sSQL &= "       INNER JOIN " & vbNewLine
            sSQL &= "       [GLMatrixDetail] AS [PED] " & vbNewLine
            ' An inner join, so a header with no detail rows produces no rows at all.
            sSQL &= "       ON PH.ID = PED.GLMatrixHeaderID " & vbNewLine
            sSQL &= sCondition & vbNewLine

            GetSQL_GLMatrixDetailListing = sSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' ************************************************************************
    ''' <summary> SQL Statement for Generating the Information for the Grid 
    ''' </summary>
    ''' ************************************************************************
    Public Shared Function GetSQL_GLMatrixDetailListing(ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal lGLMatrixCodeID As Long, ByVal lGLMatrixHeaderID As Long, ByVal bActiveOnly As Boolean, ByVal typConnection As clsConnectionVars) As String
        ' Filters detail rows for one matrix code whose first table slot is the given reference
        ' type and ID. An optional header ID narrows the result further, and bActiveOnly limits it
        ' to active rows. The Long values are concatenated directly into the text. For example,
        ' code 12, type 3 and ID 45 give "WHERE [GLMatrixCodeID] = 12 AND (
        ' [GLMatrixTableTypeID_1] = 3 AND [GLMatrixTableID_1] = 45 )".
        GetSQL_GLMatrixDetailListing = ""

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            sCondition &= " WHERE "
            ' These unqualified column names are resolved against whichever joined table holds
            ' them. Adding a join that has a column of the same name would make them ambiguous.
            sCondition &= " [GLMatrixCodeID] = " & lGLMatrixCodeID
            sCondition &= " AND "
            sCondition &= "     ( "
            sCondition &= "     [GLMatrixTableTypeID_1] = " & lRefTypeID
            sCondition &= "     AND "
            sCondition &= "     [GLMatrixTableID_1] = " & lRefID
            sCondition &= "     ) "

            ' -1 is the "no header" sentinel, and it is SetGrid_Detail's optional default. Any
            ' value of 0 or more adds the filter, so passing 0 filters to header ID 0 rather than
            ' disabling the filter.
            If lGLMatrixHeaderID > -1 Then
                sCondition &= " AND [PH].[ID] = " & lGLMatrixHeaderID
            End If

            ' Active is compared with the literal 1, so only rows stored as 1 pass. Other nonzero
            ' values are excluded.
            If bActiveOnly = True Then
                sCondition &= " AND [PED].[Active] = " & 1
            End If

            ' The ORDER BY is appended inside the condition so that the base builder emits it
            ' after the WHERE. Any filter added after this point would land after the ORDER BY and
            ' break the statement.
            sCondition &= " ORDER BY "
            sCondition &= " PED.Detail "

            ' Overload resolution picks the (String, clsConnectionVars) version here because
            ' sCondition is a String.
            sSQL = GetSQL_GLMatrixDetailListing(sCondition, typConnection)

            GetSQL_GLMatrixDetailListing = sSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' ************************************************************************
    ''' <summary> SQL Statement for Generating the Information for the Grid 
    ''' </summary>
    ''' ************************************************************************
    Public Shared Function GetSQL_GLMatrixDetailListing(ByVal typGLMatrixHeader As cls_GLMatrixHeader, ByVal bActiveOnly As Boolean, ByVal typConnection As clsConnectionVars) As String
        ' Matches detail rows whose header has exactly the same code and all five type/ID pairs as
        ' typGLMatrixHeader. Because every pair is compared with =, an unused slot matches only
        ' when the object holds the same value as the stored header row.
        GetSQL_GLMatrixDetailListing = ""


        Try
            Dim sSQL As String
            Dim sCondition As String = ""

            With typGLMatrixHeader
                ' Each predicate ends with vbNewLine, so the text stays readable when logged, and
                ' the spacing between tokens does not depend on the line breaks.
                sCondition = " WHERE " & vbNewLine
                sCondition &= " [GLMatrixCodeID] = " & .GLMatrixCodeID & vbNewLine
                sCondition &= " AND [GLMatrixTableTypeID_1] = " & .GLMatrixTableTypeID_1 & vbNewLine
                sCondition &= " AND [GLMatrixTableID_1] = " & .GLMatrixTableID_1 & vbNewLine
                sCondition &= " AND [GLMatrixTableTypeID_2] = " & .GLMatrixTableTypeID_2 & vbNewLine
                sCondition &= " AND [GLMatrixTableID_2] = " & .GLMatrixTableID_2 & vbNewLine
                sCondition &= " AND [GLMatrixTableTypeID_3] = " & .GLMatrixTableTypeID_3 & vbNewLine
                sCondition &= " AND [GLMatrixTableID_3] = " & .GLMatrixTableID_3 & vbNewLine
                sCondition &= " AND [GLMatrixTableTypeID_4] = " & .GLMatrixTableTypeID_4 & vbNewLine
                sCondition &= " AND [GLMatrixTableID_4] = " & .GLMatrixTableID_4 & vbNewLine
                sCondition &= " AND [GLMatrixTableTypeID_5] = " & .GLMatrixTableTypeID_5 & vbNewLine
                sCondition &= " AND [GLMatrixTableID_5] = " & .GLMatrixTableID_5 & vbNewLine
            End With

            ' The Active filter goes after the slot predicates and before the ORDER BY, for the
            ' same ordering reason as in the other overload.
            If bActiveOnly = True Then
                sCondition &= " AND [PED].[Active] = " & 1
            End If

            sCondition &= " ORDER BY "
            sCondition &= " PED.Detail "

            ' Delegates to the string overload, so both overloads share one SELECT list and join.
            sSQL = GetSQL_GLMatrixDetailListing(sCondition, typConnection)

            GetSQL_GLMatrixDetailListing = sSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' ************************************************************************
    ''' <summary> Fetches data and populates the dataset 
    ''' </summary>
    ''' ************************************************************************
    Public Shared Function GetDetailListing(ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal lGLMatrixCodeID As Long, ByVal lGLMatrixHeaderID As Long, ByVal bActiveOnly As Boolean, ByVal typConnection As clsConnectionVars) As DataSet
        ' Runs the ID-based detail query. If the connector reports an error, the error is shown
        ' and an empty detail schema is returned instead, so the grid can still bind to "Table".
        GetDetailListing = New DataSet

        Try
            'set up the SQL command 
            Dim sSQLCommand As String
            sSQLCommand = GetSQL_GLMatrixDetailListing(lRefTypeID, lRefID, lGLMatrixCodeID, lGLMatrixHeaderID, bActiveOnly, typConnection)

            'set the dataset 
            GetDetailListing = typConnection.dbcConnector.GetDataSet(sSQLCommand)

            ' DatasetIsEmpty returns a three-way result, and only the Error value triggers the
            ' fallback. A query that ran but returned no rows keeps the connector's dataset as it
            ' is.
            If typConnection.dbcConnector.DatasetIsEmpty(GetDetailListing) = TrueFalseErrorType.Error Then
                ' The connector's own stored exception is reported here, because no exception
                ' reached this method.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' This fallback has the DateFrom, DateTo, FixedValue and ID columns that
                ' SetTableStyle_Detail maps.
                GetDetailListing = InitialiseDataset_Detail()
            End If

            ' This is applied to the fallback dataset as well as to real results, with the table
            ' name "Table".
            gcmlFunction.SetDefault(GetDetailListing, "Table")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' ************************************************************************
    ''' <summary> Fetches data and populates the dataset 
    ''' </summary>
    ''' ************************************************************************
    Public Shared Function GetDetailListing(ByVal typGLMatrixHeader As cls_GLMatrixHeader, ByVal bActiveOnly As Boolean, ByVal typConnection As clsConnectionVars) As DataSet
        ' Same flow as the ID overload, but the SQL filters on every slot of the given header
        ' object.
        GetDetailListing = New DataSet
        Try
            Dim sSQLCommand As String
            sSQLCommand = GetSQL_GLMatrixDetailListing(typGLMatrixHeader, bActiveOnly, typConnection)

            GetDetailListing = typConnection.dbcConnector.GetDataSet(sSQLCommand)

            ' Uses the same Error-only check as the other overload. An empty but valid result
            ' passes through unchanged.
            If typConnection.dbcConnector.DatasetIsEmpty(GetDetailListing) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                GetDetailListing = InitialiseDataset_Detail()
            End If

            gcmlFunction.SetDefault(GetDetailListing, "Table")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' ************************************************************************
    ''' <summary> Calls functions to populate detail grid information</summary>
    ''' ************************************************************************
    Public Shared Sub SetGrid_Detail(ByVal bActiveOnly As Boolean, ByVal grdGrid As ICSGrid.DBGrid, ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal lGLMatrixCodeID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lGLMatrixHeaderID As Long = -1)
        ' The parameter order differs from GetDetailListing's: bActiveOnly and the grid come first
        ' here, and the optional header ID comes last. Leaving lGLMatrixHeaderID at -1 removes the
        ' header filter.
        Try
            ' The arguments are reordered to match GetDetailListing's signature. Swapping
            ' lRefTypeID and lRefID would silently filter on the wrong slot values.
            grdGrid.DataSource = GetDetailListing(lRefTypeID, lRefID, lGLMatrixCodeID, lGLMatrixHeaderID, bActiveOnly, typConnection)
            grdGrid.DataMember = "Table"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' ************************************************************************
    ''' <summary> Calls functions to populate detail grid information</summary>
    ''' ************************************************************************
    Public Shared Sub SetGrid_Detail(ByVal bActiveOnly As Boolean, ByVal grdGrid As ICSGrid.DBGrid, ByVal typGLMatrixHeader As cls_GLMatrixHeader, ByVal typConnection As clsConnectionVars)
        ' Binds detail rows matched on the full slot set of typGLMatrixHeader. The bound table
        ' name is "Table", as in the other overload.
        Try
            grdGrid.DataSource = GetDetailListing(typGLMatrixHeader, bActiveOnly, typConnection)
            grdGrid.DataMember = "Table"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' ************************************************************************
    ''' <summary> Sets the details of the grid depending on the selected 
    '''           Description
    ''' </summary>
    ''' ************************************************************************
    Public Shared Sub SetTableStyle_Detail(ByVal grdGrid As DataGrid, ByVal typConnection As clsConnectionVars)
        ' Builds the detail grid style with two centred date columns, a right-aligned value column
        ' and the ID column with an empty header and 0. The mapping names must equal the column
        ' names in the bound table for the values to show.
        Dim tsTableStyle As DataGridTableStyle
        Try
            tsTableStyle = New DataGridTableStyle

            Dim colDateFrom As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colDateTo As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colFixedValue As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colID As ICSGrid.DataGridNoActiveCellColumn_SelectRow

            colDateFrom = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colDateTo = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colFixedValue = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colID = New ICSGrid.DataGridNoActiveCellColumn_SelectRow

            'set the name values
            gcmlFunction.SetGridCol(colDateFrom, "DateFrom", "Date From", 100, HorizontalAlignment.Center, "", 1)
            gcmlFunction.SetGridCol(colDateTo, "DateTo", "Date To", 100, HorizontalAlignment.Center, "", 1)
            ' Right alignment is used for the numeric value column. The date columns are centred.
            gcmlFunction.SetGridCol(colFixedValue, "FixedValue", "Value", 100, HorizontalAlignment.Right, "", 1)
            gcmlFunction.SetGridCol(colID, "ID", "", 0, HorizontalAlignment.Left, "", 1)

            With tsTableStyle
                .MappingName = "Table"
                .RowHeadersVisible = False
                'add columns to the grid
                .GridColumnStyles.Add(colDateFrom)
                .GridColumnStyles.Add(colDateTo)
                .GridColumnStyles.Add(colFixedValue)
                .GridColumnStyles.Add(colID)
                'allow sorting
                .AllowSorting = True
            End With

            ' Clear before adding, because a style with MappingName "Table" already present would
            ' be refused on a second call.
            If grdGrid.TableStyles.Count > 0 Then
                grdGrid.TableStyles.Clear()
            End If

            grdGrid.TableStyles.Add(tsTableStyle)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' ************************************************************************
    ''' <summary> Return Dataset for GLMatrix Detail
    ''' </summary>
    '''************************************************************************
    Public Shared Function InitialiseDataset_Detail() As DataSet
        ' Empty detail schema used when the query fails. Its names and types line up with
        ' SetTableStyle_Detail's mappings, so the grid keeps its columns. There is no Try block
        ' here.
        InitialiseDataset_Detail = New DataSet

        InitialiseDataset_Detail.Tables.Add("Table")

        With InitialiseDataset_Detail.Tables(0).Columns
            .Add(New DataColumn("DateFrom", GetType(Date)))
            .Add(New DataColumn("DateTo", GetType(Date)))
            .Add(New DataColumn("FixedValue", GetType(Double)))
            .Add(New DataColumn("ID", GetType(Long)))
        End With
    End Function

#End Region 'GLMatrix Detail Listing

#Region "GLMatrix Table Listing"

    '''************************************************************************
    ''' <summary> Adds the SQL for one dynamic table column</summary>
    ''' ************************************************************************
    Private Shared Function SetGLMatrixTable_SQLQuery(ByVal iIndex As Integer, ByVal sTableName As String, ByVal sFieldName As String, _
                                    ByRef sSQL As String, ByRef sFrom As String, ByRef sGroupBy As String, _
                                    ByVal typConnection As clsConnectionVars) As Boolean
        ' Appends one dynamic lookup slot to three ByRef fragments at once. With iIndex 2, table
        ' "Tbl" and field "Name", sSQL gains ", CASE WHEN [Tbl2].[Name] IS NULL THEN '' ELSE
        ' [Tbl2].[Name] END AS [TableDesc2]". sFrom gains " LEFT JOIN [Tbl] AS [Tbl2] ON
        ' [Tbl2].[ID] = [GLMatrixHeader].[GLMatrixTableID_2]", and sGroupBy gains "
        ' ,[Tbl2].[Name]".
        SetGLMatrixTable_SQLQuery = False
        Try
            ' The CASE turns the NULL produced by an unmatched LEFT JOIN into an empty string, so
            ' a header without a lookup row shows a blank cell rather than NULL.
            sSQL &= ", CASE WHEN " & vbNewLine
            ' The slot index is appended to the table name to form the alias. This lets the same
            ' table be joined in more than one slot without an alias clash.
            sSQL &= " [" & sTableName & iIndex & "]."
            sSQL &= "[" & sFieldName & "]" & vbNewLine
            sSQL &= " IS NULL THEN " & vbNewLine & vbNewLine
            sSQL &= "   '' " & vbNewLine
            sSQL &= " ELSE " & vbNewLine
            sSQL &= "    [" & sTableName & iIndex & "]."
            sSQL &= "[" & sFieldName & "]" & vbNewLine
            'TableDesc1
            sSQL &= " END AS [TableDesc" & iIndex & "] " & vbNewLine

            'FROM
            sFrom &= " LEFT JOIN [" & sTableName & "] AS ["
            sFrom &= sTableName & iIndex & "] " & vbNewLine
            ' The join key is the header's slot ID column. This relies on the header table keeping
            ' the name [GLMatrixHeader] in the FROM, as GetSQL_GLMatrixTableListing leaves it
            ' unaliased.
            sFrom &= " ON [" & sTableName & iIndex & "].[ID] = "
            sFrom &= " [GLMatrixHeader].[GLMatrixTableID_" & iIndex & "]" & vbNewLine

            'GROUP BY 
            sGroupBy &= " ," & "[" & sTableName & iIndex & "]." & "[" & sFieldName & "]"

            SetGLMatrixTable_SQLQuery = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Because the fragments are ByRef and appended step by step, a failure part-way can
            ' leave one of them changed and the others not.
            SetGLMatrixTable_SQLQuery = False
        End Try
    End Function

    '''************************************************************************
    ''' <summary> Sets the Dynamic Columns for the Grid</summary>
    '''************************************************************************
    Public Shared Sub SetDynamicColumns(ByRef grdGrid As ICSGrid.DBGrid, _
                                        ByRef typGLMatrixCode As ManageParameters.cls_Param, _
                                        ByRef typGLMatrixTable As ManageParameters.cls_Param, _
                                        ByRef sSQL As String, _
                                        ByRef sFrom As String, _
                                        ByRef sGroupBy As String, _
                                        ByVal typConnection As clsConnectionVars)
        ' For each of the five NumField values on the matrix code parameter, a value above 0 is
        ' looked up as a "MATRIX_TABLE" parameter. That parameter supplies the table name
        ' (TextField3), the field (TextField4) and the column header (Description), which are
        ' passed to SetGLMatrixTable_SQLQuery. The grid style is then built from the collected
        ' headers and flags.
        Try
            Dim sHeader1 As String = ""
            Dim sHeader2 As String = ""
            Dim sHeader3 As String = ""
            Dim sHeader4 As String = ""
            Dim sHeader5 As String = ""

            'Table Desc 1
            If typGLMatrixCode.NumField1 > 0 Then
                ' typGLMatrixTable is ByRef and is overwritten in each active slot, so after
                ' return the caller holds the last table parameter looked up.
                typGLMatrixTable = typConnection.prmParameters.GetParamClass("MATRIX_TABLE", CLng(typGLMatrixCode.NumField1))
                If typGLMatrixCode.ID > 0 Then
                    ' The slot number 1 becomes the alias suffix and the TableDesc1 column name,
                    ' which SetTableStyle_GLMatrixTable maps when sHeader1 is not empty.
                    SetGLMatrixTable_SQLQuery(1, typGLMatrixTable.TextField3, typGLMatrixTable.TextField4, sSQL, sFrom, sGroupBy, typConnection)
                    ' A header stays "" when its slot is skipped, and SetTableStyle_GLMatrixTable
                    ' leaves that TableDesc column out.
                    sHeader1 = typGLMatrixTable.Description
                End If
            End If
            'Table Desc 2
            If typGLMatrixCode.NumField2 > 0 Then
                ' Slots 2 to 5 repeat slot 1 with their own NumField, index and header. Each slot
                ' is independent, so slot 3 can be active while slot 2 is not.
                typGLMatrixTable = typConnection.prmParameters.GetParamClass("MATRIX_TABLE", CLng(typGLMatrixCode.NumField2))
                If typGLMatrixCode.ID > 0 Then
                    SetGLMatrixTable_SQLQuery(2, typGLMatrixTable.TextField3, typGLMatrixTable.TextField4, sSQL, sFrom, sGroupBy, typConnection)
                    sHeader2 = typGLMatrixTable.Description
                End If
            End If
            'Table Desc 3
            If typGLMatrixCode.NumField3 > 0 Then
                typGLMatrixTable = typConnection.prmParameters.GetParamClass("MATRIX_TABLE", CLng(typGLMatrixCode.NumField3))
                If typGLMatrixCode.ID > 0 Then
                    SetGLMatrixTable_SQLQuery(3, typGLMatrixTable.TextField3, typGLMatrixTable.TextField4, sSQL, sFrom, sGroupBy, typConnection)
                    sHeader3 = typGLMatrixTable.Description
                End If
            End If
            'Table Desc 4
            If typGLMatrixCode.NumField4 > 0 Then
                typGLMatrixTable = typConnection.prmParameters.GetParamClass("MATRIX_TABLE", CLng(typGLMatrixCode.NumField4))
                If typGLMatrixCode.ID > 0 Then
                    SetGLMatrixTable_SQLQuery(4, typGLMatrixTable.TextField3, typGLMatrixTable.TextField4, sSQL, sFrom, sGroupBy, typConnection)
                    sHeader4 = typGLMatrixTable.Description
                End If
            End If
            'Table Desc 5
            If typGLMatrixCode.NumField5 > 0 Then
                typGLMatrixTable = typConnection.prmParameters.GetParamClass("MATRIX_TABLE", CLng(typGLMatrixCode.NumField5))
                If typGLMatrixCode.ID > 0 Then
                    SetGLMatrixTable_SQLQuery(5, typGLMatrixTable.TextField3, typGLMatrixTable.TextField4, sSQL, sFrom, sGroupBy, typConnection)
                    sHeader5 = typGLMatrixTable.Description
                End If
            End If

            ' The flags map by position to the show-location, show-account and show-cost-centre
            ' switches. The first two use > 0 but the third uses = 1. So FlagField1 = 2 shows
            ' Location, while FlagField3 = 2 hides Cost Centre.
            SetTableStyle_GLMatrixTable(grdGrid, sHeader1, sHeader2, sHeader3, sHeader4, sHeader5, typGLMatrixCode.FlagField1 > 0, typGLMatrixCode.FlagField2 > 0, typGLMatrixCode.FlagField3 = 1, typConnection)
            'resize the grid 
            gcmlFunction.ResizeGrid(grdGrid, 2, 100)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' ********************************************************************************
    ''' <summary> SQL Statement for Generating the Information for the Grid 
    ''' </summary>
    ''' *******************************************************************************
    Public Shared Function GetSQL_GLMatrixTableListing(ByVal grdGrid As ICSGrid.DBGrid, ByVal lGLMatrixCodeID As Long, ByVal bActiveOnly As Boolean, ByVal typConnection As clsConnectionVars) As String
        ' Builds the wide listing SQL for one matrix code and, as a side effect through
        ' SetDynamicColumns, replaces the grid's table style. Calling this function alone
        ' therefore restyles grdGrid.
        GetSQL_GLMatrixTableListing = ""
        Try
            Dim typGLMatrixCode As ManageParameters.cls_Param
            ' Created up front so that the ByRef argument is not Nothing when no slot is active.
            Dim typGLMatrixTable As New ManageParameters.cls_Param
            Dim sSQL As String = ""
            Dim sFrom As String = ""
            Dim sColumns As String = ""
            Dim sGroupBy As String = ""

            ' The code parameter's NumField1 to NumField5 choose the lookup tables, and FlagField1
            ' to FlagField3 choose which account, location and cost centre columns are shown.
            typGLMatrixCode = typConnection.prmParameters.GetParamClass("GL_MATRIX_NAME", lGLMatrixCodeID)

            sSQL &= " SELECT " & vbNewLine
            sColumns &= "  [GLMatrixCodeID] " & vbNewLine
            sColumns &= ", [GLMatrixTableTypeID_1] "
            sColumns &= ", [GLMatrixTableID_1] "
            sColumns &= ", [GLMatrixTableTypeID_2] "
            sColumns &= ", [GLMatrixTableID_2] "
            sColumns &= ", [GLMatrixTableTypeID_3] "
            sColumns &= ", [GLMatrixTableID_3] "
            sColumns &= ", [GLMatrixTableTypeID_4] "
            sColumns &= ", [GLMatrixTableID_4] "
            sColumns &= ", [GLMatrixTableTypeID_5] "
            sColumns &= ", [GLMatrixTableID_5] "
            sColumns &= ", GLMD.[Active] "
            sColumns &= ", GLMD.[AccountID] "
            sColumns &= ", GLMD.[LocationID] "
            sColumns &= ", GLMD.[CostCentreID] "
            sColumns &= ", GLMD.[ID] "
            sGroupBy &= sColumns & vbNewLine

            sColumns &= " AS [GLMatrixDetailID] "
            'Account
            sColumns &= ","
            ' With SQL Server's default null handling, + on strings yields NULL when any part is
            ' NULL. A detail row with no account therefore shows NULL for Account rather than " -
            ' ".
            sColumns &= "( FMS_GL_Account.GL_AccountNo "
            sColumns &= " + ' - ' + "
            ' The multilingual field may read from the base table or its _ML table. The GROUP BY
            ' lists both versions plus the _ML ID, so whichever one the expression uses is
            ' grouped.
            sColumns &= clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "")
            sColumns &= " ) "
            sColumns &= " AS [Account] "
            'Location
            sColumns &= ","
            sColumns &= "(" & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "LocationTable", "LocationTable_ML", "")
            sColumns &= " + ' - ' + "
            sColumns &= clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "LocationTable", "LocationTable_ML", "")
            sColumns &= " ) "
            sColumns &= " AS [Location] "
            'CostCentre
            sColumns &= ","
            sColumns &= "(" & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "CostCentreTable", "CostCentreTable_ML", "")
            sColumns &= " + ' - ' + "
            sColumns &= clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "CostCentreTable", "CostCentreTable_ML", "")
            sColumns &= " ) "
            sColumns &= " AS [CostCentre] "
            'Extras fields
            sGroupBy &= ", FMS_GL_Account.GL_AccountNo "
            sGroupBy &= ", FMS_Account.AccountName "
            sGroupBy &= ", FMS_Account_ML.AccountName "
            sGroupBy &= ", FMS_Account_ML.ID "
            sGroupBy &= ", LocationTable.Code "
            sGroupBy &= ", LocationTable_ML.Code "
            sGroupBy &= ", LocationTable.Description "
            sGroupBy &= ", LocationTable_ML.Description "
            sGroupBy &= ", LocationTable_ML.ID "
            sGroupBy &= ", CostCentreTable.Code "
            sGroupBy &= ", CostCentreTable_ML.Code "
            sGroupBy &= ", CostCentreTable.Description "
            sGroupBy &= ", CostCentreTable_ML.Description "
            sGroupBy &= ", CostCentreTable_ML.ID "

            ' The dynamic CASE columns from SetDynamicColumns are appended to sSQL after this
            ' point. Each one starts with a comma, so they follow the fixed columns.
            sSQL &= sColumns
            'FROM
            sFrom = " FROM " & vbNewLine
            sFrom &= " [GLMatrixHeader] " & vbNewLine
            sFrom &= " LEFT JOIN " & vbNewLine
            sFrom &= " [GLMatrixDetail] AS [GLMD] " & vbNewLine
            ' A LEFT JOIN keeps headers that have no detail rows, and their detail columns come
            ' back NULL.
            sFrom &= " ON GLMatrixHeader.ID = GLMD.GLMatrixHeaderID " & vbNewLine
            'Link to FMS accounts
            sFrom &= " LEFT JOIN " & vbNewLine
            sFrom &= " [FMS_GL_Account] " & vbNewLine
            sFrom &= " ON GLMD.AccountID = [FMS_GL_Account].ID " & vbNewLine
            sFrom &= " LEFT JOIN " & vbNewLine
            sFrom &= " [FMS_Account] " & vbNewLine
            sFrom &= " ON [FMS_GL_Account].AccountID = [FMS_Account].ID " & vbNewLine
            sFrom &= " LEFT JOIN " & vbNewLine
            sFrom &= " [FMS_Account_ML] " & vbNewLine
            sFrom &= " ON ( "
            sFrom &= "      FMS_Account.ID = [FMS_Account_ML].FMS_AccountID "
            sFrom &= "      AND "
            ' The language filter is part of the ON clause rather than the WHERE. An account
            ' without a translation in the current language keeps its base row, with NULL ML
            ' columns, instead of being dropped.
            sFrom &= "      [FMS_Account_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & " "
            sFrom &= " )" & vbNewLine
            'Link to FMS locations
            sFrom &= " LEFT JOIN " & vbNewLine
            ' The aliases LocationTable and LocationTable_ML are the names passed to
            ' GetSQL_MLField and listed in the GROUP BY, so all three places must change together.
            sFrom &= " [FMS_GL_Location] AS [LocationTable] " & vbNewLine
            sFrom &= " ON GLMD.LocationID = [LocationTable].ID " & vbNewLine
            sFrom &= " LEFT JOIN " & vbNewLine
            sFrom &= " [FMS_GL_Location_ML] AS [LocationTable_ML] " & vbNewLine
            sFrom &= " ON ( "
            sFrom &= "      LocationTable.ID = [LocationTable_ML].GL_LocationID "
            sFrom &= "      AND "
            sFrom &= "      [LocationTable_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & " "
            sFrom &= " )" & vbNewLine

            'Link to FMS cost centres
            sFrom &= " LEFT JOIN " & vbNewLine
            ' Cost centre rows use the same two-step join as location rows: the base row by ID,
            ' then the translation for sysInfo.CurrentLanguageID.
            sFrom &= " [FMS_GL_CostCentre] AS [CostCentreTable] " & vbNewLine
            sFrom &= " ON GLMD.CostCentreID = [CostCentreTable].ID " & vbNewLine
            sFrom &= " LEFT JOIN " & vbNewLine
            sFrom &= " [FMS_GL_CostCentre_ML] AS [CostCentreTable_ML] " & vbNewLine
            sFrom &= " ON ( "
            sFrom &= "      CostCentreTable.ID = [CostCentreTable_ML].GL_CostCentreID "
            sFrom &= "      AND "
            sFrom &= "      [CostCentreTable_ML].[LanguageID] = " & sysInfo.CurrentLanguageID & " "
            sFrom &= " )" & vbNewLine

            'pass the dynamic column names to see the columns in the grid
            'with corresponding tablenames
            SetDynamicColumns(grdGrid, _
                              typGLMatrixCode, typGLMatrixTable, _
                              sSQL, sFrom, sGroupBy, typConnection)

            ' By this point SetDynamicColumns has added its CASE columns to sSQL and its LEFT
            ' JOINs to sFrom. Attaching sFrom now places the dynamic joins after the fixed ones
            ' they refer to.
            sSQL &= " " & sFrom
            sSQL &= " WHERE " & vbNewLine
            sSQL &= "     [GLMatrixCodeID] = " & lGLMatrixCodeID & vbNewLine
            ' When bActiveOnly is True, a header with no detail row fails this test, because NULL
            ' = 1 is not true. Only headers with an active detail remain, which makes the detail
            ' LEFT JOIN behave like an inner join.
            If bActiveOnly Then
                sSQL &= "     AND [GLMD].Active = " & 1 & vbNewLine
            End If

            'ensure all columns needed for the grouping are added
            sSQL &= " GROUP BY " & sGroupBy

            ' If an exception occurs earlier, "" is returned, though the grid may already have
            ' been restyled by SetDynamicColumns.
            GetSQL_GLMatrixTableListing = sSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '''************************************************************************
    ''' <summary> Create the DataSet for Listings Grid 
    ''' </summary>
    '''************************************************************************
    Public Shared Function GetGLMatrixTableListing(ByVal grdGrid As ICSGrid.DBGrid, ByVal lGLMatrixCodeID As Long, ByVal bActiveOnly As Boolean, ByVal typConnection As clsConnectionVars) As DataSet
        ' The grid is passed through so that the SQL builder can set its columns before the data
        ' arrives.
        GetGLMatrixTableListing = New DataSet
        Try
            'Creating the Dataset for the Grid 
            Dim sSQL As String = ""
            sSQL = GetSQL_GLMatrixTableListing(grdGrid, lGLMatrixCodeID, bActiveOnly, typConnection)
            GetGLMatrixTableListing = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only the Error outcome replaces the result. An empty but valid dataset from the
            ' connector is kept.
            Dim rEval As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(GetGLMatrixTableListing)
            If rEval = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The fallback schema gives the grid a "Table" to bind to after a failed query.
                GetGLMatrixTableListing = InitialiseDataset_GLMatrixTable(typConnection)
            End If

            'To Set the values in the dataset if the result happens to be nothing
            gcmlFunction.SetDefault(GetGLMatrixTableListing, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '''************************************************************************
    ''' <summary> Creating and Setting the column style and width </summary>
    '''************************************************************************
    Public Shared Sub SetGrid_GLMatrixTable(ByVal grdGrid As ICSGrid.DBGrid, ByVal lGLMatrixCodeID As Long, ByVal bActiveOnly As Boolean, ByVal typConnection As clsConnectionVars)
        ' Because GetGLMatrixTableListing restyles the grid while building its SQL, the style is
        ' already mapped to "Table" when DataSource is assigned.
        Try
            'sets the dataset in the grid and the datamember(datatable in the dataset to display in the grid 
            grdGrid.DataSource = GetGLMatrixTableListing(grdGrid, lGLMatrixCodeID, bActiveOnly, typConnection)
            grdGrid.DataMember = "Table"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    '''************************************************************************
    ''' <summary> Sets the style of the Grid </summary>
    '''************************************************************************
    Public Shared Sub SetTableStyle_GLMatrixTable(ByRef grdGrid As DataGrid, ByVal sHeader1 As String, ByVal sHeader2 As String, ByVal sHeader3 As String, ByVal sHeader4 As String, ByVal sHeader5 As String, ByVal bShowLocation As Boolean, ByVal bShowAccount As Boolean, ByVal bShowCostCentre As Boolean, ByVal typConnection As clsConnectionVars)
        ' Column order in the grid follows the order of adding. First come ID, GLMatrixCodeID, the
        ' ten slot columns, GLMatrixDetailID and Active. Then come the TableDesc columns with
        ' non-empty headers, and finally each enabled text column paired with its ID column. Only
        ' TableDesc, Account, Location and Cost Centre get a header and 150.
        Try
            Dim ts As DataGridTableStyle
            Dim colID As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colTableTypeID1 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colTableTypeID2 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colTableTypeID3 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colTableTypeID4 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colTableTypeID5 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colGLMatrixTableID1 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colGLMatrixTableID2 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colGLMatrixTableID3 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colGLMatrixTableID4 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colGLMatrixTableID5 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colTableDesc1 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colTableDesc2 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colTableDesc3 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colTableDesc4 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colTableDesc5 As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colAccount As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colLocation As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colCostCentre As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colAccountID As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colLocationID As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colCostCentreID As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colGLMatrixDetailID As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colActive As ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colGLMatrixCodeID As ICSGrid.DataGridNoActiveCellColumn_SelectRow

            ts = New DataGridTableStyle
            colID = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colTableTypeID1 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colTableTypeID2 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colTableTypeID3 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colTableTypeID4 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colTableTypeID5 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colGLMatrixTableID1 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colGLMatrixTableID2 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colGLMatrixTableID3 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colGLMatrixTableID4 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colGLMatrixTableID5 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colTableDesc1 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colTableDesc2 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colTableDesc3 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colTableDesc4 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colTableDesc5 = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colAccount = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colLocation = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colCostCentre = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colAccountID = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colLocationID = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colCostCentreID = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colGLMatrixDetailID = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colActive = New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            colGLMatrixCodeID = New ICSGrid.DataGridNoActiveCellColumn_SelectRow

            ' The columns are added before SetGridCol configures them. This works because the
            ' collection holds the column objects themselves, so later settings still reach them.
            With ts
                .MappingName = "Table"
                .RowHeadersVisible = False
                .AllowSorting = True
                .GridColumnStyles.Add(colID)
                .GridColumnStyles.Add(colGLMatrixCodeID)
                .GridColumnStyles.Add(colTableTypeID1)
                .GridColumnStyles.Add(colTableTypeID2)
                .GridColumnStyles.Add(colTableTypeID3)
                .GridColumnStyles.Add(colTableTypeID4)
                .GridColumnStyles.Add(colTableTypeID5)
                .GridColumnStyles.Add(colGLMatrixTableID1)
                .GridColumnStyles.Add(colGLMatrixTableID2)
                .GridColumnStyles.Add(colGLMatrixTableID3)
                .GridColumnStyles.Add(colGLMatrixTableID4)
                .GridColumnStyles.Add(colGLMatrixTableID5)
                .GridColumnStyles.Add(colGLMatrixDetailID)
                .GridColumnStyles.Add(colActive)
            End With

            gcmlFunction.SetGridCol(colGLMatrixDetailID, "GLMatrixDetailID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colGLMatrixCodeID, "GLMatrixCodeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colID, "ID", "", 0, HorizontalAlignment.Left, "", 1)

            ' An empty header omits its column. With headers "A", "", "C", "", "" the visible
            ' lookup columns are TableDesc1 and TableDesc3 only.
            If sHeader1.Length > 0 Then
                gcmlFunction.SetGridCol(colTableDesc1, "TableDesc1", sHeader1, 150, HorizontalAlignment.Left, "", 1)
                ts.GridColumnStyles.Add(colTableDesc1)
            End If

            If sHeader2.Length > 0 Then
                gcmlFunction.SetGridCol(colTableDesc2, "TableDesc2", sHeader2, 150, HorizontalAlignment.Left, "", 1)
                ts.GridColumnStyles.Add(colTableDesc2)
            End If

            If sHeader3.Length > 0 Then
                gcmlFunction.SetGridCol(colTableDesc3, "TableDesc3", sHeader3, 150, HorizontalAlignment.Left, "", 1)
                ts.GridColumnStyles.Add(colTableDesc3)
            End If

            If sHeader4.Length > 0 Then
                gcmlFunction.SetGridCol(colTableDesc4, "TableDesc4", sHeader4, 150, HorizontalAlignment.Left, "", 1)
                ts.GridColumnStyles.Add(colTableDesc4)
            End If

            If sHeader5.Length > 0 Then
                gcmlFunction.SetGridCol(colTableDesc5, "TableDesc5", sHeader5, 150, HorizontalAlignment.Left, "", 1)
                ts.GridColumnStyles.Add(colTableDesc5)
            End If

            gcmlFunction.SetGridCol(colTableTypeID1, "GLMatrixTableTypeID_1", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colTableTypeID2, "GLMatrixTableTypeID_2", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colTableTypeID3, "GLMatrixTableTypeID_3", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colTableTypeID4, "GLMatrixTableTypeID_4", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colTableTypeID5, "GLMatrixTableTypeID_5", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colGLMatrixTableID1, "GLMatrixTableID_1", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colGLMatrixTableID2, "GLMatrixTableID_2", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colGLMatrixTableID3, "GLMatrixTableID_3", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colGLMatrixTableID4, "GLMatrixTableID_4", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colGLMatrixTableID5, "GLMatrixTableID_5", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colAccount, "Account", "Account", 150, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colLocation, "Location", "Location", 150, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colCostCentre, "CostCentre", "Cost Centre", 150, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colAccountID, "AccountID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colLocationID, "LocationID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colCostCentreID, "CostCentreID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colActive, "Active", "", 0, HorizontalAlignment.Left, "", 1)

            'if using accounts
            If bShowAccount Then
                ts.GridColumnStyles.Add(colAccount)
                ts.GridColumnStyles.Add(colAccountID)
            End If
            If bShowLocation Then
                ts.GridColumnStyles.Add(colLocation)
                ts.GridColumnStyles.Add(colLocationID)
            End If
            If bShowCostCentre Then
                ts.GridColumnStyles.Add(colCostCentre)
                ts.GridColumnStyles.Add(colCostCentreID)
            End If
            ' Clearing is needed because a style with the same MappingName cannot be added twice.
            ' ResizeGrid then receives the style count minus one. For example, 14 fixed columns,
            ' two TableDesc columns and the account pair make 18 columns, so 17 is passed.
            With grdGrid.TableStyles
                If .Count > 0 Then .Clear()
                .Add(ts)
            End With

            'resize the grid 
            gcmlFunction.ResizeGrid(grdGrid, ts.GridColumnStyles.Count - 1, 100)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    '''************************************************************************
    ''' <summary> Initialise Dataset when it returns nothing </summary>
    '''************************************************************************
    Public Shared Function InitialiseDataset_GLMatrixTable(ByVal typConnection As clsConnectionVars) As DataSet
        ' Empty schema used when the wide query fails, again in a table named "Table".
        InitialiseDataset_GLMatrixTable = New DataSet
        Try
            InitialiseDataset_GLMatrixTable.Tables.Add("Table")

            With InitialiseDataset_GLMatrixTable.Tables(0).Columns
                ' ID, TableDesc1 to TableDesc5, Account, Location and the two ID columns use the
                ' same names that SetTableStyle_GLMatrixTable maps, so those grid columns exist
                ' even when no rows were read.
                .Add("ID", GetType(Long))
                .Add("TableDesc1", GetType(String))
                .Add("TableDesc2", GetType(String))
                .Add("TableDesc3", GetType(String))
                .Add("TableDesc4", GetType(String))
                .Add("TableDesc5", GetType(String))
                .Add("Account", GetType(String))
                .Add("Location", GetType(String))
                .Add("AccountID", GetType(Long))
                .Add("LocationID", GetType(Long))

                .Add("[GLMatrixCodeID]", GetType(Long))
                .Add("[GLMatrixTableTypeID_1]", GetType(Long))
                .Add("[GLMatrixTableID_1]", GetType(Long))
                .Add("[GLMatrixTableTypeID_2]", GetType(Long))
                .Add("[GLMatrixTableID_2]", GetType(Long))
                .Add("[GLMatrixTableTypeID_3]", GetType(Long))
                .Add("[GLMatrixTableID_3]", GetType(Long))
                .Add("[GLMatrixTableTypeID_4]", GetType(Long))
                .Add("[GLMatrixTableID_4]", GetType(Long))
                .Add("[GLMatrixTableTypeID_5]", GetType(Long))
                .Add("[GLMatrixTableID_5]", GetType(Long))
                .Add("Active", GetType(Int32))

            End With

        Catch ex As Exception
            ' On failure the DataSet is returned as far as it was built, which may be without the
            ' "Table" table.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region 'GLMatrix Table Listing

End Class
