' Shared helpers for validating tax identifiers, building audit tooltips from user records,
' filling message templates, cleaning strings for CSV or file names, and returning the user to a
' faulty cell in either a StdGrid or a DevExpress grid view. The tooltip routines look up user
' names with one query, pick Name or Username, and pass the results to DoReplacements to fill the
' %V#% placeholders. The cell-error routines show a multilingual message first and then hand over
' to the focus routines, so the user lands back on the field that failed. Each method catches its
' own exceptions and reports them through the connection's handler, and then returns a fallback
' value.
Imports CentralHandlerLibrary
Imports DBConnector
Imports Multilingual
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraTab
Imports System.Text.RegularExpressions
Imports LANTAVIA_Enums
Imports ICSGrid
Imports CommonLibrary

Partial Public Class clsCommonFunctions

    ''' <summary>
    ''' Checks only shape, not a checksum. Spaces and dashes are stripped first, so "123-4567-890"
    ''' becomes "1234567890" (10 digits) and returns True. Blank input or a wrong length returns
    ''' False, and an exception returns the Boolean default, False, after the handler runs.
    ''' </summary>
    Public Shared Function ValidateThaiTaxID(ByVal sTaxID As String,
                            ByVal typConnection As clsConnectionVars) As Boolean
        Dim dTaxIDArray(10) As Double

        Try
            If Trim(sTaxID) = "" Then
                Return False
            End If

            ' Remove spaces
            sTaxID = Replace(sTaxID, " ", "")

            ' Remove -
            sTaxID = Replace(sTaxID, "-", "")

            ' Cannot contain non-numeric except '-' or ' '
            If IsNumeric(sTaxID) = False Then
                Return False
            End If

            ' Must be 10 (Company/Branch) or 13 (Person) digits
            If sTaxID.Length = 10 Or sTaxID.Length = 13 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                    ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Weighted mod-89 check on an 11-character numeric string. Only spaces are removed here, not
    ''' dashes, so a dashed value fails the length test. An exception falls through to the default
    ''' return of False.
    ''' </summary>
    Public Shared Function ValidateABN(ByVal sABN As String,
                            ByVal typConnection As clsConnectionVars) As Boolean
        Dim dABNArray(10) As Double
        Dim dWeightedSum As Double
        Dim dABNValue As Double
        Dim i As Integer

        Try
            ' Initiate ABN check routine
            If Trim(sABN) = "" Then
                Return False
            End If

            ' Remove spaces
            sABN = Replace(sABN, " ", "")

            ' Test length 11
            If sABN.Length <> 11 Then
                Return False
            End If

            ' Must be numeric
            If IsNumeric(sABN) = False Then
                Return (False)
            End If

            ' Create ABN array (http://www.anao.gov.au/uploads/documents/Australian_Business_Number_Algorithm.pdf)
            dABNArray(0) = 10
            dABNArray(1) = 1
            dABNArray(2) = 3
            dABNArray(3) = 5
            dABNArray(4) = 7
            dABNArray(5) = 9
            dABNArray(6) = 11
            dABNArray(7) = 13
            dABNArray(8) = 15
            dABNArray(9) = 17
            dABNArray(10) = 19

            ' Run algorithm and test for modulus 89 result
            For i = 0 To sABN.Length - 1
                dABNValue = Val(sABN.Substring(i, 1))
                ' Only the leading digit is reduced by one before weighting.
                If i = 0 Then
                    dABNValue -= 1
                End If
                dWeightedSum = dWeightedSum + dABNArray(i) * dABNValue
            Next i

            ' Return validity
            If dWeightedSum Mod 89 <> 0 Then
                Return (False)
            End If
            Return (True)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                    ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Sets a tooltip on the label showing who last changed a record and when. The template is
    ''' either the "entered" or the "updated" wording, chosen by bDisplayAsEntered, with %V1% as the
    ''' user and %V2% as the date.
    ''' </summary>
    Public Shared Sub ShowLastUpdatedMessage(ByVal ttpLastUpdated As ToolTip, ByVal lUpdatedByID As Long,
                                 ByVal dteLastUpdated As Date, ByVal lblLastUpdated As Label, ByVal bDisplayAsEntered As Boolean,
                                 ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = ""
        Dim sUpdatedBy As String = ""
        Dim sLastUpdated As String = ""
        Dim dtvUsers As DataView = Nothing
        Dim sTooltip As String = String.Empty

        Try
            ' The two templates are loaded lazily into shared fields on first use, so later calls
            ' skip the multilingual lookup. They stay cached for the life of the process.
            If _sLastUpdatedOnlyTooltip = "" Then
                _sLastUpdatedOnlyTooltip = typConnection.chlHandler.GetMLMessage("LastUpdatedOnly_Tooltip")
            End If
            If _sLastUpdatedEnteredOnlyTooltip = "" Then
                _sLastUpdatedEnteredOnlyTooltip = typConnection.chlHandler.GetMLMessage("LastUpdatedEnteredOnly_Tooltip")
            End If
            If bDisplayAsEntered Then
                sTooltip = _sLastUpdatedEnteredOnlyTooltip
            Else
                sTooltip = _sLastUpdatedOnlyTooltip
            End If

            sSQL = "SELECT ID, Username, Name from [USER] Where ID IN (" & lUpdatedByID
            sSQL = sSQL & " ) "

            dtvUsers = typConnection.dbcConnector.GetDataView(sSQL)
            If dtvUsers.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' The row filter isolates the requested ID. When no user matches, for example ID
                ' 0, sUpdatedBy stays empty and the tooltip shows a blank name.
                dtvUsers.RowFilter = "ID = " & lUpdatedByID
                If dtvUsers.Count > 0 Then
                    sUpdatedBy = dtvUsers(0)("Name").ToString()
                    ' Name takes priority, and Username is only used when Name is blank or
                    ' whitespace.
                    If sUpdatedBy.Trim() = "" Then
                        sUpdatedBy = dtvUsers(0)("Username").ToString()
                    End If
                End If
            End If

            ' The date is formatted even when it is the default year-1 value. The test below
            ' decides whether the text is used at all.
            sLastUpdated = typConnection.mlpProcessor.FormatDate(dteLastUpdated, "DATE_AndTime")
            ' ToolTip delays are in milliseconds: the tip appears after 5 ms and stays for 10
            ' seconds.
            ttpLastUpdated.InitialDelay = 5
            ttpLastUpdated.AutoPopDelay = 10000

            ' An unsaved record carries ID 0 and the default Date (year 1). That case clears the
            ' tooltip instead of showing a template with empty values.
            If lUpdatedByID > 0 Or dteLastUpdated.Year > 1 Then
                ttpLastUpdated.SetToolTip(lblLastUpdated, DoReplacements(sTooltip, typConnection, sUpdatedBy, sLastUpdated))
            Else
                ttpLastUpdated.SetToolTip(lblLastUpdated, "")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Convenience overload that always uses the "last updated" wording (bDisplayAsEntered =
    ''' False).
    ''' </summary>
    Public Shared Sub ShowLastUpdatedMessage(ByVal ttpLastUpdated As ToolTip, ByVal lUpdatedByID As Long,
                                 ByVal dteLastUpdated As Date, ByVal lblLastUpdated As Label,
                                 ByVal typConnection As clsConnectionVars)
        Try
            ShowLastUpdatedMessage(ttpLastUpdated, lUpdatedByID, dteLastUpdated, lblLastUpdated, False, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Two-user variant. The template gets %V1% = entered by, %V2% = date entered, %V3% = updated
    ''' by and %V4% = last updated, in that order.
    ''' </summary>
    Public Shared Sub ShowLastUpdatedMessage(ByVal ttpLastUpdated As ToolTip, ByVal lEnteredByID As Long,
                                 ByVal lUpdatedByID As Long, ByVal dteEnteredDate As Date,
                                 ByVal dteLastUpdated As Date, ByVal lblLastUpdated As Label, ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = String.Empty
        Dim sEnteredBy As String = String.Empty
        Dim sUpdatedBy As String = String.Empty
        Dim sLastUpdated As String = String.Empty
        Dim sDateEntered As String = String.Empty
        Dim dtvUsers As DataView = Nothing

        Try

            If _sLastUpdatedTooltip = "" Then
                _sLastUpdatedTooltip = typConnection.chlHandler.GetMLMessage("LastUpdated_Tooltip")
            End If

            ' Both IDs go into one IN list, so a single round trip fetches both users. If the two
            ' IDs are equal, both filters below find the same row.
            sSQL = "SELECT ID, Username, Name from [USER] Where ID IN (" & lEnteredByID
            sSQL = sSQL & "  , " & lUpdatedByID
            sSQL = sSQL & " ) "

            dtvUsers = typConnection.dbcConnector.GetDataView(sSQL)
            If dtvUsers.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' The filter is reapplied for each ID on the same view, so the entered-by lookup
                ' must read its row before the filter is switched to the updated-by ID.
                dtvUsers.RowFilter = "ID = " & lEnteredByID
                If dtvUsers.Count > 0 Then
                    sEnteredBy = dtvUsers(0)("Name").ToString()
                    If sEnteredBy.Trim() = "" Then
                        sEnteredBy = dtvUsers(0)("Username").ToString()
                    End If
                End If

                dtvUsers.RowFilter = "ID = " & lUpdatedByID
                If dtvUsers.Count > 0 Then
                    sUpdatedBy = dtvUsers(0)("Name").ToString()
                    If sUpdatedBy.Trim() = "" Then
                        sUpdatedBy = dtvUsers(0)("Username").ToString()
                    End If
                End If
            End If

            ' Unlike the single-user overload, each date is formatted only when it is set, so an
            ' unset date leaves an empty slot in the template.
            If dteEnteredDate.Year > 1 Then
                sDateEntered = typConnection.mlpProcessor.FormatDate(dteEnteredDate, "DATE_AndTime")
            End If

            If dteLastUpdated.Year > 1 Then
                sLastUpdated = typConnection.mlpProcessor.FormatDate(dteLastUpdated, "DATE_AndTime")
            End If
            ttpLastUpdated.InitialDelay = 5
            ttpLastUpdated.AutoPopDelay = 10000

            ' The tooltip is shown if any one of the four values is set. It is cleared only when
            ' both IDs are 0 and both dates are default.
            If lEnteredByID > 0 Or lUpdatedByID > 0 Or dteEnteredDate.Year > 1 Or dteLastUpdated.Year > 1 Then
                ttpLastUpdated.SetToolTip(lblLastUpdated, DoReplacements(_sLastUpdatedTooltip, typConnection, sEnteredBy, sDateEntered, sUpdatedBy, sLastUpdated))
            Else
                ttpLastUpdated.SetToolTip(lblLastUpdated, "")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces %V1%, %V2% and so on with the arguments in order. For example, "By %V1% on %V2%"
    ''' with ("admin", "3/4") gives "By admin on 3/4". With no arguments the message comes back
    ''' unchanged, and on an exception the partially replaced text is returned.
    ''' </summary>
    Public Shared Function DoReplacements(ByVal sMessage As String, ByVal typConnection As clsConnectionVars,
                ByVal ParamArray sVariableData() As String) As String
        ' Replace %V#% with the array of variable data.
        Dim sReturnString As String = ""
        Dim i As Integer

        Try

            sReturnString = sMessage

            ' Now update the MessageArray. 
            For i = 0 To sVariableData.Length - 1
                ' The placeholder number is i + 1, so the first argument fills %V1%. Every
                ' occurrence of a placeholder is replaced, not just the first.
                sReturnString = sReturnString.Replace("%V" & (i + 1) & "%", sVariableData(i))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnString

    End Function

    ''' <summary>
    ''' Reports whether the Param row named sParamName has a LastUpdated later than dteDate. Errors
    ''' are treated as "updated", so the caller's update indicator shows rather than staying hidden.
    ''' </summary>
    Public Shared Function IsUpdatedSince(ByVal dteDate As Date, ByVal sParamName As String,
                                ByVal typConnection As clsConnectionVars) As Boolean
        Dim dst As DataSet
        Dim sSQL As String = ""
        Dim dbteReturnTrueFalse As TrueFalseErrorType

        Try
            If dteDate.Year = 1 Then
                'New record return true so update indicator appears
                Return (True)
            End If

            sSQL = "SELECT TOP 1 ID FROM Param WHERE Param = "
            sSQL = sSQL & typConnection.dbcConnector.Str2SQL(sParamName)

            ' The strict greater-than means a row stamped exactly at dteDate does not count as
            ' updated.
            sSQL = sSQL & " AND Lastupdated > " & typConnection.dbcConnector.Date2SQL(dteDate)
            sSQL = sSQL & " ORDER BY LastUpdated DESC"

            dst = typConnection.dbcConnector.GetDataSet(sSQL)
            dbteReturnTrueFalse = typConnection.dbcConnector.DatasetIsEmpty(dst)
            ' DatasetIsEmpty returns False when a row was found, which means an update happened,
            ' so that case returns True. True (no rows) is the only case that returns False.
            Select Case dbteReturnTrueFalse
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return (True)
                Case TrueFalseErrorType.False
                    Return (True)
                Case Else
                    Return (False)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
            Return (True)
        End Try

    End Function

    ''' <summary>
    ''' Quotes a value for a comma-delimited file by wrapping it in double quotes and doubling any
    ''' embedded quotes, so He said "hi" becomes "He said ""hi""". Nothing becomes an empty quoted
    ''' field. If an exception occurs, Nothing is returned.
    ''' </summary>
    Public Shared Function CommaDelimited(ByVal sString As String,
                                ByVal typConnection As clsConnectionVars) As String

        Try
            If IsNothing(sString) Then
                sString = ""
            End If
            Return """" & sString.Replace("""", """""") & """"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Trims the value and then keeps removing a trailing CrLf pair, trimming again after each
    ''' removal, until none is left. An empty value, or Nothing (which equals "" in VB), is returned
    ''' untouched.
    ''' </summary>
    Public Shared Function StripTrailingEnter(ByVal sValue As String,
                                ByVal typConnection As clsConnectionVars) As String
        Try
            If sValue = "" Then
                Exit Try
            End If

            sValue = sValue.Trim()
            While sValue.EndsWith(ControlChars.CrLf)
                sValue = sValue.Substring(0, sValue.Length - 2)
                sValue = sValue.Trim()
            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try

        Return sValue
    End Function

    Public Shared Function StripTextInBrackets(ByVal sValue As String, ByVal typConnection As clsConnectionVars) As String
        Dim sReturnTxt As String = String.Empty
        ' The greedy ".*" matches from the first "(" to the last ")", so everything between them
        ' goes, including text outside the brackets. "A (x) B (y) C" becomes "A  C".
        Dim sPattern = "\(" & ".*" & "\)"

        Try
            ' Empty or Nothing input returns String.Empty. Input without brackets comes back only
            ' trimmed.
            If sValue = String.Empty Then
                Exit Try
            End If

            Dim re As New Regex(sPattern)
            sReturnTxt = re.Replace(sValue, "").Trim

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnTxt

    End Function

    ''' <summary>
    ''' Shows a folder picker starting at sDefaultPath. It returns the chosen path, or "" when the
    ''' user cancels or an exception occurs.
    ''' </summary>
    Public Shared Function GetBrowseFolderPath(ByVal typConnection As clsConnectionVars,
                    Optional ByVal sDefaultPath As String = "",
                    Optional ByVal frmDialogParent As Windows.Forms.Form = Nothing,
                    Optional ByVal sDescription As String = "") As String
        Dim sReturnPath As String = ""

        Try
            Dim objFolderDialog As New FolderBrowserDialog

            objFolderDialog.SelectedPath = sDefaultPath
            objFolderDialog.Description = sDescription
            If objFolderDialog.ShowDialog(frmDialogParent) = DialogResult.OK Then
                sReturnPath = objFolderDialog.SelectedPath
            End If
            objFolderDialog = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnPath
    End Function

    ''' <summary>
    ''' Shows the "stdDocumentSaved" message with the lock type's description and the document
    ''' number as its two arguments.
    ''' </summary>
    Public Shared Sub ShowSavedMessage(ByVal eType As eRecordLockType, ByVal sDocumentNo As String, ByVal typConnection As clsConnectionVars)
        Dim sMessage As String = ""

        Try

            sMessage = clsRecordLock.GetRecordLockDescription(eType, typConnection)
            ' If the lock type has no description, the literal "Document" is used so the message
            ' still reads sensibly.
            If sMessage = "" Then
                sMessage = "Document"
            End If

            typConnection.chlHandler.MLMsg_Handler("stdDocumentSaved", MsgBoxStyle.Information, sMessage, sDocumentNo)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Puts the StdGrid into edit mode on the given row and field. A field that is not in the grid
    ''' is silently ignored.
    ''' </summary>
    Public Shared Sub SetGridTextFieldFocus(ByVal grdGrid As StdGrid, ByVal iRow As Integer, ByVal sFieldName As String, ByVal typConnection As clsConnectionVars)
        Try

            'If field not in grid exit
            If grdGrid.ColIndex(sFieldName) < 0 Then
                Exit Sub
            End If

            grdGrid.ClearSelections()
            ' The current cell is set before focusing so the grid opens on the right cell. The
            ' cast then assumes a text-box column; any other column style throws, and the
            ' exception goes to the handler.
            grdGrid.CurrentCell = New System.Windows.Forms.DataGridCell(iRow, grdGrid.ColIndex(sFieldName))
            grdGrid.Focus()
            CType(grdGrid.TableStyles(0).GridColumnStyles(grdGrid.ColIndex(sFieldName)), System.Windows.Forms.DataGridTextBoxColumn).TextBox.Focus()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' DevExpress variant. iDataSourceRow is an index into the data source, not a row handle.
    ''' </summary>
    Public Shared Sub SetGridTextFieldFocus(ByVal gdvView As XtraDBGridView, ByVal iDataSourceRow As Integer, ByVal sFieldName As String, ByVal typConnection As clsConnectionVars)

        Try
            'Check column exists in grid or exit sub
            If gdvView.Columns.Count = 0 OrElse gdvView.Columns(sFieldName) Is Nothing Then
                Exit Try
            End If

            gdvView.ClearSelection()
            ' The grid control has to hold focus before the focused row and column are set;
            ' otherwise ShowEditor may not open an editor on the intended cell.
            SetControlFocus(gdvView.GridControl, typConnection)

            ' Data source indices and row handles differ once the view is sorted or grouped, so
            ' the index is converted here rather than assigned directly.
            gdvView.FocusedRowHandle = gdvView.GetRowHandle(iDataSourceRow)

            gdvView.FocusedColumn = gdvView.Columns(sFieldName)

            gdvView.ShowEditor()
            gdvView.Focus()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Shows a warning and then refocuses the cell. With no message arguments, the column caption
    ''' becomes the only argument, so a template such as "%V1% is invalid" names the field. Unlike
    ''' SetGridTextFieldFocus, iRowHandle must already be a row handle.
    ''' </summary>
    Public Shared Sub ShowCellError(ByVal sMessageName As String, ByVal gdvGridView As DevExpress.XtraGrid.Views.Grid.GridView,
                                    ByVal sFieldName As String, ByVal iRowHandle As Integer, ByVal typConnection As clsConnectionVars,
                                    ByVal ParamArray sMessageArgs() As String)

        Try
            If sMessageArgs Is Nothing OrElse sMessageArgs.Length = 0 Then
                typConnection.chlHandler.MLMsg_Handler(sMessageName, MsgBoxStyle.Exclamation, gdvGridView.Columns(sFieldName).Caption)
            Else
                typConnection.chlHandler.MLMsg_Handler(sMessageName, MsgBoxStyle.Exclamation, sMessageArgs)
            End If
            SetCellFocus(gdvGridView, sFieldName, iRowHandle, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' StdGrid variant. It returns silently when the field is missing, and otherwise uses the
    ''' column header text as the default message argument.
    ''' </summary>
    Public Shared Sub ShowCellError(ByVal sMessageName As String, ByVal grdGrid As StdGrid, ByVal iRow As Integer, ByVal sFieldName As String, ByVal typConnection As clsConnectionVars, ByVal ParamArray sMessageArgs() As String)
        Dim sColumnHeader As String = ""

        Try
            'If field not in grid exit
            If grdGrid.ColIndex(sFieldName) < 0 Then
                Exit Sub
            End If

            If sMessageArgs Is Nothing OrElse sMessageArgs.Length = 0 Then
                'Show error message to user
                sColumnHeader = grdGrid.TableStyles(0).GridColumnStyles(grdGrid.ColIndex(sFieldName)).HeaderText
                typConnection.chlHandler.MLMsg_Handler(sMessageName, MsgBoxStyle.Exclamation, sColumnHeader)
            Else
                typConnection.chlHandler.MLMsg_Handler(sMessageName, MsgBoxStyle.Exclamation, sMessageArgs)
            End If

            'Put focus back on the faulty entry
            grdGrid.ClearSelections()
            ' The grid is focused before the current cell is set, which is the reverse of
            ' SetGridTextFieldFocus. The text box is focused last so the caret lands in the faulty
            ' cell.
            SetControlFocus(grdGrid, typConnection)
            grdGrid.CurrentCell = New System.Windows.Forms.DataGridCell(iRow, grdGrid.ColIndex(sFieldName))
            CType(grdGrid.TableStyles(0).GridColumnStyles(grdGrid.ColIndex(sFieldName)), System.Windows.Forms.DataGridTextBoxColumn).TextBox.Focus()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Focuses the grid control, moves to the row handle and column, and opens the editor. There is
    ''' no column-existence check here, so callers pass a field that is in the view.
    ''' </summary>
    Public Shared Sub SetCellFocus(ByVal gdvGridView As DevExpress.XtraGrid.Views.Grid.GridView, ByVal sFieldName As String, ByVal iRowHandle As Integer, ByVal typConnection As clsConnectionVars)


        Try

            'Put focus back on the faulty entry
            SetControlFocus(gdvGridView.GridControl, typConnection)
            gdvGridView.FocusedRowHandle = iRowHandle
            gdvGridView.FocusedColumn = gdvGridView.Columns(sFieldName)
            gdvGridView.ShowEditor()
            gdvGridView.Focus()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only a positive width counts as visible. Columns hidden by setting their width to 0, or
    ''' missing from the grid, report False, and so does any exception.
    ''' </summary>
    Public Shared Function IsColumnVisible(ByVal grdGrid As StdGrid,
        ByVal sColumnName As String, ByVal typConnection As clsConnectionVars) As Boolean

        ' Returns true if the column width is <> 0
        ' Used to detect when columns that have been made invisible
        ' on screen by set width to 0 are being used and processing
        ' should be limited to visible columns.

        Try

            'If field not in grid exit
            If grdGrid.ColIndex(sColumnName) < 0 Then
                Return (False)
            End If

            If grdGrid.TableStyles(0).GridColumnStyles(grdGrid.ColIndex(sColumnName)).Width > 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Same width rule for the DevExpress view. A column hidden through its Visible property but
    ''' still wider than 0 would still report True.
    ''' </summary>
    Public Shared Function IsColumnVisible(ByVal gdvView As XtraDBGridView,
        ByVal sColumnName As String, ByVal typConnection As clsConnectionVars) As Boolean

        ' Returns true if the column width is <> 0
        ' Used to detect when columns that have been made invisible
        ' on screen by set width to 0 are being used and processing
        ' should be limited to visible columns.

        Try
            If gdvView.Columns(sColumnName) Is Nothing Then
                Return (False)
            End If

            If gdvView.Columns(sColumnName).Width > 0 Then
                Return (True)
            Else
                Return (False)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                ex, MsgBoxStyle.Critical)
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Validates a lookup pair on row iRow of the data view, such as an ID column with a matching
    ''' name column. The data view index is converted to a row handle so the error can refocus the
    ''' correct cell.
    ''' </summary>
    Public Shared Function ValidateGridLookupField(ByVal sIDField As String, ByVal sDisplayField As String, ByVal iRow As Integer,
        ByVal dtvLines As DataView, ByVal bRequired As Boolean,
        ByVal gdvLines As XtraDBGridView, ByVal typConnection As clsConnectionVars) As Boolean

        Dim iRowHandle As Integer
        Dim drwCurrent As DataRowView

        Try

            iRowHandle = gdvLines.GetRowHandle(iRow)
            drwCurrent = dtvLines.Item(iRow)

            ' An ID of 0 with display text means the typed text did not resolve to a record. For
            ' example, ID 0 with "abc" gives "stdInvalid" and returns False.
            If drwCurrent.Item(sIDField) = 0 And drwCurrent.Item(sDisplayField).ToString <> "" Then
                ShowCellError("stdInvalid", gdvLines, sDisplayField, iRowHandle, typConnection)
                Return False
            End If

            ' An ID of 0 with empty text only fails when the field is required, giving
            ' "stdEmptyInvalid". Any non-zero ID returns True, and an exception returns the
            ' default False.
            If bRequired And drwCurrent.Item(sIDField) = 0 Then
                ShowCellError("stdEmptyInvalid", gdvLines, sDisplayField, iRowHandle, typConnection)
                Return False
            End If

            drwCurrent = Nothing
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Removes Windows path and reserved characters so the text can be used as a file name. "Q1:
    ''' Sales/Costs?" becomes "Q1 SalesCosts". Nothing returns "".
    ''' </summary>
    Public Shared Function GetValidFilename(ByVal sFilename As String,
                    ByVal typConnection As clsConnectionVars) As String
        Try

            ' Windows reserved characters and Path characters
            ' \, /, :, *, ?, ", <, >, |
            ' Plus cr+lf
            If sFilename Is Nothing Then
                Return ""
            End If

            sFilename = sFilename.Replace("\", "")
            sFilename = sFilename.Replace("/", "")
            sFilename = sFilename.Replace(":", "")
            sFilename = sFilename.Replace("*", "")
            sFilename = sFilename.Replace("?", "")
            sFilename = sFilename.Replace("""", "")
            sFilename = sFilename.Replace("<", "")
            sFilename = sFilename.Replace(">", "")
            sFilename = sFilename.Replace("|", "")
            ' Only the CrLf pair is removed as a unit, so a lone CR or LF stays in the name.
            sFilename = sFilename.Replace(ControlChars.CrLf, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sFilename
    End Function

End Class
