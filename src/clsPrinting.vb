' Loads stored report formats and their data from the database and hands them to one shared
' print-preview object for preview, printing or PDF export. GetPrintingData is the core path: in
' one query it reads a format's layout XML, its SQL text and its linked images, fills the SQL's
' tokens, then splits the SQL into named statements whose results become tables of the report
' DataSet. The public Print, PrintToPrinter and PrintToPDF methods each call it, replace
' %UserName% and %PrintedOn% in the layout, and pass layout, data and images on; the multi-report
' overloads go through LoadReportInfo first. The working methods catch exceptions and report them
' through the connection's handler instead of throwing, so outcomes show up as return values or
' empty outputs.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Drawing.Printing
Imports System.Xml

Public Class clsPrinting

    ''' <summary>
    ''' One preview instance shared by every call in the process, so properties set on it, such as
    ''' EditingMode, stay in effect for later calls.
    ''' </summary>
    Private Shared _prnPreview As New Print_Preview.PrintPreview(False)
    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Exposes the shared instance so other code can configure or query the same object the print
    ''' methods use.
    ''' </summary>
    Public Shared ReadOnly Property PrintPreviewObject() As Print_Preview.PrintPreview
        Get
            Return _prnPreview
        End Get
    End Property

#Region "Helper Functions"
    ''' <summary>
    ''' Replaces every occurrence of each key of hstCondition in sSQL with its value, ignoring case.
    ''' Values go in as they are, so any quoting the SQL needs must already be part of the value.
    ''' Keys are applied in the table's enumeration order, so a value that contains another key's
    ''' text may itself be replaced.
    ''' </summary>
    Private Shared Sub SetPrintingSQLCondition(ByRef sSQL As String, hstCondition As Hashtable, typConnection As clsConnectionVars)
        Try
            For Each sTag As String In hstCondition.Keys
                sSQL = Replace(sSQL, sTag, hstCondition(sTag), 1, -1, CompareMethod.Text)
            Next

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the outputs before any lookup. If the report is not found or the query fails, the
    ''' caller still gets an empty layout string and a DataSet holding one empty table named Table.
    ''' </summary>
    Private Shared Sub SetInitialiseReport(ByRef dtsReport As DataSet, ByRef sReportXML As String, typConnection As clsConnectionVars)
        Try
            dtsReport = New DataSet
            dtsReport.Tables.Add("Table")
            sReportXML = ""
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Image Handling"
    ''' <summary>
    ''' Walks the XML tree and records the trimmed inner text of each PICTURE element it visits,
    ''' keyed by that text so repeated names collapse to one entry. Recursion only enters children
    ''' that have children of their own; a PICTURE element holding text qualifies because its text
    ''' is a child node. The name check repeats once per child, which only rewrites the same key.
    ''' </summary>
    Private Shared Sub SetImageName(ByRef hstImagesName As Hashtable, xmlNode As XmlNode, typConnection As clsConnectionVars)
        Try
            Dim i As Integer, sImageName As String = ""
            If IsNothing(xmlNode) Then Exit Sub
            For i = 0 To xmlNode.ChildNodes.Count - 1
                If UCase(xmlNode.Name) = "PICTURE" Then
                    sImageName = xmlNode.InnerText.Trim
                    If sImageName <> "" Then hstImagesName(sImageName) = sImageName
                End If
                If xmlNode.ChildNodes(i).HasChildNodes Then SetImageName(hstImagesName, xmlNode.ChildNodes(i), typConnection)
            Next
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the distinct image names referenced in a layout XML, starting from the first child
    ''' node of the document; an empty string gives an empty table.
    ''' </summary>
    Public Shared Function GetImagesName(sReportXML As String, typConnection As clsConnectionVars) As Hashtable
        Dim hstReturn As New Hashtable
        Try
            Dim xmlDoc As New XmlDocument
            ' Disabling the resolver stops the parser from fetching external DTDs or entities
            ' named in the layout.
            xmlDoc.XmlResolver = Nothing
            If sReportXML = "" Then Return hstReturn
            xmlDoc.LoadXml(sReportXML)
            If xmlDoc.HasChildNodes Then
                Dim xmlNode As XmlNode
                xmlNode = xmlDoc.ChildNodes(0)
                If IsNothing(xmlNode) Then Exit Try
                SetImageName(hstReturn, xmlNode, typConnection)
            End If
        Catch exp As Exception
            ' The layout text is attached to the exception so the handler can show which XML
            ' failed to parse.
            exp.Data("ExtraInfo") = "XML was: " + vbNewLine + sReportXML
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
        Return hstReturn
    End Function
