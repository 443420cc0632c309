' Loads, saves, deletes and exports data wizard form records kept in the DWZ_Form table, along
' with each form's report layout and task schedule. Reads go through GetSQL_DWZ_Form, whose
' wrapped query adds parameter-derived enum, code and description columns, and then through
' Populate_DWZ_Form, which maps one row onto a cls_DWZ_Form. The full GetDWZ_Form overload then
' attaches the builder, the report, the XtraReport layout and the schedule. Inserts and updates
' write the row and schedule in one dbcConnector transaction, commit it, and only then write the
' layout blob on its own OleDb connection. XML import and export serialize the whole cls_DWZ_Form
' object.
Imports DBConnector
Imports CentralHandlerLibrary
Imports Pricing
Imports AdvancedTextBox
Imports ICSGrid.clsICSGrid.ICSGridTypeOptions
Imports icsSync
Imports DevExpress.XtraEditors.Filtering
Imports System.IO
Imports System.Management
Imports System.Xml.Serialization
Imports CommonLibrary
Imports StdGrid.clsStdGrid
Imports DevExpress.XtraReports.UI
Imports ManageParameters

Public Class clsDWZ_Form
    Implements AdvancedTextBox.iGetDetails

#Region "Declarations"
    Private _typConnection As clsConnectionVars                                             ' database connection information
