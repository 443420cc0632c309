' Shared helpers for list and grid filling, row insertion, record lookups, duplicate checks,
' colour handling and rounding. The SQL builders share one rule: when the LANGCOMBO preference
' flag is on, a column is read from the table's "_ML" companion for the current language and falls
' back to the base table's value when no translated row exists. GetSQL_Table builds its columns
' through GetSQL_MLField, and IsExistInTable runs the statement that GetSQL_Table returns.
' GetDetail assembles its own statement in the same shape. Nearly every method takes a
' clsConnectionVars whose chlHandler reports any exception through Err_Handler, after which the
' method returns a fallback value rather than rethrowing.
Imports System.Reflection
Imports System.Drawing
Imports System.Windows.Forms
Imports CommonLibrary

Imports DBConnector
Imports ICSGrid
Imports CentralHandlerLibrary
Imports Multilingual
Imports ICS_Security
Imports AdvancedTextBox
Imports ManageParameters
Imports AdvancedSearch
Imports ICS_Enums
Imports StdGrid
Imports System.Data.SqlTypes

Partial Public Class clsCommonFunctions

    ''' <summary>
    ''' Returns one column expression for a SELECT list, not a full statement. With the language
    ''' flag off it is simply the table-qualified field. With the flag on it is a conditional that
    ''' picks the translated value when a joined row exists in sMLTable. The caller must LEFT JOIN
    ''' sMLTable itself, because the expression only tests [sMLTable].ID for NULL.
    ''' </summary>
    Public Shared Function GetSQL_MLField(ByVal typConnection As clsConnectionVars, ByVal sFieldName As String, ByVal sDefaultTable As String, ByVal sMLTable As String, Optional ByVal sFieldAlias As String = "") As String
        Dim sRETURN_SQL As String = ""
        Dim dbcConnector As DBConnector.iDatabaseInterface
        Dim chlHandler As CentralHandlerLibrary.Handler

        Try
            dbcConnector = typConnection.dbcConnector
            chlHandler = typConnection.chlHandler
            Dim sAlias As String = ""

            ' Without a database connector the database type cannot be asked for, so an empty
            ' fragment is returned and nothing is logged.
            If IsNothing(dbcConnector) Then
                Return sRETURN_SQL
            End If

            ' The alias is appended after the whole expression. Without it the CASE/IIF column
            ' would have no usable name in the result set.
            If sFieldAlias.Length > 0 Then
                sAlias = " AS [" & sFieldAlias & "] "
            End If

            ' The flag is read from the SYS_PREFERENCES parameter whose code is LANGCOMBO,
            ' defaulting to False, so the plain column is the default behaviour.
            If Not clsParamVar.GetFlag(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "LANGCOMBO", ReturnTypes.FlagField1, False) Then
                sRETURN_SQL = "[" & sDefaultTable & "].[" & sFieldName & "] " & sAlias
            Else
                Dim sIF_THEN_ELSE_START As String = ""
                Dim sIF_THEN_ELSE_NEXT As String = ""
                Dim sIF_THEN_ELSE_FINISH As String = ""
                Dim sIF_THEN_ELSE_END As String = ""

                ' Access and SQL Server need different conditional syntax: IIF(cond, a, b) versus
                ' CASE WHEN cond THEN a ELSE b END. The four pieces are set so the same assembly
                ' code below serves both.
                Select Case dbcConnector.GetDatabaseType()
                    Case "Access"
                        sIF_THEN_ELSE_START = "IIF("
                        sIF_THEN_ELSE_NEXT = ","
                        sIF_THEN_ELSE_FINISH = ","
                        sIF_THEN_ELSE_END = ")"
                    Case "SQL Server"
                        sIF_THEN_ELSE_START = "CASE WHEN"
                        sIF_THEN_ELSE_NEXT = " THEN "
                        sIF_THEN_ELSE_FINISH = " ELSE "
                        sIF_THEN_ELSE_END = "END"
                End Select

                ' Example on SQL Server with field Code, tables Items and Items_ML and alias Code:
                ' " CASE WHEN [Items_ML].ID IS NULL THEN [Items].[Code] ELSE [Items_ML].[Code] END
                ' AS [Code] ", with line breaks between the parts.
                sRETURN_SQL = " " & sIF_THEN_ELSE_START & " [" & sMLTable & "].ID IS NULL " & sIF_THEN_ELSE_NEXT & vbNewLine
                sRETURN_SQL = sRETURN_SQL & "   [" & sDefaultTable & "].[" & sFieldName & "] " & vbNewLine
                sRETURN_SQL = sRETURN_SQL & " " & sIF_THEN_ELSE_FINISH & vbNewLine
                sRETURN_SQL = sRETURN_SQL & "   [" & sMLTable & "].[" & sFieldName & "] " & vbNewLine
                sRETURN_SQL = sRETURN_SQL & " " & sIF_THEN_ELSE_END & vbNewLine & sAlias
            End If

        Catch ex As Exception
            ' On failure the returned text is an EXEC of LogCriticalError naming this method, not
            ' a column expression. A caller splicing it into a larger statement therefore gets a
            ' different statement than it built.
            sRETURN_SQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRETURN_SQL
    End Function


    '*************************************************************************************
    '* Timestamp: 26 / 01 / 2007                                                         *
    '*                                                                                   *
    '* Description:                                                                      *
    '*      This method will populate a windows list with data from a dataview.          *
    '*      The user must specify the Display Member and the Value Member which          *
    '*      are normally extracted from the dataview.                                    *
    '*************************************************************************************
    Public Shared Sub PopulateList(ByVal cmbCombo As Windows.Forms.ComboBox, ByVal dtvDataView As DataView, ByVal sDisplayField As String, ByVal sIDField As String, ByVal typConnection As clsConnectionVars)
        Try
            '==============================================
            '=  Initialize the Dataview and load the data =
            '=  used to populate the combo list           =
            '==============================================
            Dim i As Integer

            ' Clearing first makes each call replace the list rather than append to it. Each item
            ' added is the DataRowView itself, so the whole row stays reachable from the selected
            ' item.
            cmbCombo.Items.Clear()

            For i = 0 To dtvDataView.Count - 1
                cmbCombo.Items.Add(dtvDataView(i))
            Next

            '===================================================
            '= Set the Display Member and the Value Member     =
            '===================================================
            cmbCombo.DisplayMember = sDisplayField
            ' DisplayMember and ValueMember are column names resolved against the DataRowView
            ' items. If either name is wrong the list shows the row object's text instead. An
            ' exception part-way leaves the items added so far in place.
            cmbCombo.ValueMember = sIDField

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    '*************************************************************************************
    '* Timestamp: 26 / 01 / 2007                                                         *
    '*                                                                                   *
    '* Description:                                                                      *
    '*      This method will populate a checked list box with data from a dataview.      *
    '*      The user must specify the Display Member and the Value Member which          *
    '*      are normally extracted from the dataview.                                    *
    '*************************************************************************************
    Public Shared Sub PopulateList(ByVal lstCheckList As Windows.Forms.CheckedListBox, ByVal dtvDataView As DataView, ByVal sDisplayField As String, ByVal sIDField As String, ByVal typConnection As clsConnectionVars)
        Try
            '==============================================
            '=  Initialize the Dataview and load the data =
            '=  used to populate the combo list           =
            '==============================================
            Dim i As Integer

            ' Same steps as the ComboBox overload: clear, add each DataRowView in view order, then
            ' name the display and value columns.
            lstCheckList.Items.Clear()

            For i = 0 To dtvDataView.Count - 1
                lstCheckList.Items.Add(dtvDataView(i))
            Next

            '===================================================
            '= Set the Display Member and the Value Member     =
            '===================================================
            lstCheckList.DisplayMember = sDisplayField
            lstCheckList.ValueMember = sIDField

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Fills a CheckedListBox from a stored parameter list rather than from a caller's view. By
    ''' default it shows the Code column, uses NumField1 as the value and sorts on Numfield1.
    ''' </summary>
    Public Shared Sub PopulateList(ByVal sParamName As String, ByVal chkCheckedListbox As CheckedListBox, ByVal typConnection As clsConnectionVars, Optional ByVal sRowFilter As String = "", Optional ByVal sSort As String = "Numfield1", Optional ByVal sIDField As String = "NumField1", Optional ByVal sCodeField As String = "Code")
        Try
            Dim dtvDataview As DataView

            '================================================================
            '= Get the data from the parameters and initialize the Dataview =
            '================================================================
            dtvDataview = typConnection.prmParameters.GetParamDataView(sParamName, True, True)
            ' The filter and sort are applied to the view returned by GetParamDataView before the
            ' items are copied. An empty sRowFilter keeps every row.
            dtvDataview.RowFilter = sRowFilter
            dtvDataview.Sort = sSort

            ' sCodeField becomes the display member and sIDField the value member of the checked
            ' list.
            PopulateList(chkCheckedListbox, dtvDataview, sCodeField, sIDField, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    '*************************************************************************************
    '* Timestamp: 22 / 01 / 2007                                                         *
    '*                                                                                   *
    '* Description:                                                                      *
    '* this function will set a line no for datagrid                                     *
    '*                                                                                   *
    '*************************************************************************************
    Public Shared Sub SetLineNo(ByRef grdGrid As ICSGrid.StdGrid, ByVal sColMappingName As String, ByVal typConnection As clsConnectionVars)

        Try
            ' A blank or whitespace-only column name means the grid has no line-number column, so
            ' nothing is written.
            If sColMappingName.Trim() = "" Then
                Exit Sub
            End If
            With grdGrid
                ' Only an empty cell is filled, so a line number already set is kept. The number
                ' is 1-based: with CurrentRowIndex 4 the cell receives 5.
                If grdGrid.Item(grdGrid.CurrentRowIndex, grdGrid.ColIndex(sColMappingName)).ToString = "" Then
                    grdGrid.Item(grdGrid.CurrentRowIndex, grdGrid.ColIndex(sColMappingName)) = grdGrid.CurrentRowIndex + 1
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


#Region "InsertRow"

    '*************************************************************************************
    '* Timestamp: 16 / 10 / 2006                                                         *
    '*                                                                                   *
    '* Description:                                                                      *
    '* this function will insert a record in the datagrid,                               *
    '* It identify the  bound column that have lineno type                               *
    '*                                                                                   *
    '*************************************************************************************
    Public Shared Function InsertRow(ByRef grdGrid As ICSGrid.StdGrid, ByVal sColMappingName As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim iRow As Integer
        Dim iCol As Integer
        Dim iNewRow As Integer
        Dim iEndGridRow As Integer
        Dim bReturn As Boolean = False

        ' Inserts a blank row at the grid's current row by appending a row to the bound DataView
        ' and shifting every row from the current position one place down. The grid's DataSource
        ' must be a DataView, otherwise the CType fails and the method reports the error and
        ' returns False.
        Try
            '========================================================
            '= Get the data grid source data view, number of rows  =
            '= and identify the LineNo column for this grid        =
            '=======================================================
            With CType(grdGrid.DataSource, DataView)
                ' The count is taken before AddNew, so it is the index the appended row will
                ' occupy.
                iEndGridRow = .Count
                ' A current row equal to the count is allowed and means inserting after the last
                ' row. Only a position beyond that is rejected.
                If grdGrid.CurrentRowIndex > iEndGridRow Then
                    InsertRow = False
                    Exit Function
                End If

                ' AddNew appends one empty row at index iEndGridRow, which the copy loop fills
                ' from the row above.
                .AddNew()

                ' AcceptChanges commits every pending change in the underlying table, not only the
                ' new row. All rows then report Unchanged, and earlier unsaved edits in the table
                ' lose their modified state.
                .Table.AcceptChanges()

                '===================================================
                '=  Loop for each row starting at the bottom       =
                '=  copy the data from the row above down          =
                '===================================================
                With grdGrid
                    iNewRow = grdGrid.CurrentRowIndex
                    ' Example with rows 0 to 2 and current row 1: iRow 3 takes row 2's values and
                    ' line number 4, then iRow 2 takes row 1's values and line number 3. Row 1 is
                    ' left to be reset below. With current row 3 the loop runs zero times.
                    For iRow = iEndGridRow To iNewRow + 1 Step -1

                        For iCol = 0 To .Columns_Count - 1
                            .Item(iRow, iCol) = .Item(iRow - 1, iCol)
                        Next
                        'Set Line No.
                        If sColMappingName <> "" Then
                            ' Each shifted row's line-number cell is rewritten as its new 1-based
                            ' position, so numbering stays continuous below the inserted row.
                            .Item(iRow, .ColIndex(sColMappingName)) = iRow + 1
                        End If
                    Next

                    'insert default values 
                    For iCol = 0 To .Columns_Count - 1
                        ' The reset is chosen from the runtime type of the value still in the
                        ' cell, which is a copy of what the row held before the shift. Strings get
                        ' "", numerics and booleans get 0, and any other type is set to Nothing.
                        Select Case CType(.Item(iNewRow, iCol), Object).GetType
                            'Byte, String, Char
                            Case GetType(Byte), GetType(String), GetType(Char)
                                .Item(iNewRow, iCol) = ""
                                'Boolean, Decimal, Double, Int16, Int32, Int64, SByte, Single, UInt32, UInt64, UInt16
                            Case GetType(Boolean), GetType(Decimal), GetType(Double), GetType(Int16), GetType(Int32), GetType(Int64), GetType(SByte), GetType(Single), GetType(UInt32), GetType(UInt64), GetType(UInt16)
                                .Item(iNewRow, iCol) = 0
                            Case Else
                                Try
                                    ' Assigning Nothing can be refused by a column, for example a
                                    ' DBNull or constrained cell. That failure is swallowed so the
                                    ' remaining columns are still reset.
                                    .Item(iNewRow, iCol) = Nothing
                                Catch exp As Exception
                                End Try
                        End Select
                    Next
                End With
                ' True is set only after the shift and the reset both finish. Any exception
                ' earlier leaves the return value False.
                bReturn = True
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function


    '*************************************************************************************
    '* Timestamp: 16 / 10 / 2006                                                         *
    '*                                                                                   *
    '* Description:                                                                      *
    '* this function will insert a record in the datagrid,                               *
    '* It identify the  bound column that have lineno type                               *
    '*                                                                                   *
    '*************************************************************************************
    Public Shared Function InsertRow(ByRef dtvDataView As DataView, ByVal iNewRow As Integer, ByVal sColMappingName As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim iRow As Integer
        Dim iCol As Integer
        Dim iEndGridRow As Integer
        Dim dtvTable As DataView
        Dim bReturn As Boolean = False

        Try
            '========================================================
            '= Get the data grid source data view, number of rows  =
            '= and identify the LineNo column for this grid        =
            '=======================================================
            iEndGridRow = dtvDataView.Count

            ' Same rule as the grid overload: iNewRow equal to Count appends at the end, and
            ' anything larger returns False without touching the view.
            If iNewRow > iEndGridRow Then
                InsertRow = False
                Exit Function
            End If

            ' dtvTable refers to the same DataView the caller passed, so every change below lands
            ' in the caller's view and its table.
            dtvTable = dtvDataView

            dtvTable.AddNew()

            dtvTable.Table.AcceptChanges()

            '===================================================
            '=  Loop for each row starting at the bottom       =
            '=  copy the data from the row above down          =
            '===================================================
            For iRow = iEndGridRow To iNewRow + 1 Step -1
                For iCol = 0 To dtvTable.Table.Columns.Count - 1
                    ' Row positions are view positions. If the view has a Sort or RowFilter, the
                    ' shift follows that order rather than the table's physical order.
                    dtvTable.Item(iRow).Item(iCol) = dtvTable.Item(iRow - 1).Item(iCol)
                Next
                'Increment the Line No if found 

                If sColMappingName <> "" Then
                    ' Here the line-number column is addressed by column name in the DataRow, not
                    ' through a grid column index. Example: row moved to position 5 gets 6.
                    dtvTable.Item(iRow).Item(sColMappingName) = iRow + 1
                End If
            Next

            'insert default values 
            For iCol = 0 To dtvTable.Table.Columns.Count - 1
                ' Defaults are picked by the runtime type of the current value, as in the grid
                ' overload.
                Select Case CType(dtvTable.Item(iNewRow).Item(iCol), Object).GetType
                    'Byte, String, Char
                    Case GetType(Byte), GetType(String), GetType(Char)
                        dtvTable.Item(iNewRow).Item(iCol) = ""
                        'Boolean, Decimal, Double, Int16, Int32, Int64, SByte, Single, UInt32, UInt64, UInt16
                    Case GetType(Boolean), GetType(Decimal), GetType(Double), GetType(Int16), GetType(Int32), GetType(Int64), GetType(SByte), GetType(Single), GetType(UInt32), GetType(UInt64), GetType(UInt16)
                        dtvTable.Item(iNewRow).Item(iCol) = 0
                    Case Else
                        Try
                            dtvTable.Item(iNewRow).Item(iCol) = Nothing
                        Catch exp As Exception
                        End Try
                End Select
            Next

            ' A second AcceptChanges commits the shifted and reset values, so the view ends with
            ' every row marked Unchanged.
            dtvTable.Table.AcceptChanges()
            ' This only clears the local reference. The caller's DataView is unaffected.
            dtvTable = Nothing

            bReturn = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

#End Region


    '*************************************************************************************
    '* Timestamp: 21 / 02 / 2008                                                         *
    '*                                                                                   *
    '* Description:                                                                      *
    '*   This method will return the ID of the code and the Description based on the ID  *
    '*                                                                                   *
    '*   Parameters    1 - Search Method (by ID, Code or Description)                    *
    '*                 2 - If the search is based on the ID, used as reference           *
    '*                 3 - If the search is based on the Code, used as reference         *
    '*                 4 - If the search is based on the Description, used as reference  *
    '*                 5 - Return value based on the call from the parameters            *
    '*                 6 - Return value based on the call from the parameters            *
    '*************************************************************************************
    Public Shared Function GetDetail(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal eSearch As eSearchField, _
                                     ByVal sTABLE_NAME As String, ByVal sCODE_FIELD As String, ByVal sDESCRIPTION_FIELD As String, _
                                     ByVal bIsML As Boolean, ByVal sMLParentID_Field As String, ByVal chlHandler As Handler, _
                                     Optional ByVal sExtraCondition As String = "") As Boolean

        ' Looks up one record by ID, code or description. On success it overwrites the three ByRef
        ' arguments with the found row's ID, Code and Description, and it returns True only when
        ' exactly one row matches.
        Dim bReturn As Boolean = False
        Try
            Dim sSQLString As String = ""

            ' A connection object is built from the handler alone so the LANGCOMBO flag can be
            ' read here. Its parameter manager is a fresh instance bound to the same handler.
            Dim typConnection As New clsConnectionVars
            typConnection.chlHandler = chlHandler
            typConnection.dbcConnector = chlHandler.DatabaseObject()
            typConnection.prmParameters = New clsManageParameters()
            typConnection.prmParameters.CentralHandler = chlHandler

            ' When the language flag is off, translation is not applied even if the caller asked
            ' for it, so no _ML join is added.
            If Not clsParamVar.GetFlag(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "LANGCOMBO", ReturnTypes.FlagField1, False) Then
                bIsML = False
            End If

            ' Code and description searches select TOP 2 from a derived table. Asking for two rows
            ' is what lets the single-match check below detect an ambiguous code or description.
            If eSearch <> eSearchField.ID Then
                sSQLString = sSQLString & " SELECT TOP 2 * FROM ("
            End If

            sSQLString = sSQLString & " SELECT "
            sSQLString = sSQLString & "  [" & sTABLE_NAME & "].[ID] "

            ' In the language path, code and description are wrapped in the fallback expression
            ' and aliased Code and Description. These are the same names the plain path uses, so
            ' the outer WHERE and the row reads work either way.
            If bIsML Then
                sSQLString = sSQLString & ", " & GetSQL_MLField(chlHandler, sCODE_FIELD, sTABLE_NAME, sTABLE_NAME & "_ML", "Code")
                sSQLString = sSQLString & ", " & GetSQL_MLField(chlHandler, sDESCRIPTION_FIELD, sTABLE_NAME, sTABLE_NAME & "_ML", "Description")
            Else
                ' The code and description field names are inserted as given, without brackets,
                ' and aliased Code and Description.
                sSQLString = sSQLString & ", " & sCODE_FIELD & " AS [Code] "
                sSQLString = sSQLString & ", " & sDESCRIPTION_FIELD & " AS [Description] "
            End If

            sSQLString = sSQLString & " FROM [" & sTABLE_NAME & "] "

            ' The translated row is joined on the caller-supplied parent-ID column and the
            ' handler's current language, so at most the current language's translation is
            ' considered.
            If bIsML Then
                sSQLString = sSQLString & " LEFT JOIN [" & sTABLE_NAME & "_ML] "

                sSQLString = sSQLString & " ON "
                sSQLString = sSQLString & " ("
                sSQLString = sSQLString & "   [" & sTABLE_NAME & "_ML].[" & sMLParentID_Field & "] = [" & sTABLE_NAME & "].[ID]"
                sSQLString = sSQLString & "   AND "
                sSQLString = sSQLString & "   [" & sTABLE_NAME & "_ML].[LanguageID] = " & CStr(chlHandler.Language.CurrentLanguageID())
                sSQLString = sSQLString & " ) "
            End If

            Dim ds As DataSet

            ' An ID search filters the inner query directly and takes no extra condition.
            ' sExtraCondition only applies to code and description searches.
            If eSearch = eSearchField.ID Then
                sSQLString = sSQLString & " WHERE [" & sTABLE_NAME & "].[ID] = " & CStr(lID)
            Else
                ' The derived table is given the base table's name, so the outer WHERE tests the
                ' aliased Code or Description values, including translated ones.
                sSQLString = sSQLString & " ) As [" & sTABLE_NAME & "] "
                sSQLString = sSQLString & " WHERE "

                Select Case eSearch
                    Case eSearchField.Code
                        sSQLString = sSQLString & " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case eSearchField.Description
                        sSQLString = sSQLString & " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' The extra condition is ANDed in parentheses against the derived table, which
                ' exposes only ID, Code and Description.
                If sExtraCondition.Trim() <> "" Then
                    sSQLString = sSQLString & " AND ( " & vbNewLine
                    sSQLString = sSQLString & sExtraCondition
                    sSQLString = sSQLString & " )" & vbNewLine
                End If
            End If

            ' Example: a code search for ABC on table T without translation runs " SELECT TOP 2 *
            ' FROM ( SELECT [T].[ID] , <code> AS [Code] , <desc> AS [Description] FROM [T] ) As
            ' [T] WHERE [Code] = " followed by the Str2SQL form of ABC.
            ds = chlHandler.DatabaseObject.GetDataSet(sSQLString)

            '*******************************************************************
            '* Check For error and get the function result.                    *
            '* If all is well and the data returned is 1 Record then get the   *
            '* values                                                          *
            '*******************************************************************
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.False
                    ' Two rows, meaning a duplicate code or description, and zero rows both leave
                    ' the ByRef values untouched and return False.
                    If ds.Tables(0).Rows.Count = 1 Then
                        sCode = ds.Tables(0).Rows(0).Item("Code")
                        sDescription = ds.Tables(0).Rows(0).Item("Description")
                        ' ID is written back last, so a code search also returns the record's ID
                        ' through lID.
                        lID = ds.Tables(0).Rows(0).Item("ID")
                        bReturn = True
                    End If

                ' A database error is reported through the handler and the function returns False.
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    '*************************************************************************************
    '* Timestamp: 12 / 08 / 2007                                                         *
#Region "Round Number function"

    ''' <summary>
    ''' Rounds upward to three decimals only when normal rounding went down. Example: 1.2341 rounds
    ''' to 1.234, which is below the original, so 1.2341 + 0.0005 = 1.2346 is rounded to 1.235.
    ''' </summary>
    Public Shared Function RoundNumberUp(ByVal decOrigNumber As Decimal, ByVal typConnection As clsConnectionVars) As Decimal

        Dim decRoundNumber As Decimal = 0

        Try

            ' If rounding to three places does not fall below the original, the original is
            ' returned unrounded. For example, 1.2346 comes back as 1.2346, not 1.235.
            If Math.Round(decOrigNumber, 3) < decOrigNumber Then
                ' The addition is done in Double and the result is converted back to Decimal.
                decRoundNumber = Math.Round(CType(decOrigNumber, Double) + 0.0005, 3)
            Else
                decRoundNumber = decOrigNumber
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decRoundNumber

    End Function

    ''' <summary>
    ''' Rounds up to iDecimalPlaces. Unlike the three-place overload, it always returns a value
    ''' rounded to that many places.
    ''' </summary>
    Public Shared Function RoundNumberUp(ByVal decOrigNumber As Decimal, ByVal iDecimalPlaces As Integer, ByVal typConnection As clsConnectionVars) As Decimal

        Dim decRoundNumber As Decimal = 0

        Try
            ' Example with two places: 2.341 rounds to 2.34, which is below the original, so 0.01
            ' is added to give 2.35. 2.346 rounds to 2.35, which is not below, so 2.35 is
            ' returned.
            Dim decTempNumber As Decimal = Math.Round(decOrigNumber, iDecimalPlaces)

            If decTempNumber < decOrigNumber Then
                ' The increment 1 / 10^iDecimalPlaces is computed in Double, so the sum passes
                ' through Double before being stored as Decimal.
                decRoundNumber = CDbl(decTempNumber) + (1 / (10 ^ iDecimalPlaces))
            Else
                ' For negative values normal rounding toward the original can already be the
                ' upward result. For example, -2.341 rounds to -2.34, which is above -2.341, and
                ' is returned unchanged.
                decRoundNumber = decTempNumber
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decRoundNumber

    End Function
#End Region


    '*************************************************************************************
    '* Timestamp: 08 / 10 / 2008                                                         *
    '*                                                                                   *
    '* Description:                                                                      *
    '* Populate Report Criteria                                                          *
    '*************************************************************************************
    Public Shared Sub PopulateReportCriteria(ByVal txtTest As AdvancedTextBox.AdvancedTextBox, ByRef sAssignCode As String, ByRef sAssignDesc As String, ByRef sAssignTranslation As String, ByVal typConnection As clsConnectionVars)

        Try
            Dim sDefault_Parameter_ID As String = ""

            ' With an empty text box, both code and description are set to the translation of
            ' sAssignTranslation (the TRANSLATIONS row whose code it is).
            If txtTest.Text.Trim = String.Empty Then

                ' What is stored is the string returned by GetParamID for that TRANSLATIONS code,
                ' searched by code and sorted by ID. A text box holding only spaces counts as
                ' empty here.
                sDefault_Parameter_ID = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, sAssignTranslation, SearchParam_SortByTypes.ID)
                sAssignCode = sDefault_Parameter_ID
                sAssignDesc = sDefault_Parameter_ID
            Else
                ' A filled box supplies its own Code and Description properties.
                ' sAssignTranslation is then ignored.
                sAssignCode = txtTest.Code
                sAssignDesc = txtTest.Description
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    '*************************************************************************************
    '* Timestamp: 20 / 10 / 2008                                                         *
    '*                                                                                   *
    '* Description:                                                                      *
    '* This function tests whether the input data is already found in the table          *
    '* returns true if a duplicate entry found                                           *
    '*************************************************************************************
    Public Shared Function IsExistInTable(ByVal sTable As String, ByVal sTable_ML As String, _
                                          ByVal sField1 As String, ByVal sTest1 As String, _
                                          ByVal sField2 As String, ByVal sTest2 As String, _
                                          ByVal sField3 As String, ByVal sTest3 As String, _
                                          ByVal typConnection As clsConnectionVars, _
                                          Optional ByRef lExistID As Long = 0) As Boolean

        ' Checks for an existing row matching up to three field values, comparing against
        ' translated values when an ML table is given. The first match's ID is returned through
        ' lExistID.
        Dim bReturn As Boolean = False

        Try
            Dim ds As DataSet
            Dim sCondition As String = ""
            Dim sSQLString As String = ""

            ' The first field is always tested, even when sTest1 is empty. The second and third
            ' are only tested when their test value is non-empty.
            sCondition = " WHERE [" & sField1 & "] = " & typConnection.dbcConnector.Str2SQL(sTest1)

            If sTest2.Length > 0 Then
                sCondition = sCondition & " AND [" & sField2 & "] = " & typConnection.dbcConnector.Str2SQL(sTest2)
            End If

            If sTest3.Length > 0 Then
                sCondition = sCondition & " AND [" & sField3 & "] = " & typConnection.dbcConnector.Str2SQL(sTest3)
            End If

            ' The condition is applied outside GetSQL_Table's derived table, so it compares the
            ' same column values that the select produces. Example: fields Code and Name with
            ' tests A1 and "" give " WHERE [Code] = " followed by the Str2SQL form of A1, with no
            ' Name test.
            sSQLString = GetSQL_Table(sTable, sField1, typConnection, sField2, sField3, sTable_ML, sCondition)

            ds = typConnection.dbcConnector.GetDataSet(sSQLString)

            '*******************************************************************
            '* Check For error and get the function result.                    *
            '* If all is well and the data returned is 1 Record then get the   *
            '* values                                                          *
            '*******************************************************************
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                ' A database error is reported and also answers True, so a caller treats the value
                ' as already present.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True

                ' An empty result is the only path that answers False without an error.
                Case DBConnector.TrueFalseErrorType.True
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    ' When several rows match, only the first row's ID is returned.
                    lExistID = ds.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An unexpected exception answers False, unlike the database-error branch above.
            Return False
        End Try

        Return bReturn

    End Function


    '*************************************************************************************
    '* Timestamp: 21 / 08 / 2007                                                         *
    '*                                                                                   *
    '* Description:                                                                      *
    '* Generate a SQL based on a table or a TableML structure.                           *
    '*                                                                                   *
    '* Parameters : 1 - sTable : table to generate the SQL statement based on            *
    '*              2 - The first display field (Normally code field)                    *
    '*              3 - The second display field (Normally description field)            *
    '*              4 - The table ML structure                                           *
    '*************************************************************************************
    Public Shared Function GetSQL_Table(ByVal sTable As String, ByVal sField1 As String, ByVal typConnection As clsConnectionVars, Optional ByVal sField2 As String = "", Optional ByVal sField3 As String = "", Optional ByVal sTable_ML As String = "", Optional ByVal sCondition As String = "") As String

        Dim sSQLString As String = ""

        Try
            ' The select is wrapped in a derived table named after sTable, so sCondition can refer
            ' to the output columns by their plain names or aliases. sCondition must carry its own
            ' WHERE keyword.
            sSQLString = " SELECT * FROM ("
            sSQLString = sSQLString & " SELECT "
            sSQLString = sSQLString & " [" & sTable & "].[ID] "

            ' sTable_ML only switches the language path on. The joined table is always sTable with
            ' "_ML" appended, whatever text sTable_ML holds.
            If sTable_ML.Trim.Length > 0 Then
                ' In the language path each field is aliased by its own name, so the derived
                ' table's columns keep the base field names.
                sSQLString = sSQLString & ", " & GetSQL_MLField(typConnection, sField1, sTable, sTable & "_ML", sField1)
                If sField2.Length > 0 Then sSQLString = sSQLString & ", " & GetSQL_MLField(typConnection, sField2, sTable, sTable & "_ML", sField2)
                If sField3.Length > 0 Then sSQLString = sSQLString & ", " & GetSQL_MLField(typConnection, sField3, sTable, sTable & "_ML", sField3)
            Else
                ' Optional second and third fields are added only when non-empty, in both paths.
                sSQLString = sSQLString & ", [" & sTable & "].[" & sField1 & "]"
                If sField2.Length > 0 Then sSQLString = sSQLString & ", [" & sTable & "].[" & sField2 & "]"
                If sField3.Length > 0 Then sSQLString = sSQLString & ", [" & sTable & "].[" & sField3 & "]"
            End If

            sSQLString = sSQLString & " FROM [" & sTable & "] "

            If sTable_ML.Trim.Length > 0 Then
                sSQLString = sSQLString & " LEFT JOIN [" & sTable & "_ML] "
                ' The translation table must hold a parent column named after the table plus ID.
                ' Example: table Items joins [Items_ML].[ItemsID] = [Items].[ID] for the current
                ' language.
                sSQLString = sSQLString & " ON [" & sTable & "_ML].[" & sTable & "ID] = [" & sTable & "].[ID]"
                sSQLString = sSQLString & " AND [" & sTable & "_ML].[LanguageID] = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)
            End If

            sSQLString = sSQLString & " ) AS [" & sTable & "] "
            sSQLString = sSQLString & sCondition
        Catch ex As Exception
            ' On failure the text returned is an EXEC of LogCriticalError naming this method, so a
            ' caller running it executes that call instead of the query.
            sSQLString = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    '*************************************************************************************
    '* Timestamp: 23 / 01 / 2007                                                          *
    '*                                                                                   *
    '* Description:                                                                      *
    '* This functions returns the control in the current form based on the given name    *
    '* If nothing is found then it returns nothing.                                      *
    '*************************************************************************************
    Public Shared Function GetControlByName(ByVal sName As String, ByVal frmCurrentForm As Form, _
                                            ByVal typConnection As clsConnectionVars) As Control

        Dim ctrControl As Control
        Dim objControl As Object

        GetControlByName = Nothing

        Try
            ' Only the form's direct children are searched. A control inside a panel or group box
            ' is found through the matching overload, not here. The first control with the name
            ' wins, and no match returns Nothing.
            For Each objControl In frmCurrentForm.Controls
                ctrControl = objControl

                If ctrControl.Name = sName Then
                    Return ctrControl
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same search limited to the group box's direct children.
    ''' </summary>
    Public Shared Function GetControlByName(ByVal sName As String, ByVal grpBox As GroupBox, _
                                            ByVal typConnection As clsConnectionVars) As Control

        Dim ctrControl As Control
        Dim objControl As Object

        GetControlByName = Nothing

        Try
            For Each objControl In grpBox.Controls
                ctrControl = objControl

                If ctrControl.Name = sName Then
                    Return ctrControl
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same search limited to the panel's direct children.
    ''' </summary>
    Public Shared Function GetControlByName(ByVal sName As String, ByVal pnlPanel As Panel, _
                                            ByVal typConnection As clsConnectionVars) As Control

        Dim ctrControl As Control
        Dim objControl As Object

        GetControlByName = Nothing

        Try
            For Each objControl In pnlPanel.Controls
                ctrControl = objControl

                If ctrControl.Name = sName Then
                    Return ctrControl
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetColour(ByVal sColourName As String, ByVal typConnection As clsConnectionVars) As Drawing.Color
        Dim colTemp As Drawing.Color

        Try
            ' An empty name leaves the function at once, returning the default Color value.
            If sColourName = "" Then Exit Function

            ' A name starting with RGB in any letter case is parsed as numbers. Any name shorter
            ' than three characters throws here, is reported, and yields the default Color.
            If sColourName.Substring(0, 3).ToUpper = "RGB" Then
                Dim arrNumbers() As String
                Dim bRed As Int16
                Dim iGreen As Integer
                Dim iBlue As Integer
                ' Substring(4) skips "RGB(". Example: "RGB(255,128,0)" splits into 255, 128 and
                ' "0)". The ")" is stripped from the third part, giving FromArgb(255, 128, 0). A
                ' value outside 0 to 255 makes FromArgb throw, which is reported.
                arrNumbers = sColourName.Substring(4).Split(",")
                bRed = Int16.Parse(arrNumbers(0))
                iGreen = Int16.Parse(arrNumbers(1))
                arrNumbers(2) = arrNumbers(2).Replace(")", "")
                iBlue = Int16.Parse(arrNumbers(2))
                colTemp = Drawing.Color.FromArgb(bRed, iGreen, iBlue)
            Else
                Try
                    ' Any other text is treated as a known colour name. An unrecognised name
                    ' yields a colour whose ARGB value is 0 rather than an exception.
                    colTemp = Drawing.Color.FromName(sColourName)
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception
            ' A parse failure or missing component is reported, and the default Color is returned.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return colTemp
    End Function

    '*************************************************************************************
    '* Timestamp: 27 / 08 / 2022                                                         *
    '*                                                                                   *
    '* Description:                                                                      *
    '*      This function will extract the contrast color between black and white        *
    '*      based on a background color.                                                 *
    '*      Example :   If a background color is white then the selected font color      *
    '*                  will be black (the opposit color)                                *
    ' *************************************************************************************
    Public Shared Function GetContrastColor(ByVal colBackground As Color, ByVal typConnection As clsConnectionVars) As Color
        ' Weights the channels 0.299, 0.587 and 0.114 to get brightness out of 255. Below 0.5
        ' darkness, that is brightness above 127.5, the text colour is black. Examples: white
        ' gives brightness 255, so black; pure red gives 76.2, so white; grey 128 gives 0.498, so
        ' black; grey 127 gives 0.502, so white.
        Try
            ' Get the font color contrasting to the color found
            If (1 - (0.299 * colBackground.R + 0.587 * colBackground.G + 0.114 * colBackground.B) / 255) < 0.5 Then
                Return Color.Black
            Else
                Return Color.White
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' If the calculation fails, white is returned after the error is reported.
            Return Color.White
        End Try

    End Function

End Class