#End Region

    ''' <summary>
    ''' Fills dtsReport, sReportXML and hstImages for the named printing format. It returns True
    ''' whenever no exception escapes, even if the format was not found or the query failed, so
    ''' callers test sReportXML for emptiness instead. When lRecordCount is omitted it is 0, because
    ''' Nothing converts to zero for Long.
    ''' </summary>
    Public Shared Function GetPrintingData(sReportName As String, ByRef dtsReport As DataSet, ByRef sReportXML As String, ByRef hstImages As Hashtable, typConnection As clsConnectionVars, Optional hstCondition As Hashtable = Nothing, Optional lRecordCount As Long = Nothing) As Boolean
        GetPrintingData = False

        Try
            Dim sSQL As String = ""

            SetInitialiseReport(dtsReport, sReportXML, typConnection)

            sSQL += " SELECT " & vbNewLine
            sSQL += "    P.[Report]" & vbNewLine
            sSQL += "   ,P.[SQL_Statement]" & vbNewLine
            sSQL += "   ,I.[Name]" & vbNewLine
            sSQL += "   ,I.[ImageContent] " & vbNewLine
            sSQL += " FROM " & vbNewLine
            ' The format row comes from the SQL built by clsPrintingFormat, filtered by a name
            ' quoted through Str2SQL. The two LEFT JOINs add one row per linked image, or a single
            ' row with null image columns when no image is linked.
            sSQL += "   (" & clsPrintingFormat.GetSQL_PrintingFormat(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sReportName)) & ") AS [P]" & vbNewLine
            sSQL += "   LEFT JOIN " & vbNewLine
            sSQL += "   [PrintingImage] AS [PI]" & vbNewLine
            sSQL += "   ON P.ID = PI.PrintingFormatID " & vbNewLine
            sSQL += "   LEFT JOIN " & vbNewLine
            sSQL += "   [Images] AS [I]" & vbNewLine
            sSQL += "   ON PI.ImageID = I.ID " & vbNewLine

            Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Error goes to the handler and True (no rows) leaves the outputs as initialised; only
            ' False, meaning rows exist, loads the report.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    Dim dtbTable As DataTable
                    dtbTable = dtsTemp.Tables(0)

                    ' Report and SQL_Statement repeat on every joined row, so reading row 0 is
                    ' enough.
                    sReportXML = dtbTable.Rows(0)("Report")
                    sSQL = dtbTable.Rows(0)("SQL_Statement")

                    'Get Report Images --------------------------------
                    ' - populate hstImages
                    Dim sName As String = ""
                    For i As Integer = 0 To dtbTable.Rows.Count - 1
                        ' A null Name from the LEFT JOIN becomes an empty string through ToString,
                        ' so rows without an image are skipped below.
                        sName = dtbTable.Rows(i)("Name").ToString.Trim

                        If sName <> "" AndAlso Not IsDBNull(dtbTable.Rows(i)("ImageContent")) Then
                            ' Keys are upper-cased so that the Boolean overload of
                            ' GetPrintingImages, which also upper-cases, finds these images and
                            ' skips a second database read.
                            hstImages(sName.ToUpper) = clsImages.BytesToImage(dtbTable.Rows(i)("ImageContent"), typConnection)
                        End If
                    Next
                    '---------------------------------------------------------

                    dtbTable = Nothing

                    If sSQL <> "" Then
                        ' Order matters: caller conditions go in first, then %langid% with the
                        ' current language ID, then %recordcount%. Tokens introduced by condition
                        ' values are therefore also filled.
                        If Not IsNothing(hstCondition) Then SetPrintingSQLCondition(sSQL, hstCondition, typConnection)
                        sSQL = Replace(sSQL, "%langid%", typConnection.chlHandler.Language.CurrentLanguageID, 1, -1, CompareMethod.Text)
                        'In report, SELECT TOP (%recordcount%)
                        sSQL = Replace(sSQL, "%recordcount%", lRecordCount, 1, -1, CompareMethod.Text)

                        ' The filled text may hold several marked statements, and each becomes a
                        ' separate table.
                        dtsReport = GetReportDataset(sSQL, typConnection)
                    End If
            End Select

            GetPrintingData = True

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Splits text made of repeated &lt;|START|=TableName&gt;SQL&lt;|END|&gt; blocks into name and
    ''' statement pairs, using 1-based InStr and Mid with case-insensitive matching. Example: for
    ''' &lt;|START|=Orders&gt;SELECT 1&lt;|END|&gt;, the start tag is at 1 and the &gt; at 16. iPos
    ''' moves to 10, so the name is Mid from 10 for 6 characters, Orders. The SQL runs from 17 up to
    ''' the &lt;|END|&gt; at 25, giving SELECT 1.
    ''' </summary>
    Private Shared Function GetSQLStatements(ByVal sSQL_Statements As String, typConnection As clsConnectionVars) As cls_Printing_SQL_Statement()
        Dim typReturn As New List(Of cls_Printing_SQL_Statement)
        Try

            Dim iPos As Integer = 1, iEndingPos As Integer
            Dim sTableName As String = "", sSQL As String = ""
            Do While iPos > 0
                iPos = InStr(iPos, sSQL_Statements, "<|START|=", CompareMethod.Text)
                If iPos < 1 Then Exit Do
                iEndingPos = InStr(iPos, sSQL_Statements, ">", CompareMethod.Text)
                ' InStr returns 0 when nothing is found, so a missing > or <|END|> ends parsing
                ' and keeps only the blocks already completed.
                If iEndingPos < iPos Then Exit Do
                iPos += "<|START|=".Length
                sTableName = Mid(sSQL_Statements, iPos, iEndingPos - iPos)
                iPos = iEndingPos + 1

                iEndingPos = InStr(iPos, sSQL_Statements, "<|END|>", CompareMethod.Text)
                If iEndingPos < iPos Then Exit Do
                sSQL = Mid(sSQL_Statements, iPos, iEndingPos - iPos)
                iPos = iEndingPos + 1

                ' Blocks with an empty name or empty SQL are dropped rather than added as empty
                ' tables.
                If sTableName <> "" And sSQL <> "" Then
                    typReturn.Add(New cls_Printing_SQL_Statement With {
                        .TableName = sTableName,
                        .SQL_Statement = sSQL
                    })
                End If

            Loop

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
        Return typReturn.ToArray
    End Function

    ''' <summary>
    ''' Runs each parsed statement and adds its result under the parsed table name, the name the
    ''' layout uses to refer to that data. If anything in the loop throws, the handler is called and
    ''' the DataSet keeps only the tables added before that point.
    ''' </summary>
    Private Shared Function GetReportDataset(sSQL_Statements As String, typConnection As clsConnectionVars) As DataSet
        Dim dtsReturn As New DataSet

        Try
            Dim dtbTable As DataTable
            Dim typStatement As cls_Printing_SQL_Statement()

            typStatement = GetSQLStatements(sSQL_Statements, typConnection)


            For Each typStatement_In As cls_Printing_SQL_Statement In typStatement
                dtbTable = typConnection.dbcConnector.GetDataTable(typStatement_In.SQL_Statement)
                dtbTable.TableName = typStatement_In.TableName
                dtsReturn.Tables.Add(dtbTable)
            Next

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try

        Return dtsReturn
    End Function

