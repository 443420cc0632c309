Imports CentralHandlerLibrary
Imports ICSGrid
Imports DBConnector
Imports ICS_Enums
Imports System.Reflection
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid

Partial Public Class clsCommonFunctions

#Region " Common Functions "

    Public Shared Function OpenDBConnection(typConnection As clsConnectionVars) As DBConnector.iDatabaseInterface
        Dim objDatabase As DBConnector.iDatabaseInterface = Nothing


        Try

            ' If the selected connector is SQL Server, open the database
            Dim sIPAddress As String = ""
            Dim sPortNo As String = ""
            Dim sUserName As String = ""
            Dim sPassword As String = ""
            Dim sDatabaseName As String = ""

            ' This cast throws when the connector is not SQLServer. The error is reported and
            ' Nothing is returned.
            With CType(typConnection.dbcConnector, DBConnector.SQLServer)
                sIPAddress = .IPAddress
                sUserName = .UserName
                sPortNo = .PortNo
                sPassword = .Password
                sDatabaseName = .DatabaseName
            End With


            Dim objTempDatabase As New DBConnector.SQLServer
            ' Opens a new connector with the details copied from typConnection, leaving
            ' typConnection's own connector untouched.
            If objTempDatabase.OpenConnection(sIPAddress, sPortNo, sDatabaseName, sUserName, sPassword) Then
                objDatabase = objTempDatabase
            Else
                ' The error is read before CloseDatabase so the failure is reported first.
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, objTempDatabase.GetErrorException, MsgBoxStyle.Critical)
                objTempDatabase.CloseDatabase()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Nothing on any failure, so callers must check before use.
        Return objDatabase

    End Function


    Public Shared Sub HideColumn(grdGrid As StdGrid, sColumnName As String, typConnection As clsConnectionVars, Optional sWideColumn As String = "")

        Try

            'Check if the required column exists. Some users may not be allowed to view that field, therefore no column will be created.
            If grdGrid.ColIndex(sColumnName) < 0 Then Exit Sub


            With CType(grdGrid, System.Windows.Forms.DataGrid).TableStyles(0).GridColumnStyles
                ' A width of 0 marks the column as hidden, so an already-hidden column is left
                ' alone and the grid is not resized again.
                If .Item(sColumnName).Width > 0 Then
                    .Item(sColumnName).Alignment = HorizontalAlignment.Left
                    .Item(sColumnName).Width = 0

                    ' With no wide column named, every column flagged as wide on a DBGrid is
                    ' resized to take the freed space. Column 0 is used when no column info
                    ' exists.
                    If sWideColumn = "" AndAlso TypeOf grdGrid Is DBGrid Then
                        Dim dbgWideGrid As DBGrid = CType(grdGrid, DBGrid)
                        If dbgWideGrid.GridColumnInfo IsNot Nothing Then
                            For intCount = 0 To dbgWideGrid.GridColumnInfo.Length - 1
                                If dbgWideGrid.GridColumnInfo(intCount).IsWideColumn Then
                                    gcmlFunction.ResizeGrid(CType(grdGrid, System.Windows.Forms.DataGrid), grdGrid.ColIndex(dbgWideGrid.GridColumnInfo(intCount).DBFieldName), 100)
                                End If
                            Next

                        Else
                            gcmlFunction.ResizeGrid(CType(grdGrid, System.Windows.Forms.DataGrid), 0, 100)
                        End If

                    ElseIf sWideColumn <> "" Then
                        gcmlFunction.ResizeGrid(CType(grdGrid, System.Windows.Forms.DataGrid), grdGrid.ColIndex(sWideColumn), 100)
                    End If
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub


    Public Shared Sub HideColumn(grdGrid As ICSGrid.XtraDBGrid, sColumnName As String, typConnection As clsConnectionVars)


        Try

            If grdGrid.MainView Is Nothing Then Exit Sub
            ' DirectCast throws when the main view is another view type. The error is reported and
            ' nothing is hidden.
            HideColumn(DirectCast(grdGrid.MainView, ICSGrid.XtraDBGridView), sColumnName, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub



    Public Shared Sub HideColumn(gdvView As ICSGrid.XtraDBGridView, sColumnName As String, typConnection As clsConnectionVars)


        Try

            If gdvView.Columns(sColumnName) IsNot Nothing Then
                gdvView.Columns(sColumnName).Visible = False
                ' Also removes the column from the customization form and from printing, so the
                ' user cannot bring it back.
                gdvView.Columns(sColumnName).OptionsColumn.ShowInCustomizationForm = False
                gdvView.Columns(sColumnName).OptionsColumn.ShowCaption = False
                gdvView.Columns(sColumnName).OptionsColumn.Printable = DevExpress.Utils.DefaultBoolean.False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    Public Shared Sub ShowAllMenuItems(gdvView As ICSGrid.DBGrid, typConnection As clsConnectionVars, ParamArray sExceptions() As String)


        Try

            For Each sMenuItem As String In gdvView.MenuNames

                'Check if the menu item is on the "except" list
                If Not sExceptions.Contains(sMenuItem, StringComparer.OrdinalIgnoreCase) Then
                    gdvView.SetMenuVisible(sMenuItem, True)
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub


    Public Shared Sub SetColumnVisible(gdvView As ICSGrid.XtraDBGridView, sColumnName As String, bMakeVisible As Boolean, typConnection As clsConnectionVars, Optional bSetReadOnlyAttribute As Boolean = False, Optional bMakeReadOnly As Boolean = True)


        Try

            If bMakeVisible Then
                'Make the column visible
                MakeColumnVisible(gdvView, sColumnName, typConnection)
                'If the makereadonly option was specified ... then we should make it read/write 
                If bSetReadOnlyAttribute Then
                    ChangeReadOnlyColumn(gdvView, sColumnName, bMakeReadOnly, typConnection)
                End If
            Else
                HideColumn(gdvView, sColumnName, typConnection)
                'If the makereadonly option was specified ... then we should make it read/write 
                If bSetReadOnlyAttribute And bMakeReadOnly Then
                    ChangeReadOnlyColumn(gdvView, sColumnName, bMakeReadOnly, typConnection)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    Public Shared Sub MakeColumnVisible(gdvView As ICSGrid.XtraDBGridView, sColumnName As String, typConnection As clsConnectionVars)


        Try

            If gdvView.Columns(sColumnName) IsNot Nothing Then
                Dim i As Integer = -1
                ' Searches the columns before this one, in collection order, for the nearest
                ' visible one. The shown column is then placed directly after it.
                For n As Integer = gdvView.Columns.IndexOf(gdvView.Columns(sColumnName)) - 1 To 0 Step -1
                    If gdvView.Columns(n).Visible Then
                        i = n
                        Exit For
                    End If
                Next

                gdvView.Columns(sColumnName).Visible = True
                gdvView.Columns(sColumnName).OptionsColumn.ShowInCustomizationForm = True
                gdvView.Columns(sColumnName).OptionsColumn.ShowCaption = True
                ' Default lets printing follow the view's setting again, undoing the False set by
                ' HideColumn.
                gdvView.Columns(sColumnName).OptionsColumn.Printable = DevExpress.Utils.DefaultBoolean.Default

                ' If no earlier column is visible, the VisibleIndex set by making the column
                ' visible is kept.
                If i > -1 Then
                    gdvView.Columns(sColumnName).VisibleIndex = gdvView.Columns(i).VisibleIndex + 1
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    Public Shared Sub MakeColumnVisible(grdGrid As StdGrid, sColumnName As String, typConnection As clsConnectionVars, Optional iWidth As Integer = 90, Optional sWideColumn As String = "")

        Try

            'Check if the required column exists. Some users may not be allowed to view that field, therefore no column will be created.
            If grdGrid.ColIndex(sColumnName) < 0 Then Exit Sub


            With CType(grdGrid, System.Windows.Forms.DataGrid).TableStyles(0).GridColumnStyles
                ' Acts only on a hidden (zero-width) column, so a visible column keeps its current
                ' width.
                If .Item(sColumnName).Width = 0 Then
                    Dim sDataType As String = GetColumnDataType(sColumnName, grdGrid, typConnection)
                    Select Case sDataType
                        ' Only these numeric types are right-aligned. Double, Single and an
                        ' unknown type ("") stay left-aligned.
                        Case "System.Decimal", "System.Int32", "System.Int64"
                            .Item(sColumnName).Alignment = HorizontalAlignment.Right
                        Case Else
                            .Item(sColumnName).Alignment = HorizontalAlignment.Left

                    End Select
                    .Item(sColumnName).Width = iWidth

                    If sWideColumn = "" AndAlso TypeOf grdGrid Is DBGrid Then
                        Dim dbgWideGrid As DBGrid = CType(grdGrid, DBGrid)
                        If dbgWideGrid.GridColumnInfo IsNot Nothing Then
                            For intCount = 0 To dbgWideGrid.GridColumnInfo.Length - 1
                                If dbgWideGrid.GridColumnInfo(intCount).IsWideColumn Then
                                    gcmlFunction.ResizeGrid(CType(grdGrid, System.Windows.Forms.DataGrid), grdGrid.ColIndex(dbgWideGrid.GridColumnInfo(intCount).DBFieldName), 100)
                                End If
                            Next

                        Else
                            gcmlFunction.ResizeGrid(CType(grdGrid, System.Windows.Forms.DataGrid), 0, 100)
                        End If

                    ElseIf sWideColumn <> "" Then
                        gcmlFunction.ResizeGrid(CType(grdGrid, System.Windows.Forms.DataGrid), grdGrid.ColIndex(sWideColumn), 100)
                    End If

                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    Private Shared Function GetColumnDataType(sColumnName As String, grdGrid As ICSGrid.StdGrid, typConnection As clsConnectionVars) As String

        GetColumnDataType = ""

        Try
            Dim tblTable As DataTable = Nothing

            If CType(grdGrid, System.Windows.Forms.DataGrid).DataSource Is Nothing Then Exit Try
            ' A DataSet uses only its first table.
            If TypeOf CType(grdGrid, System.Windows.Forms.DataGrid).DataSource Is DataSet Then

                'Wide grids are made up of 2 datagrids and only one contains the actual data ..
                tblTable = CType(CType(grdGrid, System.Windows.Forms.DataGrid).DataSource, DataSet).Tables(0)
            ElseIf TypeOf CType(grdGrid, System.Windows.Forms.DataGrid).DataSource Is DataView Then
                tblTable = CType(CType(grdGrid, System.Windows.Forms.DataGrid).DataSource, DataView).Table
            ElseIf TypeOf CType(grdGrid, System.Windows.Forms.DataGrid).DataSource Is DataTable Then
                tblTable = CType(CType(grdGrid, System.Windows.Forms.DataGrid).DataSource, DataTable)
            End If

            ' An empty string is returned when there is no data source, an unsupported source
            ' type, or no such column.
            If tblTable Is Nothing Then Exit Try

            If tblTable.Columns.Contains(sColumnName) Then
                GetColumnDataType = tblTable.Columns(sColumnName).DataType.ToString()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Make sure all items on the context menu are not displayed except those that you specify in sExceptions
    ''' </summary>
    ''' <param name="grdGrid">Grid</param>
    ''' <param name="typConnection">Connection settings</param>
    ''' <param name="sExceptions">Menu items that you want to show</param>
    ''' <remarks></remarks>
    Public Shared Sub HideAllMenuItems(grdGrid As StdGrid, typConnection As clsConnectionVars, ParamArray sExceptions() As String)


        Try

            Dim bExempt As Boolean

            For Each sMenuItem As String In grdGrid.MenuNames

                bExempt = False
                'Check if the menu item is on the "except" list
                If sExceptions.Contains(sMenuItem, StringComparer.OrdinalIgnoreCase) Then bExempt = True

                If Not bExempt Then
                    grdGrid.SetMenuVisible(sMenuItem, False)
                End If

                ' Exceptions are set visible explicitly, so an item hidden earlier comes back.
                If bExempt Then
                    grdGrid.SetMenuVisible(sMenuItem, True)
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    Public Shared Sub HideAllMenuItems(grdGrid As ICSGrid.XtraDBGrid, typConnection As clsConnectionVars, ParamArray sExceptions() As String)


        Try

            Dim bExempt As Boolean

            For Each sMenuItem As String In grdGrid.MenuNames

                bExempt = False
                'Check if the menu item is on the "except" list
                If sExceptions.Contains(sMenuItem, StringComparer.OrdinalIgnoreCase) Then bExempt = True

                If Not bExempt Then
                    grdGrid.SetMenuVisible(sMenuItem, False)
                End If

                If bExempt Then
                    grdGrid.SetMenuVisible(sMenuItem, True)
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub


    ''' <summary>
    ''' Make sure all the menu items that are supposed to be hidden are not displayed. All other items are shown.
    ''' </summary>
    ''' <param name="grdGrid">Grid</param>
    ''' <param name="typConnection">Connection settings</param>
    ''' <param name="sMenuItemsToHide">Menu items to hide</param>
    ''' <remarks></remarks>
    Public Shared Sub HideMenuItems(grdGrid As ICSGrid.StdGrid, typConnection As clsConnectionVars, ParamArray sMenuItemsToHide() As String)


        Try

            Dim bExempt As Boolean

            For Each sMenuItem As String In grdGrid.MenuNames

                bExempt = False
                'Check if the menu item is on the hide list
                If sMenuItemsToHide.Contains(sMenuItem, StringComparer.OrdinalIgnoreCase) Then bExempt = True

                If Not bExempt Then
                    grdGrid.SetMenuVisible(sMenuItem, True)
                End If

                ' The reverse of HideAllMenuItems: listed items are hidden and every other item is
                ' shown.
                If bExempt Then
                    grdGrid.SetMenuVisible(sMenuItem, False)
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    Public Shared Function GetExpressionCondition(sExpression As String, colBackColor As Color, colForeColour As Color, typConnection As clsConnectionVars, Optional bApplyToRow As Boolean = True) As DevExpress.XtraGrid.StyleFormatCondition


        ' The condition is returned even if setting it up fails part way.
        GetExpressionCondition = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)


        Try

            'Set the expression
            GetExpressionCondition.Expression = sExpression

            'Make sure the formatting applies to the whole row. Setting this property to false applies the formatting just to the field where the expression has been specified.
            GetExpressionCondition.ApplyToRow = bApplyToRow

            'Set the colours.
            If Not colBackColor.IsEmpty Then
                GetExpressionCondition.Appearance.BackColor = colBackColor
                GetExpressionCondition.Appearance.Options.UseBackColor = True
            End If
            If Not colForeColour.IsEmpty Then
                GetExpressionCondition.Appearance.ForeColor = colForeColour
                GetExpressionCondition.Appearance.Options.UseForeColor = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function


    Public Shared Function IsControlVisible(ctlControl As Control, typConnection As clsConnectionVars) As Boolean

        Try

            ' Reads the control's own state through a non-public method on its type. When that
            ' method cannot be found, the public Visible property is used instead.
            Dim objMethodInfo As MethodInfo = ctlControl.GetType.GetMethod("GetState", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If objMethodInfo Is Nothing Then
                Return ctlControl.Visible
            Else
                Return CBool(objMethodInfo.Invoke(ctlControl, {2}))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only when an error was reported, so a failure reads as not visible.
        Return False

    End Function

    ''' <summary>
    ''' Add a new row to the destination table using the view supplied. Only the records that exist in the destination table are added
    ''' </summary>
    ''' <param name="dtvSource">The source datatable</param>
    ''' <param name="iRow">The row to add</param>
    ''' <param name="tblDestination">The destination table </param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PopulateNewRow(dtvSource As DataView, iRow As Integer, tblDestination As DataTable, typConnection As clsConnectionVars) As DataRow

        ' NewRow returns a detached row, so the caller must add it to tblDestination.Rows.
        PopulateNewRow = tblDestination.NewRow

        Try
            Dim intCount As Integer
            ' Columns are matched by name. Columns only in the destination keep their defaults,
            ' and source-only columns are skipped.
            For intCount = 0 To dtvSource.Table.Columns.Count - 1
                'Make sure a row existing in the source table exists in the destination table. Note that the two tables must
                'have same column type if the fields exist in both tables. Extra columns in the destination table not existing in the
                'source database may be used to flag a particular condition
                If tblDestination.Columns.Contains(dtvSource.Table.Columns(intCount).ColumnName) Then
                    ' iRow indexes the view, so sorting and filtering decide which row is copied.
                    ' A type mismatch throws and the partly filled row is returned.
                    PopulateNewRow.Item(dtvSource.Table.Columns(intCount).ColumnName) = dtvSource.Item(iRow).Item(intCount)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    Public Shared Function BooleanToYesNo(bValue As Boolean, typConnection As clsConnectionVars) As YesNoType
        'Converts a  boolean value into a yes/no value

        Try
            If bValue Then
                Return YesNoType.Yes
            Else
                Return YesNoType.No
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return YesNoType.No
        End Try

    End Function

    Public Shared Function YesNoToBoolean(ynValue As YesNoType, typConnection As clsConnectionVars) As Boolean
        'Converts a  yes/no into boolean value

        Try
            ' Any value other than Yes gives False.
            If ynValue = YesNoType.Yes Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Public Shared Function IsDataViewEmpty(dtvView As DataView, typConnection As clsConnectionVars) As Boolean

        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                Return True
            ElseIf dtvView.Count = 0 Then
                Return True
            End If

            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Given text to be displayed something like in a label, the function identifies the height in MM the text will take up based on the width of the label
    ''' </summary>
    ''' <param name="sTextIn">Text to be displayed</param>
    ''' <param name="fWidthMM">The width of the control that will display the text in MM</param>
    ''' <param name="fHeightPerLineMM">The height in MM of a single line of text. If each line is expected to have different size, leave as 0. Each line will adjust itself to the cell where it is being displayed</param>
    ''' <param name="typConnection">The connection variables</param>
    ''' <returns>A float containing the height of the label</returns>
    ''' <remarks>The function assumes that the measurement is being done in MM</remarks>
    Public Shared Function GetWrappedTextHeight(sTextIn As String, fWidthMM As Single, typConnection As clsConnectionVars, Optional fHeightPerLineMM As Single = 0, Optional fnFontName As String = "Verdana", Optional fsFontSize As Single = 9, Optional fstFontStyle As FontStyle = FontStyle.Regular) As Single


        Try
            ' The 5000 height makes the width the only limit, so the text wraps instead of being
            ' clipped.
            Dim sizPaper As New System.Drawing.SizeF(fWidthMM, 5000) 'Height is set at 5000 to ensure that width is exceeded before the height of the bitmap thus triggering a word wrap
            Dim sizTextSize As New SizeF
            Dim fntTextFont As New System.Drawing.Font(fnFontName, fsFontSize, fstFontStyle)


            'Create a small bitmap, the actual size does not matter, as long as it is big enough to take a character
            Dim bitTestBitMap As New Drawing.Bitmap(1, 1, Imaging.PixelFormat.Format32bppArgb)
            Dim Graphics As Drawing.Graphics = Drawing.Graphics.FromImage(bitTestBitMap)
            ' Millimetre units make the result match fWidthMM and fHeightPerLineMM.
            Graphics.PageUnit = GraphicsUnit.Millimeter
            Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

            'Get the size of the string to be printed 
            sizTextSize = Graphics.MeasureString(sTextIn.Trim, fntTextFont, sizPaper)

            'If a single line height was not specified, just use the call result to identify the size of the text
            If fHeightPerLineMM = 0 Then
                Graphics.Dispose()
                bitTestBitMap.Dispose()
                fntTextFont.Dispose()
                Return sizTextSize.Height
            Else
                'Measure the height of a single character
                Dim sizSingleCharacter As New SizeF
                sizSingleCharacter = Graphics.MeasureString("HI", fntTextFont, sizPaper)

                Graphics.Dispose()
                bitTestBitMap.Dispose()
                fntTextFont.Dispose()

                'Work out the number of lines the text will occupy based on the width of the label
                Return sizTextSize.Height / sizSingleCharacter.Height * fHeightPerLineMM
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return 0


    End Function


    Public Shared Function GetLineHeight(typConnection As clsConnectionVars, ByRef bMoreToCome As Boolean, ByRef sRemainingText As String, ByRef iTextLength As Integer, iWrapWidth As Integer, iAvailable As Integer, iOrigLineHeight As Integer, Optional iFontSize As Integer = 9) As Integer


        GetLineHeight = 0
        Dim fntMyFont As Font = Nothing
        Dim proc As DevExpress.XtraPrinting.PrintingSystem = Nothing

        Try

            Dim SizeOut As New SizeF
            Dim grpGraph As DevExpress.XtraPrinting.BrickGraphics
            proc = New DevExpress.XtraPrinting.PrintingSystem()
            grpGraph = proc.Graph
            ' Millimetre units on the brick graphics used for wrapping.
            grpGraph.PageUnit = GraphicsUnit.Millimeter

            fntMyFont = New Font("Arial", iFontSize, FontStyle.Regular)

            'Add this routine to avoid call of getWordHeight for empty strings
            If iWrapWidth > 0 Then
                iTextLength = 0
                While iTextLength < sRemainingText.Length And Not bMoreToCome


                    If GetLineHeight = 0 Then
                        GetLineHeight += iOrigLineHeight
                    Else
                        GetLineHeight += 3
                    End If

                    ' The first line adds iOrigLineHeight and each later line adds 3, so the
                    ' height passed here grows per line. For example, with iOrigLineHeight 5,
                    ' three lines give 5 + 3 + 3 = 11.
                    Print_Preview.PrintPreview_CommonFunction.GetWrapText(SizeOut, sRemainingText, iWrapWidth, GetLineHeight, grpGraph, fntMyFont, iTextLength)

                    ' A zero length ends the loop. Otherwise the While condition stays true with
                    ' nothing placed.
                    If (iTextLength = 0) Then Exit While


                    'If both regular and ideal heights are increased by the same value
                    If iTextLength < sRemainingText.Length AndAlso iAvailable - GetLineHeight < iOrigLineHeight Then
                        bMoreToCome = True
                        Exit Function
                    End If

                End While
            Else
                ' With no wrap width the text is not measured: one original line height is
                ' returned and iTextLength is left as passed in.
                GetLineHeight = iOrigLineHeight
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            If fntMyFont IsNot Nothing Then fntMyFont.Dispose()
            If proc IsNot Nothing Then proc.Dispose()
        End Try

    End Function


    Public Shared Sub SetXMLPosition(stbXML As System.Text.StringBuilder, sPrefix As String, iStartingPos As Integer, typConnection As clsConnectionVars)


        'Extracts the different field positions and stores them in the string array
        Try
            Dim mcsMatches As System.Text.RegularExpressions.MatchCollection
            Dim mthMatch As System.Text.RegularExpressions.Match
            Dim decCurPosition As Decimal
            Dim sPosName As String

            'Remove the percent sign if it exists
            sPrefix = sPrefix.Replace("%", "")

            'Search for the position tags
            Dim regMatch As New System.Text.RegularExpressions.Regex("%" & sPrefix & ".?.?.?.?.?.?.?%", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            mcsMatches = regMatch.Matches(stbXML.ToString)

            sPosName = ""
            For Each mthMatch In mcsMatches
                'Extract the position name from the tags found
                sPosName = mthMatch.Value.Substring(1 + sPrefix.Length, mthMatch.Value.Length - (2 + sPrefix.Length))
                'Get the value of the position and add the starting value
                decCurPosition = gcmlFunction.GetValue(sPosName, 2) + iStartingPos

                'Replace the existing tag with the new position
                stbXML.Replace(mthMatch.Value, CStr(decCurPosition))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

End Class