#End Region

    ''' <summary>
    ''' Keeps the shared connection bundle, which supplies the connector, the error handler, the
    ''' parameter lookup and the current user and language used by every other method here.
    ''' </summary>
    Public Sub New(typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


#Region "Populate Functions"
    ''' <summary>
    ''' Maps row lRow of the dataset's first table onto a new cls_DWZ_Form. The row must come from
    ''' GetSQL_DWZ_Form, because DataSourceTypeEnum and ReportItemEnum exist only in that query.
    ''' When the dataset is empty or has an error, a default-constructed object is returned. Callers
    ''' therefore check its ID rather than testing for Nothing.
    ''' </summary>
    Public Function Populate_DWZ_Form(ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_DWZ_Form
        Dim typNew As New cls_DWZ_Form
        Try


            ' DatasetIsEmpty answers False when there are rows, True when there are none and Error
            ' when the query failed. Only the False branch fills the object.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typNew.ID = CLng(.Item("ID"))
                        ' The original ID and TypeID are stored next to the editable ones, so
                        ' later code can tell what the row held when it was loaded.
                        typNew._Orig_ID = CLng(.Item("ID"))
                        typNew.DWZBuilderID = CLng(.Item("DWZBuilderID"))
                        typNew.DWZReportID = CLng(.Item("DWZReportID"))
                        typNew.Code = .Item("Code").ToString
                        typNew.Name = .Item("Name").ToString
                        typNew.Description = .Item("Description").ToString
                        typNew.TypeID = .Item("TypeID")
                        typNew._Orig_TypeID = .Item("TypeID")
                        typNew.DataSourceTypeID = .Item("DataSourceTypeID")
                        typNew.DataSourceName = .Item("DataSourceName").ToString
                        typNew.IsModified = CInt(.Item("IsModified"))
                        typNew.CreatedByID = CLng(.Item("CreatedByID"))
                        typNew.UpdatedByID = CLng(.Item("UpdatedByID"))
                        ' A NULL creation or update date leaves the property at whatever the class
                        ' initialises it to, instead of forcing a substitute date.
                        If IsDBNull(.Item("DateCreated")) Then
                            'DO NOT SET THIS DEFAULT VALUE....
                        Else
                            typNew.DateCreated = .Item("DateCreated")
                        End If
                        If IsDBNull(.Item("DateUpdated")) Then
                            'DO NOT SET THIS DEFAULT VALUE....
                        Else
                            typNew.DateUpdated = .Item("DateUpdated")
                        End If
                        typNew.Active = CInt(.Item("Active"))
                        typNew.ReportItemID = CLng(.Item("ReportItemID"))
                        typNew.DesignFilterString = CStr(.Item("DesignFilterString"))
                        typNew.DesignPreviewRows = CInt(.Item("DesignPreviewRows"))
                        typNew.NextFormID = CLng(.Item("NextFormID"))
                        ' These two enums come from NumField1 of the joined Param rows, and ISNULL
                        ' maps them to 0 when no parameter row matches.
                        typNew._eDataSourceType = .Item("DataSourceTypeEnum")
                        typNew._eReportItem = .Item("ReportItemEnum")
                        ' A form whose data source type resolves to Unknown is repaired in memory
                        ' as a DWZReport source. Its DataSourceTypeID is looked up as the
                        ' DWZ_INPUT_DATASOURCE_TYPE parameter whose NumField1 holds the DWZReport
                        ' enum value. The row in the database stays as it was until the form is
                        ' saved.
                        If typNew._eDataSourceType = enumDWZInputDataSourceType.Unknown Then
                            typNew.DataSourceTypeID = _typConnection.prmParameters.GetParamID("DWZ_INPUT_DATASOURCE_TYPE", SearchParam_Types.NumField1, enumDWZInputDataSourceType.DWZReport, SearchParam_SortByTypes.ID)
                            typNew._eDataSourceType = enumDWZInputDataSourceType.DWZReport
                        End If

                    End With


                ' After a failed query the connector's stored exception is reported and then
                ' cleared, so a later call doesn't report it again.
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    _typConnection.dbcConnector.ClearErrorException()
            End Select




        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typNew
    End Function

#End Region
#Region "Update Functions"

    ''' <summary>
    ''' Saves an existing form. The row update and any schedule change run in one transaction; the
    ''' layout blob is written only after the commit succeeds. Returns True only when all of these
    ''' steps succeed.
    ''' </summary>
    Public Function UpdateDWZ_Form(ByVal typDWZ_Form As cls_DWZ_Form) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQLUpdate As String = ""
            _typConnection.dbcConnector.BeginTransaction()

            sSQLUpdate = GetSQL_Update_DWZ_Form(typDWZ_Form)
            ' An empty statement means the name was empty or building the SQL failed. The open
            ' transaction is rolled back and the function returns False without touching the
            ' database.
            If sSQLUpdate = "" Then _typConnection.dbcConnector.RollbackTransaction() : Exit Function

            bReturn = _typConnection.dbcConnector.ExecTransaction(sSQLUpdate)
            ' ReferenceID is set before IsDirty_Schedule and the save, so the stored schedule
            ' always points at this form.
            typDWZ_Form._TaskSchedule.ReferenceID = typDWZ_Form.ID
            ' The schedule is written only when IsDirty_Schedule finds a change. When it is saved,
            ' its DateLastRun is cleared in the same transaction.
            If typDWZ_Form.IsDirty_Schedule(_typConnection) Then
                If bReturn Then bReturn = clsTaskSchedule.SaveTaskSchedule(typDWZ_Form._TaskSchedule, _typConnection, True)
                ' The schedule's own ID, assigned by SaveTaskSchedule, picks the TaskSchedule row
                ' whose DateLastRun is reset.
                If bReturn Then bReturn = _typConnection.dbcConnector.ExecTransaction("UPDATE TaskSchedule SET DateLastRun=NULL WHERE ID=" & typDWZ_Form._TaskSchedule.ID)
            End If

            ' Every write so far goes through ExecTransaction, so one commit applies the form row
            ' and the schedule together, and one rollback discards both.
            If bReturn Then bReturn = _typConnection.dbcConnector.CommitTransaction()           ' commit all tables

            If Not bReturn Then         'if something does not go well, rollback everything (ie do not write in any database.
                _typConnection.dbcConnector.RollbackTransaction()
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
                Exit Function
            End If

            ' The layout is written on a separate connection after the commit. A False result here
            ' therefore leaves the committed row and schedule in place.
            If bReturn Then bReturn = SaveMemoryStream(typDWZ_Form)

        Catch ex As Exception
            _typConnection.dbcConnector.RollbackTransaction()
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function

#End Region

#Region "All tables - Insert / Update / Delete SQL statement"
    ''' <summary>
    ''' Inserts a new form. The name must be unique among forms of the same TypeID. The new identity
    ''' is copied back into typDWZ_Form.ID before the schedule and layout are saved, because both
    ''' are keyed on it.
    ''' </summary>
    Public Function InsertDWZ_Form(ByVal typDWZ_Form As cls_DWZ_Form) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQLInsert As String = ""

            ' The check runs before any transaction opens, so a duplicate name only reports an
            ' error and returns False.
            If IsExist_DWZ_Form(typDWZ_Form.Name, typDWZ_Form.ID, typDWZ_Form.TypeID) Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] must be unique.", MsgBoxStyle.Critical)
                Exit Function
            End If
            _typConnection.dbcConnector.BeginTransaction()

            sSQLInsert = GetSQL_Insert_DWZ_Form(typDWZ_Form)
            bReturn = _typConnection.dbcConnector.ExecTransaction(sSQLInsert)
            ' Identity is read right after the insert, inside the same transaction, so it refers
            ' to this row. The schedule's ReferenceID is then pointed at the new ID.
            typDWZ_Form.ID = _typConnection.dbcConnector.Identity
            typDWZ_Form._TaskSchedule.ReferenceID = typDWZ_Form.ID
            'TaskSchedule
            If bReturn And (typDWZ_Form.IsDirty_Schedule(_typConnection) OrElse typDWZ_Form._TaskSchedule.ID <> 0) Then
                bReturn = clsTaskSchedule.SaveTaskSchedule(typDWZ_Form._TaskSchedule, _typConnection, True)
            End If
            If bReturn Then bReturn = _typConnection.dbcConnector.CommitTransaction() ' commit all tables

            If Not bReturn Then         'if something does not go well, rollback everything (ie do not write in any database.
                _typConnection.dbcConnector.RollbackTransaction()
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
                Exit Function
            End If

            ' The layout blob needs the committed row to exist, so it is written last, keyed on
            ' the ID that was just assigned.
            If bReturn Then bReturn = SaveMemoryStream(typDWZ_Form)

        Catch ex As Exception
            _typConnection.dbcConnector.RollbackTransaction()
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Builds the INSERT for one form, or returns an empty string when Name is empty or building
    ''' fails. Text values pass through Str2SQL and booleans are written as integers through CInt.
    ''' </summary>
    Public Function GetSQL_Insert_DWZ_Form(ByVal typDWZ_Form As cls_DWZ_Form) As String
        Dim sReturn As String = ""

        Try
            With typDWZ_Form
                If .Name = "" Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sReturn
                End If

                sReturn = " INSERT INTO [DWZ_Form] "
                sReturn += " ( "
                sReturn += "  [DWZBuilderID] "
                sReturn += ", [DWZReportID] "
                sReturn += ", [Code] "
                sReturn += ", [Name] "
                sReturn += ", [Description] "
                sReturn += ", [TypeID] "
                sReturn += ", [DataSourceTypeID] "
                sReturn += ", [DataSourceName] "
                sReturn += ", [IsModified] "
                sReturn += ", [CreatedByID] "
                sReturn += ", [UpdatedByID] "
                sReturn += ", [DateCreated] "
                sReturn += ", [DateUpdated] "
                sReturn += ", [Active] "
                sReturn += ", [ReportItemID] "
                sReturn += ", [DesignFilterString] "
                sReturn += ", [DesignPreviewRows] "
                sReturn += ", [NextFormID] "
                sReturn += " ) "
                sReturn += " VALUES "
                sReturn += " ( "
                sReturn += "  " & .DWZBuilderID.ToString
                sReturn += ", " & .DWZReportID.ToString
                sReturn += ", " & _typConnection.dbcConnector.Str2SQL(.Code)
                sReturn += ", " & _typConnection.dbcConnector.Str2SQL(.Name)
                sReturn += ", " & _typConnection.dbcConnector.Str2SQL(.Description)
                sReturn += ", " & .TypeID.ToString
                sReturn += ", " & .DataSourceTypeID.ToString
                sReturn += ", " & _typConnection.dbcConnector.Str2SQL(.DataSourceName)
                sReturn += ", " & CInt(.IsModified).ToString
                ' CreatedByID is always the signed-in user from the handler, not the object's own
                ' value. UpdatedByID, however, comes from the object.
                sReturn += ", " & _typConnection.chlHandler.UserID.ToString
                sReturn += ", " & .UpdatedByID.ToString
                ' Both dates are set by the database server at insert time, so the object's date
                ' properties are ignored here.
                sReturn += ", GETDATE() "
                sReturn += ", GETDATE()"
                sReturn += ", " & CInt(.Active).ToString
                sReturn += ", " & .ReportItemID.ToString
                sReturn += ", " & _typConnection.dbcConnector.Str2SQL(.DesignFilterString)
                sReturn += ", " & .DesignPreviewRows.ToString
                sReturn += ", " & .NextFormID.ToString
                sReturn += " ) "

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
    ''' <summary>
    ''' Builds the UPDATE for the row whose ID matches the object, with the same empty-name guard as
    ''' the insert. UpdatedByID is overwritten with the current user and DateUpdated with the server
    ''' time. CreatedByID and DateCreated are written back from the object, so these values survive
    ''' only if they were loaded first.
    ''' </summary>
    Public Function GetSQL_Update_DWZ_Form(ByVal typDWZ_Form As cls_DWZ_Form) As String
        Dim sReturn As String = ""

        Try
            With typDWZ_Form
                If .Name = "" Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sReturn
                End If

                sReturn = " UPDATE [DWZ_Form] "
                sReturn += " SET "
                sReturn += " [DWZBuilderID] = " & .DWZBuilderID.ToString
                sReturn += ", [DWZReportID] = " & .DWZReportID.ToString
                sReturn += ", [Code] = " & _typConnection.dbcConnector.Str2SQL(.Code)
                sReturn += ", [Name] = " & _typConnection.dbcConnector.Str2SQL(.Name)
                sReturn += ", [Description] = " & _typConnection.dbcConnector.Str2SQL(.Description)
                sReturn += ", [TypeID] = " & .TypeID.ToString
                sReturn += ", [DataSourceTypeID] = " & .DataSourceTypeID.ToString
                sReturn += ", [DataSourceName] = " & _typConnection.dbcConnector.Str2SQL(.DataSourceName)
                sReturn += ", [IsModified] = " & CInt(.IsModified).ToString
                sReturn += ", [CreatedByID] = " & .CreatedByID.ToString
                sReturn += ", [UpdatedByID] = " & _typConnection.chlHandler.UserID.ToString
                sReturn += ", [DateCreated] = " & _typConnection.dbcConnector.Date2SQL(.DateCreated)
                sReturn += ", [DateUpdated] = GETDATE() "
                sReturn += ", [Active] = " & CInt(.Active).ToString
                sReturn += ", [ReportItemID] = " & .ReportItemID.ToString
                sReturn += ", [DesignFilterString] = " & _typConnection.dbcConnector.Str2SQL(.DesignFilterString)
                sReturn += ", [DesignPreviewRows] = " & .DesignPreviewRows.ToString
                sReturn += ", [NextFormID] = " & .NextFormID.ToString
                sReturn += " WHERE "
                sReturn += " [ID] "
                sReturn += " = "
                sReturn &= .ID

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds a DELETE for the object's ID. It matches the overload that takes a bare ID.
    ''' </summary>
    Public Function GetSQL_Delete_DWZ_Form(ByVal typDWZ_Form As cls_DWZ_Form) As String
        Dim sReturn As String = ""
        Try

            sReturn = " DELETE [DWZ_Form] "
            sReturn += " WHERE "
            sReturn += " [ID] = " & typDWZ_Form.ID

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
    ''' <summary>
    ''' Same DELETE keyed on a plain form ID. DeleteForm uses this overload.
    ''' </summary>
    Public Function GetSQL_Delete_DWZ_Form(ByVal lFormID As Long) As String
        Dim sReturn As String = ""
        Try
            sReturn = " DELETE [DWZ_Form] "
            sReturn += " WHERE "
            sReturn += " [ID] = " & lFormID

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
    ''' <summary>
    ''' Builds the read query as a derived table aliased [DWZ_Form]. This lets sCondition filter or
    ''' sort on plain column names, including the computed enum, code and description columns.
    ''' sCondition is appended exactly as given, so it must carry its own WHERE or ORDER BY keyword.
    ''' For example, lTopRows = 5 with " WHERE [ID] = 3" produces "SELECT TOP 5 * FROM ( ... ) AS
    ''' [DWZ_Form] WHERE [ID] = 3".
    ''' </summary>
    Public Function GetSQL_DWZ_Form(Optional ByVal sCondition As String = "", Optional ByVal lTopRows As Long = 0) As String
        Dim sReturn As String = ""
        Try
            sReturn = " SELECT "
            ' TOP is added only for a positive row count, so 0 or a negative value returns every
            ' matching row.
            If lTopRows > 0 Then sReturn &= "  TOP " & lTopRows.ToString()

            sReturn += " * FROM ( SELECT " & vbCrLf
            sReturn += "  FRM.[ID] " & vbCrLf
            sReturn += ", FRM.[DWZBuilderID] " & vbCrLf
            sReturn += ", FRM.[DWZReportID] " & vbCrLf
            sReturn += ", FRM.[Code] " & vbCrLf
            sReturn += ", FRM.[Name] " & vbCrLf
            sReturn += ", FRM.[Description] " & vbCrLf
            sReturn += ", FRM.[TypeID] " & vbCrLf
            sReturn += ", FRM.[DataSourceTypeID] " & vbCrLf
            sReturn += ", FRM.[DataSourceName] " & vbCrLf
            sReturn += ", FRM.[IsModified] " & vbCrLf
            sReturn += ", FRM.[CreatedByID] " & vbCrLf
            sReturn += ", FRM.[UpdatedByID] " & vbCrLf
            sReturn += ", FRM.[DateCreated] " & vbCrLf
            sReturn += ", FRM.[DateUpdated] " & vbCrLf
            sReturn += ", FRM.[Active] " & vbCrLf
            sReturn += ", FRM.[ReportItemID] " & vbCrLf
            sReturn += ", FRM.[DesignFilterString] " & vbCrLf
            sReturn += ", FRM.[DesignPreviewRows] " & vbCrLf
            sReturn += ", FRM.[NextFormID] " & vbCrLf
            sReturn += ", ISNULL(PDSTYPE.NumField1,0) AS DataSourceTypeEnum " & vbCrLf
            ' Code and description come from Param_ML in the handler's current language when that
            ' translation exists, and otherwise fall back to the base Param row.
            sReturn += ", ISNULL(PDSTYPE_ML.Code,PDSTYPE.Code) AS DataSourceTypeCode " & vbCrLf
            sReturn += ", ISNULL(PDSTYPE_ML.Description ,PDSTYPE.Description) AS DataSourceTypeDesc " & vbCrLf
            sReturn += ", ISNULL(REPITEM.NumField1,0) AS ReportItemEnum " & vbCrLf
            sReturn += ", ISNULL(REPITEM_ML.Code,REPITEM.Code) AS ReportItemCode " & vbCrLf
            sReturn += ", ISNULL(REPITEM_ML.Description ,REPITEM.Description) AS ReportItemDesc " & vbCrLf
            sReturn += "  FROM [DWZ_Form] FRM " & vbCrLf
            sReturn += "    LEFT JOIN Param PDSTYPE ON PDSTYPE.ID = FRM.DataSourceTypeID " & vbCrLf
            sReturn += "    LEFT JOIN Param_ML PDSTYPE_ML ON PDSTYPE.ID = PDSTYPE_ML.ParamID AND PDSTYPE_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & vbCrLf
            sReturn += "    LEFT JOIN Param REPITEM ON REPITEM.ID = FRM.ReportItemID " & vbCrLf
            sReturn += "    LEFT JOIN Param_ML REPITEM_ML ON REPITEM.ID = REPITEM_ML.ParamID AND REPITEM_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & vbCrLf

            sReturn += "  ) AS [DWZ_Form] "
            sReturn += sCondition

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn

    End Function
#End Region

#Region "All tables - Get()"
    ''' <summary>
    ''' Loads one complete form by ID: the row together with its builder, report, layout and
    ''' schedule.
    ''' </summary>
    Public Function GetDWZ_Form(ByVal lDWZ_FormID As Long) As cls_DWZ_Form
        Dim typReturn As New cls_DWZ_Form
        Try
            ' This wraps the ID in a WHERE clause and passes it to the search overload, with full
            ' loading turned on.
            typReturn = GetDWZ_Form(" WHERE [ID] = " & lDWZ_FormID, bFormOnly:=False)


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Runs the search and maps only the first matching row, so a clause that matches several forms
    ''' returns just one. With bFormOnly set, it returns after the row mapping and leaves builder,
    ''' report, layout and schedule unloaded.
    ''' </summary>
    Public Function GetDWZ_Form(ByVal sSearchClause As String, Optional bFormOnly As Boolean = False) As cls_DWZ_Form
        Dim typReturn As New cls_DWZ_Form
        Try
            Dim sSQLSelect As String = ""
            sSQLSelect = GetSQL_DWZ_Form(sSearchClause)

            Dim dtsDWZ_Form As DataSet = _typConnection.dbcConnector.GetDataSet(sSQLSelect)

            typReturn = Populate_DWZ_Form(dtsDWZ_Form)

            If bFormOnly Then Return typReturn

            LoadDWZBuilder(typReturn)
            LoadDWZReport(typReturn)

            With typReturn
                ' A fresh XtraReport is created every time. It receives a layout only when the
                ' stored blob has bytes, so a form with no saved layout gets an empty report.
                ._XtraReport = New XtraReport
                ._mstrReportLayout = GetMemoryStream(.ID)
                If ._mstrReportLayout.Length > 0 Then ._XtraReport.LoadLayout(._mstrReportLayout)

                ' The schedule is fetched by task type and form ID. A clone of it is kept in
                ' _Orig_TaskSchedule alongside the editable _TaskSchedule instance.
                ._TaskSchedule = clsTaskSchedule.GetTaskSchedule(eTaskType.DataWizardForm, .ID, _typConnection, True)
                ._Orig_TaskSchedule = CType(._TaskSchedule.Clone(), cls_TaskSchedule)

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Attaches the form's report object. IDs below 1 skip the lookup and return False. Otherwise
    ''' the result is True only when the fetched report has a positive ID.
    ''' </summary>
    Public Function LoadDWZReport(ByVal typDWZ_Form As cls_DWZ_Form) As Boolean
        Dim bReturn As Boolean = False
        Try
            If typDWZ_Form.DWZReportID < 1 Then Exit Function
            typDWZ_Form._DWZReport = clsDWZ_Report.GetDWZReport(typDWZ_Form.DWZReportID, _typConnection)
            bReturn = (typDWZ_Form._DWZReport.ID > 0)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function
    ''' <summary>
    ''' Attaches the form's builder by the same rules as LoadDWZReport: IDs below 1 skip the lookup,
    ''' and the result is True only for a fetched builder with a positive ID.
    ''' </summary>
    Public Function LoadDWZBuilder(ByVal typDWZ_Form As cls_DWZ_Form) As Boolean
        Dim bReturn As Boolean = False
        Try
            If typDWZ_Form.DWZBuilderID < 1 Then Exit Function
            typDWZ_Form._DWZBuilder = clsDWZ_Builder.GetDWZBuilder(typDWZ_Form.DWZBuilderID, _typConnection)
            bReturn = (typDWZ_Form._DWZBuilder.ID > 0)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

#Region "   -private functions"
    'GetMemoryStream
    'Purpose:	creates a memory stream object filled with the report layout information of the form whose ID is parameter lDWZFormID
    'Inputs:	ByVal lDWZFormID As Long
    'Returns:	System.IO.MemoryStream (ReportLayout AS ByteArray in table = DWZ_Form)
    Private Function GetMemoryStream(ByVal lDWZFormID As Long) As MemoryStream
        Dim typReturn As New MemoryStream
        Try
            ' A zero ID, as with a form that is not yet saved, returns the empty stream without
            ' querying.
            If lDWZFormID = 0 Then Return typReturn

            Dim sSQL As String = "SELECT "
            sSQL &= " ReportLayout " & vbCrLf
            sSQL &= " FROM DWZ_Form " & vbCrLf
            sSQL &= " WHERE ID = " & lDWZFormID.ToString & vbCrLf

            ' The blob is read on a new connection of its own, outside any transaction held by
            ' dbcConnector.
            Using cnLoad As OleDb.OleDbConnection = _typConnection.dbcConnector.GetNewConnection
                cnLoad.Open()
                Dim dbLoadCommand As New OleDb.OleDbCommand(sSQL, cnLoad)

                ' ExecuteScalar returns DBNull for a NULL column and Nothing when no row matches.
                ' Neither yields a byte array, so the Catch block reports the error and the empty
                ' stream created at the start is returned.
                typReturn = New MemoryStream(CType(dbLoadCommand.ExecuteScalar, Byte()))

                dbLoadCommand.Dispose()
                cnLoad.Close()
                cnLoad.Dispose()
            End Using

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    'SaveMemoryStream
    'Purpose:	saves the memory stream object representing the report layout information
    'Inputs:	ByVal typDWZ_Form As cls_DWZ_Form
    'Returns:	Boolean indicating success or failure
    Private Function SaveMemoryStream(ByVal typDWZ_Form As cls_DWZ_Form) As Boolean
        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = " UPDATE DWZ_Form " & vbCrLf
            sSQL &= " SET ReportLayout = ? " & vbCrLf
            ' Only the blob is written here. The other columns are left to the UPDATE and INSERT
            ' statements.
            sSQL &= " WHERE ID = " & typDWZ_Form.ID.ToString

            Using cnSave As OleDb.OleDbConnection = _typConnection.dbcConnector.GetNewConnection

                Dim dbSaveCommand As New OleDb.OleDbCommand(sSQL, cnSave)

                typDWZ_Form._mstrReportLayout.Position = 0
                ' OleDb binds the "?" placeholder by position, so the parameter name has no
                ' effect. The value given to AddWithValue is replaced at once by the layout bytes,
                ' and an empty stream stores a zero-length array.
                dbSaveCommand.Parameters.AddWithValue("@ReportLayout", SqlDbType.VarBinary).Value = typDWZ_Form._mstrReportLayout.ToArray()

                cnSave.Open()
                dbSaveCommand.ExecuteNonQuery()
                dbSaveCommand.Dispose()
                cnSave.Close()
                cnSave.Dispose()
            End Using

            ' True is reached only after ExecuteNonQuery returns without throwing. A WHERE clause
            ' that matches no row still counts as success.
            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function


#End Region
#End Region

#Region "Aux Functions"
    ''' <summary>
    ''' Returns True when another form, meaning any ID other than lExceptID, has the same Name and
    ''' TypeID. For example, Name "Sales" with lExceptID 12 and TypeID 3 finds any other form of
    ''' type 3 named "Sales". A query error is reported and treated as "no duplicate".
    ''' </summary>
    Public Function IsExist_DWZ_Form(ByVal sName As String, ByVal lExceptID As Long, lTypeID As Long) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQLSelect As String = ""
            ' The name passes through Str2SQL, while the two numbers are concatenated directly.
            sSQLSelect = GetSQL_DWZ_Form(" WHERE [Name] = " & _typConnection.dbcConnector.Str2SQL(sName) & " AND [ID] <> " & lExceptID & " AND TypeID = " & lTypeID)

            Dim dtsDWZ_Form As DataSet = _typConnection.dbcConnector.GetDataSet(sSQLSelect)

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDWZ_Form)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select



        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns one cls_DWZ_Form for each matching row. Each one has only the row fields and the
    ''' derived enums, and nothing for builder, report, layout or schedule. No match gives an empty
    ''' list, and a query error is reported and also gives an empty list.
    ''' </summary>
    Public Function GetForms_Lite(ByVal sSearchClause As String) As List(Of cls_DWZ_Form)
        Dim typlst As New List(Of cls_DWZ_Form)
        Try
            Dim sSQLSelect As String = ""
            sSQLSelect = GetSQL_DWZ_Form(sSearchClause)
            Dim dtsDWZ_Form_Lite As DataSet = _typConnection.dbcConnector.GetDataSet(sSQLSelect)

            Dim typFormLite As cls_DWZ_Form
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDWZ_Form_Lite)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    _typConnection.dbcConnector.ClearErrorException()
                Case TrueFalseErrorType.False
                    For i As Integer = 0 To dtsDWZ_Form_Lite.Tables(0).Rows.Count - 1
                        typFormLite = Populate_DWZ_Form(dtsDWZ_Form_Lite, i)
                        typlst.Add(typFormLite)
                    Next
                Case TrueFalseErrorType.True
                    'Nothing
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typlst
    End Function

    ''' <summary>
    ''' Deletes the DWZ_Form row, which also removes its ReportLayout. No other table is touched
    ''' here. The value returned is False when either the delete statement or the commit fails.
    ''' </summary>
    Public Function DeleteForm(lFormID As Long) As Boolean
        Dim bReturn As Boolean = False
        Try

            Dim sSQLDelete As String = GetSQL_Delete_DWZ_Form(lFormID)

            ' The result of BeginTransaction becomes the running status, so a failure to open the
            ' transaction returns False at once.
            bReturn = _typConnection.dbcConnector.BeginTransaction

            If Not bReturn Then Exit Function

            ' When the statement is empty, bReturn still holds True from BeginTransaction, so the
            ' commit runs without any row being deleted.
            If sSQLDelete <> "" Then bReturn = _typConnection.dbcConnector.ExecSQL(sSQLDelete)

            If bReturn Then bReturn = _typConnection.dbcConnector.CommitTransaction                 'commit all deletions

            ' Any failed step rolls back. Only an exception is passed to the error handler; a
            ' plain False is returned silently.
            If Not bReturn Then
                _typConnection.dbcConnector.RollbackTransaction()
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

