Imports DevExpress.XtraPrinting
Imports System.Management
Imports System.Web

Partial Public Class clsCommonFunctions

    '\u0020-\u007E - printable characters
    '\u0100-\uFFFE - unicode characters (greater than 255 ascii)
    '\u000A - Linefeed
    '\u000D - Carriage return
    '\u0009 - Horizontal tab

    '''<summary>Resize Form according to MdiParent.</summary>
    '''<param name="frmThis">The form to resize.</param>
    '''<param name="dHeightRatio">The ratio of the size of the MDI form.</param>
    '''<param name="dWidthRatio">The ratio of the size of the MDI form.</param>
    Public Shared Sub ResizeForm(ByRef frmThis As Form, typConnection As clsConnectionVars, _
                                 Optional ByVal dHeightRatio As Double = 0.8, Optional ByVal dWidthRatio As Double = 0.85, _
                                 Optional ByVal bShrinkIfNecessary As Boolean = False)
        ' Worked example with the default ratios and a parent 1000 wide by 800 high at (0,0): the
        ' form becomes 850 by 640 at left 75, top 80, centred inside the parent.
        Try
            With CType(typConnection.chlHandler.ApplicationObject, Form)
                ' A minimised parent is skipped, so the form keeps its current size and position.
                If .WindowState <> FormWindowState.Minimized Then
                    ' The form is only enlarged when it is smaller than the target in both
                    ' directions; with bShrinkIfNecessary it is set to the target size even when
                    ' it is already bigger.
                    If (.Width * dWidthRatio > frmThis.Width And .Height * dHeightRatio > frmThis.Height) Or bShrinkIfNecessary Then
                        frmThis.Left = CInt(.Left + (.Width * ((1 - dWidthRatio) / 2)))
                        frmThis.Top = CInt(.Top + (.Height * ((1 - dHeightRatio) / 2)))
                        frmThis.Width = CInt(.Width * dWidthRatio)
                        frmThis.Height = CInt(.Height * dHeightRatio)
                    End If
                End If
            End With

            Exit Sub
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub ReScaleListBox(ByRef frmThis As Form, typConnection As clsConnectionVars)
        'NOTE: SHOULD BE SHOWN MODALLY!!!
        Try
            ' Only Listing forms opened in MultipleRecordAmmend mode are resized; any other form
            ' is left exactly as it is.
            If TypeOf (frmThis) Is AdvancedSearch.Listing Then
                'only use for Multi Line Update View!
                If (CType(frmThis, AdvancedSearch.Listing)).Mode = ICS_Enums.enumFormOpeningMode.MultipleRecordAmmend Then
                    ResizeForm(frmThis, typConnection)
                End If
            End If
            Exit Sub
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function ShowMDIFormAsDialog(ByVal frmFormToShow As System.Windows.Forms.Form, ByVal winParent As System.Windows.Forms.IWin32Window, ByVal typConnection As clsConnectionVars)
        ' to avoid having to unload (and offload sub forms) the forms are shown as MDI Dialog forms
        ' The child form must not be Multidocument form i.e. form.IsMdiChild = false
        Try
            ' Clearing MdiParent is required because Windows Forms refuses ShowDialog on a form
            ' that is still an MDI child.
            frmFormToShow.MdiParent = Nothing
            frmFormToShow.ShowDialog(winParent)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
        ' Always returns Nothing; the result of the dialog is not passed back to the caller.
        Return Nothing
    End Function

    ''' <summary>
    ''' Joins the conditions with " AND " as they are, without brackets, so a condition that
    ''' contains OR must be bracketed by the caller. For example {"A=1","B=2"} gives "A=1 AND B=2",
    ''' and an empty list gives "".
    ''' </summary>
    Public Shared Function CreateSQLConditionFromList(ByVal lstSearchCondition As Generic.List(Of String), typConnection As clsConnectionVars) As String
        'Initialise Variables
        Dim strSQLOperand As String = ""
        Dim nCnt As Integer

        Try
            'loop through each search condition, and concatenate the condition and the join depending on which one it is
            For nCnt = 0 To lstSearchCondition.Count - 1
                'add on condition
                strSQLOperand = strSQLOperand & lstSearchCondition.Item(nCnt)
                'if not last in list, add the boolean operator
                If nCnt <> lstSearchCondition.Count - 1 Then
                    strSQLOperand = strSQLOperand & " AND "
                End If
            Next

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)

        End Try
        Return strSQLOperand
    End Function

    Public Shared Function CreateSQLINStatementFromList(ByVal lstInStatementData As Generic.List(Of String), typConnection As clsConnectionVars) As String
        Try
            ' An empty list returns "" rather than "()", so the caller has to leave out the whole
            ' IN clause.
            If lstInStatementData.Count = 0 Then
                Return ""
            End If
            Dim strSQLOperand As String = " ( "
            'loop through each search condition, and concatenate the condition and the join depending on which one it is
            For Each oData As String In lstInStatementData
                ' Each value is quoted, and any embedded quote is doubled. A Nothing entry becomes
                ' ''. For example {"a","O'Brien"} gives " ( 'a','O''Brien')".
                strSQLOperand = strSQLOperand & "'" & If(oData, "").Replace("'", "''") & "',"
            Next
            ' Drops the trailing comma left by the loop before closing the bracket.
            strSQLOperand = Left(strSQLOperand, strSQLOperand.Length - 1) & ")"
            Return strSQLOperand

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)

        End Try
    End Function

    Public Shared Function CreateSQLINStatementFromList(ByVal lstInStatementData As Generic.List(Of Long), typConnection As clsConnectionVars) As String
        'Also used for the ID
        Try
            ' An empty list returns "" rather than "()", so the caller has to leave out the whole
            ' IN clause.
            If lstInStatementData.Count = 0 Then
                Return ""
            End If
            Dim strSQLOperand As String = " ( "
            'loop through each search condition, and concatenate the condition and the join depending on which one it is
            For Each oData As String In lstInStatementData
                ' The numbers are written unquoted, so {1,2} gives " ( 1,2)".
                strSQLOperand = strSQLOperand & oData & ","
            Next
            strSQLOperand = Left(strSQLOperand, strSQLOperand.Length - 1) & ")"
            Return strSQLOperand

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)

        End Try
    End Function

    Public Shared Function GetLastYearPeriod(typGLPeriod As cls_FMS_GL_Calendar, typConnection As clsConnectionVars) As cls_FMS_GL_Calendar
        'get a period minus a year (for EOY reporting)
        Dim typReturnPeriod As New cls_FMS_GL_Calendar

        Try
            ' A period with ID 0 returns a new, empty calendar entry without querying.
            If typGLPeriod.ID = 0 Then Return New cls_FMS_GL_Calendar
            Dim sLastYearPeriod As String = ""
            ' The year is taken from 15 days into the period, so a period starting on 20 December
            ' counts as belonging to the following year.
            Dim sdelme As Date = typGLPeriod.PeriodStartDate.AddDays(15)
            ' Every occurrence of that year in the period text is replaced with the year before
            ' it. For example, with year 2024, each "2024" in GLPeriod becomes "2023".
            sLastYearPeriod = typGLPeriod.GLPeriod.Replace(sdelme.Year, sdelme.Year - 1)

            typReturnPeriod = clsGL_Calendar.GetFMS_GL_Calendar(" WHERE [GLPeriod] = '" & sLastYearPeriod.Replace("'", "''") & "'", typConnection)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)

        End Try

        ' If the lookup fails, the result is whatever the handler left, which is normally the
        ' empty calendar created above.
        Return typReturnPeriod
    End Function
    ''' <summary>
    ''' Colours only tabpageToChangeColor with clSelectedText; every other tab, including the
    ''' selected one, is drawn in black.
    ''' </summary>
    Public Shared Function TabControlDrawTabs(ByVal sendingTabControl As System.Windows.Forms.TabControl, _
                ByVal e As System.Windows.Forms.DrawItemEventArgs, _
                ByVal tabpageToChangeColor As TabPage, ByVal clSelectedText As System.Drawing.Color, _
                ByVal typConnection As clsConnectionVars)


        'TabControl Graphics
        Dim g As Graphics = e.Graphics
        Dim oTab As TabPage = sendingTabControl.TabPages(e.Index)
        Dim TabText As Brush
        Dim sf As New StringFormat
        Dim tabBounds As System.Drawing.RectangleF = New RectangleF(e.Bounds.X, _
                                       e.Bounds.Y, e.Bounds.Width, _
                                       e.Bounds.Height)
        Dim sTabHeading As String = oTab.Text
        Dim TabFont As Font
        Dim clFore As Color = Color.Black
        Try
            ' The text rectangle grows by 10 on every side, keeping the same centre, so centred
            ' text is not clipped by the tab's own bounds.
            tabBounds.Inflate(10, 10)
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center

            If sendingTabControl.TabPages(e.Index).Equals(tabpageToChangeColor) Then
                TabFont = New System.Drawing.Font(sendingTabControl.Font, FontStyle.Regular)
                TabText = New SolidBrush(clSelectedText)
                g.DrawString(sTabHeading, TabFont, TabText, tabBounds, sf)
                TabFont.Dispose()

            Else
                TabFont = New System.Drawing.Font(sendingTabControl.Font, FontStyle.Regular)
                TabText = New SolidBrush(clFore)
                g.DrawString(sTabHeading, TabFont, TabText, tabBounds, sf)
                TabFont.Dispose()
            End If

            TabText.Dispose()
            sf.Dispose()


        Catch excep As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function TabControlDrawTabs(ByVal sendingTabControl As System.Windows.Forms.TabControl, _
                 ByVal e As System.Windows.Forms.DrawItemEventArgs, ByVal clUnselectedText As System.Drawing.Color, _
                 ByVal clSelectedText As System.Drawing.Color, ByVal typConnection As clsConnectionVars)


        'TabControl Graphics
        Dim g As Graphics = e.Graphics
        Dim oTab As TabPage = sendingTabControl.TabPages(e.Index)
        Dim TabText As Brush
        Dim sf As New StringFormat
        Dim tabBounds As System.Drawing.RectangleF = New RectangleF(e.Bounds.X, _
                                       e.Bounds.Y, e.Bounds.Width, _
                                       e.Bounds.Height)
        Dim sTabHeading As String = oTab.Text
        Dim TabFont As Font
        Try
            tabBounds.Inflate(10, 10)
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center

            If sendingTabControl.SelectedIndex = e.Index Then
                TabFont = New System.Drawing.Font(sendingTabControl.Font, FontStyle.Regular)
                TabText = New SolidBrush(clSelectedText)
                g.DrawString(sTabHeading, TabFont, TabText, tabBounds, sf)
                TabText.Dispose()
                TabFont.Dispose()

            Else
                TabFont = New System.Drawing.Font(sendingTabControl.Font, FontStyle.Regular)
                TabText = New SolidBrush(clUnselectedText)
                g.DrawString(sTabHeading, TabFont, TabText, tabBounds, sf)
                TabText.Dispose()
                TabFont.Dispose()

            End If

            sf.Dispose()

        Catch excep As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Unlike the other overloads, this one paints the background and draws the text in bold.
    ''' </summary>
    Public Shared Function TabControlDrawTabs(ByVal sendingTabControl As System.Windows.Forms.TabControl, _
                             ByVal e As System.Windows.Forms.DrawItemEventArgs, ByVal clUnselectedBack As Color, ByVal clUnselectedText As System.Drawing.Color, ByVal clSelectedBack As System.Drawing.Color, _
                             ByVal clSelectedText As System.Drawing.Color, ByVal typConnection As clsConnectionVars)


        'TabControl Graphics
        Dim g As Graphics = e.Graphics
        Dim oTab As TabPage = sendingTabControl.TabPages(e.Index)
        Dim TabBackColor As Brush
        Dim TabText As Brush
        Dim sf As New StringFormat
        Dim tabBounds As System.Drawing.RectangleF = New RectangleF(e.Bounds.X, _
                                       e.Bounds.Y, e.Bounds.Width, _
                                       e.Bounds.Height)
        Dim sTabHeading As String = oTab.Text
        Dim TabFont As Font

        Try
            tabBounds.Inflate(10, 10)
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center


            If sendingTabControl.SelectedIndex = e.Index Then
                TabFont = New System.Drawing.Font(sendingTabControl.Font, FontStyle.Bold)
                TabBackColor = New SolidBrush(clSelectedBack)
                ' The background must be filled before the text is drawn, otherwise it would paint
                ' over the heading. It fills the real tab bounds, not the inflated text rectangle.
                g.FillRectangle(TabBackColor, e.Bounds)
                TabText = New SolidBrush(clSelectedText)
                g.DrawString(sTabHeading, TabFont, TabText, tabBounds, sf)
                TabText.Dispose()
                TabFont.Dispose()

            Else
                TabFont = New System.Drawing.Font(sendingTabControl.Font, FontStyle.Bold)
                TabBackColor = New SolidBrush(clUnselectedBack)
                g.FillRectangle(TabBackColor, e.Bounds)
                TabText = New SolidBrush(clUnselectedText)
                g.DrawString(sTabHeading, TabFont, TabText, tabBounds, sf)
                TabText.Dispose()
                TabFont.Dispose()

            End If

            TabBackColor.Dispose()
            sf.Dispose()

        Catch excep As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try


    End Function


    Public Shared Function GetInstalledPrinterList(ByVal typConnection As clsConnectionVars) As Generic.List(Of String)
        Dim oPrinters As New Generic.List(Of String)
        Try
            ' Reads every printer Windows knows about through WMI.
            Dim query As String = "Select * from Win32_Printer"
            Using oSearcher As New ManagementObjectSearcher(query), oResults As ManagementObjectCollection = oSearcher.Get
                For Each p As ManagementObject In oResults
                    Dim fullPinterName As String = CStr(p("Name"))
                    ' WorkOffline is a Boolean whose text is "True"/"False", so it is lowered
                    ' before it is compared.
                    Dim sWorkOffline As String = p("WorkOffline").ToString.ToLower
                    'hides any offline devices
                    If Not sWorkOffline.Equals("true") Then
                        oPrinters.Add(fullPinterName)
                    End If
                Next

            End Using


        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
        ' On an error the printers gathered before the failure are still returned.
        Return oPrinters
    End Function

    Public Shared Function WholeOrFormat(ByVal dobjNumberIn As Decimal, ByVal sFormatString As String, typConnection As clsConnectionVars) As String
        Dim sNumString As String = ""
        Try
            ' A value counts as whole when converting it to Long leaves it unchanged. A value
            ' outside the Long range throws here, and the result is then "".
            If CLng(dobjNumberIn) = dobjNumberIn Then
                'whole, no need to add decimal places
                sNumString = String.Format("{0:n0}", dobjNumberIn)
            Else
                'not whole, format
                sNumString = typConnection.mlpProcessor.FormatNumber(CDbl(dobjNumberIn), sFormatString)

            End If
        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
        Return sNumString
    End Function

    Public Shared Sub InitialiseDateNamesList(ByVal sParamName As String, ByVal cboComboBox As AdvancedTextBox.StdComboBox, ByVal typConnection As clsConnectionVars, Optional ByVal sCode As String = "Code", Optional ByVal sDescription As String = "Description", Optional ByVal sSort As String = "NumField1")
        'load months or quarters dropdown with parameter values
        'use combo rather than list - if we use their merge list way of using list, it keeps reference to the param code ( D/M/Q/Y ) rather than to the description
        Dim dvParams As DataView
        Try
            dvParams = typConnection.prmParameters.GetParamDataView(sParamName, True, True)
            ' The list is ordered by sSort (NumField1 by default), not by description.
            dvParams.Sort = sSort
            cboComboBox.DataSource = dvParams
            cboComboBox.DisplayMember = sDescription
            cboComboBox.ValueMember = sCode

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Only ever checks items and never unchecks any. Every list item whose sFieldName value
    ''' matches a checked entry is checked, so duplicates are all checked. Both sides must support
    ''' late-bound indexing by that field name.
    ''' </summary>
    Public Shared Function CheckCheckedItemListFromCheckedItemCollection(ByVal lstListBox As CheckedListBox, ByVal lstCollection As CheckedListBox.CheckedItemCollection, ByVal typConnection As clsConnectionVars, Optional ByVal sFieldName As String = "Code")
        Try
            For nSelected As Integer = 0 To lstCollection.Count - 1
                For nList As Integer = 0 To lstListBox.Items.Count - 1
                    If lstCollection(nSelected)(sFieldName) = lstListBox.Items(nList)(sFieldName) Then
                        lstListBox.SetItemChecked(nList, True)
                    End If
                Next
            Next

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Shared Function LoadFormats(ByVal sParamName As String, ByRef lLastLanguageID As String, ByRef dteLastUpdated As DateTime, ByVal typConnection As clsConnectionVars) As Generic.Dictionary(Of String, ManageParameters.cls_Param)
        Dim dicCodeFormatDictionary As New Generic.Dictionary(Of String, ManageParameters.cls_Param)
        Try
            Dim oFormatData As DataSet = typConnection.prmParameters.GetParamDataset(sParamName, True, False)

            ' When the data is empty or an error occurs, the ByRef outputs lLastLanguageID and
            ' dteLastUpdated are left as the caller passed them, and an empty dictionary is
            ' returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(oFormatData)
                Case DBConnector.TrueFalseErrorType.True
                    'return the empty dictionary: dicCodeFormatDictionary is already initialised
                    GoTo CleanUp
                Case DBConnector.TrueFalseErrorType.False
                    'continue
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    GoTo CleanUp
            End Select

            lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID

            Dim sFormatCode As String
            Dim nCnt As Integer
            Dim objParam As ManageParameters.cls_Param
            dicCodeFormatDictionary = New Generic.Dictionary(Of String, ManageParameters.cls_Param)()
            For nCnt = 0 To oFormatData.Tables(0).Rows.Count - 1
                objParam = typConnection.prmParameters.PopulateParam(oFormatData, nCnt)
                sFormatCode = oFormatData.Tables(0).Rows(nCnt)("Code")
                ' Keys are the Code column, so a repeated code keeps the last row's parameter.
                dicCodeFormatDictionary(sFormatCode) = objParam
            Next

            Dim dv As New DataView(oFormatData.Tables(0))
            ' Gives the newest LastUpdated of all the rows. dv(0) exists here because empty data
            ' has already jumped to CleanUp.
            dv.Sort = "LastUpdated DESC"
            dteLastUpdated = dv(0)("LastUpdated")

CleanUp:

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
        Return dicCodeFormatDictionary
    End Function

    ''' <summary>
    ''' Returns one copy of sXML for each string, with every occurrence of sToken replaced by that
    ''' string. An empty list gives an empty result.
    ''' </summary>
    Public Shared Function ReplaceXMLTokenInListOfStrings(ByVal sXML As String, ByVal lstText As List(Of String), ByVal sToken As String, ByVal typConnection As clsConnectionVars) As List(Of String)
        Dim lstReturn As New List(Of String)

        Try
            Dim lstInterator As List(Of String).Enumerator = lstText.GetEnumerator
            While lstInterator.MoveNext
                lstReturn.Add(sXML.Replace(sToken, lstInterator.Current))
            End While

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
        Return lstReturn

    End Function

    ''' <summary>
    ''' lStartPos is 1-based, matching Mid. An iLimitNumberOfPages of 0 means no page limit. The
    ''' height available on each page is dHeight minus dHeightOffSet.
    ''' </summary>
    Public Shared Function WrapText(ByVal sTextToWrap As String, ByVal dWidth As Decimal, ByVal dHeight As Decimal, ByVal fntFont As Font, ByVal typConnection As clsConnectionVars _
                                    , Optional ByVal iLimitNumberOfPages As Integer = 0, Optional ByVal lStartPos As Integer = 1, Optional ByRef iUpTo As Integer = -1, _
                                    Optional ByVal bRemoveBadCharacters As Boolean = True, Optional ByVal dHeightOffSet As Decimal = 0) As Generic.List(Of String)
        'use case
        'wrap text onto a chunck of xml - the bricks take the text until it runs it of space and then ends the text of that field and continues on the next page.
        Dim oReturnList As New List(Of String)
        Try
            Dim lParsedCharacters As Long = 1
            Dim sngWVal As SizeF
            sngWVal = New SizeF(0, 0) ' the width of the string which will not necessarily be needed
            Using objPrintingSystem As New PrintingSystem


            Dim objGraph As BrickGraphics = objPrintingSystem.Graph
            Dim sOutputText As String = ""


            objGraph.PageUnit = GraphicsUnit.Millimeter
            Dim nCnt As Integer = 0

            While lStartPos > 0 AndAlso lStartPos <= sTextToWrap.Length AndAlso (iLimitNumberOfPages = 0 OrElse nCnt < iLimitNumberOfPages)

                sOutputText = Print_Preview.PrintPreview_CommonFunction.GetWrapText(sngWVal, Mid(sTextToWrap, lStartPos), dWidth, dHeight - dHeightOffSet, objGraph, fntFont, lParsedCharacters)
                ' HTML Encode was already being done by the Brick [TextBrik] but it doesn't do it when you get the wrapped text yourself
                ' So we have to do it what the textBrik does
                sOutputText = HttpUtility.HtmlEncode(sOutputText)
                ' The next page starts just after the characters placed on this one, for example
                ' start 1 with 340 placed gives 341.
                lStartPos = CInt(lStartPos + lParsedCharacters)
                If bRemoveBadCharacters Then sOutputText = RemoveUnprintable(sOutputText)
                oReturnList.Add(sOutputText)
                nCnt += 1
            End While
            ' add iUpTo (where we stopped rendering text) if we've not processed all the text
            'or to -1 if we've processed everything that was passed to us 
            If iLimitNumberOfPages <> 0 AndAlso lStartPos <= sTextToWrap.Length Then
                iUpTo = lStartPos
            Else
                iUpTo = -1
            End If

            ' buck the trend, if there's nothing in the list (because it's not all fitted) then add an empty string
            ' (stops the code having to worry about index out of bounds errors
            If oReturnList.Count = 0 Then
                ' Callers can always read item 0, even when no text was placed.
                oReturnList.Add("")
            End If
            End Using

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)

        End Try
        Return oReturnList
    End Function

    ''' <summary>Use Page Numbers instead of defaulting to the one page solution</summary>
    Public Shared Sub InteropolatePageNumbersOnListOfXMLPages(ByVal lstList As List(Of String), ByVal typConnection As clsConnectionVars, Optional ByVal sPageNumberToken As String = "%PageNo%", Optional ByVal sTotalPagesToken As String = "%NumPages%")
        'use case
        'wrap text onto a chunck of xml - the bricks take the text until it runs it of space and then ends the text of that field and continues on the next page.
        Try
            Dim oetr As List(Of String).Enumerator = lstList.GetEnumerator
            ' Pages are numbered from 1 while the list index starts at 0. The list is changed in
            ' place: with 3 pages the second one gets "2" for the page token and "3" for the
            ' total.
            For nCnt As Integer = 0 To lstList.Count - 1 'same as FF[index of page number], list index begins at zero but number of pages index begins at 1 - This also fudges the possibility of a page break
                lstList(nCnt) = lstList(nCnt).Replace(sPageNumberToken, CStr(nCnt + 1))
                lstList(nCnt) = lstList(nCnt).Replace(sTotalPagesToken, CStr(lstList.Count))
            Next
        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function DisplayOpenFileDialog(ByVal sTitle As String, ByVal sFilter As String, ByVal typConnection As clsConnectionVars, Optional ByVal sDefaultFileName As String = "", Optional ByVal bWarnIfFileExists As Boolean = True) As String
        'use case
        'export data to csv, txt or whatever, get the user to say where they want it to go
        Dim sSaveTo As String = ""
        Try
            Dim dlgSaveFile As SaveFileDialog
            dlgSaveFile = New SaveFileDialog
            'populate dialog
            dlgSaveFile.Title = sTitle
            ' bWarnIfFileExists decides whether the dialog asks before an existing file is chosen.
            dlgSaveFile.OverwritePrompt = bWarnIfFileExists
            dlgSaveFile.Filter = sFilter
            dlgSaveFile.FileName = sDefaultFileName
            If dlgSaveFile.ShowDialog = DialogResult.OK Then
                sSaveTo = dlgSaveFile.FileName
            End If

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
        ' Returns "" when the user cancels or an error occurs.
        Return sSaveTo
    End Function

    Public Shared Function RemoveUnprintable(ByVal sToEncode As String) As String
        Dim sReturn As String = Nothing
        'removes unprintable characters
        Try
            'check
            Dim sHasInvalidChars As String = CheckForUnprintable(sToEncode)
            ' CheckForUnprintable returns Nothing both when nothing needed removing and when the
            ' regex failed, and either way the input is kept.
            If sHasInvalidChars Is Nothing Then
                'return original
                sReturn = sToEncode
            Else
                sReturn = sHasInvalidChars
            End If
        Catch ex As Exception
            'do nothing, let it return the original
            sReturn = sToEncode
        End Try
        Return sReturn
    End Function

    Public Shared Function CheckForUnprintable(ByVal sToEncode As String) As String
        Dim sReturn As String = Nothing
        Try
            'removes unprintable characters
            Dim bHasInvalidChars As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(sToEncode, BAD_CHAR_REGEX)
            ' Replaces only when a match exists, so the Nothing result means "no change".
            If bHasInvalidChars.Count > 0 Then
                '?cannot just use encoding, don't want to change the normal looking characters
                sReturn = System.Text.RegularExpressions.Regex.Replace(sToEncode, BAD_CHAR_REGEX, "")

            End If
        Catch ex As Exception
            'if an error occurred it means we hit some characters that wouldn't be handled
            'well by the regex, do nothing, it'll be returned as null as it was initialised that way
            sReturn = Nothing

        End Try
        Return sReturn
    End Function

    Public Shared Function SaveFileToLocalDisk(ByVal sFileName As String, ByVal sFileContents As String, ByRef sFilePath As String, ByVal typConnection As clsConnectionVars) As Boolean
        'use case
        'exporting csv files, or txt files and they said don't open after complete
        SaveFileToLocalDisk = False
        Try
            'if empty, add default file
            If sFilePath = "" Then sFilePath = System.IO.Directory.GetCurrentDirectory
            'ensure file path ends in '\'
            If Not sFilePath.EndsWith("\") Then sFilePath = sFilePath & "\"

            ' An existing file is never overwritten; the user gets a message and the function
            ' returns False.
            If System.IO.File.Exists(sFilePath & sFileName) Then
                typConnection.chlHandler.MLMsg_Handler("stdFileAlreadyExists", MsgBoxStyle.Exclamation, sFilePath & sFileName)
                Exit Function
            End If
            ' StreamWriter writes UTF-8 without a byte order mark, and Close flushes the contents
            ' to disk.
            Dim oFWrite As New System.IO.StreamWriter(sFilePath & sFileName)
            oFWrite.Write(sFileContents)
            oFWrite.Close()
            SaveFileToLocalDisk = True
        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns False, after showing a message, when the file is not found. sFilePath is passed
    ''' ByVal, so unlike the save routine the resolved folder is not passed back.
    ''' </summary>
    Public Shared Function DeleteFileFromLocalDisk(ByVal sFileName As String, ByVal sFilePath As String, ByVal typConnection As clsConnectionVars) As Boolean
        'use case
        'After import, delete file
        'sFilePath can be blank
        DeleteFileFromLocalDisk = False
        Try
            'if empty, add default file
            If sFilePath = "" Then sFilePath = System.IO.Directory.GetCurrentDirectory
            'ensure file path ends in '\'
            If Not sFilePath.EndsWith("\") Then sFilePath = sFilePath & "\"

            If Not System.IO.File.Exists(sFilePath & sFileName) Then
                typConnection.chlHandler.MLMsg_Handler("stdFileDoesNotExist", MsgBoxStyle.Exclamation, sFilePath & sFileName)
                Exit Function
            End If
            System.IO.File.Delete(sFilePath & sFileName)
            DeleteFileFromLocalDisk = True
        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