#Region "Image"
    ''' <summary>
    ''' Reads one image by exact Name from the Images table. It returns Nothing when the query
    ''' errors, no row matches, or the content is null.
    ''' </summary>
    Public Shared Function GetImage(sImageName As String, typConnection As clsConnectionVars) As Image
        Dim oReturn As Image = Nothing
        Try
            Dim sSQL As String = ""

            sSQL = " SELECT ImageContent FROM [Images] WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sImageName)

            Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return Nothing
                Case TrueFalseErrorType.True
                    Return Nothing
                Case TrueFalseErrorType.False
                    If Not IsDBNull(dtsTemp.Tables(0).Rows(0)("ImageContent")) Then oReturn = clsImages.BytesToImage(dtsTemp.Tables(0).Rows(0)("ImageContent"), typConnection)
            End Select
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try

        Return oReturn
    End Function

    ''' <summary>
    ''' Builds a fresh table of images with one entry and one database read per name referenced in
    ''' the layout. Names keep their original case, and a missing image is stored as Nothing.
    ''' </summary>
    Public Shared Function GetPrintingImages(sReportXML As String, typConnection As clsConnectionVars) As Hashtable
        Dim hstReturn As New Hashtable
        Try
            Dim hstImagesName As New Hashtable, hstImages As New Hashtable

            hstImagesName = GetImagesName(sReportXML, typConnection)
            For Each sName As String In hstImagesName.Keys
                hstImages(sName) = GetImage(sName, typConnection)
            Next

            hstReturn = hstImages

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try

        Return hstReturn
    End Function

    ''' <summary>
    ''' Adds to hstImages only the referenced images not already present, under upper-cased keys
    ''' that match those set by GetPrintingData; a null table is replaced with a new one. A name
    ''' whose image is missing maps to Nothing, so it is looked up again on each call.
    ''' </summary>
    Public Shared Function GetPrintingImages(sPrintingFormat As String, ByRef hstImages As Hashtable, typConnection As clsConnectionVars) As Boolean
        GetPrintingImages = False
        Try
            Dim hstImagesName As Hashtable
            hstImagesName = GetImagesName(sPrintingFormat, typConnection)

            If IsNothing(hstImages) Then hstImages = New Hashtable

            For Each sName As String In hstImagesName.Keys
                sName = sName.ToUpper
                If IsNothing(hstImages(sName)) Then hstImages(sName) = GetImage(sName, typConnection)
            Next
            GetPrintingImages = True

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
        Return GetPrintingImages
    End Function
#End Region

    ''' <summary>
    ''' Loads the named report, fills the user and print-date tokens, and opens it in the shared
    ''' preview. hstCondition reaches GetPrintingData as token replacements; prnOption goes straight
    ''' to the preview.
    ''' </summary>
    Public Shared Sub Print(sReportName As String, typConnection As clsConnectionVars, Optional hstCondition As Hashtable = Nothing, Optional prnOption As Print_Preview.PrintingOptions = Nothing)
        Try
            Dim dtsReport As DataSet = New DataSet, sReportXML As String = ""
            Dim hstImages As New Hashtable

            Dim sFormattedDate As String = "", xmlDoc As New XmlDocument
            xmlDoc.XmlResolver = Nothing

            GetPrintingData(sReportName, dtsReport, sReportXML, hstImages, typConnection, hstCondition)
            ' An empty layout means the format was not found or loading failed; GetPrintingData
            ' has already reported any error.
            If sReportXML = "" Then Exit Sub
            'Foomatted Current Date
            sFormattedDate = typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")
            sReportXML = Replace(sReportXML, "%UserName%", typConnection.chlHandler.UserName, 1, -1, CompareMethod.Text)
            sReportXML = Replace(sReportXML, "%PrintedOn%", sFormattedDate, 1, -1, CompareMethod.Text)

            ' Editing mode is stored on the shared preview, so it is set on every call to match
            ' the current user instead of keeping the previous caller's value.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                _prnPreview.EditingMode = True
            Else
                _prnPreview.EditingMode = False
            End If

            xmlDoc.LoadXml(sReportXML)
            If xmlDoc.HasChildNodes Then
                Dim xmlNode As XmlNode
                xmlNode = xmlDoc.ChildNodes(0)

                ' The root's FORMAT-NAME attribute is forced to the requested name, and the layout
                ' text is rebuilt from the document only when it had to change.
                If xmlNode.Attributes("FORMAT-NAME") Is Nothing OrElse xmlNode.Attributes("FORMAT-NAME").Value <> sReportName Then
                    If xmlNode.Attributes("FORMAT-NAME") Is Nothing Then xmlNode.Attributes.Append(xmlDoc.CreateAttribute("FORMAT-NAME"))
                    xmlNode.Attributes("FORMAT-NAME").Value = sReportName
                    sReportXML = xmlDoc.InnerXml
                End If
            End If

            _prnPreview.PrintPreview(sReportXML, dtsReport, typConnection.chlHandler.ApplicationObject, hstImages, prnOption)
            ' Cleanup happens after PrintPreview returns, because the preview receives these same
            ' objects.
            hstImages.Clear()
            dtsReport.Dispose()

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads every report in the batch through LoadReportInfo and shows them together in one
    ''' preview, then clears the batch's report list.
    ''' </summary>
    Public Shared Sub Print(typMultipleFormatPrinting As Print_Preview.cls_PrintingInfo_Multiple, typConnection As clsConnectionVars)
        'Used to print more than one different reports into one printing preview
        Try
            If Not LoadReportInfo(typMultipleFormatPrinting, typConnection) Then Exit Sub

            _prnPreview.EditingMode = typConnection.chlHandler.SecurityObject.IsSuperUser

            _prnPreview.PrintPreview(typMultipleFormatPrinting)
            typMultipleFormatPrinting.ReportInfo.Clear()

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same loading and token filling as Print but sends output straight to the given
    ''' printer settings. It sets neither EditingMode nor FORMAT-NAME.
    ''' </summary>
    Public Shared Sub PrintToPrinter(sReportName As String, pstSettings As Drawing.Printing.PrinterSettings, typConnection As clsConnectionVars, Optional hstCondition As Hashtable = Nothing)
        Try
            Dim dtsReport As DataSet = New DataSet, sReportXML As String = ""
            Dim hstImages As New Hashtable

            GetPrintingData(sReportName, dtsReport, sReportXML, hstImages, typConnection, hstCondition)
            If sReportXML = "" Then Exit Sub

            sReportXML = Replace(sReportXML, "%UserName%", typConnection.chlHandler.UserName, 1, -1, CompareMethod.Text)
            sReportXML = Replace(sReportXML, "%PrintedOn%", typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime"), 1, -1, CompareMethod.Text)

            _prnPreview.PrintToPrinter(sReportXML, dtsReport, hstImages, pstSettings)
            dtsReport.Dispose()
            hstImages.Clear()

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills each entry's dataset, layout and images in place through GetPrintingData, using the
    ''' entry's own conditions, then fills the user and date tokens. It returns False as soon as one
    ''' entry's layout comes back empty, leaving earlier entries loaded, and also when the list is
    ''' empty. The parent object is set only on the True path.
    ''' </summary>
    Private Shared Function LoadReportInfo(ByRef typPrintInfo As Print_Preview.cls_PrintingInfo_Multiple, typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            For Each typReportInfo As Print_Preview.cls_PrintingInfo_Multiple.cls_ReportInfo In typPrintInfo.ReportInfo
                GetPrintingData(typReportInfo.ReportName, typReportInfo.ReportDataset, typReportInfo._ReportXML, typReportInfo.ReportImages, typConnection, typReportInfo.Condition)
                If typReportInfo._ReportXML = "" Then Exit Function
                typReportInfo._ReportXML = Replace(typReportInfo._ReportXML, "%UserName%", typConnection.chlHandler.UserName, 1, -1, CompareMethod.Text)
                typReportInfo._ReportXML = Replace(typReportInfo._ReportXML, "%PrintedOn%", typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime"), 1, -1, CompareMethod.Text)
            Next

            If typPrintInfo.ReportInfo.Count < 1 Then
                Exit Function
            End If

            typPrintInfo.ParentObject_Optional = typConnection.chlHandler.ApplicationObject

            blnReturn = True

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Exports one report to the given file and returns True only when the preview recorded no
    ''' error.
    ''' </summary>
    Public Shared Function PrintToPDF(sFilePathAndName As String, sReportName As String, typConnection As clsConnectionVars, Optional hstCondition As Hashtable = Nothing) As Boolean
        PrintToPDF = False
        Try
            Dim dtsReport As DataSet = New DataSet, sReportXML As String = ""
            Dim hstImages As New Hashtable
            Dim sFormattedDate As String = ""

            GetPrintingData(sReportName, dtsReport, sReportXML, hstImages, typConnection, hstCondition)
            If sReportXML = "" Then Exit Function

            'Foomatted Current Date
            sFormattedDate = typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")

            sReportXML = Replace(sReportXML, "%UserName%", typConnection.chlHandler.UserName, 1, -1, CompareMethod.Text)
            sReportXML = Replace(sReportXML, "%PrintedOn%", sFormattedDate, 1, -1, CompareMethod.Text)

            ' This overload only ever turns suppression on. The flag is shared across all preview
            ' use, so it stays on for later calls until something resets it.
            If typConnection.chlHandler.SuppressMessages Then Print_Preview.PrintPreview.SuppressErrors = True

            _prnPreview.PrintToPDF(sReportXML, dtsReport, Nothing, hstImages, sFilePathAndName, Nothing, Nothing)
            ' Export errors are read from a shared ErrorException rather than thrown. It is
            ' cleared after reporting so the next export does not see a stale error.
            Dim blnExported As Boolean = Print_Preview.PrintPreview.ErrorException Is Nothing
            'handle any errors now 
            If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                Print_Preview.PrintPreview.ErrorException = Nothing
            End If

            hstImages.Clear()
            dtsReport.Dispose()

            PrintToPDF = blnExported

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Batch form of PDF export: loads all reports, then exports them to one file. Unlike the
    ''' single-report overload, it assigns SuppressErrors from the current setting on every call, so
    ''' it can also switch suppression off.
    ''' </summary>
    Public Shared Function PrintToPDF(typPrintInfo As Print_Preview.cls_PrintingInfo_Multiple, sFilePathAndName As String, typConnection As clsConnectionVars) As Boolean
        PrintToPDF = False
        Try
            If Not LoadReportInfo(typPrintInfo, typConnection) Then Exit Function

            Print_Preview.PrintPreview.SuppressErrors = typConnection.chlHandler.SuppressMessages

            _prnPreview.ExportTo(typPrintInfo, sFilePathAndName, Nothing)
            Dim blnExported As Boolean = Print_Preview.PrintPreview.ErrorException Is Nothing
            'handle any errors now 
            If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                Print_Preview.PrintPreview.ErrorException = Nothing
            End If

            PrintToPDF = blnExported

        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