#End Region

#Region "XML import export"

    ''' <summary>
    ''' Places the XML beside the report file, taking its base name and adding a suffix. For
    ''' example, "Reports\Sales.repx" becomes "Reports\Sales_DWZ_Form.xml".
    ''' </summary>
    Public Function BuildXMLFileName(ByVal sREPXFileName As String) As String

        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sREPXFileName), System.IO.Path.GetFileNameWithoutExtension(sREPXFileName) & "_DWZ_Form.xml")

    End Function
    ''' <summary>
    ''' Writes the form as XML through XmlSerializer, which writes only public read/write members of
    ''' cls_DWZ_Form. StreamWriter overwrites any existing file. Returns False after reporting an
    ''' I/O or serialization error.
    ''' </summary>
    Public Function SaveDWZFormToXMLFile(ByVal sFileName As String, ByVal typForm As cls_DWZ_Form) As Boolean
        Dim bReturn As Boolean = False
        Try

            Dim serializer As New XmlSerializer(GetType(cls_DWZ_Form))

            ' Create a TextWriter to writer to the file.
            Using writer As TextWriter = New StreamWriter(sFileName)

                ' Serialize the current instance to the writer.
                serializer.Serialize(writer, typForm)

            End Using
            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Reads a form back from XML and replaces the caller's reference through ByRef. When the file
    ''' is missing, the function returns False without reporting anything and leaves typForm as it
    ''' was.
    ''' </summary>
    Public Function LoadDWZFormFromXMLFile(ByVal sFileName As String, ByRef typForm As cls_DWZ_Form) As Boolean
        Dim bReturn As Boolean = False
        Try

            If Not IO.File.Exists(sFileName) Then Exit Function

            Dim deserializer As New XmlSerializer(GetType(cls_DWZ_Form))

            ' Create a TextReader to read from the file.
            Using reader As TextReader = New StreamReader(sFileName)

                ' Deserialize the form from the reader.
                typForm = CType(deserializer.Deserialize(reader), cls_DWZ_Form)


            End Using
            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region

    ''' <summary>
    ''' Implements the lookup used by AdvancedTextBox. It passes the DWZ_Form table with Name and
    ''' Description as the code and description columns, ReportItemID in the next slot and empty
    ''' strings in the remaining ones, to the shared CommonGetDetails routine. Errors are reported
    ''' through the handler that was passed in, not the stored connection, and return False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim cGD As New CommonGetDetails(chlHandler)
            Return cGD.GenericGetDetails(lID, sCode, sDescription, sSearch1, sSearch2, eSearch, "[DWZ_Form]", "Name", "Description", "ReportItemID", "", "", "", True)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
