' Provides shared checks and export routines for Data Wizard builders, reports and forms. Before
' an edit or delete, it lists the reports and forms that depend on a builder or report and asks
' the user to confirm. It also adds the company and print-info queries to report data sources and
' turns reports, forms and grids into in-memory export streams. Most methods use the connection
' object given to the constructor for database access, messages and error handling, and they pass
' caught exceptions to its handler rather than rethrowing them. A report export builds SQL, loads
' a DataSet, appends a totals row, binds an off-screen grid, applies formats and summaries, then
' sends the grid to the grid exporter. A form export instead renders the form's XtraReport and
' exports it directly.
Imports DevExpress.Utils

Public Class clsDWZ_Common
    Implements IDisposable

    Public Const ksNaturalOrderColumnName = "NaturalDisplayOrder"

    ''' <summary>
    ''' Connection context shared by every method here: it supplies the database connector, the
    ''' parameter store, the message and error handler, and the current user's security and ID.
    ''' </summary>
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Set once Dispose has run, so that repeated Dispose calls do nothing more.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only stores the connection context; the class must be built with a usable context, because
    ''' every later method dereferences it.
    ''' </summary>
    Public Sub New(typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether saving a builder may go ahead. A builder that is not of the standard forms
    ''' type, or that has no ID yet, may always be saved. An existing standard builder may be saved
    ''' only by a superuser who answers Yes to the warning prompt. Every other case returns False.
    ''' </summary>
    Public Function SavingCopyOfStandard(ByVal typBuilder As DBStructure.cls_DWZ_Builder) As Boolean
        SavingCopyOfStandard = False
        Try
            ' Reads the standard forms type ID from the ICS_FORMS_TYPE parameter's first numeric
            ' field, with the default enum value as a fallback when the parameter gives nothing.
            Dim lStandardType As Long = clsParamVar.GetValue(_typConnection, "ICS_FORMS_TYPE", ManageParameters.ReturnTypes.NumField1, enumICSFormsType.icsDefault)

            ' Both conditions are evaluated because And does not short-circuit. A builder with ID
            ' 0 is new, so it can never overwrite the standard copy.
            If typBuilder._Orig_TypeID = lStandardType And typBuilder.ID > 0 Then
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then

                    If _typConnection.chlHandler.MLMsg_Handler("frmDWZBuilder_1", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        SavingCopyOfStandard = True
                    End If

                End If
            Else
                SavingCopyOfStandard = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Report counterpart of the builder check. For an existing standard report, a superuser's Yes
    ''' to the first prompt allows a normal save. A Yes to the second prompt, which is shown to
    ''' every user, turns the save into a new non-standard copy. If the second prompt gets No, the
    ''' result stays whatever the first prompt set.
    ''' </summary>
    Public Function SavingCopyOfStandard(ByVal typReport As DBStructure.cls_DWZ_Report) As Boolean
        SavingCopyOfStandard = False
        Try
            ' Finds the standard type by looking up the ICS_FORMS_TYPE parameter whose first
            ' numeric field is 10, sorted by ID. The builder variant reads the same parameter
            ' differently.
            Dim lStandardType As Long = _typConnection.prmParameters.GetParamID("ICS_FORMS_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(10), ManageParameters.SearchParam_SortByTypes.ID)

            If typReport._Orig_TypeID = lStandardType And typReport.ID > 0 Then
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then

                    If _typConnection.chlHandler.MLMsg_Handler("frmDWZReport_1", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        SavingCopyOfStandard = True
                    End If

                End If
                ' Shown whether or not the user is a superuser, and even after the first prompt
                ' was accepted.
                If _typConnection.chlHandler.MLMsg_Handler("frmDWZReport_2", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ' Resetting the ID to 0 makes the later save insert a new record instead of
                    ' updating the standard one.
                    typReport.ID = 0
                    typReport._AffirmedSaveAsNew = True
                    ' The copy gets the parameter ID whose first numeric field is 1, so that it no
                    ' longer matches the standard type checked above.
                    typReport.TypeID = _typConnection.prmParameters.GetParamID("ICS_FORMS_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(1), ManageParameters.SearchParam_SortByTypes.ID)
                    ' The copy starts with an undefined schedule. The original snapshot is a clone
                    ' of it, so the two compare equal and no schedule change is reported for the
                    ' new record.
                    typReport._TaskSchedule = New cls_TaskSchedule(_typConnection, eTaskType.Undefined)
                    typReport._Orig_TaskSchedule = DirectCast(typReport._TaskSchedule.Clone(), cls_TaskSchedule)

                    SavingCopyOfStandard = True
                    ' Releases the lock held on the original standard report, because the editor
                    ' now works on an unsaved copy.
                    clsRecordLock.UnLockRecord(eRecordLockType.DataWizardReport, typReport._Orig_ID, _typConnection)
                End If

            Else
                SavingCopyOfStandard = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads the builder by ID and applies the dependency warning to it. It returns False if
    ''' loading throws.
    ''' </summary>
    Public Function WarnBuilderChanges(ByVal lBuilderID As Long) As Boolean
        WarnBuilderChanges = False
        Try
            Dim typBuilder As cls_DWZ_Builder = DBStructure.clsDWZ_Builder.GetDWZBuilder(lBuilderID, _typConnection)

            WarnBuilderChanges = ChangesCanBreakOthers(typBuilder)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads the report by ID and applies the dependency warning to it. DeleteDWZReport uses this
    ''' as its first gate.
    ''' </summary>
    Public Function WarnReportChanges(ByVal lReportID As Long) As Boolean
        WarnReportChanges = False
        Try
            Dim typReport As cls_DWZ_Report = DBStructure.clsDWZ_Report.GetDWZReport(lReportID, _typConnection)

            WarnReportChanges = ChangesCanBreakOthers(typReport)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns True when changing the builder cannot affect others, or when the user accepts the
    ''' risk. A new builder (ID 0) or a builder with no reports returns True without asking.
    ''' Otherwise the reports that use the builder, and the forms that use those reports, are listed
    ''' in one Yes/No prompt, and the answer decides the result.
    ''' </summary>
    Public Function ChangesCanBreakOthers(ByVal typBuilder As cls_DWZ_Builder) As Boolean
        ChangesCanBreakOthers = False
        Try
            Dim lstReports As New List(Of cls_DWZ_Report)
            Dim lstForms As New List(Of cls_DWZ_Form)
            Dim sReportIDs As String = ""
            Dim sAffectedReports As String = ""
            Dim sAffectedForms As String = ""
            Dim typDWZForm As New clsDWZ_Form(_typConnection)

            If typBuilder.ID = 0 Then
                ChangesCanBreakOthers = True
                Exit Function
            End If

            ' The filter is built by string concatenation, so the builder ID goes straight into
            ' the WHERE clause.
            lstReports = clsDWZ_Report.GetReports_Lite(" WHERE DWZBuilderID = " & typBuilder.ID, _typConnection)

            If lstReports.Count = 0 Then
                ChangesCanBreakOthers = True
                Exit Function
            End If

            sAffectedReports = String.Join(vbCrLf, lstReports.Select(Function(x) "Name: " & x.Name & ", Desc: " & x.Description).ToArray)

            ' The report IDs become a comma list for the IN clause. For example, reports 4 and 9
            ' give "4,9", so the query ends in "DWZReportID IN (4,9)".
            sReportIDs = String.Join(",", lstReports.Select(Function(x) x.ID.ToString).ToArray)

            lstForms = typDWZForm.GetForms_Lite(" WHERE DWZReportID IN (" & sReportIDs & ") ")

            sAffectedForms = String.Join(vbCrLf, lstForms.Select(Function(x) "Name: " & x.Name & ", Desc: " & x.Description).ToArray)

            ' Both lists are passed as message arguments. The forms list can be empty when no form
            ' uses those reports, and the prompt is still shown.
            ChangesCanBreakOthers = _typConnection.chlHandler.MLMsg_Handler("clsDWZ_Builder_1", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo, sAffectedReports, sAffectedForms) = MsgBoxResult.Yes

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same rule as the builder version, one level down. A new report, or one that no form uses,
    ''' returns True at once. Otherwise the user must confirm after seeing the dependent forms.
    ''' </summary>
    Public Function ChangesCanBreakOthers(ByVal typReport As cls_DWZ_Report) As Boolean
        ChangesCanBreakOthers = False
        Try
            Dim lstForms As New List(Of cls_DWZ_Form)
            Dim sAffectedForms As String = ""
            Dim typDWZForm As New clsDWZ_Form(_typConnection)

            If typReport.ID = 0 Then
                ChangesCanBreakOthers = True
                Exit Function
            End If

            lstForms = typDWZForm.GetForms_Lite(" WHERE DWZReportID IN (" & typReport.ID & ") ")

            If lstForms.Count = 0 Then
                ChangesCanBreakOthers = True
                Exit Function
            End If
            sAffectedForms = String.Join(vbCrLf, lstForms.Select(Function(x) "Name: " & x.Name & ", Desc: " & x.Description).ToArray)

            ChangesCanBreakOthers = _typConnection.chlHandler.MLMsg_Handler("clsDWZ_Report_1", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo, sAffectedForms) = MsgBoxResult.Yes

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Fills DevExpress SQL Server connection parameters from the application's OLE DB connection
    ''' string, creating the object first if the caller passed Nothing. It returns True on success.
    ''' A missing key makes the DbConnectionStringBuilder indexer throw, which is caught, and the
    ''' result is then False.
    ''' </summary>
    Public Function GetConnectionParametersFromDBConnector(ByRef newConnPM As DevExpress.DataAccess.ConnectionParameters.MsSqlConnectionParameters) As Boolean
        Try
            If newConnPM Is Nothing Then
                newConnPM = New DevExpress.DataAccess.ConnectionParameters.MsSqlConnectionParameters()
            End If

            Dim dbConn As System.Data.OleDb.OleDbConnection = _typConnection.dbcConnector.GetNewConnection()
            ' Passing False selects the plain connection-string syntax, and key lookups are
            ' case-insensitive, so "User ID" and "user id" both match.
            Dim connStrBuilder As System.Data.Common.DbConnectionStringBuilder = New System.Data.Common.DbConnectionStringBuilder(False)
            connStrBuilder.ConnectionString = dbConn.ConnectionString

            ' Always uses SQL Server authentication with the user name and password taken from the
            ' string. Windows authentication is never chosen.
            newConnPM.AuthorizationType = DevExpress.DataAccess.ConnectionParameters.MsSqlAuthorizationType.SqlServer
            newConnPM.UserName = connStrBuilder.Item("user id")
            newConnPM.Password = connStrBuilder.Item("password")
            newConnPM.DatabaseName = connStrBuilder.Item("initial catalog")
            newConnPM.ServerName = connStrBuilder.Item("data source")
            ' The connection is created only to read its string, so it is disposed at once.
            dbConn.Dispose()
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Makes sure a report data source has the "Company Info" and "Print Info" queries. It returns
    ''' True only if Company Info was added, or if Print Info did not exist before. A source that
    ''' already had both returns False, even though Print Info is rebuilt.
    ''' </summary>
    Public Function EnsureExtraTablesAdded(ByRef sqlDBSource As DevExpress.DataAccess.Sql.SqlDataSource) As Boolean
        EnsureExtraTablesAdded = False
        Try
            Dim bPrintInfoExists As Boolean = False
            If sqlDBSource.Queries.ContainsName("Company Info") = False Then
                Dim sqlQuery As DevExpress.DataAccess.Sql.CustomSqlQuery = New DevExpress.DataAccess.Sql.CustomSqlQuery
                sqlQuery.Name = "Company Info"
                ' The Company Info query reads the Thai company-info view when that module is
                ' installed, and the standard view otherwise.
                If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.SelrerixThailand1_6_2_168, _typConnection) Then
                    sqlQuery.Sql = " SELECT TOP 1 * FROM [_ivCompanyInfo_Thai] "
                Else
                    sqlQuery.Sql = " SELECT TOP 1 * FROM [_ivCompanyInfo] "
                End If
                sqlDBSource.Queries.Add(sqlQuery)

                EnsureExtraTablesAdded = True
            End If

            ' Any existing Print Info query is removed so that it is always re-created with the
            ' current SQL below. The flag records that it was there, so that re-creating it alone
            ' does not count as a change.
            If sqlDBSource.Queries.ContainsName("Print Info") Then
                sqlDBSource.Queries.Remove(sqlDBSource.Queries.Item("Print Info"))
                bPrintInfoExists = True
            End If

            If sqlDBSource.Queries.ContainsName("Print Info") = False Then
                Dim sqlQuery As DevExpress.DataAccess.Sql.CustomSqlQuery = New DevExpress.DataAccess.Sql.CustomSqlQuery
                sqlQuery.Name = "Print Info"
                ' Passing Nothing for both arguments selects the placeholder version of the
                ' print-info SQL.
                sqlQuery.Sql = GetSQL_PrintInfo(Nothing, Nothing)
                sqlDBSource.Queries.Add(sqlQuery)

                EnsureExtraTablesAdded = EnsureExtraTablesAdded Or (bPrintInfoExists = False)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT that returns the current user's print-info row with four extra copy
    ''' columns. With no copy detail or no copy list, it uses fixed placeholder text and 1 of 1.
    ''' Otherwise it quotes the detail's header and watermark and numbers the copy by its position
    ''' in the list.
    ''' </summary>
    Public Function GetSQL_PrintInfo(ByRef typCopyDetail As clsICSForms.CopyDetail, ByRef lstCopyControl As List(Of clsICSForms.CopyDetail)) As String
        GetSQL_PrintInfo = ""
        Try
            If typCopyDetail Is Nothing OrElse lstCopyControl Is Nothing Then
                GetSQL_PrintInfo = " SELECT TOP 1 * "
                GetSQL_PrintInfo &= " ,'Copy Header' as CopyHeader "
                GetSQL_PrintInfo &= " ,'Copy Watermark' as CopyWatermark "
                GetSQL_PrintInfo &= " ,CAST(1 AS INT) as CopyNumber "
                GetSQL_PrintInfo &= " ,CAST(1 AS INT) as TotalCopies "
                GetSQL_PrintInfo &= " FROM [_ivPrintInfo] WHERE UserID = " & _typConnection.chlHandler.UserID
            Else
                ' The copy number is the 1-based position in the list. For example, the third of
                ' four details gives CopyNumber 3 and TotalCopies 4. A detail that is not in the
                ' list gives 0, because IndexOf returns -1.
                Dim lCopyNum As Integer = lstCopyControl.IndexOf(typCopyDetail) + 1
                GetSQL_PrintInfo = " SELECT TOP 1 * "
                ' Header and watermark text go through the connector's string-to-SQL conversion
                ' before being placed in the statement.
                GetSQL_PrintInfo &= " ," & _typConnection.dbcConnector.Str2SQL(typCopyDetail.CopyHeader) & " as CopyHeader "
                GetSQL_PrintInfo &= " ," & _typConnection.dbcConnector.Str2SQL(typCopyDetail.CopyWatermark) & " as CopyWatermark "
                GetSQL_PrintInfo &= " ," & lCopyNum.ToString & " as CopyNumber "
                GetSQL_PrintInfo &= " ," & lstCopyControl.Count.ToString & " as TotalCopies "
                GetSQL_PrintInfo &= " FROM [_ivPrintInfo] WHERE UserID = " & _typConnection.chlHandler.UserID
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a form only after the user answers Yes. It returns the delete result, or False on No
    ''' or on an exception. Unlike reports and builders, forms are not checked for dependents.
    ''' </summary>
    Public Function DeleteDWZForm(lFormID As Long) As Boolean
        Try
            Dim typDWZForm As New clsDWZ_Form(_typConnection)

            If _typConnection.chlHandler.MLMsg_Handler("clsDWZ_Form_1", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Return typDWZForm.DeleteForm(lFormID)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A report is deleted only after two confirmations. The first is the dependent-forms warning,
    ''' which is skipped silently when no form uses the report. The second is a general delete
    ''' prompt.
    ''' </summary>
    Public Function DeleteDWZReport(lReportID As Long) As Boolean
        Try
            If WarnReportChanges(lReportID) Then

                If _typConnection.chlHandler.MLMsg_Handler("clsDWZ_Report_2", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Return DBStructure.clsDWZ_Report.DeleteReport(lReportID, _typConnection)
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Refuses to delete a builder that is in use and explains why. A builder is in use when any
    ''' report uses it or any form refers to it, either through one of those reports or directly by
    ''' builder ID. Only an unused builder reaches the Yes/No prompt and the actual delete. The
    ''' refusal path returns False.
    ''' </summary>
    Public Function DeleteDWZBuilder(lBuilderID As Long) As Boolean
        Try
            Dim lstReports As New List(Of cls_DWZ_Report)
            Dim lstForms As New List(Of cls_DWZ_Form)
            Dim sReportIDs As String = ""
            Dim sAffectedReports As String = ""
            Dim sAffectedForms As String = ""
            Dim sErr As String = ""
            Dim typDWZForm As New clsDWZ_Form(_typConnection)

            lstReports = clsDWZ_Report.GetReports_Lite(" WHERE DWZBuilderID = " & lBuilderID, _typConnection)

            If lstReports.Count > 0 Then

                ' Each name already ends with a line break and the names are also joined by one.
                ' For example, reports A and B give "- A", a blank line, then "- B".
                sAffectedReports = String.Join(vbCrLf, lstReports.Select(Function(x) "- " & x.Name & vbCrLf).ToArray)

                sReportIDs = String.Join(",", lstReports.Select(Function(x) x.ID.ToString).ToArray)

                ' Only runs when reports exist. Otherwise lstForms stays the empty list created
                ' above, so the AddRange below still has a list to add to.
                lstForms = typDWZForm.GetForms_Lite(" WHERE DWZReportID IN (" & sReportIDs & ") ")
            End If
            ' Forms that point at the builder directly are added as well. A form found both ways
            ' appears twice in the message.
            lstForms.AddRange(typDWZForm.GetForms_Lite(" WHERE DWZBuilderID = " & lBuilderID))

            If lstForms.Count > 0 Then
                sAffectedForms = String.Join(vbCrLf, lstForms.Select(Function(x) "- " & x.Name & vbCrLf).ToArray)
            End If


            If lstReports.Count <> 0 Or lstForms.Count <> 0 Then

                sErr = "You cannot delete a Builder that is currently in use." & vbCrLf & vbCrLf

                If sAffectedReports <> "" Then
                    sErr &= "This Data Wizard Builder is used in the following Reports:" & vbCrLf
                    sErr &= sAffectedReports
                End If

                If sAffectedForms <> "" Then
                    sErr &= vbCrLf & "This Data Wizard Builder is used in the following Forms:" & vbCrLf
                    sErr &= sAffectedForms
                End If

                MessageBox.Show(sErr, "Cannot Delete Builder", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Else
                If _typConnection.chlHandler.MLMsg_Handler("clsDWZ_Builder_2", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Return clsDWZ_Builder.DeleteBuilder(lBuilderID, _typConnection)
                End If
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Renders a Data Wizard form's XtraReport into the caller's stream in the requested format. It
    ''' returns True when the stream holds any bytes afterwards. An attach type not listed writes
    ''' nothing, so the result then depends only on what the stream already held.
    ''' </summary>
    Public Function BuildExportDWZForm(ByVal Report As DevExpress.XtraReports.UI.XtraReport,
                                       ByVal eAttachType As eEmailAttachFileType,
                                       ByRef strStream As IO.MemoryStream) As Boolean
        BuildExportDWZForm = False
        Try
            ' Builds the report pages before exporting, so every export call works from the same
            ' generated document.
            Report.CreateDocument()
            Select Case eAttachType
                Case eEmailAttachFileType.CSV
                    Dim options As DevExpress.XtraPrinting.TextExportOptions = New DevExpress.XtraPrinting.TextExportOptions()
                    options.QuoteStringsWithSeparators = True
                    ' Text mode exports the displayed text of each cell rather than its raw value.
                    ' CSV uses a comma and TXT uses a tab; both quote strings that contain the
                    ' separator.
                    options.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Text
                    options.Separator = ","
                    Report.ExportToText(strStream, options)

                Case eEmailAttachFileType.TXT
                    Dim options As DevExpress.XtraPrinting.TextExportOptions = New DevExpress.XtraPrinting.TextExportOptions()
                    options.QuoteStringsWithSeparators = True
                    options.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Text
                    options.Separator = vbTab
                    Report.ExportToText(strStream, options)

                Case eEmailAttachFileType.XLS
                    Report.ExportToXls(strStream)

                Case eEmailAttachFileType.XLSX
                    Report.ExportToXlsx(strStream)

                Case eEmailAttachFileType.HTML
                    Report.ExportToHtml(strStream)

                Case eEmailAttachFileType.RTF
                    Report.ExportToRtf(strStream)

                Case eEmailAttachFileType.PDF
                    Report.ExportToPdf(strStream)

            End Select

            BuildExportDWZForm = strStream.Length > 0

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            BuildExportDWZForm = False
        End Try
    End Function
    ''' <summary>
    ''' Exports a grid's main view into the caller's stream. Text formats use the given separator,
    ''' or a comma for CSV and a tab for TXT when none is given, and can drop the header line. The
    ''' method returns True if the stream ends up non-empty, and False for a missing grid or any
    ''' exception.
    ''' </summary>
    Public Function BuildExportXtraGrid(grdGrid As DevExpress.XtraGrid.GridControl,
                                        ByVal eAttachType As eEmailAttachFileType,
                                        ByRef strStream As IO.MemoryStream,
                                        Optional sSeperator As String = "",
                                        Optional bIncludeHeaders As Boolean = True) As Boolean
        BuildExportXtraGrid = False
        Try
            If grdGrid Is Nothing Then
                Exit Function
            End If
            ' The main view must be the application's XtraDBGridView; any other view type makes
            ' this assignment throw, which is caught.
            Dim grdView As ICSGrid.XtraDBGridView = grdGrid.MainView
            Select Case eAttachType
                Case eEmailAttachFileType.CSV
                    Dim options As DevExpress.XtraPrinting.CsvExportOptions = New DevExpress.XtraPrinting.CsvExportOptions()
                    options.QuoteStringsWithSeparators = True
                    options.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Text
                    If sSeperator <> "" Then
                        options.Separator = sSeperator
                    Else
                        options.Separator = ","
                    End If
                    grdView.ExportToCsv(strStream, options)
                    If bIncludeHeaders = False Then
                        ' The stream is replaced with a new header-free stream, which is why it is
                        ' passed ByRef. The caller's variable then points to the new stream.
                        strStream = StripHeaderFromMemoryStream(strStream)
                    End If
                Case eEmailAttachFileType.TXT
                    Dim options As DevExpress.XtraPrinting.CsvExportOptions = New DevExpress.XtraPrinting.CsvExportOptions()
                    options.QuoteStringsWithSeparators = True
                    options.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Text
                    If sSeperator <> "" Then
                        options.Separator = sSeperator
                    Else
                        options.Separator = vbTab
                    End If

                    ' For TXT, every CRLF inside a cell is replaced with a space so that each
                    ' record stays on one line. The change is written into the bound DataRows and
                    ' accepted, so it alters the caller's data, not just the export. The loop
                    ' expects the view's data source to yield DataRowView items.
                    For Each drvNext As DataRowView In grdView.DataSource
                        Dim dtrNext As DataRow = drvNext.Row
                        For Each dtcNext As DataColumn In dtrNext.Table.Columns
                            If dtrNext.Item(dtcNext.ColumnName).ToString.Contains(vbCrLf) Then
                                dtrNext.Item(dtcNext.ColumnName) = dtrNext.Item(dtcNext.ColumnName).ToString.Replace(vbCrLf, " ")
                                dtrNext.AcceptChanges()
                            End If
                        Next
                    Next

                    grdView.ExportToCsv(strStream, options)
                    If bIncludeHeaders = False Then
                        strStream = StripHeaderFromMemoryStream(strStream)
                    End If

                Case eEmailAttachFileType.XLS
                    grdView.ExportToXls(strStream)

                Case eEmailAttachFileType.XLSX
                    grdView.ExportToXlsx(strStream)

                Case eEmailAttachFileType.HTML
                    grdView.ExportToHtml(strStream)

                Case eEmailAttachFileType.RTF
                    grdView.ExportToRtf(strStream)

                Case eEmailAttachFileType.PDF
                    grdView.ExportToPdf(strStream)

            End Select

            BuildExportXtraGrid = strStream.Length > 0

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            BuildExportXtraGrid = False
        End Try
    End Function

    ''' <summary>
    ''' Returns a new stream holding every line of the given text except the first, positioned at 0
    ''' and ready to read. Lines are read as raw text, so the comma delimiter set on the parser does
    ''' not split them. If an exception occurs, no stream is returned.
    ''' </summary>
    Private Function StripHeaderFromMemoryStream(strMemoryStream As IO.MemoryStream) As IO.MemoryStream
        Try
            strMemoryStream.Position = 0

            Dim str As String = (New IO.StreamReader(strMemoryStream)).ReadToEnd()


            Dim bIsFirstLine As Boolean = False
            ' Rewinds again because the ReadToEnd above left the position at the end.
            strMemoryStream.Position = 0
            Dim txtFieldParser As Microsoft.VisualBasic.FileIO.TextFieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(strMemoryStream)

            txtFieldParser.SetDelimiters(",")
            txtFieldParser.HasFieldsEnclosedInQuotes = True
            txtFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited

            Dim strStream As New IO.MemoryStream
            Dim objTextWriter As New IO.StreamWriter(strStream)

            Dim strLine As String = txtFieldParser.ReadLine

            Do
                ' The flag turns True after the first line has been dropped, so every later line
                ' is written. For example, input "H", "a", "b" gives output "a", "b".
                If bIsFirstLine Then
                    objTextWriter.WriteLine(strLine)
                Else
                    bIsFirstLine = True
                End If
                strLine = txtFieldParser.ReadLine
            Loop While (strLine Is Nothing) = False
            ' The writer is flushed but not closed, so the returned stream stays open for the
            ' caller.
            objTextWriter.Flush()

            strStream.Position = 0
            Return strStream

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs a report's SQL and exports the result through an off-screen grid. It sets the MIME type
    ''' and, on success, the attachment name from the caller's name or the report name plus the
    ''' extension. It returns False when the report or stream is missing, the SQL is blank, the data
    ''' cannot be loaded or is empty, or the export produces no bytes.
    ''' </summary>
    Public Function BuildExportDocument(ByVal typReport As cls_DWZ_Report,
                                        ByVal eAttachType As eEmailAttachFileType,
                                        ByRef strStream As IO.MemoryStream,
                                        ByRef sAttachmentName As String,
                                        ByRef sContentType As String,
                                        Optional sWhere As String = "",
                                        Optional sFields As String = "") As Boolean
        BuildExportDocument = False
        Try
            Dim sSQL As String = ""
            Dim dtsExport As DataSet
            Dim sExportFileName As String = String.Empty

            If typReport Is Nothing OrElse strStream Is Nothing Then
                Exit Function
            End If

            'get the fields that are supposed to be exported
            If sFields <> "" Then
                ' When a field list is given, the report SQL is wrapped as a derived table. For
                ' example, fields "A,B", SQL "SELECT * FROM X" and where " WHERE Y=1" give "SELECT
                ' A,B FROM (SELECT * FROM X WHERE Y=1 ) AS Lines".
                sSQL = "SELECT " & sFields & " FROM ("
            End If

            'build sql string, use reporting datasource directly
            sSQL &= typReport.GetSQLStatement

            ' Stops the export when the statement built so far is blank.
            If sSQL.Trim = "" Then Exit Function

            'append where condition string
            sSQL &= sWhere

            If sFields <> "" Then
                sSQL &= " ) AS Lines "
            End If


            Select Case eAttachType
                Case eEmailAttachFileType.CSV
                    ' CSV and TXT use the report's own extension when it has one. For example,
                    ' "dat" gives ".dat", while an empty extension leaves just "." and falls back
                    ' to the default.
                    sExportFileName = "." & typReport.ExportFileExtension
                    If sExportFileName = "." Then
                        sExportFileName = ".csv"
                    End If
                    sContentType = "text/plain; charset=us-ascii"
                Case eEmailAttachFileType.TXT
                    sExportFileName = "." & typReport.ExportFileExtension
                    If sExportFileName = "." Then
                        sExportFileName = ".txt"
                    End If
                    sContentType = "text/plain; charset=us-ascii"
                Case eEmailAttachFileType.XLS
                    sExportFileName = ".xls"
                    sContentType = "application/xls"
                Case eEmailAttachFileType.XLSX
                    sExportFileName = ".xlsx"
                    sContentType = "application/xlsx"
                Case eEmailAttachFileType.HTML
                    sExportFileName = ".html"
                    sContentType = "application/html"
                Case eEmailAttachFileType.RTF
                    sExportFileName = ".rtf"
                    sContentType = "application/rtf"
                Case eEmailAttachFileType.PDF
                    sExportFileName = ".pdf"
                    sContentType = "application/pdf"
            End Select

            'get data set
            dtsExport = _typConnection.dbcConnector.GetDataSet(sSQL)
            ' The totals row is appended before the emptiness check, so the check sees the data
            ' with any totals row included.
            DatasetTotals(dtsExport, typReport)
            'If we cant load dataset then exit 
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsExport)

                Case DBConnector.TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                           "Error creating Dataset " & _typConnection.dbcConnector.GetErrorException.ToString, MsgBoxStyle.Critical)
                    Exit Function
                Case DBConnector.TrueFalseErrorType.True
                    Exit Function
                Case DBConnector.TrueFalseErrorType.False
            End Select
            'build grid
            Dim grdExport As New ICSGrid.XtraDBGrid
            Dim grdViewExport As New ICSGrid.XtraDBGridView(grdExport)


            'remove _AllowExportAndNotDisplay fields from data before exporting.
            For Each iField In typReport._DWZBuilder.Fields
                If iField.SupressInReport = DBConnector.YesNoType.Yes Then
                    If dtsExport.Tables(0).Columns.Contains(iField.FieldAlias) Then
                        dtsExport.Tables(0).Columns.Remove(iField.FieldAlias)
                    End If
                End If
            Next


            grdExport.Name = "Grid1"
            grdExport.DataSource = dtsExport.Tables(0)
            grdExport.MainView = grdViewExport

            ' An unparented grid has no BindingContext of its own. It needs one before
            ' ForceInitialize can build its columns from the bound table.
            grdExport.BindingContext = New BindingContext
            grdExport.ForceInitialize()

            'apply DisplayFormat if DisplayFormat is not empty
            For Each iField In typReport._DWZBuilder.Fields
                If iField.DisplayFormat <> "" Then

                    Dim strFieldName As String = ""
                    'get the alias first then the name if the alias is empty
                    strFieldName = iField.FieldAlias
                    If strFieldName = "" Then
                        strFieldName = iField.Name
                    End If

                    'if the column is in the grid then apply the format
                    If grdViewExport.Columns(strFieldName) IsNot Nothing Then
                        ' Date fields get both a display format and a masked date editor using the
                        ' same pattern. Decimal fields get a numeric display format and edit
                        ' format. Other types with a format are left unchanged.
                        If iField.SqlDataType = cls_DWZ_Builder_Field.enumSQLDataType.dateTime Then
                            grdViewExport.Columns(strFieldName).DisplayFormat.FormatType = FormatType.DateTime
                            grdViewExport.Columns(strFieldName).DisplayFormat.FormatString = iField.DisplayFormat

                            Dim rpiDateEdit As New DevExpress.XtraEditors.Repository.RepositoryItemDateEdit
                            rpiDateEdit.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                            rpiDateEdit.DisplayFormat.FormatString = iField.DisplayFormat
                            rpiDateEdit.Mask.EditMask = iField.DisplayFormat
                            rpiDateEdit.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.DateTime
                            rpiDateEdit.Mask.UseMaskAsDisplayFormat = True
                            grdExport.RepositoryItems.Add(rpiDateEdit)

                            grdViewExport.Columns(strFieldName).ColumnEdit = rpiDateEdit
                        ElseIf iField.SqlDataType = cls_DWZ_Builder_Field.enumSQLDataType.decimalNumber Then
                            grdViewExport.Columns(strFieldName).DisplayFormat.FormatType = FormatType.Numeric
                            grdViewExport.Columns(strFieldName).DisplayFormat.FormatString = iField.DisplayFormat

                            Dim rpiTextEdit As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
                            rpiTextEdit.EditFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                            rpiTextEdit.EditFormat.FormatString = iField.DisplayFormat
                            grdExport.RepositoryItems.Add(rpiTextEdit)

                            grdViewExport.Columns(strFieldName).ColumnEdit = rpiTextEdit
                        End If
                    End If
                End If
            Next


            grdViewExport.Name = "GridView1"
            ' Auto width is turned off so that BestFitColumns can size each column to its content.
            grdViewExport.OptionsView.ColumnAutoWidth = False

            grdViewExport.BestFitColumns()

            grdViewExport.OptionsPrint.PrintFooter = False
            grdViewExport.OptionsPrint.PrintDetails = True
            grdViewExport.OptionsPrint.ExpandAllDetails = True


            ' Group footers, and printing of the view footer, are turned on only when the report
            ' asks for them. Otherwise footers stay off.
            If typReport.ShowGroupFooters = DBConnector.YesNoType.Yes Then
                grdViewExport.OptionsMenu.ShowGroupSummaryEditorItem = True
                grdViewExport.OptionsView.ShowFooter = True
                grdViewExport.OptionsView.GroupFooterShowMode = DevExpress.XtraGrid.Views.Grid.GroupFooterShowMode.VisibleAlways
                grdViewExport.OptionsPrint.PrintFooter = True
            End If

            ' Applies the saved column order, grouping, sorting, formats and summaries after the
            ' generic setup, so these report settings override it.
            LoadReportColumnsAttributesToForm(grdExport, typReport, _typConnection)

            'Reset the state of Grid, forcing it to realign its data
            grdExport.RefreshDataSource()

            ' The report's TXT separator and header flag are passed for every format. They only
            ' change CSV and TXT output.
            BuildExportDocument = BuildExportXtraGrid(grdExport, eAttachType, strStream, typReport.ExportTXTFieldSeperator, typReport.ExportTXTFileIncludesHeaders = DBConnector.YesNoType.Yes)
            grdExport.Dispose()

            ' The name is only set on success. For example, report name "Sales " exported as PDF
            ' gives "Sales.pdf".
            If BuildExportDocument Then
                If sAttachmentName = "" Then
                    sAttachmentName = typReport.Name.Trim & sExportFileName
                Else
                    sAttachmentName = sAttachmentName.Trim & sExportFileName
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            BuildExportDocument = False
        End Try
    End Function

    ''' <summary>
    ''' Appends one totals row to the first table, holding each field's SUM, AVG, MIN, MAX or COUNT
    ''' for TotalFunction values 1 to 5. The row is inserted once, the first time a field has a
    ''' total function. For example, with 5 data rows it goes in at index 5; later fields see 6
    ''' rows, so they reuse it. An empty dataset is left unchanged.
    ''' </summary>
    Private Sub DatasetTotals(ByRef dtsDataset As DataSet, typReport As cls_DWZ_Report)
        Try
            If (_typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.True) Then Exit Sub

            Dim drw As DataRow = dtsDataset.Tables(0).NewRow
            Dim lRowNo As Integer = dtsDataset.Tables(0).Rows.Count
            Dim sOperator As String = ""
            Dim decTotal As Decimal

            For Each typField As cls_DWZ_Builder_Field In typReport._DWZBuilder.Fields
                If typField.TotalFunction > 0 Then
                    If lRowNo = dtsDataset.Tables(0).Rows.Count Then
                        dtsDataset.Tables(0).Rows.InsertAt(drw, lRowNo)
                    End If
                    If typField.TotalFunction = 1 Then sOperator = "SUM"
                    If typField.TotalFunction = 2 Then sOperator = "AVG"
                    If typField.TotalFunction = 3 Then sOperator = "MIN"
                    If typField.TotalFunction = 4 Then sOperator = "MAX"
                    If typField.TotalFunction = 5 Then sOperator = "COUNT"
                    ' Builds a DataTable.Compute expression on the field alias, for example
                    ' "SUM(Qty)". The empty filter covers every row, including the totals row
                    ' itself, which is still empty for this column at that point.
                    sOperator &= "(" & typField.FieldAlias & ")"
                    Dim objTotal As Object = dtsDataset.Tables(0).Compute(sOperator, "")
                    ' In text columns, numeric totals are stored as formatted text with up to six
                    ' decimals. For example, 1234567.5 becomes "1,234,567.5" and 2 becomes "2".
                    ' Typed columns receive the computed value itself.
                    If dtsDataset.Tables(0).Columns(typField.FieldAlias).DataType Is GetType(String) AndAlso IsNumeric(objTotal) Then
                        decTotal = CDec(objTotal)
                        dtsDataset.Tables(0).Rows(lRowNo)(typField.FieldAlias) = Format(decTotal, "#,##0.######")
                    Else
                        dtsDataset.Tables(0).Rows(lRowNo)(typField.FieldAlias) = objTotal
                    End If
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each saved report column's layout onto the matching grid column: position,
    ''' visibility, grouping, interval, format, sort and total summary. It also adds group header
    ''' and footer summaries. Saved columns with no matching data column, such as suppressed fields,
    ''' are skipped.
    ''' </summary>
    Private Shared Sub LoadReportColumnsAttributesToForm(grdResult As ICSGrid.XtraDBGrid, typReport As DBStructure.cls_DWZ_Report, typConnection As DBStructure.clsConnectionVars)
        Try
            Dim grdViewExport As ICSGrid.XtraDBGridView = grdResult.MainView
            'clear gridview grouped summaries so we don't double them.
            grdViewExport.GroupSummary.Clear()

            Dim rptColumn As New cls_DWZ_Report_Column
            'For Data Wizard Forms we will add the Summary to the default grpSummary Collection
            Dim grpSummaryItem As New DevExpress.XtraGrid.GridGroupSummaryItem
            Dim colSummaryItem As New DevExpress.XtraGrid.GridColumnSummaryItem

            Dim sColumnName As String = ""

            For Each rptColumn In typReport.DWZReportColumns
                sColumnName = rptColumn.ColumnName
                If grdViewExport.DataSource.table.Columns.Contains(sColumnName) Then
                    With grdViewExport.Columns(sColumnName)
                        ' The absolute index is set before the visible and group indexes, so the
                        ' column order is fixed before visibility and grouping are applied.
                        .AbsoluteIndex = rptColumn.AbsoluteIndex
                        .VisibleIndex = rptColumn.VisibleIndex
                        .GroupIndex = rptColumn.GroupIndex

                        .GroupInterval = rptColumn.GroupInterval

                        .DisplayFormat.FormatString = rptColumn.FormatString

                        'if a column summary type is assigned make the column appear in the column summary grid
                        If rptColumn.ColumnSummaryType <> clsDWZ_Report.enumReportSummaryType.None Then
                            ' Adds a total-row summary for the column, using the saved summary
                            ' type and format.
                            .Summary.Add(rptColumn.ColumnSummaryType, sColumnName, rptColumn.ColumnSummaryFormat)
                        End If

                        If rptColumn.Sortorder <> DevExpress.Data.ColumnSortOrder.None Then
                            .SortOrder = rptColumn.Sortorder
                        End If

                        'if This report column has a header summary or a footer total then it is ?Grouped And wed like to show the column totals above/below the grouping levels/header/footer
                        If rptColumn.FooterSummaryType <> clsDWZ_Report.enumReportSummaryType.None Or rptColumn.HeaderSummaryType <> clsDWZ_Report.enumReportSummaryType.None Then
                            'for every grouped column that has either a header or footer total we need to name add a GridGroupSummaryItem to the gridview.groupsummary collection
                            If rptColumn.HeaderSummaryType <> clsDWZ_Report.enumReportSummaryType.None Then
                                ' A header summary is added as a group summary item without a
                                ' footer column, so it shows in the group row.
                                grpSummaryItem = New DevExpress.XtraGrid.GridGroupSummaryItem
                                With rptColumn
                                    grpSummaryItem.FieldName = .ColumnName
                                    grpSummaryItem.SummaryType = .HeaderSummaryType
                                    grpSummaryItem.DisplayFormat = .HeaderDisplayFormat
                                End With
                                grdViewExport.GroupSummary.Add(grpSummaryItem)
                            End If

                            If rptColumn.FooterSummaryType <> clsDWZ_Report.enumReportSummaryType.None Then
                                grpSummaryItem = New DevExpress.XtraGrid.GridGroupSummaryItem
                                With rptColumn
                                    grpSummaryItem.FieldName = .ColumnName
                                    ' A footer summary is tied to its own grid column, so its
                                    ' value shows under that column in each group footer.
                                    grpSummaryItem.ShowInGroupColumnFooter = grdViewExport.Columns(.ColumnName)
                                    grpSummaryItem.ShowInGroupColumnFooterName = rptColumn.FooterName
                                    grpSummaryItem.SummaryType = .FooterSummaryType
                                    grpSummaryItem.DisplayFormat = .FooterFormat
                                End With
                                grdViewExport.GroupSummary.Add(grpSummaryItem)
                            End If
                        End If
                    End With
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    Public Function BuildExportDocument(ByVal typForm As DBStructure.cls_DWZ_Form,
                                        ByVal eAttachType As eEmailAttachFileType,
                                        ByRef strStream As IO.MemoryStream,
                                        ByRef sAttachmentName As String,
                                        ByRef sContentType As String) As Boolean
        BuildExportDocument = False
        Try
            Dim sExportFileName As String = String.Empty
            If typForm Is Nothing OrElse typForm._XtraReport Is Nothing OrElse strStream Is Nothing Then
                Exit Function
            End If
            Select Case eAttachType
                Case eEmailAttachFileType.CSV
                    sExportFileName = ".csv"
                    sContentType = "text/plain; charset=us-ascii"
                Case eEmailAttachFileType.TXT
                    sExportFileName = ".txt"
                    sContentType = "text/plain; charset=us-ascii"
                Case eEmailAttachFileType.XLS
                    sExportFileName = ".xls"
                    sContentType = "application/xls"
                Case eEmailAttachFileType.XLSX
                    sExportFileName = ".xlsx"
                    sContentType = "application/xlsx"
                Case eEmailAttachFileType.HTML
                    sExportFileName = ".html"
                    sContentType = "application/html"
                Case eEmailAttachFileType.RTF
                    sExportFileName = ".rtf"
                    sContentType = "application/rtf"
                Case eEmailAttachFileType.PDF
                    sExportFileName = ".pdf"
                    sContentType = "application/pdf"
            End Select

            BuildExportDocument = BuildExportDWZForm(typForm._XtraReport, eAttachType, strStream)

            If BuildExportDocument Then
                If sAttachmentName = "" Then
                    sAttachmentName = typForm.Name.Trim & sExportFileName
                Else
                    sAttachmentName = sAttachmentName.Trim & sExportFileName
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            BuildExportDocument = False
        End Try
    End Function

    ''' <summary>
    ''' Follows the standard dispose pattern. No resources are released here; the flag is only set
    ''' so that later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
            End If
        End If
        disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the garbage collector that finalization is no longer needed, as the dispose
        ' pattern expects.
        GC.SuppressFinalize(Me)
    End Sub


End Class
