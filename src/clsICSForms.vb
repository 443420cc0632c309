' Prints, previews or exports configured documents through DevExpress reports, and falls back to
' per-document legacy print routines. The constructors fix the report item and load its configured
' format (Legacy or DataWizard), form layout ID and output destination. The caller then fills
' Criteria, CopyControl and other properties before calling Print. Print validates the setup and
' reprint authority, then either hands the legacy argument array to PrintXMLFormats or runs each
' CopyDetail through ProcessConfiguredOverrides and PrintICSFormsReport. PrintICSFormsReport
' builds SQL from Criteria, binds it to the layout, chains any configured next report and merges
' copies into ReportObject. When every DataWizard copy succeeds, PostProcess flags the documents
' as printed, with _typForm, _typReportFormat, the copy count and the data-checked flag carried as
' shared state between these steps.
Option Explicit On

Imports System.IO
Imports System.Text
Imports DevExpress.XtraPrinting
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraReports.UI
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports DevExpress.DataAccess.ConnectionParameters
Imports DBConnector
Imports StdGrid


Public Class clsICSForms
    Implements IDisposable

    ''' <summary>
    ''' Data access object built in InitialiseClass. GetConfiguredReportFormat and
    ''' GetConfiguredReportDestination use it to load the format row for a report item into
    ''' _typReportFormat.
    ''' </summary>
    Private _dbReportFormat As clsFormsReportFormat
    ''' <summary>
    ''' Loads a form layout, with its XtraReport, by DWZ form ID. PrintICSFormsReport and
    ''' ProcessConfiguredOverrides both reload _typForm through it.
    ''' </summary>
    Private _dbDWZForm As clsDWZ_Form
    ''' <summary>
    ''' Layout currently being rendered. Each call to PrintICSFormsReport replaces it, and it is
    ''' disposed in that call's Finally block, when a preview window closes, and in Dispose, so
    ''' nothing should rely on it once a copy has finished.
    ''' </summary>
    Private _typForm As cls_DWZ_Form
    ''' <summary>
    ''' Format record for ReportItem; its DWZFormID picks the layout that PrintICSFormsReport loads.
    ''' It stays Nothing until one of the configuration lookups runs, and ProcessConfiguredOverrides
    ''' swaps DWZFormID temporarily while an override layout prints.
    ''' </summary>
    Private _typReportFormat As cls_FormsReportFormat
    Private _bDisposedValue As Boolean = False 'For IDisposable
    Private _bDirectToPrinter As Boolean = False
    Private _typConnection As clsConnectionVars
    Private _typCommon As clsDWZ_Common
    ''' <summary>
    ''' Arguments handed positionally to PrintXMLFormats; ValidateClass throws when the format is
    ''' Legacy and this is still Nothing.
    ''' </summary>
    Private _LegacyArguments() As Object
    ''' <summary>
    ''' Cleared by ValidateClass at the start of every Print and set by InterrogateData or
    ''' ProcessConfiguredOverrides once data is known to exist, so the second and later copies skip
    ''' the one-row probe query.
    ''' </summary>
    Private _bAlreadyInterrogatedData As Boolean = False
    ''' <summary>
    ''' Copies to request from the printer. It starts at 1 and may be replaced by a
    ''' NumberOfCopiesForPrinter column in the report data, by the print dialog, or by
    ''' PrinterSettings.Copies; PrintingSystem_StartPrint applies it and then resets it to 1.
    ''' </summary>
    Private _lNumberOfCopiesForPrinter As Long = 1
    ''' <summary>
    ''' Parameter record ID of a report item whose output is appended after this one, read from
    ''' NumField4. Zero or less means no chained report, as AppendNextReport tests.
    ''' </summary>
    Private _lNextReportItemID As Long
    ''' <summary>
    ''' Read from FlagField5 of the same parameter record and given to the appended report as its
    ''' MustHaveData.
    ''' </summary>
    Private _bNextReportMustHaveData As Boolean = False
    ''' <summary>
    ''' Backing field of ReportObject. With several copies the first copy's report is stored here
    ''' and the pages of later copies are merged into it.
    ''' </summary>
    Private _XtraReport As XtraReport = New XtraReport

    ''' <summary>
    ''' Shared by all instances so the client preference is read at most once per process. The value
    ''' -1 marks it as not yet read, which ValidateReprint checks before loading it.
    ''' </summary>
    Private Shared _ynUseReprintAuthority As YesNoType = CType(-1, YesNoType)

    ''' <summary>
    ''' Replacement for PrintPreview to handle printing and previewing of ICS forms
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            ' Must be assigned before anything else, because InitialiseClass and the Catch block
            ' both reach through _typConnection.
            _typConnection = typConnection
            ' With Unknown for both values, InitialiseClass looks up the configured format and
            ' destination for an Unknown item.
            InitialiseClass(enumICSFormsReportItem.Unknown, enumICSFormsOutputDestination.Unknown)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Replacement for PrintPreview to handle printing and previewing of ICS forms
    ''' </summary>
    ''' <param name="eReportItem">Enumerated identifier for form to be printed</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal eReportItem As enumICSFormsReportItem)
        Try
            _typConnection = typConnection
            InitialiseClass(eReportItem, enumICSFormsOutputDestination.Unknown)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Replacement for PrintPreview to handle printing and previewing of ICS forms
    ''' </summary>
    ''' <param name="eReportItem">Enumerated identifier for form to be printed</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal icoFormIcon As Icon, ByVal eReportItem As enumICSFormsReportItem)
        Try
            _typConnection = typConnection
            ' Setting the icon before InitialiseClass means its fallback to the application
            ' window's icon is not used.
            PreviewFormIcon = icoFormIcon
            InitialiseClass(eReportItem, enumICSFormsOutputDestination.Unknown)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Replacement for PrintPreview to handle printing and previewing of ICS forms
    ''' </summary>
    ''' <param name="eReportItem">Enumerated identifier for form to be printed</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal icoFormIcon As Icon, ByVal eReportItem As enumICSFormsReportItem, ByVal eDestination As enumICSFormsOutputDestination)
        Try
            _typConnection = typConnection
            PreviewFormIcon = icoFormIcon
            InitialiseClass(eReportItem, eDestination)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Replacement for PrintPreview to handle printing and previewing of ICS forms
    ''' </summary>
    ''' <param name="eReportItem">Enumerated identifier for form to be printed</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal eReportItem As enumICSFormsReportItem, ByVal eDestination As enumICSFormsOutputDestination)
        Try
            _typConnection = typConnection
            InitialiseClass(eReportItem, eDestination)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' AppendNextReport builds chained reports through this constructor. A positive lPrintFormID
    ''' forces the DataWizard format and pins the layout to that form, while zero leaves the format
    ''' to the configured lookup.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal eReportItem As enumICSFormsReportItem, ByVal eDestination As enumICSFormsOutputDestination, ByVal lPrintFormID As Long)
        Try
            _typConnection = typConnection
            Dim eFormat As enumICSFormsReportFormat = enumICSFormsReportFormat.Unknown
            ' For example, lPrintFormID 0 keeps Unknown, so InitialiseClass calls
            ' GetConfiguredReportFormat, and 25 gives DataWizard with layout 25.
            If lPrintFormID > 0 Then eFormat = enumICSFormsReportFormat.DataWizard
            InitialiseClass(eReportItem, eDestination, eFormat, lPrintFormID)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Replacement for PrintPreview to handle printing and previewing of ICS forms
    ''' </summary>
    ''' <param name="eReportItem">Enumerated identifier for form to be printed</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal icoFormIcon As Icon, ByVal eReportItem As enumICSFormsReportItem, ByVal eDestination As enumICSFormsOutputDestination, ByVal eFormat As enumICSFormsReportFormat)
        Try
            _typConnection = typConnection
            PreviewFormIcon = icoFormIcon
            InitialiseClass(eReportItem, eDestination, eFormat)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Filter values keyed by column name. Keys starting with the ICS_ prefix are report
    ''' parameters, not WHERE filters. GetDocumentIDs, GetPrintingOption and BuildReportFilterQuery
    ''' read Values(0) or Keys(0) and treat that first entry as the document key, so it should hold
    ''' the document ID as a Long, List(Of Long) or Dictionary(Of Long, String).
    ''' </summary>
    Public Property Criteria As Collections.Hashtable = New Collections.Hashtable
    Public Property ReportItem As enumICSFormsReportItem = enumICSFormsReportItem.Unknown
    Public Property ReportFormat As enumICSFormsReportFormat = enumICSFormsReportFormat.Unknown
    Public Property ReportDestination As enumICSFormsOutputDestination = enumICSFormsOutputDestination.Unknown
    Public Property PrinterSettings As System.Drawing.Printing.PrinterSettings
    Public Property PrintingOptions As Print_Preview.PrintingOptions
    ''' <summary>
    ''' When this is blank, PDF and HTML exports go to ReportStream instead; ValidateClass rejects
    ''' SaveToPDF when both are empty.
    ''' </summary>
    Public Property ReportFilename As String = String.Empty
    Public Property ReportStream As System.IO.MemoryStream
    Public Property PreviewFormIcon As Icon
    Private Property DefaultWatermarkText As String
    ''' <summary>
    ''' When True, PrintICSFormsReport stops without output and returns False for a copy whose
    ''' one-row probe query finds no rows.
    ''' </summary>
    Public Property MustHaveData As Boolean = False
    ''' <summary>
    ''' One entry per copy to render, and each entry produces a full rendering of the report.
    ''' Entries are found again with IndexOf, which compares CopyDetail objects by reference, so
    ''' each copy must be a distinct object.
    ''' </summary>
    Public Property CopyControl As List(Of CopyDetail)
    ''' <summary>
    ''' Text substitutions applied to the generated report SQL before parameter values are written
    ''' in; see BuildReportQuery_ReplaceValues.
    ''' </summary>
    Public Property Replacements As New List(Of cls_DWZ_Replacement)
    ''' <summary>
    ''' When set, the report gets a copy of this view's table plus Print Info and Company Info
    ''' tables instead of running its SQL query, and the data probe and the MustHaveData test are
    ''' skipped.
    ''' </summary>
    Public Property OverrideDataSource As DataView

    ''' <summary>
    ''' Criteria keys beginning with this text are report parameters. The filter builders skip them,
    ''' and BuildReportQuery_ReplaceParameterValues writes their values into the SQL.
    ''' </summary>
    Private _DWZ_ICSParamNamePrefix As String = "ICS_"
    Private _sHashTableElementFieldNameFound As String = ""
    ''' <summary>
    ''' Cached at initialisation from the EMAIL_TEMPLATE default CLOUD_EMAIL; UsePrintingOptions
    ''' uses it only when no PrintingOptions are set.
    ''' </summary>
    Private _bCloudEmail As Boolean = False
    Private _lEmailAndExportTypeID As Long = 0

    ''' <summary>
    ''' Reading returns the layout ID from the format record, or 0 before one is loaded. Writing a
    ''' positive ID loads the format record if needed, switches ReportFormat to DataWizard and pins
    ''' the layout; zero or negative values are ignored.
    ''' </summary>
    Public Property PrintFormID As Long

    Get
        If _typReportFormat Is Nothing Then
            Return 0
        Else
            Return _typReportFormat.DWZFormID
        End If
    End Get

    Set(value As Long)
        If value <= 0 Then Exit Property
        If _typReportFormat Is Nothing Then
            ' Called only to populate _typReportFormat. The returned format is discarded because
            ' the next line forces DataWizard.
            GetConfiguredReportFormat(ReportItem)
        End If
        ReportFormat = enumICSFormsReportFormat.DataWizard
        _typReportFormat.DWZFormID = value
    End Set

    End Property

    ''' <summary>
    ''' The report whose pages are exported or handed on. ConcatToPreviousReport stores the first
    ''' copy here, and an appended report sets it in AppendNextReport so that its parent can copy
    ''' the pages.
    ''' </summary>
    Public Property ReportObject As XtraReport
        Get
            Return _XtraReport
        End Get
        Private Set(value As XtraReport)
            _XtraReport = value
        End Set
    End Property

    Public Property CopiesForPrinter As Integer
        Get
            ' CInt narrows the Long field and throws an overflow if the stored count is outside
            ' the Integer range.
            Return CInt(_lNumberOfCopiesForPrinter)
        End Get
        Set(value As Integer)
            _lNumberOfCopiesForPrinter = value
        End Set
    End Property

    ''' <summary>
    ''' Setting N replaces CopyControl with N new blank CopyDetail objects; reading returns the
    ''' count, or 0 before the list exists. Setting 0 leaves an empty list. ValidateClass only
    ''' supplies a default copy when the list is Nothing, so a DataWizard Print then renders nothing
    ''' and returns False.
    ''' </summary>
    Public Property QuickCopyControl As Integer
        Get
            If (CopyControl Is Nothing) Then
                Return 0
            Else
                Return CopyControl.Count
            End If
        End Get
        Set(value As Integer)
            If (CopyControl Is Nothing) Then
                CopyControl = New List(Of CopyDetail)
            End If
            CopyControl.Clear()
            For i As Integer = 1 To value
                Dim typDetail As New CopyDetail
                CopyControl.Add(typDetail)
            Next
        End Set
    End Property
    ''' <summary>
    ''' Works like the plain overload, but every new copy gets SameHeaderText as its CopyHeader.
    ''' </summary>
    Public Property QuickCopyControl(ByVal SameHeaderText As String) As Integer
        Get
            If (CopyControl Is Nothing) Then
                Return 0
            Else
                Return CopyControl.Count
            End If
        End Get
        Set(value As Integer)
            If (CopyControl Is Nothing) Then
                CopyControl = New List(Of CopyDetail)
            End If
            CopyControl.Clear()
            For i As Integer = 1 To value
                Dim typDetail As New CopyDetail
                typDetail.CopyHeader = SameHeaderText
                CopyControl.Add(typDetail)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Each entry is a separate clone of Detail rather than Detail itself, which keeps the entries
    ''' distinct for the reference-based IndexOf lookups used while printing. Detail must be set
    ''' whenever value is positive, since it is cloned once per entry.
    ''' </summary>
    Public Property QuickCopyControl(ByVal Detail As CopyDetail) As Integer
        Get
            If (CopyControl Is Nothing) Then
                Return 0
            Else
                Return CopyControl.Count
            End If
        End Get
        Set(value As Integer)
            If (CopyControl Is Nothing) Then
                CopyControl = New List(Of CopyDetail)
            End If
            CopyControl.Clear()
            For i As Integer = 1 To value
                Dim typDetail As CopyDetail = CType(Detail.Clone, clsICSForms.CopyDetail)
                CopyControl.Add(typDetail)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Stores the array as given; Print(ParamArray) calls this before running Print.
    ''' </summary>
    Public Sub SetLegacyArguments(ByVal ParamArray anyArgs() As Object)
        Try
            _LegacyArguments = anyArgs
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads _typReportFormat and the format for a new item. ReportDestination and
    ''' PrinterSettings keep their earlier values.
    ''' </summary>
    Public Sub SetReportFormat(ByVal eReportItem As enumICSFormsReportItem)
        ' To set the report format for a given ICSFormsReportItem

        Try
            ReportItem = eReportItem
            ReportFormat = GetConfiguredReportFormat(eReportItem)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without output when ValidateClass fails, because validation runs in silent
    ''' mode. A Legacy format returns whatever PrintXMLFormats reports, which is True only in
    ''' branches that assign it. DataWizard runs every CopyDetail in order and stops at the first
    ''' copy that fails. Only when all copies succeed does it call PostProcess to flag the documents
    ''' as printed.
    ''' </summary>
    Public Function Print() As Boolean
        Dim bRetVal As Boolean = False
        Try

            If ValidateClass(True) = False Then Exit Function

            Me.ConfirmReportOutputDestination()

            Select Case ReportFormat

                Case enumICSFormsReportFormat.Legacy
                    ' Passing the stored array to a ParamArray parameter hands over the array
                    ' itself, so PrintXMLFormats sees the original argument positions.
                    bRetVal = PrintXMLFormats(_LegacyArguments)

                Case enumICSFormsReportFormat.DataWizard

                    For Each plvPrintCopy As CopyDetail In CopyControl
                        ' Each copy works on its own table from DeepClone.
                        ' ProcessConfiguredOverrides receives that table ByRef and may remove IDs
                        ' from it, or set it to Nothing, once an override layout has printed them.
                        Dim hstParametersCopy As Hashtable = DeepClone(Criteria)
                        ProcessConfiguredOverrides(plvPrintCopy, hstParametersCopy)
                        ' PrintICSFormsReport is declared without a return type, so its Boolean
                        ' result comes back as Object and is converted here. A Nothing table from
                        ' the override step counts as success without further output.
                        bRetVal = CBool(PrintICSFormsReport(hstParametersCopy, plvPrintCopy, Replacements))
                        If bRetVal = False Then Exit For
                    Next plvPrintCopy

                    If bRetVal Then
                        PostProcess()
                    End If

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Convenience overload for legacy callers. It stores anyArgs as the legacy arguments and runs
    ''' the parameterless Print, so the arguments remain for later calls on the same instance.
    ''' </summary>
    Public Function Print(ByVal ParamArray anyArgs() As Object) As Boolean
        Dim bRetVal As Boolean = False
        Try
            SetLegacyArguments(anyArgs)
            bRetVal = Print()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRetVal
    End Function

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the managed path does any work: it disposes the current layout through its own
        ' Dispose with the connection. Repeat calls do nothing because of _bDisposedValue.
        If Not Me._bDisposedValue Then
            If disposing AndAlso _typForm IsNot Nothing Then
                _typForm.Dispose(_typConnection, False)
            End If
        End If
        Me._bDisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The order matters: data access objects first, then the watermark text and cloud email flag,
    ''' then the format, then any forced layout ID, then the destination and icon. It always returns
    ''' True, even when a step failed and was logged.
    ''' </summary>
    Private Function InitialiseClass( _
                            ByVal eReportItem As enumICSFormsReportItem, _
                            Optional ByVal eDestination As enumICSFormsOutputDestination = enumICSFormsOutputDestination.Unknown, _
                            Optional ByVal eFormat As enumICSFormsReportFormat = enumICSFormsReportFormat.Unknown, _
                            Optional ByVal lPrintFormID As Long = 0 _
                            ) As Boolean
        Try
            _dbReportFormat = New clsFormsReportFormat(_typConnection)
            _dbDWZForm = New clsDWZ_Form(_typConnection)
            _typCommon = New clsDWZ_Common(_typConnection)

            ' Default watermark text from the multilingual messages. When it is blank,
            ' SetWatermarkDefaults leaves a copy without a watermark unless the copy supplies its
            ' own.
            DefaultWatermarkText = _typConnection.chlHandler.GetMLMessage("WatermarkText")
            _bCloudEmail = Cloud_Email()

            ReportItem = eReportItem
            ReportDestination = eDestination

            ' The configured lookup also loads _typReportFormat. With an explicit eFormat it is
            ' skipped, so the format record is only loaded later by the PrintFormID branch or by
            ' GetConfiguredReportDestination.
            If eFormat = enumICSFormsReportFormat.Unknown Then
                ReportFormat = GetConfiguredReportFormat(ReportItem)
            Else
                ReportFormat = eFormat
            End If

            If lPrintFormID > 0 Then
                ' The return value is discarded. The call only loads _typReportFormat so that its
                ' DWZFormID can be overwritten with the requested layout.
                GetConfiguredReportFormat(ReportItem)
                ReportFormat = enumICSFormsReportFormat.DataWizard
                _typReportFormat.DWZFormID = lPrintFormID
            End If

            If ReportDestination = enumICSFormsOutputDestination.Unknown Then
                ' Besides choosing the destination, this may set PrinterSettings from the user's
                ' saved printer preference.
                ReportDestination = GetConfiguredReportDestination(ReportItem)
            End If

            If PreviewFormIcon Is Nothing Then
                PreviewFormIcon = GetICSFrmIcon()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the icon of the application object when that object is a Form and Nothing otherwise,
    ''' in which case the preview windows keep their default icon.
    ''' </summary>
    Private Function GetICSFrmIcon() As Icon
        Dim icoReturnIcon As Icon = Nothing
        Try
            If TypeOf (_typConnection.chlHandler.ApplicationObject) Is Form Then
                icoReturnIcon = CType(_typConnection.chlHandler.ApplicationObject, Form).Icon
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return icoReturnIcon
    End Function

    ''' <summary>
    ''' Finds the ICS_FORMS_REPORT_ITEM parameter whose NumField1 equals the enum value and loads
    ''' the active format row for its ID into _typReportFormat. When a row is found, the
    ''' ICS_FORMS_REPORT_FORMAT parameter decides the format. Without a row, DataWizard is chosen
    ''' only if FlagField1 permits a search of DWZ_Form and an active form turns up; otherwise the
    ''' format is Legacy. It also records the chained next report and its must-have-data flag.
    ''' </summary>
    Private Function GetConfiguredReportFormat(ByVal eReportItem As enumICSFormsReportItem) As enumICSFormsReportFormat
        Dim eRetVal As enumICSFormsReportFormat = enumICSFormsReportFormat.Unknown
        Try
            Dim sSql As String = ""

            ' Returns a record-set based on the configured preferred format
            Dim typParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("ICS_FORMS_REPORT_ITEM", ManageParameters.SearchParam_SortByTypes.NumField1, CStr(eReportItem))
            _typReportFormat = _dbReportFormat.GetFormsReportFormat(" WHERE Active = 1 AND [ReportItemID] = " & typParam.ID)

            ' Assume that if nothing is found then we are using legacy
            If _typReportFormat.ID = 0 Then

                ' An ID of 0 means no active format row exists. _typReportFormat is then an empty
                ' record, whose DWZFormID may still be filled by the DWZ_Form search when
                ' FlagField1 is 1.
                If typParam.FlagField1 = 1 Then

                    ' The inner query gives IsDefaultType 1 to rows whose TypeID matches the
                    ' ICS_FORMS_TYPE lookup. The outer ORDER BY sorts ascending on IsDefaultType
                    ' and then ID, and TOP 1 keeps the first row. Forms 7 (IsDefaultType 1) and 9
                    ' (IsDefaultType 0) therefore yield 9, and among equal IsDefaultType values
                    ' the lowest ID wins.
                    sSql = " SELECT TOP 1 ID FROM ("
                    sSql &= "SELECT ID, CASE WHEN TypeID = " & clsParamVar.GetID(_typConnection, "ICS_FORMS_TYPE", 10, ManageParameters.ReturnTypes.NumField1, False) & " THEN 1 "
                    sSql &= "ELSE 0 END AS IsDefaultType "
                    sSql &= "FROM DWZ_Form WHERE Active=1 AND ReportItemID = " & typParam.ID
                    sSql &= ") AS Lines ORDER BY IsDefaultType, ID" ' If there are multiples, use the default type, otherwise the lowest form ID

                    Dim dstDWZForm As DataSet = _typConnection.dbcConnector.GetDataSet(sSql)
                    ' DatasetIsEmpty returns -1 on a query error, 0 when rows came back (the Case
                    ' 0 branch reads Rows(0)) and 1 when none did. A result of 1 falls through to
                    ' Legacy.
                    Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstDWZForm)
                        Case -1 : _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)
                        Case 0
                            eRetVal = enumICSFormsReportFormat.DataWizard
                            _typReportFormat.DWZFormID = CLng(dstDWZForm.Tables(0).Rows(0)("ID"))
                    End Select

                End If

                If eRetVal = enumICSFormsReportFormat.Unknown Then
                    eRetVal = enumICSFormsReportFormat.Legacy
                End If

            Else
                ' A format row exists, so its UseReportFormatID is mapped to the enum through the
                ' ICS_FORMS_REPORT_FORMAT parameter.
                eRetVal = CType(clsParamVar.GetEnum(_typConnection, "ICS_FORMS_REPORT_FORMAT", _typReportFormat.UseReportFormatID, ManageParameters.ReturnTypes.NumField1, False), enumICSFormsReportFormat)
            End If

            ' NumField4 names the parameter record of a report to append after this one;
            ' AppendNextReport reads it.
            _lNextReportItemID = CLng(typParam.NumField4)
            _bNextReportMustHaveData = typParam.FlagField5 = 1

            ' A report chained to itself would recurse without end in AppendNextReport, so the
            ' link is cleared before throwing. The Catch only logs, so the format chosen above is
            ' still returned.
            If _lNextReportItemID = typParam.ID And _lNextReportItemID > 0 Then
                _lNextReportItemID = 0
                Throw New Exception("The next report item cannot be the same as this report item")
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return eRetVal
    End Function

    ''' <summary>
    ''' Without a format row the destination is the preview window; otherwise it comes from the
    ''' row's DefaultOutputTypeID through the ICS_FORMS_REPORT_DESTINATION parameter. A saved user
    ''' printer preference for the item then overrides that choice. For direct printing with a named
    ''' printer, the preference also supplies PrinterSettings.
    ''' </summary>
    Private Function GetConfiguredReportDestination(ByVal eReportItem As enumICSFormsReportItem) As enumICSFormsOutputDestination

        Dim eRetVal As enumICSFormsOutputDestination = enumICSFormsOutputDestination.Unknown

        Try

            Dim lID As Long = clsParamVar.GetID(_typConnection, "ICS_FORMS_REPORT_ITEM", CInt(eReportItem), ManageParameters.ReturnTypes.NumField1, False)
            If _typReportFormat Is Nothing Then
                ' Loads a row only when none is loaded yet. Unlike GetConfiguredReportFormat, this
                ' lookup has no Active = 1 condition.
                _typReportFormat = _dbReportFormat.GetFormsReportFormat(" WHERE [ReportItemID] = " & CStr(lID))
            End If
            If _typReportFormat.ID = 0 Then
                eRetVal = enumICSFormsOutputDestination.PreviewWindow
            Else
                eRetVal = CType(clsParamVar.GetEnum(_typConnection, "ICS_FORMS_REPORT_DESTINATION", _typReportFormat.DefaultOutputTypeID, ManageParameters.ReturnTypes.NumField1, False), enumICSFormsOutputDestination)
            End If

            ' The preference is keyed by the ReportItemID of whatever record _typReportFormat
            ' holds at this point.
            Dim cPrinterPreference As cls_UserPrinterPreferences = clsUserPrinterPreferences.GetPrinterPreference(_typReportFormat.ReportItemID, _typConnection)

            If cPrinterPreference.ID > 0 Then

                eRetVal = cPrinterPreference.Destination

                ' A preference with a blank printer name, or one for any other destination,
                ' changes only the destination and leaves PrinterSettings as it was.
                If cPrinterPreference.PrinterName <> "" And cPrinterPreference.Destination = enumICSFormsOutputDestination.DirectToPrinter Then
                    Dim priSettings As New Printing.PrinterSettings
                    priSettings.PrinterName = cPrinterPreference.PrinterName
                    PrinterSettings = priSettings
                End If

            End If
            cPrinterPreference = Nothing

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return eRetVal
    End Function

    ''' <summary>
    ''' True only when the EMAIL_TEMPLATE default CLOUD_EMAIL equals the connection's Yes value. Any
    ''' failure is logged and gives False.
    ''' </summary>
    Private Function Cloud_Email() As Boolean

        Try
            Dim db_Default As New clsDefaultValueVar(_typConnection, "EMAIL_TEMPLATE")
            If db_Default.GetValue_DefaultValue("CLOUD_EMAIL") = clsYesNoVar.Yes(_typConnection) Then
                Return True
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Checks in order: a non-zero item, a known format, the copy or legacy-argument setup, exactly
    ''' one real output, a target for PDF output, then reprint authority. Print passes bSilent True,
    ''' so an unset PDF target just returns False. Exceptions thrown here are logged by the Catch
    ''' and leave bRetVal as it was when they were thrown.
    ''' </summary>
    Private Function ValidateClass(ByVal bSilent As Boolean) As Boolean
        Dim bRetVal As Boolean = True
        Try
            ' Reset here so that each Print call probes for data afresh on its first copy.
            _bAlreadyInterrogatedData = False

            Select Case ReportItem
                Case 0 : bRetVal = False
            End Select

            Select Case ReportFormat
                Case enumICSFormsReportFormat.Unknown : bRetVal = False
                Case enumICSFormsReportFormat.DataWizard
                    ' A DataWizard run with no copy list gets one blank copy, so the copy loop in
                    ' Print runs once.
                    If CopyControl Is Nothing Then
                        Dim typDetail As New CopyDetail
                        CopyControl = New List(Of CopyDetail)
                        CopyControl.Add(typDetail)
                        Exit Select
                    End If
                Case enumICSFormsReportFormat.Legacy
                    If _LegacyArguments Is Nothing Then
                        Throw New Exception("No Arguments have been specified for " & ReportItem.ToString)
                    End If
            End Select

            ' SaveToHTML skips this count. Only bits inside RealOutputs are counted, so
            ' PreviewWindow combined with DirectToPrinter counts 2 and throws, and no real output
            ' counts 0 and throws as well.
            If bRetVal = True And ReportDestination <> enumICSFormsOutputDestination.SaveToHTML Then
                ' Only one outpout may be specified
                Dim iCount As Integer = CInt(clsCommonFunctions.BitCountSparse(ReportDestination And enumICSFormsOutputDestination.RealOutputs))
                If iCount = 0 Then
                    Throw New Exception("A ReportDestination must be specified")
                ElseIf iCount > 1 Then
                    Throw New Exception("Only one ReportDestination may be specified, currently set to " & (ReportDestination And enumICSFormsOutputDestination.RealOutputs).ToString)
                End If
            End If

            Select Case (ReportDestination And enumICSFormsOutputDestination.RealOutputs)
                Case enumICSFormsOutputDestination.SaveToPDF
                    If bRetVal Then
                        ' A ReportFilename made only of spaces counts as blank, so either a
                        ' non-blank name or a stream is needed.
                        If Me.ReportFilename.Trim.Length = 0 AndAlso ReportStream Is Nothing Then
                            bRetVal = False
                            If Not bSilent Then
                                Throw New Exception("A ReportFileName or ReportStream is required when SaveToPDF is specified")
                            End If
                        End If
                    End If
            End Select

            If bRetVal Then
                ' Reprint authority runs last, so its dialogs only appear once everything else has
                ' passed.
                If ValidateReprint(bSilent) = False Then bRetVal = False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Runs when the client uses reprint authority, the item is listed in
    ''' REPRINT_AUTHORITY_DOCUMENT and messages are not suppressed; documents printed before then
    ''' need an authorised user and a reason. Each outcome goes to the reprint audit log: first
    ''' prints under the current user, reprints under the authorising user with the reason. Returns
    ''' False when the user cancels or logging fails, which stops Print.
    ''' </summary>
    Private Function ValidateReprint(ByVal bSilent As Boolean) As Boolean
        '**********************************
        ' Purpose:   To ensure validation of the print is not valid for reprint of document
        ' if authority is set
        '******************

        Try

            Dim sSQL As String = ""
            Dim dstData As DataSet
            Dim hstPrintedDocuments As New Dictionary(Of Long, Integer)
            Dim hstNeverPrintedDocuments As New Dictionary(Of Long, Integer)

            ' Loaded once and then cached in the shared field for all later instances.
            If _ynUseReprintAuthority = -1 Then
                _ynUseReprintAuthority = clsYesNoVar.GetEnumValue(_typConnection, clsClientPreferences.GetClientPrefDefaultID("USE_REPRINT_AUTHORITY", _typConnection))
            End If

            'Only if not suppressing messages 

            If _ynUseReprintAuthority = 0 Or _typConnection.chlHandler.SuppressMessages Then
                Return True
            End If

            Dim enumReportItemID As Long = clsParamVar.GetID(_typConnection, "ICS_FORMS_REPORT_ITEM", CInt(ReportItem), ManageParameters.ReturnTypes.NumField1, False)

            ' An empty result means this report item is not listed for reprint authority, so
            ' nothing is checked.
            If clsParamVar.GetValue(_typConnection, "REPRINT_AUTHORITY_DOCUMENT", ManageParameters.ReturnTypes.NumField1, enumReportItemID, ManageParameters.ReturnTypes.ID, False, True) = "" Then
                Return True
            End If

            ' Document IDs come from the first Criteria value; see GetDocumentIDs for the accepted
            ' shapes.
            Dim lIDsToProcess As List(Of Long) = GetDocumentIDs()

            Select Case ReportItem

                Case enumICSFormsReportItem.Consignment, enumICSFormsReportItem.WebConsignment, enumICSFormsReportItem.WebConsignmentCopy
                    ' Each branch selects only documents already printed, aliased to PrintFlag,
                    ' DocumentNo and ID, so the code below reads every document type the same way.
                    sSQL = "SELECT PrintCount AS PrintFlag, Consignment_Number AS DocumentNo, ID FROM TMS_Consignment WHERE ID IN(" & String.Join(",", lIDsToProcess) & ") "
                    sSQL = sSQL & " AND PrintCount > 0 "
                Case enumICSFormsReportItem.Consignment_Label
                    sSQL = "SELECT LabelPrintCount AS PrintFlag, Consignment_Number AS DocumentNo, ID FROM TMS_Consignment WHERE ID IN(" & String.Join(",", lIDsToProcess) & ") "
                    sSQL = sSQL & " AND LabelPrintCount > 0 "
                Case enumICSFormsReportItem.TMS_Invoice_Detailed, enumICSFormsReportItem.TMS_Invoice_Consolidated, enumICSFormsReportItem.WMS_Invoice, enumICSFormsReportItem.Fin_DebtorManualInvoice
                    sSQL = "SELECT InvoicePrintedFlag AS PrintFlag, InvoiceNo AS DocumentNo, ID FROM FMS_InvoiceHeader WHERE ID IN (" & String.Join(",", GetDocumentIDs()) & ") "
                    sSQL = sSQL & " AND InvoicePrintedFlag > 0 "
                Case enumICSFormsReportItem.Manifest_Line_Haul, enumICSFormsReportItem.Manifest_Local, _
                     enumICSFormsReportItem.Manifest_LoadPlan_Local, enumICSFormsReportItem.Manifest_LoadPlan_LineHaul
                    sSQL = "SELECT PrintedFlag AS PrintFlag, ManifestNumber AS DocumentNo, ID FROM TMS_Manifest WHERE ID IN (" & String.Join(",", GetDocumentIDs()) & ") "
                    sSQL = sSQL & " AND PrintedFlag > 0 "
                Case enumICSFormsReportItem.Manifest_PickSlip
                    ' This query has no > 0 condition, so every requested manifest comes back and
                    ' is handled as already printed.
                    sSQL = "SELECT PickListPrintCount AS PrintFlag, ManifestNumber AS DocumentNo, ID FROM TMS_Manifest WHERE ID IN(" & String.Join(",", GetDocumentIDs()) & ")"
                Case enumICSFormsReportItem.WMS_PickingSlip
                    sSQL = "SELECT PickSlipPrintCount AS PrintFlag, OrderNo + '-' + BackorderNo AS DocumentNo, ID FROM CustomerOrder WHERE ID IN (" & String.Join(",", GetDocumentIDs()) & ") "
                    sSQL = sSQL & " AND PickSlipPrintCount > 0 "
                Case enumICSFormsReportItem.WMS_DespatchDocket
                    sSQL = "SELECT DespatchPrintCount AS PrintFlag, OrderNo + '-' + BackorderNo AS DocumentNo, ID FROM CustomerOrder WHERE ID IN (" & String.Join(",", GetDocumentIDs()) & ") "
                    sSQL = sSQL & " AND DespatchPrintCount > 0 "
                ' Items without a reprint query pass with no check and no logging.
                Case Else
                    Return True
            End Select

            'At this point all documents are not printed
            For Each lDocumentId As Long In lIDsToProcess
                ' Every requested ID starts as never printed. IDs returned by the query move
                ' across to hstPrintedDocuments below.
                hstNeverPrintedDocuments.Add(lDocumentId, 0)
            Next

            dstData = _typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case -1
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False

                ' A result of 1 means no requested document was printed before. All of them are
                ' logged as first prints under the current user, with reason 0 and an empty
                ' description, and printing goes ahead; no transaction is begun on this path.
                Case 1
                    'Log reprint auth
                    clsRePrintAuditLog.InsertRePrintEntries(ReportItem, _typConnection.chlHandler.UserID, 0, "", hstNeverPrintedDocuments, _typConnection, False)
                    'No reprints will pass through no auth
                    Return True

                Case 0
                    Dim lDocumentNo As String = ""
                    Dim blnAuthReprint As Boolean = False
                    For Each dtr As DataRow In dstData.Tables(0).Rows
                        ' Dictionary.Add throws if the query returns the same ID twice; the Catch
                        ' then logs the error and the print is refused.
                        hstPrintedDocuments.Add(CLng(dtr("ID")), CInt(dtr("PrintFlag")))
                        hstNeverPrintedDocuments.Remove(CLng(dtr("ID")))
                        blnAuthReprint = True

                        ' Builds the list shown in the prompt: the first nine document numbers on
                        ' separate lines, then "..." when the tenth arrives, and nothing after
                        ' that. For 12 printed documents the prompt shows nine numbers followed by
                        ' "...".
                        If hstPrintedDocuments.Count < 10 Then
                            If lDocumentNo <> "" Then
                                lDocumentNo = lDocumentNo + vbCrLf
                            End If
                            lDocumentNo = lDocumentNo + dtr("DocumentNo").ToString
                        ElseIf hstPrintedDocuments.Count = 10 Then
                            lDocumentNo = lDocumentNo + vbCrLf + "..."
                        End If

                    Next

                    If blnAuthReprint Then
                        'Check authority
                        Dim frmRePrint As Form
                        Dim sCurrentReason As String = ""
                        Dim aTxtBoxReason As AdvancedTextBox.AdvancedTextBox = New AdvancedTextBox.AdvancedTextBox
                        ' The audit record is fetched for the first printed document only. It then
                        ' receives the combined document list and a print count one higher than
                        ' stored.
                        Dim typRePrintAuditLog As cls_RePrintAuditLog = clsRePrintAuditLog.GetRePrintAuditLog(ReportItem, hstPrintedDocuments.Keys(0), _typConnection)

                        typRePrintAuditLog._DocumentNo = lDocumentNo
                        typRePrintAuditLog.ReportItem = CInt(ReportItem)
                        typRePrintAuditLog.PrintCount = typRePrintAuditLog.PrintCount + 1

                        ' The application supplies the prompt form, which must implement
                        ' IRePrintAuthority. Any result other than Yes cancels the print without
                        ' logging anything.
                        frmRePrint = _typConnection.chlHandler.ApplicationObject.GetForm("mnuRePrintPrompt")
                        CType(frmRePrint, clsRePrintAuditLog.IRePrintAuthority).RePrintAuditLog = typRePrintAuditLog

                        If frmRePrint.ShowDialog <> System.Windows.Forms.DialogResult.Yes Then
                            Return False
                        Else
                            Dim lAuthorisedUserID As Long = CType(frmRePrint, clsRePrintAuditLog.IRePrintAuthority).AuthorisedUserID
                            Dim sDescription As String = _typConnection.chlHandler.GetMLMessage("RePrintDescription")
                            ' Lets the user browse REPRINT_REASON entries into the hidden text
                            ' box. An ID of zero or less means no reason was picked, and the print
                            ' is cancelled.
                            Dim iCodeListing As AdvancedSearch.Listing = CType(_typConnection.prmParameters.BrowseParameter("REPRINT_REASON", aTxtBoxReason), AdvancedSearch.Listing)
                            Dim fromNewReasonOrStandard As Boolean
                            Dim lReasonID As Long = CType(aTxtBoxReason.ID, Long)
                            Dim sReasonDesc As String = ""

                            If lReasonID <= 0 Then Return False

                            ' A reason whose FlagField1 is 1 needs manual text entered in
                            ' frmTextSelection; cancelling that dialog cancels the print.
                            fromNewReasonOrStandard = _typConnection.prmParameters.GetParamClass("REPRINT_REASON", lReasonID).FlagField1 = 1

                            If fromNewReasonOrStandard = True Then
                                Dim newReason As New frmTextSelection(_typConnection)

                                newReason.HeaderText = "Enter Manual Reason"
                                newReason.SelectionText = "Manual Reason"
                                newReason.ShowDialog()

                                If newReason.Successful Then
                                    sReasonDesc = newReason.EnteredText
                                Else
                                    Return False
                                End If

                            End If

                            'BEGIN #### TRANS
                            If Not _typConnection.dbcConnector.BeginTransaction Then
                                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)
                                Return False
                            End If

                            ' Reprints are logged under the authorising user with the chosen
                            ' reason and the manual text. These inserts run after BeginTransaction
                            ' and before CommitTransaction.
                            Dim bIStranssuccessful As Boolean = clsRePrintAuditLog.InsertRePrintEntries(ReportItem, lAuthorisedUserID, lReasonID, sReasonDesc, hstPrintedDocuments, _typConnection, True)

                            ' Documents in the same batch that were never printed are logged as
                            ' first prints under the current user, within the same transaction.
                            If bIStranssuccessful AndAlso hstNeverPrintedDocuments.Count > 0 Then
                                'Log reprint auth
                                bIStranssuccessful = clsRePrintAuditLog.InsertRePrintEntries(ReportItem, _typConnection.chlHandler.UserID, 0, "", hstNeverPrintedDocuments, _typConnection, True)
                            End If

                            If bIStranssuccessful Then
                                bIStranssuccessful = _typConnection.dbcConnector.CommitTransaction
                            End If
                            'COMMIT #### TRANS

                            If bIStranssuccessful = False Then
                                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)
                                Return False
                            End If

                        End If

                    End If

            End Select

            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the first Criteria value. A Long gives a one-item list, a List(Of Long) is returned as
    ''' that same list object, and a Dictionary(Of Long, String) gives a new list of its keys. Any
    ''' other type, or an empty Criteria that throws and is logged, gives an empty list.
    ''' </summary>
    Private Function GetDocumentIDs() As List(Of Long)

        Dim lstReturnVal As New List(Of Long)

        Try

            If TypeOf (Criteria.Values(0)) Is Long Then
                lstReturnVal.Add(CLng(Criteria.Values(0)))
            ElseIf TypeOf (Criteria.Values(0)) Is List(Of Long) Then
                lstReturnVal = CType(Criteria.Values(0), List(Of Long))
            ElseIf TypeOf (Criteria.Values(0)) Is Dictionary(Of Long, String) Then
                lstReturnVal = CType(Criteria.Values(0), Dictionary(Of Long, String)).Keys.ToList
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return lstReturnVal

    End Function

    ''' <summary>
    ''' Hands positional arguments to the per-document print routines. ReportItem chooses the
    ''' routine, and the argument count or runtime type chooses the call shape. The result is True
    ''' only in branches that assign bRetVal from a routine that returns a value; other branches
    ''' print and still return False. Items with an empty Case do nothing and return False.
    ''' </summary>
    Private Function PrintXMLFormats(ByVal ParamArray anyArgs() As Object) As Boolean
        Dim bRetVal As Boolean = False

        Try

            Select Case ReportItem

                Case enumICSFormsReportItem.Unknown : Exit Function
                Case enumICSFormsReportItem.Asset
                    ' Expects a string in argument 0 and a Hashtable in argument 1, printed with
                    ' the current PrintingOptions.
                    clsPrinting.Print(CStr(anyArgs(0)), _typConnection, CType(anyArgs(1), Collections.Hashtable), PrintingOptions)
                Case enumICSFormsReportItem.Consignment_Label
                    ' One argument prints that consignment's label. Otherwise argument 1 must be
                    ' PrinterSettings and argument 0 either one ID or a List(Of Long), and with a
                    ' list the result reflects only the last label printed.
                    If anyArgs.Length = 1 Then
                        bRetVal = clsConsignmentLabel.Print(CLng(anyArgs(0)), _typConnection, 0)
                    Else
                        If TypeOf (anyArgs(0)) Is List(Of Long) Then
                            For Each lConsignmentID As Long In CType(anyArgs(0), List(Of Long))
                                bRetVal = clsConsignmentLabel.PrintToPrinter(lConsignmentID, CType(anyArgs(1), System.Drawing.Printing.PrinterSettings), _typConnection, 0)
                            Next
                        Else
                            bRetVal = clsConsignmentLabel.PrintToPrinter(CLng(anyArgs(0)), CType(anyArgs(1), System.Drawing.Printing.PrinterSettings), _typConnection, 0)
                        End If
                    End If
                Case enumICSFormsReportItem.Consignment, enumICSFormsReportItem.WebConsignment, enumICSFormsReportItem.WebConsignmentCopy
                    ' Only a destination exactly equal to SaveToPDF takes the PDF path, which
                    ' writes to ReportFilename or ReportStream rather than to an argument.
                    If ReportDestination = enumICSFormsOutputDestination.SaveToPDF Then
                        clsConsignmentPrint.PrintConsignmentToPdf(CLng(anyArgs(0)), ReportFilename, _typConnection, ReportStream)
                    Else
                        If anyArgs.Length = 1 Then
                            clsConsignmentPrint.PrintConsignment(CLng(anyArgs(0)), _typConnection)
                        Else
                            If TypeOf (anyArgs(0)) Is List(Of Long) Then
                                For Each lConsignmentID As Long In CType(anyArgs(0), List(Of Long))
                                    clsConsignmentPrint.PrintConsignmentToPrinter(lConsignmentID, CType(anyArgs(1), PrinterSettings), _typConnection)
                                Next
                            Else
                                clsConsignmentPrint.PrintConsignmentToPrinter(CLng(anyArgs(0)), CType(anyArgs(1), PrinterSettings), _typConnection)
                            End If
                        End If
                    End If
                Case enumICSFormsReportItem.Consignment_Quote
                    clsCNQuotePrinting.Print(CLng(anyArgs(0)), _typConnection)
                Case enumICSFormsReportItem.Manifest_Line_Haul, enumICSFormsReportItem.Manifest_LoadPlan_LineHaul
                    ' Argument 0 is the manifest ID. With more arguments, argument 1 is a flag and
                    ' argument 2 the PrinterSettings handed to PrintDocument.
                    Dim objPrintManifest As New clsPrintManifest(CLng(anyArgs(0)), _typConnection, "MANIFEST")
                    Dim eManifestType As e_ManifestJobType = e_ManifestJobType.Line_Haul
                    If anyArgs.Length = 1 Then
                        objPrintManifest.PrintDocument(eManifestType, _typConnection, False, Nothing)
                    Else
                        objPrintManifest.PrintDocument(eManifestType, _typConnection, CBool(anyArgs(1)), CType(anyArgs(2), PrinterSettings))
                    End If
                Case enumICSFormsReportItem.Manifest_Local, enumICSFormsReportItem.Manifest_LoadPlan_Local
                    Dim objPrintManifest As New clsPrintManifest(CLng(anyArgs(0)), _typConnection, "MANIFEST")
                    Dim eManifestType As e_ManifestJobType = e_ManifestJobType.Local
                    If anyArgs.Length = 1 Then
                        objPrintManifest.PrintDocument(eManifestType, _typConnection, False, Nothing)
                    Else
                        objPrintManifest.PrintDocument(eManifestType, _typConnection, CBool(anyArgs(1)), CType(anyArgs(2), PrinterSettings))
                    End If
                Case enumICSFormsReportItem.TMS_POD
                    clsPODPrint.PrintPOD(CLng(anyArgs(0)), CLng(anyArgs(1)), _typConnection)
                Case enumICSFormsReportItem.TMS_Invoice_Detailed
                    ' A Long in argument 0 prints one invoice. Anything else is treated as a
                    ' batch: a Dictionary(Of Long, String) with a ProgressBar and a Label in
                    ' arguments 1 and 2.
                    If anyArgs(0).GetType Is GetType(Long) Then
                        clsTMSInvoicePrint_Detail.PrintInvoice_Detail(CLng(anyArgs(0)), _typConnection, Nothing)
                    Else
                        clsTMSInvoicePrint_Detail.PrintBatchInvoices(CType(anyArgs(0), Dictionary(Of Long, String)), CType(anyArgs(1), ProgressBar), CType(anyArgs(2), Label), _typConnection)
                    End If
                Case enumICSFormsReportItem.TMS_Invoice_Consolidated
                    If anyArgs(0).GetType Is GetType(Long) Then
                        Select Case ReportDestination
                            Case enumICSFormsOutputDestination.SaveToPDF
                                ' For PDF output, arguments 1 and 2 are two strings handed to the
                                ' PDF routine, and only this path sets the result.
                                bRetVal = clsDebtorInvoicePrinting.ConsignmentInvoice.PrintInvoiceToPDF(CLng(anyArgs(0)), CStr(anyArgs(1)), CStr(anyArgs(2)), _typConnection, Nothing)
                            Case Else
                                clsDebtorInvoicePrinting.ConsignmentInvoice.PrintInvoice(CLng(anyArgs(0)), _typConnection, Nothing)
                        End Select
                    Else
                        clsDebtorInvoicePrinting.ConsignmentInvoice.PrintBatchInvoices(CType(anyArgs(0), Dictionary(Of Long, String)), CType(anyArgs(1), ProgressBar), CType(anyArgs(2), Label), _typConnection)
                    End If
                Case enumICSFormsReportItem.TMS_CreditNote
                    ' A credit note given as anything other than a Long does nothing.
                    If anyArgs(0).GetType Is GetType(Long) Then
                        Select Case ReportDestination
                            Case enumICSFormsOutputDestination.SaveToPDF
                                bRetVal = clsDebtorInvoicePrinting.ConsignmentInvoice.PrintInvoiceToPDF(CLng(anyArgs(0)), CStr(anyArgs(1)), CStr(anyArgs(2)), _typConnection, Nothing)
                            Case Else
                                clsDebtorInvoicePrinting.ConsignmentInvoice.PrintInvoice(CLng(anyArgs(0)), _typConnection, Nothing)
                        End Select
                    End If
                Case enumICSFormsReportItem.PurchaseOrderPrint
                    ' A Dictionary(Of Long, String) prints a batch with progress controls.
                    ' Otherwise a three-argument call supplies an already loaded purchase order in
                    ' argument 2, and argument 1 is never read.
                    If TypeOf anyArgs(0) Is Dictionary(Of Long, String) Then
                        clsPrintPurchaseOrder.PrintBatchPurchaseOrder(CType(anyArgs(0), Dictionary(Of Long, String)), CType(anyArgs(1), ProgressBar), CType(anyArgs(2), Label), _typConnection)
                    Else
                        If anyArgs.Length = 3 Then
                            clsPrintPurchaseOrder.PrintPurchaseOrder(CLng(anyArgs(0)), _typConnection, CType(anyArgs(2), cls_PurchaseOrder))
                        Else
                            clsPrintPurchaseOrder.PrintPurchaseOrder(CLng(anyArgs(0)), _typConnection, Nothing)
                        End If
                    End If
                Case enumICSFormsReportItem.PackageLabel
                    ' A List(Of Long) prints several packages, with argument 1 as a flag. A single
                    ' ID needs exactly three or five arguments, and any other count prints
                    ' nothing.
                    If TypeOf anyArgs(0) Is List(Of Long) Then
                        clsPackagePrint.PrintPackages(CType(anyArgs(0), Generic.List(Of Long)), CBool(anyArgs(1)), _typConnection, False, "", False)
                    Else
                        If anyArgs.Length = 3 Then
                            clsPackagePrint.PrintPackage(CLng(anyArgs(0)), CBool(anyArgs(1)), _typConnection, CBool(anyArgs(2)), "", False)
                        ElseIf anyArgs.Length = 5 Then
                            clsPackagePrint.PrintPackage(CLng(anyArgs(0)), CBool(anyArgs(1)), _typConnection, CBool(anyArgs(2)), CStr(anyArgs(3)), CBool(anyArgs(4)))
                        End If
                    End If
                Case enumICSFormsReportItem.SalesOrder
                    clsSalesOrderPrinting.PrintOrder(CLng(anyArgs(0)), _typConnection, Nothing, Nothing)
                Case enumICSFormsReportItem.SalesOrderDespatchDocket
                    ' A Long array prints a batch of despatch dockets. A single ID takes one to
                    ' four arguments, each extra one filling the next optional value; more than
                    ' four prints nothing.
                    If TypeOf anyArgs(0) Is Long() Then
                        clsSalesOrderPickSlip.PrintDespatchDocketBatch(CType(anyArgs(0), Long()), CType(anyArgs(1), ProgressBar), CType(anyArgs(2), Label), _typConnection)
                    Else
                        Select Case anyArgs.Length
                            Case 1 : clsSalesOrderPickSlip.PrintDespatchDocket(CLng(anyArgs(0)), _typConnection, False, Nothing, Nothing)
                            Case 2 : clsSalesOrderPickSlip.PrintDespatchDocket(CLng(anyArgs(0)), _typConnection, CBool(anyArgs(1)), Nothing, Nothing)
                            Case 3 : clsSalesOrderPickSlip.PrintDespatchDocket(CLng(anyArgs(0)), _typConnection, CBool(anyArgs(1)), CType(anyArgs(2), cls_SalesOrder), Nothing)
                            Case 4 : clsSalesOrderPickSlip.PrintDespatchDocket(CLng(anyArgs(0)), _typConnection, CBool(anyArgs(1)), CType(anyArgs(2), cls_SalesOrder), CType(anyArgs(3), PrinterSettings))
                        End Select
                    End If
                Case enumICSFormsReportItem.SalesOrderPickingSlip
                    Select Case anyArgs.Length
                        Case 1 : clsSalesOrderPickSlip.PrintSalesOrderPickSlip(CLng(anyArgs(0)), _typConnection, False, Nothing, Nothing)
                        Case 2 : clsSalesOrderPickSlip.PrintSalesOrderPickSlip(CLng(anyArgs(0)), _typConnection, CBool(anyArgs(1)), Nothing, Nothing)
                        Case 3 : clsSalesOrderPickSlip.PrintSalesOrderPickSlip(CLng(anyArgs(0)), _typConnection, CBool(anyArgs(1)), CType(anyArgs(2), cls_SalesOrder), Nothing)
                        Case 4 : clsSalesOrderPickSlip.PrintSalesOrderPickSlip(CLng(anyArgs(0)), _typConnection, CBool(anyArgs(1)), CType(anyArgs(2), cls_SalesOrder), CType(anyArgs(3), PrinterSettings))
                    End Select
                Case enumICSFormsReportItem.SalesOrderInvoice
                    Select Case anyArgs.Length
                        Case 1 : clsDebtorInvoicePrinting.SalesOrderInvoice.PrintInvoice(CLng(anyArgs(0)), _typConnection, Nothing, Nothing)
                        Case 2 : clsDebtorInvoicePrinting.SalesOrderInvoice.PrintInvoice(CLng(anyArgs(0)), _typConnection, CType(anyArgs(1), cls_FMS_InvoiceHeader), Nothing)
                        Case 3 : clsDebtorInvoicePrinting.SalesOrderInvoice.PrintInvoice(CLng(anyArgs(0)), _typConnection, CType(anyArgs(1), cls_FMS_InvoiceHeader), CType(anyArgs(2), PrinterSettings))
                    End Select
                Case enumICSFormsReportItem.SalesOrderQuote
                    ' For PDF output, arguments 1 and 2 are strings for the PDF routine. Otherwise
                    ' the argument count decides which optional values are passed, and a
                    ' three-argument call also stores argument 2 as ReportFilename.
                    If ReportDestination = enumICSFormsOutputDestination.SaveToPDF Then
                        bRetVal = clsSalesQuotePrint.PrintQuoteToPDF(CLng(anyArgs(0)), CStr(anyArgs(1)), CStr(anyArgs(2)), _typConnection)
                    Else
                        Select Case anyArgs.Length
                            Case 1 : clsSalesQuotePrint.PrintQuote(CLng(anyArgs(0)), _typConnection, Nothing, Nothing, "", "")
                            Case 2 : clsSalesQuotePrint.PrintQuote(CLng(anyArgs(0)), _typConnection, CType(anyArgs(1), cls_SalesOrder), Nothing, "", "")
                            Case 3 : clsSalesQuotePrint.PrintQuote(CLng(anyArgs(0)), _typConnection, CType(anyArgs(1), cls_SalesOrder), CType(anyArgs(2), PrinterSettings), "", "")
                                ReportFilename = CStr(anyArgs(2))
                        End Select
                    End If
                Case enumICSFormsReportItem.WMS_Invoice
                    If anyArgs(0).GetType Is GetType(Long) Then
                        Select Case ReportDestination
                            Case enumICSFormsOutputDestination.SaveToPDF
                                bRetVal = clsWMS_InvoicePrint.PrintInvoiceToPDF(CLng(anyArgs(0)), False, CStr(anyArgs(1)), CStr(anyArgs(2)), _typConnection, Nothing)
                            Case Else
                                clsWMS_InvoicePrint.PrintInvoice(CLng(anyArgs(0)), False, _typConnection, CType(Nothing, cls_FMS_InvoiceHeader))
                        End Select
                    Else
                        clsWMS_InvoicePrint.PrintBatchInvoices(CType(anyArgs(0), Dictionary(Of Long, String)), CType(anyArgs(1), ProgressBar), CType(anyArgs(2), Label), False, _typConnection, Nothing)
                    End If
                Case enumICSFormsReportItem.WMS_PickingSlip
                    ' Four argument shapes are recognised. A lone List(Of Long) prints a batch on
                    ' the PrinterSettings printer when one is set, and a lone ID prints one slip.
                    ' Three arguments of Long, connection and Boolean use that connection, and a
                    ' Long with PrinterSettings prints to that printer; other shapes print
                    ' nothing.
                    If anyArgs.Length = 1 AndAlso TypeOf anyArgs(0) Is List(Of Long) Then
                        Dim strPrinter As String = ""

                        If PrinterSettings IsNot Nothing Then
                            strPrinter = PrinterSettings.PrinterName
                        End If

                        clsCustomerOrderPickSlip.PrintBatchCustomerOrders(CType(anyArgs(0), List(Of Long)), _typConnection, strPrinter)
                    ElseIf anyArgs.Length = 1 Then
                        clsCustomerOrderPickSlip.PrintCustomerOrderPickSlip(CLng(anyArgs(0)), _typConnection, False, Nothing, "")
                    ElseIf anyArgs.Length = 3 AndAlso TypeOf anyArgs(0) Is Long AndAlso TypeOf anyArgs(1) Is clsConnectionVars AndAlso TypeOf anyArgs(2) Is Boolean Then
                        clsCustomerOrderPickSlip.PrintCustomerOrderPickSlip(CLng(anyArgs(0)), CType(anyArgs(1), clsConnectionVars), CBool(anyArgs(2)), Nothing, "")
                    ElseIf TypeOf anyArgs(0) Is Long AndAlso TypeOf anyArgs(1) Is PrinterSettings Then
                        clsCustomerOrderPickSlip.PrintCustomerOrderPickSlip(CLng(anyArgs(0)), _typConnection, False, Nothing, CType(anyArgs(1), PrinterSettings).PrinterName)
                    End If
                Case enumICSFormsReportItem.WMS_BulkPickSlip
                    ' Only argument 1 is read, as the bulk pick slip ID, so at least two arguments
                    ' are required.
                    clsCustOrderBulkPickSlip.PrintBulkPickSlip(_typConnection, CLng(anyArgs(1)), CType(Nothing, System.Drawing.Printing.PrinterSettings))
                Case enumICSFormsReportItem.WMS_DespatchDocket
                    If ReportDestination = enumICSFormsOutputDestination.SaveToPDF Then
                        ' For PDF output, argument 1 is passed as the last string argument of
                        ' PrintDespatchDocket.
                        clsCustomerOrderPickSlip.PrintDespatchDocket(CLng(anyArgs(0)), _typConnection, False, Nothing, "", CStr(anyArgs(1)))
                    Else
                        If anyArgs.Length = 1 Then
                            clsCustomerOrderPickSlip.PrintDespatchDocket(CLng(anyArgs(0)), _typConnection, False, Nothing, "", "")
                        ElseIf TypeOf anyArgs(0) Is Long AndAlso TypeOf anyArgs(1) Is PrinterSettings Then
                            clsCustomerOrderPickSlip.PrintDespatchDocket(CLng(anyArgs(0)), _typConnection, False, Nothing, CType(anyArgs(1), PrinterSettings).PrinterName, "")
                        End If
                    End If
                Case enumICSFormsReportItem.WMS_CreditNote
                    If anyArgs(0).GetType Is GetType(Long) Then
                        Select Case ReportDestination
                            Case enumICSFormsOutputDestination.SaveToPDF
                                bRetVal = clsWMS_InvoicePrint.PrintInvoiceToPDF(CLng(anyArgs(0)), False, CStr(anyArgs(1)), CStr(anyArgs(2)), _typConnection, Nothing)
                            Case Else
                                clsWMS_InvoicePrint.PrintInvoice(CLng(anyArgs(0)), False, _typConnection, CType(Nothing, cls_FMS_InvoiceHeader))
                        End Select
                    Else
                        clsWMS_InvoicePrint.PrintBatchInvoices(CType(anyArgs(0), Dictionary(Of Long, String)), CType(anyArgs(1), ProgressBar), CType(anyArgs(2), Label), False, _typConnection, Nothing)
                    End If
                Case enumICSFormsReportItem.WMS_StockOrderReceiptDocket
                    ' One argument prints the receipt. Otherwise arguments 1 and 2 are strings
                    ' handed to the PDF routine.
                    If anyArgs.Length = 1 Then
                        clsStockOrderPrint.PrintStockReceipt(_typConnection, CLng(anyArgs(0)))
                    Else
                        clsStockOrderPrint.PrintStockOrderToPDF(_typConnection, CLng(anyArgs(0)), CStr(anyArgs(1)), CStr(anyArgs(2)))
                    End If
                Case enumICSFormsReportItem.Fin_BankReconciliation
                    clsPrinting.Print(CStr(anyArgs(0)), _typConnection, CType(anyArgs(1), Collections.Hashtable), PrintingOptions)
                Case enumICSFormsReportItem.Fin_DebtorManualInvoice, enumICSFormsReportItem.Fin_DebtorManualCreditNote, enumICSFormsReportItem.Fin_DebtorManualQuote
                    If anyArgs(0).GetType Is GetType(Long) Then
                        Select Case ReportDestination
                            Case enumICSFormsOutputDestination.SaveToPDF
                                bRetVal = clsDebtorInvoicePrinting.ManualInvoice.PrintInvoiceToPDF(CLng(anyArgs(0)), CStr(anyArgs(1)), CStr(anyArgs(2)), _typConnection)
                            Case Else
                                clsDebtorInvoicePrinting.ManualInvoice.PrintInvoice(CLng(anyArgs(0)), _typConnection, Nothing)
                        End Select
                    Else
                        ' The batch form takes its own connection in argument 3, plus a flag and a
                        ' string in arguments 4 and 5.
                        clsDebtorInvoicePrinting.ManualInvoice.PrintBatchInvoices(CType(anyArgs(0), Dictionary(Of Long, String)), CType(anyArgs(1), ProgressBar), CType(anyArgs(2), Label), CType(anyArgs(3), clsConnectionVars), CBool(anyArgs(4)), CStr(anyArgs(5)))
                    End If
                Case enumICSFormsReportItem.Fin_DebtorSalesOrderInvoice, enumICSFormsReportItem.Fin_DebtorSalesOrderCreditNote
                    clsDebtorInvoicePrinting.SalesOrderInvoice.PrintInvoice(CLng(anyArgs(0)), _typConnection, Nothing, Nothing)
                Case enumICSFormsReportItem.Fin_DebtorStatement
                    ' Exactly three arguments pass argument 2 as the final flag; any other count
                    ' passes True.
                    If anyArgs.Length = 3 Then
                        clsDebtorAccountPrint.PrintDebtorAccount(CLng(anyArgs(0)), CLng(anyArgs(1)), _typConnection, CBool(anyArgs(2)))
                    Else
                        clsDebtorAccountPrint.PrintDebtorAccount(CLng(anyArgs(0)), CLng(anyArgs(1)), _typConnection, True)
                    End If
                Case enumICSFormsReportItem.Fin_CreditorPayment_Remittance
                    clsDistributionPrinting.PrintInvoiceDistribution(CLng(anyArgs(0)), _typConnection)
                Case enumICSFormsReportItem.Fin_CreditorPayment_Voucher
                    clsDistributionPrinting.PrintInvoiceDistribution(CLng(anyArgs(0)), _typConnection)
                Case enumICSFormsReportItem.Fin_GeneralJournal
                    clsDistributionPrinting.PrintJournalDistribution(CLng(anyArgs(0)), _typConnection)
                Case enumICSFormsReportItem.Fin_GeneralJournalDistribution
                    clsDistributionPrinting.PrintInvoiceDistribution(CLng(anyArgs(0)), _typConnection)
                Case enumICSFormsReportItem.InputVATReport, enumICSFormsReportItem.OutputVATReport
                    clsPrinting.Print(CStr(anyArgs(0)), _typConnection, CType(anyArgs(1), Collections.Hashtable), PrintingOptions)
                ' These items have no legacy routine, so they leave the Select with a False
                ' result.
                Case enumICSFormsReportItem.Manifest_FatigueManagement
                Case enumICSFormsReportItem.IMS_DeliveryRunReport
                Case enumICSFormsReportItem.WMS_StockMovement_KitPick
                Case Else
                    bRetVal = False
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Empty handler. PrintICSFormsReport removes it before adding it, so the layout never holds
    ''' more than one subscription to it from this instance.
    ''' </summary>
    Private Sub BeforeXtraReportPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)

    End Sub

    ''' <summary>
    ''' Renders one copy. It skips when the item is 0 and treats a Nothing filter table as already
    ''' handled, returning True. It loads the layout from _typReportFormat.DWZFormID, applies the
    ''' watermark and the data (SQL or OverrideDataSource), appends any chained report, then acts on
    ''' the single real destination. Preview and file exports accumulate copies by their position in
    ''' CopyControl and output on the last copy; direct printing sends each copy on its own.
    ''' </summary>
    Private Function PrintICSFormsReport(ByVal hstFilterCriteria As Hashtable, ByVal typCopyDetail As CopyDetail, ByVal lstReplacements As List(Of cls_DWZ_Replacement))
        '**********************************************
        ' Modifies Date:    7 September 2018
        ' Reason:           Copied the function initial
        '                   code to check for default printer
        '                   settings (printer name, copies etc)
        '*************************************

        Dim bHasPrinted As Boolean = False

        Try
            ' Exit Try jumps to Finally and returns the initial False.
            If ReportItem = 0 Then Exit Try
            If hstFilterCriteria Is Nothing Then
                ' ProcessConfiguredOverrides sets the table to Nothing when an override layout has
                ' printed everything, so this copy is reported as done.
                bHasPrinted = True
                Exit Try
            End If

            ' Printing variables
            Dim typPrint As DevExpress.XtraReports.UI.ReportPrintTool = Nothing
            Dim sReportSql As String = ""

            ' Options are computed once from the first copy's filters and then kept for all later
            ' copies and calls.
            If PrintingOptions Is Nothing Then PrintingOptions = GetPrintingOption(hstFilterCriteria)
            _typForm = _dbDWZForm.GetDWZ_Form(_typReportFormat.DWZFormID)

            If _typForm.ID = 0 Then
                ' An ID of 0 means the format's DWZFormID did not load a layout; the Catch logs
                ' this and the copy fails.
                Throw New Exception("Report " & ReportItem.ToString & " not linked to a DWZ_Form, or DWZ Form not loaded")
            ElseIf _typForm._XtraReport Is Nothing Then
                Exit Try
            End If

            SetWatermarkDefaults(typCopyDetail)

            RemoveHandler _typForm._XtraReport.BeforePrint, AddressOf BeforeXtraReportPrint
            AddHandler _typForm._XtraReport.BeforePrint, AddressOf BeforeXtraReportPrint

            ' Without an override data source the report runs its SQL. The probe just below is the
            ' left operand of AndAlso, so it runs even when MustHaveData is False, which also
            ' picks up NumberOfCopiesForPrinter. An empty probe stops the copy only when
            ' MustHaveData is True.
            If OverrideDataSource Is Nothing Then

                ' Check to wether there is data before displaying a preview
                If (Not InterrogateData(BuildReportFilterQuery(_typForm, hstFilterCriteria, lstReplacements, 1))) AndAlso MustHaveData = True Then Exit Try

                ' Build the data source for the report
                sReportSql = BuildReportFilterQuery(_typForm, hstFilterCriteria, lstReplacements)
                Dim dsrc As SqlDataSource = CType(_typForm._XtraReport.DataSource, SqlDataSource)
                ' Allows the report query up to 300 seconds.
                dsrc.ConnectionOptions.DbCommandTimeout = 300

                ' Shared DevExpress switch that lets the custom SQL, which begins with SET and
                ' BEGIN TRANSACTION statements, run without query validation. Because it is
                ' shared, it affects every SqlDataSource in the process.
                SqlDataSource.DisableCustomQueryValidation = True

                If dsrc Is Nothing Then
                    Exit Try
                Else
                    ' ConfigureDataConnection is raised when the source opens its connection. The
                    ' handler fills the parameters from the current database settings, so the
                    ' connection saved in the layout is not used as it stands.
                    AddHandler dsrc.ConfigureDataConnection, AddressOf SourceConfigureDataConnection
                    ' Set the data source query
                    With CType(dsrc.Queries(0), CustomSqlQuery)
                        ' The first query of the source gets the full report SQL; the Print Info
                        ' query is rewritten separately below.
                        .Sql = sReportSql
                        .Name = .Name
                    End With
                    _typForm._XtraReport.DataSource = dsrc
                End If

                ' Rewrites the Print Info query so that it matches this copy.
                ConfigurePrintInfoTable(dsrc, typCopyDetail)

            Else
                ' An override data table replaces the SQL source entirely. No probe is made, so
                ' MustHaveData has no effect on this path.
                SetDataSourceFromOverride(typCopyDetail)
            End If

            _typForm._XtraReport.ShowPrintMarginsWarning = False

            If Not IsAppendedReport() Then
                ' Only the first copy of a top-level report creates the print tool here; appended
                ' reports never show their own UI.
                If CopyControl.IndexOf(typCopyDetail) = 0 Then SetPrintToolPreviewForm(typPrint, _typForm)
            End If

            Select Case ReportDestination And enumICSFormsOutputDestination.RealOutputs

                Case enumICSFormsOutputDestination.PreviewWindow

                    ' CreateDocument builds the pages now so they can be merged with other copies
                    ' and chained reports before display.
                    _typForm._XtraReport.CreateDocument()

                    AppendNextReport(_typForm._XtraReport)

                    ConcatToPreviousReport(typCopyDetail, True)

                    bHasPrinted = True

                    ' An appended report stops once its pages are built, and its parent copies
                    ' them through ReportObject.
                    If IsAppendedReport() Then Exit Select

                    ' A single copy is shown modally. With several copies, only the last copy
                    ' opens a non-modal preview over its report, which ConcatToPreviousReport has
                    ' already filled with all earlier pages.
                    If CopyControl.Count = 1 Then
                        typPrint.ShowRibbonPreviewDialog()
                    Else
                        If CopyControl.IndexOf(typCopyDetail) = CopyControl.Count - 1 Then
                            SetPrintToolPreviewForm(typPrint, _typForm)
                            typPrint.ShowRibbonPreview()
                        End If
                    End If

                Case enumICSFormsOutputDestination.DirectToPrinter

                    ' Without preset printer settings, the user picks a printer and copy count,
                    ' and cancelling returns False, which stops Print before any later copy or
                    ' PostProcess. With preset settings, their Copies value replaces any count
                    ' read from the data.
                    If PrinterSettings Is Nothing Then
                        Dim printPreview As New Print_Preview.PrintPreview(False)
                        printPreview.ICSFormsNumberOfCopiesToPrint = _lNumberOfCopiesForPrinter
                        Dim DialogResult As DialogResult = printPreview.ShowPrintDialogICSForms(PrinterSettings)

                        If DialogResult <> DialogResult.OK Then
                            Return False
                        Else
                            _lNumberOfCopiesForPrinter = printPreview.ICSFormsNumberOfCopiesToPrint
                        End If
                    Else
                        _lNumberOfCopiesForPrinter = PrinterSettings.Copies
                    End If

                    _typForm._XtraReport.PrinterName = PrinterSettings.PrinterName

                    _typForm._XtraReport.CreateDocument()

                    AppendNextReport(_typForm._XtraReport)

                    bHasPrinted = True

                    If IsAppendedReport() Then Exit Select

                    ' Copies after the first have no print tool yet, since SetPrintToolPreviewForm
                    ' only ran for copy 0.
                    If typPrint Is Nothing Then SetPrintToolPreviewForm(typPrint, _typForm)

                    ' The handler writes the copy count into the print job when printing starts.
                    ' Each copy is printed on its own here and is not merged with the others.
                    AddHandler typPrint.PrintingSystem.StartPrint, AddressOf PrintingSystem_StartPrint
                    typPrint.PrintingSystem.ShowPrintStatusDialog = False
                    typPrint.Print()

                    _typForm._XtraReport.Dispose()

                Case enumICSFormsOutputDestination.SaveToPDF

                    _typForm._XtraReport.CreateDocument()

                    AppendNextReport(_typForm._XtraReport)

                    ConcatToPreviousReport(typCopyDetail)

                    bHasPrinted = True

                    If IsAppendedReport() Then Exit Select

                    ' Only the last copy exports, and by then ReportObject holds the pages of
                    ' every copy. A blank file name sends the export to ReportStream.
                    If CopyControl.IndexOf(typCopyDetail) + 1 = CopyControl.Count Then
                        If Me.ReportFilename.Trim.Length = 0 Then
                            Me.ReportObject.ExportToPdf(Me.ReportStream)
                        Else
                            Me.ReportObject.ExportToPdf(Me.ReportFilename)
                        End If
                        _typForm.Dispose(_typConnection, True)
                    End If

                Case enumICSFormsOutputDestination.SaveToHTML
                    _typForm._XtraReport.CreateDocument()

                    AppendNextReport(_typForm._XtraReport)

                    ConcatToPreviousReport(typCopyDetail)

                    bHasPrinted = True

                    If IsAppendedReport() Then Exit Select

                    If CopyControl.IndexOf(typCopyDetail) + 1 = CopyControl.Count Then
                        If Me.ReportFilename.Trim.Length = 0 Then
                            ' Images are embedded only for stream output, so the stream holds a
                            ' single HTML document; file output uses the default options.
                            Dim htmlExportOpts As New HtmlExportOptions
                            htmlExportOpts.EmbedImagesInHTML = True
                            Me.ReportObject.ExportToHtml(Me.ReportStream, htmlExportOpts)
                        Else
                            Me.ReportObject.ExportToHtml(Me.ReportFilename)
                        End If
                        _typForm.Dispose(_typConnection, True)
                    End If
                Case Else
                    ' A destination outside the four handled outputs produces nothing and reports
                    ' failure.
                    bHasPrinted = False
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            bHasPrinted = False
        Finally
            ' Runs after every path, including the early Return False from the print dialog, so
            ' the layout loaded for this copy is always released.
            If _typForm IsNot Nothing Then _typForm.Dispose(_typConnection, False)
        End Try

        Return bHasPrinted
    End Function

    ''' <summary>
    ''' Builds a DataSet for the layout. It holds a copy of the override view's table, named after
    ''' the layout's data source so the field bindings resolve, plus Print Info and Company Info
    ''' tables. A failed info query is logged and that table is left out, but the report is still
    ''' bound.
    ''' </summary>
    Private Sub SetDataSourceFromOverride(ByVal typCopyDetail As Object)
        Try

            Dim dstOverride As New DataSet
            ' The whole underlying table is copied, including rows that the view's own filter
            ' would hide.
            dstOverride.Tables.Add(OverrideDataSource.Table.Copy)
            dstOverride.Tables(0).TableName = _typForm.DataSourceName

            'Copy and insert print info tables
            Dim dstPrintInfo As DataSet = _typConnection.dbcConnector.GetDataSet(_typCommon.GetSQL_PrintInfo(typCopyDetail, CopyControl))
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstPrintInfo)
                Case -1
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)
                Case Else
                    Dim dtbPrintInfo As DataTable = dstPrintInfo.Tables(0)
                    ' A DataTable can belong to only one DataSet, so it is removed from the query
                    ' result before being added here.
                    dstPrintInfo.Tables.Remove(dtbPrintInfo)
                    dtbPrintInfo.TableName = "Print Info"
                    dstOverride.Tables.Add(dtbPrintInfo)
            End Select

            'Copy and insert company info table
            dstPrintInfo = _typConnection.dbcConnector.GetDataSet(" SELECT TOP 1 * FROM [_ivCompanyInfo] ")
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstPrintInfo)
                Case -1
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)
                Case Else
                    Dim dtbPrintInfo As DataTable = dstPrintInfo.Tables(0)
                    dstPrintInfo.Tables.Remove(dtbPrintInfo)
                    dtbPrintInfo.TableName = "Company Info"
                    dstOverride.Tables.Add(dtbPrintInfo)
            End Select

            _typForm._XtraReport.DataSource = dstOverride
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs once per print job. A stored count of 0 is treated as 1. A count above the Short range
    ''' makes CShort throw, which is logged, and the job's copy count is then left as it was.
    ''' </summary>
    Private Sub PrintingSystem_StartPrint(ByVal sender As Object, ByVal e As DevExpress.XtraPrinting.PrintDocumentEventArgs)

        Try

            If _lNumberOfCopiesForPrinter = 0 Then
                _lNumberOfCopiesForPrinter = 1
            End If

            e.PrintDocument.PrinterSettings.Copies = CShort(_lNumberOfCopiesForPrinter)

            ' Reset to offset settings where the printer is a virtual printer(PDF) and the user set the printer to 
            ' print 2 copies ... The PDF doc runs at the number of copies selected whereas the paper printer runs at
            ' the selected numbers of copies X the number of copies in the report.
            _lNumberOfCopiesForPrinter = 1

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Only debtor invoice and credit note items, and debtor statements, get options; any other
    ''' item returns Nothing. Invoices read the first Criteria value and need it to be a Long, and
    ''' the invoice record type then picks which option set is loaded.
    ''' </summary>
    Private Function GetPrintingOption(ByVal hstFilterCriteria As Hashtable) As Print_Preview.PrintingOptions
        Dim printingOpt As Print_Preview.PrintingOptions
        printingOpt = Nothing

        Try
            Select Case ReportItem
                Case enumICSFormsReportItem.Fin_DebtorManualInvoice, enumICSFormsReportItem.Fin_DebtorManualCreditNote, enumICSFormsReportItem.Fin_DebtorSalesOrderInvoice, enumICSFormsReportItem.Fin_DebtorSalesOrderCreditNote
                    If TypeOf (Criteria.Values(0)) Is Long Then
                        Select Case clsInvoice.GetInvoiceRecordType_ByInvoiceID(CLng(Criteria.Values(0)), _typConnection)
                            Case eInvoiceRecordType.Invoice
                                printingOpt = clsPrintingOption.GetDebtorInvoicePrintingOption(CLng(Criteria.Values(0)), _typConnection)
                            Case eInvoiceRecordType.ServiceInvoice
                                printingOpt = clsPrintingOption.GetDebtorServiceInvoicePrintingOption(CLng(Criteria.Values(0)), _typConnection)
                            Case eInvoiceRecordType.CreditNotes
                                printingOpt = clsPrintingOption.GetDebtorCreditNotesPrintingOption(CLng(Criteria.Values(0)), _typConnection)
                            Case eInvoiceRecordType.ServiceCreditNote
                                printingOpt = clsPrintingOption.GetDebtorServiceCreditNotesPrintingOption(CLng(Criteria.Values(0)), _typConnection)
                        End Select
                    End If
                Case enumICSFormsReportItem.Fin_DebtorStatement
                    ' Statements read ICS_DebtorID and ICS_GLPeriodID from the filter table. An
                    ' absent key becomes 0 through CLng of Nothing.
                    Dim lDebtorID As Long = CLng(hstFilterCriteria("ICS_DebtorID"))
                    Dim lGLPeriodID As Long = CLng(hstFilterCriteria("ICS_GLPeriodID"))
                    Dim typGLPeriod As New cls_FMS_GL_Calendar
                    Dim typDebtor As New cls_Debtor
                    typGLPeriod = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, _typConnection)
                    typDebtor = clsDebtor.GetDebtor(lDebtorID, _typConnection, True, False)
                    printingOpt = clsPrintingOption.GetDebtorStatementPrintingOption(lDebtorID, typDebtor.DebtorNo, typDebtor.DebtorName, typGLPeriod, _typConnection)
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return printingOpt
    End Function

    ''' <summary>
    ''' With no PrintingOptions, the email and export defaults are blanked, and cloud email installs
    ''' its own options and command handler. With options, a command handler is installed and the
    ''' email and export defaults are copied from them, so the preview's export and email commands
    ''' start from the document's own settings.
    ''' </summary>
    Private Sub UsePrintingOptions(ByVal typPrint As DevExpress.XtraReports.UI.ReportPrintTool, ByVal typForm As cls_DWZ_Form)

        Try
            ' This covers whether printing options is nothing
            Dim exportOpt As ExportOptions = typForm._XtraReport.ExportOptions

            If IsNothing(PrintingOptions) Then

                ' No printing options, so clear the export defaults
                With exportOpt
                    With .Email
                        .Body = ""
                        .RecipientAddress = ""
                        .Subject = ""
                    End With
                    With .PrintPreview
                        .DefaultDirectory = ""
                        .DefaultFileName = ""
                        .ShowOptionsBeforeExport = False
                        .SaveMode = 1
                        .ActionAfterExport = 2
                    End With
                End With
                ' If cloud email, set print options to force email content print settings
                If _bCloudEmail Then
                    clsPrintingOption.SetCloudEmailPrintingOptions(PrintingOptions, _typConnection)
                    typForm._XtraReport.PrintingSystem.AddCommandHandler(New clsPrintCommandHandler(True, _typConnection, PrintingOptions))
                End If

            Else

                typForm._XtraReport.PrintingSystem.AddCommandHandler(New clsPrintCommandHandler(PrintingOptions.Email.ShowSaveAsDialogBeforeMailing, _typConnection, PrintingOptions))
                ' Use the print option values for all export commands
                With exportOpt
                    With .Email
                        .Body = PrintingOptions.Email.Body
                        .RecipientAddress = PrintingOptions.Email.Receiver
                        .AdditionalRecipients.Clear()
                        .RecipientName = ""
                        .Subject = PrintingOptions.Email.Subject
                    End With
                    .PrintPreview.ShowOptionsBeforeExport = PrintingOptions.Email.ShowSaveAsDialogBeforeMailing

                    With .PrintPreview
                        .DefaultDirectory = PrintingOptions.ExportOptions.FilePath
                        .DefaultFileName = PrintingOptions.ExportOptions.Filename
                        If PrintingOptions.ExportOptions.ShowSaveAsDialogBeforeExport Then
                            .SaveMode = DevExpress.XtraPrinting.SaveMode.UsingSaveFileDialog
                        Else
                            .SaveMode = DevExpress.XtraPrinting.SaveMode.UsingDefaultPath
                        End If
                        .ActionAfterExport = DevExpress.XtraPrinting.ActionAfterExport.AskUser
                    End With
                End With

            End If
            exportOpt = Nothing

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the same three commands on both the print tool's printing system and the report's. It
    ''' then shows or hides the Export group's item at index 1 according to the PRINTING_MARGIN hide
    ''' value HIDE_EMAILAS_BUTTON. That index is positional, so whichever link sits second in the
    ''' group is affected.
    ''' </summary>
    Private Sub SetReportCommandVisibility(ByRef RepPrintTool As DevExpress.XtraReports.UI.ReportPrintTool, ByVal typForm As cls_DWZ_Form)
        Try
            ' Sets the forms printing repository from settings in the Class variable

            ' PT
            With RepPrintTool.PrintingSystem
                .SetCommandVisibility(DevExpress.XtraPrinting.PrintingSystemCommand.StopPageBuilding, CommandVisibility.None)
                .SetCommandVisibility(PrintingSystemCommand.DocumentMap, DevExpress.XtraPrinting.CommandVisibility.None)
                .SetCommandVisibility(PrintingSystemCommand.FindText, DevExpress.XtraPrinting.CommandVisibility.None)
            End With

            ' XtraReport
            With typForm._XtraReport.PrintingSystem
                .SetCommandVisibility(DevExpress.XtraPrinting.PrintingSystemCommand.StopPageBuilding, CommandVisibility.None)
                .SetCommandVisibility(PrintingSystemCommand.DocumentMap, DevExpress.XtraPrinting.CommandVisibility.None)
                .SetCommandVisibility(PrintingSystemCommand.FindText, DevExpress.XtraPrinting.CommandVisibility.None)
            End With

            Dim typDefault As New clsDefaultValueVar(_typConnection, "PRINTING_MARGIN")

            ' Remove the buttons we may not need based on INI support in future
            With CType(RepPrintTool.PreviewRibbonForm, DevExpress.XtraBars.Ribbon.RibbonForm).Ribbon.GetGroupByName("Export")
                .ItemLinks(1).Visible = typDefault.GetValue_HideValue("HIDE_EMAILAS_BUTTON") = False
            End With


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub SourceConfigureDataConnection(ByVal sender As Object, ByVal e As ConfigureDataConnectionEventArgs)
        ' Configures the running DACOnnector Data Source with current database settings at runtime

        Try
            With e
                _typCommon.GetConnectionParametersFromDBConnector(.ConnectionParameters)
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' A copy's own watermark text takes priority over the default. When both are blank nothing
    ''' changes here, so the layout keeps its own watermark and parameter prompting.
    ''' </summary>
    Private Sub SetWatermarkDefaults(ByVal typCopyDetail As CopyDetail)

        Try

            If _typForm._XtraReport Is Nothing Then Exit Sub

            If ((typCopyDetail IsNot Nothing AndAlso typCopyDetail.CopyWatermark <> "") Or DefaultWatermarkText <> "") Then

                If typCopyDetail IsNot Nothing AndAlso typCopyDetail.CopyWatermark <> "" Then
                    _typForm._XtraReport.Watermark.Text = typCopyDetail.CopyWatermark
                Else
                    _typForm._XtraReport.Watermark.Text = DefaultWatermarkText
                End If

                _typForm._XtraReport.Watermark.ForeColor = Color.Gray
                _typForm._XtraReport.Watermark.ShowBehind = True
                _typForm._XtraReport.Watermark.TextTransparency = 140
                _typForm._XtraReport.Watermark.Font = New Drawing.Font("Arial", 36, FontStyle.Bold)

                'Do not request parameters as this is to be decided by the original report
                _typForm._XtraReport.RequestParameters = False

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a new print tool for the layout, returns it through the ByRef argument and applies
    ''' the printing options. Only SaveToPDF stops before the preview windows are set up. Every
    ''' other destination, HTML included, also gets window titles, icons, close handlers, saved
    ''' window state and command visibility.
    ''' </summary>
    Private Sub SetPrintToolPreviewForm(ByRef typPrintTool As DevExpress.XtraReports.UI.ReportPrintTool, ByRef typForm As cls_DWZ_Form)
        Try

            typPrintTool = New DevExpress.XtraReports.UI.ReportPrintTool(CType(typForm._XtraReport, DevExpress.XtraReports.IReport))
            UsePrintingOptions(typPrintTool, typForm)

            'No need to set up the print preview form if we are going to save to PDF
            If ReportDestination.HasFlag(enumICSFormsOutputDestination.SaveToPDF) Then
                Exit Sub
            End If

            ' Sets the ReportPrintTool properties
            If Not typPrintTool.PreviewForm Is Nothing Then
                typPrintTool.PreviewForm.Text = "Preview using " & typForm.Name
                typPrintTool.PreviewRibbonForm.Text = "Preview using " & typForm.Name
                If PreviewFormIcon IsNot Nothing Then
                    typPrintTool.PreviewRibbonForm.Icon = PreviewFormIcon
                    typPrintTool.PreviewForm.Icon = PreviewFormIcon
                End If
                ' Removing each handler before adding it keeps at most one subscription per
                ' preview form.
                RemoveHandler typPrintTool.PreviewRibbonForm.FormClosed, AddressOf PreviewRibbonForm_FormClosed
                RemoveHandler typPrintTool.PreviewForm.FormClosed, AddressOf PreviewForm_FormClosed
                AddHandler typPrintTool.PreviewRibbonForm.FormClosed, AddressOf PreviewRibbonForm_FormClosed
                AddHandler typPrintTool.PreviewForm.FormClosed, AddressOf PreviewForm_FormClosed
                CType(typPrintTool.PreviewForm, DevExpress.XtraPrinting.Preview.PrintPreviewFormEx).SaveState = True
                CType(typPrintTool.PreviewRibbonForm, DevExpress.XtraPrinting.Preview.PrintPreviewRibbonFormEx).SaveState = True
                SetReportCommandVisibility(typPrintTool, typForm)

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the SQL of the source's query named "Print Info" with the print-info query for this
    ''' copy and the whole copy list. When that lookup yields Nothing, the method returns without
    ''' changing anything.
    ''' </summary>
    Private Sub ConfigurePrintInfoTable(ByRef sqlSource As SqlDataSource, ByVal typCopyDetail As CopyDetail)

        Try

            Dim CustomSqlQuery As DevExpress.DataAccess.Sql.CustomSqlQuery = DirectCast(sqlSource.Queries("Print Info"), DevExpress.DataAccess.Sql.CustomSqlQuery)
            If CustomSqlQuery Is Nothing Then Exit Sub

            With CustomSqlQuery
                .Sql = _typCommon.GetSQL_PrintInfo(typCopyDetail, CopyControl)
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Merges copies into one document, except for appended reports, whose parent merges them. Copy
    ''' 0 becomes ReportObject, and the pages of later copies are appended to it. The last copy of a
    ''' preview works the other way: all earlier pages are inserted in front of its own, so that its
    ''' report holds everything for display. With three preview copies A, B and C, A is stored, B's
    ''' pages are appended to A, and C gets A's and B's pages inserted before its own, giving A, B,
    ''' C.
    ''' </summary>
    Private Sub ConcatToPreviousReport(ByVal typCopyDetail As CopyDetail, Optional ByVal bIsForPreview As Boolean = False)
        Try
            If IsAppendedReport() Then Exit Sub

            Dim lIndexOfCopy As Integer = CopyControl.IndexOf(typCopyDetail)

            If lIndexOfCopy = 0 Then
                ReportObject = _typForm._XtraReport
            Else
                If bIsForPreview AndAlso lIndexOfCopy = CopyControl.Count - 1 Then
                    ' Combine Reports 
                    _typForm._XtraReport.PrintingSystem.ContinuousPageNumbering = True
                    ' Pages are inserted at positions 0, 1, 2 and so on, which keeps them in their
                    ' original order ahead of the last copy's own pages.
                    For lPage As Integer = 0 To ReportObject.PrintingSystem.Pages.Count - 1
                        _typForm._XtraReport.PrintingSystem.Pages.Insert(lPage, ReportObject.PrintingSystem.Pages(lPage))
                    Next
                    _typForm._XtraReport.PrintingSystem.ContinuousPageNumbering = True
                Else
                    ' Combine Reports 
                    ReportObject.PrintingSystem.ContinuousPageNumbering = True
                    ReportObject.Pages.AddRange(_typForm._XtraReport.PrintingSystem.Pages)
                    ReportObject.PrintingSystem.ContinuousPageNumbering = True
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Updates print flags or counters for the documents just printed, chosen by ReportItem. Each
    ''' branch reads a fixed key (ConsignmentID, InvoiceID, ManifestID, CustomerOrderID or
    ''' BulkPickSlipID) from the original Criteria, so documents sent to an override layout are
    ''' flagged as well. An absent key throws on GetType and is logged, and a value of an unlisted
    ''' type is ignored.
    ''' </summary>
    Private Sub PostProcess()
        Try
            Select Case ReportItem

                Case enumICSFormsReportItem.Consignment
                    ' PostPrint processing
                    Select Case Criteria("ConsignmentID").GetType
                        Case GetType(Long)
                            clsConsignment.UpdatePrintedFlag(DirectCast(Criteria("ConsignmentID"), Long), YesNoType.Yes, Me._typConnection)
                        Case GetType(List(Of Long))
                            clsConsignment.UpdatePrintedFlag(CType(Criteria("ConsignmentID"), List(Of Long)), YesNoType.Yes, Me._typConnection)
                    End Select

                Case enumICSFormsReportItem.WebConsignment, enumICSFormsReportItem.WebConsignmentCopy
                    With New clsDefaultValueVar(_typConnection, "WEB")
                        ' Web consignments are flagged only when the WEB default
                        ' SET_PRINTED_FLAG_FOR_WEB_PRINT equals Yes.
                        If .GetValue_DefaultValue("SET_PRINTED_FLAG_FOR_WEB_PRINT") = clsYesNoVar.Yes(_typConnection) Then
                            Select Case Criteria("ConsignmentID").GetType
                                Case GetType(Long)
                                    clsConsignment.UpdatePrintedFlag(DirectCast(Criteria("ConsignmentID"), Long), YesNoType.Yes, Me._typConnection)
                                Case GetType(List(Of Long))
                                    clsConsignment.UpdatePrintedFlag(CType(Criteria("ConsignmentID"), List(Of Long)), YesNoType.Yes, Me._typConnection)
                            End Select
                        End If
                    End With

                Case enumICSFormsReportItem.TMS_Invoice_Detailed, enumICSFormsReportItem.TMS_Invoice_Consolidated, enumICSFormsReportItem.TMS_CreditNote, _
                     enumICSFormsReportItem.Fin_DebtorManualInvoice, enumICSFormsReportItem.Fin_DebtorManualCreditNote, _
                     enumICSFormsReportItem.WMS_Invoice, enumICSFormsReportItem.WMS_CreditNote
                    Select Case Criteria("InvoiceID").GetType
                        Case GetType(Long)
                            clsInvoice.UpdatePrintedFlag(DirectCast(Criteria("InvoiceID"), Long), YesNoType.Yes, Me._typConnection)
                        Case GetType(Dictionary(Of Long, String))
                            clsInvoice.UpdatePrintedFlag(CType(Criteria("InvoiceID"), Dictionary(Of Long, String)), YesNoType.Yes, Me._typConnection)
                    End Select

                Case enumICSFormsReportItem.Consignment_Label, enumICSFormsReportItem.Consignment_Label_Returns
                    Select Case Criteria("ConsignmentID").GetType
                        Case GetType(Long)
                            clsConsignment.IncrementLabelPrintCounter(DirectCast(Criteria("ConsignmentID"), Long), _typConnection)
                        Case GetType(List(Of Long))
                            clsConsignment.IncrementLabelPrintCounter(CType(Criteria("ConsignmentID"), List(Of Long)), _typConnection)
                        Case GetType(Dictionary(Of Long, String))
                            clsConsignment.IncrementLabelPrintCounter(CType(Criteria("ConsignmentID"), Dictionary(Of Long, String)), _typConnection)
                    End Select

                Case enumICSFormsReportItem.Manifest_Line_Haul, enumICSFormsReportItem.Manifest_Local, _
                     enumICSFormsReportItem.Manifest_LoadPlan_LineHaul, enumICSFormsReportItem.Manifest_LoadPlan_Local
                    clsTMS_Manifest.UpdatePrintedFlag(CLng(Criteria("ManifestID")), YesNoType.Yes, Me._typConnection)

                Case enumICSFormsReportItem.Manifest_PickSlip
                    clsTMS_Manifest.UpdatePickListPrintCount(CLng(Criteria("ManifestID")), YesNoType.Yes, Me._typConnection)

                Case enumICSFormsReportItem.WMS_PickingSlip, enumICSFormsReportItem.WMS_DespatchDocket
                    ' The two flags tell UpdateFlags which of the two print markers to set for
                    ' these orders.
                    Dim bPickingSlip As Boolean = ReportItem = enumICSFormsReportItem.WMS_PickingSlip
                    Dim bDespatchSlip As Boolean = ReportItem = enumICSFormsReportItem.WMS_DespatchDocket

                    Select Case Criteria("CustomerOrderID").GetType()
                        Case GetType(Long)
                            clsCustomerOrder.UpdateFlags(DirectCast(Criteria("CustomerOrderID"), Long), bPickingSlip, bDespatchSlip, Me._typConnection)
                        Case GetType(List(Of Long))
                            clsCustomerOrder.UpdateFlags(CType(Criteria("CustomerOrderID"), List(Of Long)), bPickingSlip, bDespatchSlip, Me._typConnection)
                    End Select

                Case enumICSFormsReportItem.WMS_BulkPickSlip
                    clsCustomerOrder.PrintBulkPick_PostProcess(DirectCast(Criteria.Item("BulkPickSlipID"), Long), _typConnection)

                Case enumICSFormsReportItem.WMS_BulkPickDespatchDocket
                    clsCustomerOrder.PrintBulkDespatchDocket_PostProcess(DirectCast(Criteria.Item("BulkPickSlipID"), Long), _typConnection)

                Case enumICSFormsReportItem.PackageLabel
                    ' Package labels take their IDs from the first Criteria value rather than from
                    ' a named key.
                    clsPackagePrint.UpdateIsPrintedFlag(GetDocumentIDs(), _typConnection)

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the full SQL for a report from the layout's select, a filter from the non-parameter
    ''' criteria, the text replacements and the ICS_ parameter values, all wrapped in a
    ''' read-uncommitted transaction. lTopRows limits the rows, and PrintICSFormsReport passes 1 for
    ''' its data probe. The server version reported by the connector decides how the filter is
    ''' written.
    ''' </summary>
    Private Function BuildReportFilterQuery(ByVal typForm As cls_DWZ_Form, ByVal hstFilterCriteria As Hashtable, ByVal lstReplacements As List(Of cls_DWZ_Replacement), Optional ByVal lTopRows As Long = 0) As String
        ' Builds the modified query for the report using the referencing criteria of the report and parameters passed
        ' into the Print Preview class
        Dim sQuery As String = String.Empty
        Dim sWhereClause As String = ""

        Try

            If hstFilterCriteria.Count = 0 Then

                ' With no criteria, the layout's select runs unfiltered.
                sQuery = typForm.GenerateSelect(_typConnection, True, "", lTopRows, False)

            Else

                Select Case _typConnection.dbcConnector.SQLServerVersion

                    Case EnumSQLVersion.sql2005, EnumSQLVersion.sql2008, EnumSQLVersion.sql2012, EnumSQLVersion.sql2014
                        ' For SQL Server 2005 to 2014, the layout's select gets the first key's
                        ' name, followed by a WHERE built from every non-parameter entry.
                        sQuery = typForm.GenerateSelect(_typConnection, True, (Criteria.Keys(0).ToString), lTopRows, False)
                        sWhereClause = BuildFilterFromHashTable(hstFilterCriteria)
                        sQuery &= vbCrLf & sWhereClause

                    Case Else
                        ' Newer servers join the select to a VALUES list of the first filter's
                        ' values, which restricts the rows to those values and carries each one's
                        ' list position. Extra criteria entries add a WHERE; with a single entry
                        ' the join alone does the filtering.
                        sQuery = typForm.GenerateSelect(_typConnection, False, "", lTopRows, False)
                        sQuery &= BuildNaturalOrderFilter(hstFilterCriteria, "")
                        sWhereClause = ""
                        ' The count includes ICS_ parameter keys, so one filter plus one parameter
                        ' still adds a WHERE, and that WHERE repeats the first filter as a
                        ' condition.
                        If hstFilterCriteria.Count > 1 Then
                            sWhereClause = BuildFilterFromHashTable(hstFilterCriteria)
                            sQuery &= vbCrLf & sWhereClause
                        End If

                End Select

            End If

            sQuery = BuildReportQuery_ReplaceValues(sQuery, lstReplacements)

            sQuery = BuildReportQuery_ReplaceParameterValues(typForm, hstFilterCriteria, sQuery)
            ' The resulting text is the isolation-level line, BEGIN TRANSACTION, the query, then
            ' COMMIT TRANSACTION, so the report reads uncommitted data without waiting on row
            ' locks.
            sQuery = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED" & vbCrLf & "BEGIN TRANSACTION " & sQuery
            sQuery &= " COMMIT TRANSACTION "
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sQuery
    End Function

    ''' <summary>
    ''' Appends a second WHERE clause to a first as an AND group: "WHERE a = 1" and "WHERE b = 2"
    ''' give "WHERE a = 1 AND (b = 2)". If either clause is blank, the two are just joined with a
    ''' space. Every "WHERE " inside the second clause is rewritten, not only the leading one.
    ''' </summary>
    Private Function WhereClauseMerge(ByVal sWhereClause As String, ByVal swhereClause2 As String) As String
        ' Merges the Where Clause provided by the report criteria to the existing whereclause

        Try
            sWhereClause = sWhereClause.Trim
            swhereClause2 = swhereClause2.Trim

            If sWhereClause <> "" And swhereClause2 <> "" Then
                ' Modify the filter
                swhereClause2 = swhereClause2.Replace("WHERE ", "AND (")

                If swhereClause2.ToUpper.StartsWith("AND") = False Then
                    swhereClause2 = "AND (" & swhereClause2
                End If

                swhereClause2 = swhereClause2 & ")"
            End If

            sWhereClause = sWhereClause & " " & swhereClause2
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sWhereClause
    End Function

    Private Function BuildReportQuery_ReplaceParameterValues(ByVal typForm As cls_DWZ_Form, ByVal hstFilterCriteria As Hashtable, ByVal sQueryAndFilter As String) As String
        ' Builds the Report Report SQL including the report SQL

        Try

            If hstFilterCriteria.Count = 0 Then Return sQueryAndFilter

            Dim sParamName As String = ""
            Dim sParamValue As String = ""
            Dim sSearchSQL As String = ""
            Dim sSQLLine As String = ""
            Dim sNewSqlLine As String = ""
            Dim iIndex As Integer
            Dim iLineEnd As Integer

            For Each de As DictionaryEntry In hstFilterCriteria

                If de.Key.ToString.StartsWith(_DWZ_ICSParamNamePrefix) Then
                    sParamName = "@" & de.Key
                    sSearchSQL = "[" & de.Key & "]"
                    ' CStr turns a Nothing value into an empty string, which is then written as
                    ' ''.
                    sParamValue = CStr(de.Value)
                    Try
                        If typForm._XtraReport.Parameters(de.Key.ToString) IsNot Nothing Then
                            typForm._XtraReport.Parameters(de.Key.ToString).Value = de.Value
                            Dim strParamType As String = typForm._XtraReport.Parameters(de.Key.ToString).Type.Name.ToString
                        End If
                    Catch es As Exception
                        'exception thrown when parameter on report already set (eg by ReportFilterCriteria.SQL)
                    End Try

                    ' For example, it's becomes 'it''s'.
                    sParamValue = "'" & Replace(sParamValue, "'", "''") & "'"
                    ' Look for parameter being set
                    iIndex = 1

                    ' The search starts at index 1, so a match at the very start of the text is
                    ' not found, and every later occurrence is replaced in turn. Each SET line
                    ' must end with vbCrLf for its end to be located.
                    Do While iIndex > 0

                        ' Find line in question
                        iIndex = sQueryAndFilter.IndexOf("SET " & sParamName & " = ", iIndex)

                        If iIndex < 1 Then
                            Exit Do
                        End If

                        iLineEnd = sQueryAndFilter.IndexOf(vbCrLf, iIndex) - 1
                        sSQLLine = sQueryAndFilter.Substring(iIndex, iLineEnd - iIndex + 1)
                        ' The Replace below changes every identical copy of the old line at once,
                        ' not only the one just found.
                        sNewSqlLine = "SET " & sParamName & " = (" & sParamValue & ")"

                        'Do the replace
                        sQueryAndFilter = sQueryAndFilter.Replace(sSQLLine, sNewSqlLine)

                        iIndex += 1

                    Loop

                    ' Look for Parameter being set
                    iIndex = 1

                    Do While iIndex > 0

                        ' Find line in question
                        iIndex = sQueryAndFilter.IndexOf(" AS " & sSearchSQL, iIndex)

                        If iIndex < 1 Then Exit Do

                        If iIndex > 0 Then

                            ' Select to the end of the item
                            iIndex = sQueryAndFilter.IndexOf("]", iIndex)
                            iIndex += 1
                            ' The replaced item starts at the last comma before the closing
                            ' bracket. For ", NULL AS [ICS_Region]" with the value North, the text
                            ' becomes ", 'North' AS [ICS_Region]".
                            iLineEnd = sQueryAndFilter.Substring(0, iIndex).LastIndexOf(",")

                            sSQLLine = sQueryAndFilter.Substring(iLineEnd, iIndex - iLineEnd)
                            sNewSqlLine = ", " & sParamValue & " AS " & sSearchSQL

                            ' Do the replace
                            sQueryAndFilter = sQueryAndFilter.Replace(sSQLLine, sNewSqlLine)
                            iIndex += 1

                        End If

                    Loop

                End If

            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sQueryAndFilter
    End Function

    ''' <summary>
    ''' Applies each replacement in list order as plain, case-sensitive text across the whole query,
    ''' so a later entry also sees text produced by earlier ones. An empty list returns the query
    ''' unchanged.
    ''' </summary>
    Private Function BuildReportQuery_ReplaceValues(ByVal sReportQuery As String, ByVal lstReplacements As List(Of cls_DWZ_Replacement)) As String
        ' Returns the report query with any ICS_?_01 & ICS_?_02 fields replaced with their respective text values

        Try
            For Each typDWZReplacement As cls_DWZ_Replacement In lstReplacements
                sReportQuery = sReportQuery.Replace(typDWZReplacement.OldText, typDWZReplacement.NewText)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sReportQuery
    End Function

    ''' <summary>
    ''' Takes the first criteria entry that is not an ICS_ parameter, or the entry with key sKeyName
    ''' when one is given. It returns that entry's values as strings and reports the chosen key back
    ''' through sKeyName. A Dictionary(Of Long, String) contributes its string values, not its keys,
    ''' and an entry of any other type ends the search with an empty list.
    ''' </summary>
    Private Function GetListFromHashTable(ByVal hstFilterCriteria As Collections.Hashtable, Optional ByRef sKeyName As String = "") As List(Of String)
        ' Returns a list of objects from a Hashtable irrelevant of the type and returns the key name by reference
        ' Note this only allows a single value.
        Dim lstData As New List(Of String)

        Try

            ' Trimmed so that a name made only of spaces counts as no key.
            sKeyName = sKeyName.Trim

            For Each de As Collections.DictionaryEntry In hstFilterCriteria

                ' Escape for any naming conventions we want to apply
                If de.Key.ToString.StartsWith(_DWZ_ICSParamNamePrefix) Then Continue For

                If sKeyName <> "" And de.Key.ToString <> sKeyName Then Continue For

                sKeyName = de.Key.ToString

                ' Extract the data ...
                If TypeOf (de.Value) Is String Or TypeOf (de.Value) Is Long Or TypeOf (de.Value) Is Integer Then

                    lstData.Add(de.Value.ToString)
                    Exit For

                ElseIf TypeOf (de.Value) Is Dictionary(Of Long, String) Then

                    Dim hstData As Dictionary(Of Long, String) = CType(de.Value, Dictionary(Of Long, String))
                    lstData.AddRange(hstData.Select(Function(x) x.Value).ToList)
                    Exit For

                ElseIf TypeOf (de.Value) Is List(Of Long) Then

                    Dim lstValues As List(Of Long) = CType(de.Value, List(Of Long))
                    lstData.AddRange(lstValues.Select(Function(x) x.ToString).ToList)
                    Exit For

                ElseIf TypeOf (de.Value) Is List(Of String) Then

                    lstData.AddRange(CType(de.Value, List(Of String)))
                    Exit For

                End If

                ' Reached only for unsupported value types; either way the search stops at the
                ' first qualifying entry.
                Exit For
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return lstData
    End Function

    ''' <summary>
    ''' Builds " WHERE " followed by one condition per non-parameter entry, joined with AND. Numbers
    ''' become "key = value", strings pass through Str2SQL, and Dictionary(Of Long, String) keys or
    ''' lists become "key IN (...)". PrinterSettings values are skipped. For OrderID = List(Of Long)
    ''' {4, 9} the text is " WHERE OrderID IN (4,9) ", and an empty string comes back when nothing
    ''' qualifies.
    ''' </summary>
    Private Function BuildFilterFromHashTable(ByVal hstFilterCriteria As Collections.Hashtable) As String
        ' Returns a string "field = X, field IN (Groupminus)

        Dim sReturnValue As String = String.Empty

        Try
            Dim sb As New StringBuilder
            Dim sblist As New StringBuilder
            For Each de As Collections.DictionaryEntry In hstFilterCriteria
                ' Escape for any naming conventions we want to apply
                If de.Key.ToString.StartsWith(_DWZ_ICSParamNamePrefix) Then
                    Continue For
                ElseIf de.Value.GetType = GetType(Printing.PrinterSettings) Then
                    Continue For
                Else

                    If sb.Length > 0 Then sb.Append(" AND ")
                    sblist.Clear()

                    ' Extract the data ...
                    If TypeOf (de.Value) Is Long Or TypeOf (de.Value) Is Double Or TypeOf (de.Value) Is Decimal Or TypeOf (de.Value) Is Integer Then

                        ' Numbers are concatenated in their default string form, which for Double
                        ' and Decimal follows the current culture.
                        sb.AppendLine(de.Key & " = " & de.Value)

                    ElseIf TypeOf de.Value Is String Then

                        sb.AppendLine(de.Key & " = " & _typConnection.dbcConnector.Str2SQL(CStr(de.Value)))

                    ElseIf TypeOf (de.Value) Is Dictionary(Of Long, String) Then

                        Dim hstData As Dictionary(Of Long, String) = CType(de.Value, Dictionary(Of Long, String))
                        For Each kvpItem As KeyValuePair(Of Long, String) In hstData
                            If sblist.Length > 0 Then sblist.Append(",")
                            sblist.Append(kvpItem.Key.ToString)
                        Next kvpItem
                        sb.AppendLine(de.Key & " IN (" & sblist.ToString & ") ")

                    ElseIf TypeOf (de.Value) Is List(Of Long) Then

                        Dim lstValues As List(Of Long) = CType(de.Value, List(Of Long))
                        For Each iItem As Long In lstValues
                            If sblist.Length > 0 Then sblist.Append(",")
                            sblist.Append(iItem.ToString)
                        Next
                        sb.AppendLine(de.Key & " IN (" & sblist.ToString & ") ")

                    ElseIf TypeOf (de.Value) Is List(Of String) Then

                        For Each iItem As String In CType(de.Value, List(Of String))
                            If sblist.Length > 0 Then sblist.Append(",")
                            sblist.Append(_typConnection.dbcConnector.Str2SQL(iItem))
                        Next
                        sb.AppendLine(de.Key & " IN (" & sblist.ToString & ") ")

                    End If

                End If

            Next

            sReturnValue = sb.ToString
            If sReturnValue <> "" Then sReturnValue = " WHERE " & sReturnValue

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sReturnValue
    End Function

    ''' <summary>
    ''' Builds an INNER JOIN over a VALUES list of the first filter's values, each paired with its
    ''' position. For ConsignmentID = {42, 17} it produces rows (0,42) and (1,17), joined on
    ''' SQLQuerySequenceControl._XYZID_ = ConsignmentID. Only those IDs are returned, and
    ''' NaturalDisplayOrder carries each one's list position.
    ''' </summary>
    Private Function BuildNaturalOrderFilter(ByVal hstFilterCriteria As Collections.Hashtable, Optional ByVal sKeyFieldName As String = "") As String
        ' Builds an inner join of values so as to lock the query data into the same order as in the provided list

        Dim sb As New StringBuilder

        Try

            ' Get the data
            Dim lstItems As List(Of String) = GetListFromHashTable(hstFilterCriteria, sKeyFieldName)

            Dim iControl As Long = 0
            Dim sKeyToQuery As String = sKeyFieldName

            ' sKeyFieldName was passed ByRef to GetListFromHashTable and now holds the chosen key,
            ' so the join compares against that column; "ID" is used only when no entry was found.
            If sKeyToQuery = "" Then sKeyToQuery = "ID"

            sb.AppendLine("")
            sb.Append(String.Format("INNER JOIN (VALUES "))
            For Each item In lstItems
                If iControl > 0 Then
                    sb.Append(String.Format(","))
                End If
                ' Values are written as they stand, without quoting, so they must already be
                ' numbers or valid SQL literals.
                sb.AppendLine(String.Format("({0},{1})", iControl, item.ToString))
                iControl = iControl + 1
            Next
            sb.AppendLine(String.Format(") AS SQLQuerySequenceControl(NaturalDisplayOrder,_XYZID_) ON SQLQuerySequenceControl._XYZID_ = " & sKeyToQuery))
            sb.AppendLine("")

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sb.ToString
    End Function

    Private Sub ConfirmReportOutputDestination()
        Try
            ' Security function to disable sending from ICS Forms

            If _typConnection.chlHandler.SecurityObject Is Nothing Then Exit Sub
            If Not _typConnection.chlHandler.SecurityObject.IsSuperUser Then Exit Sub

            Select Case (ReportDestination And enumICSFormsOutputDestination.RealOutputs)

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' An appended report first publishes its rendered report through ReportObject so that its
    ''' parent can copy it. When this report chains to another, through a next form ID on the layout
    ''' or a next report item, a child instance prints that report with the AppendedReport flag. The
    ''' child's pages are then cloned and added after this report's pages. The child runs the full
    ''' Print, including its own validation, its own chained report and PostProcess, so chains of
    ''' any length work.
    ''' </summary>
    Private Function AppendNextReport(ByRef rptThisReport As XtraReport) As Boolean
        Dim bRetVal As Boolean = False
        Try
            If IsAppendedReport() Then
                Me.ReportObject = rptThisReport
            End If
            If _lNextReportItemID <= 0 And _typForm.NextFormID = 0 Then Exit Try
            Dim eReportItem As enumICSFormsReportItem
            ' A next form on the layout keeps the same item and uses that form. Otherwise the item
            ' comes from the parameter record named by _lNextReportItemID.
            If _typForm.NextFormID > 0 Then
                eReportItem = Me.ReportItem
            Else
                eReportItem = CType(clsParamVar.GetValue(_typConnection, "ICS_FORMS_REPORT_ITEM", ManageParameters.ReturnTypes.ID, _lNextReportItemID, ManageParameters.ReturnTypes.NumField1, False, False), enumICSFormsReportItem)
            End If
            ' Print the appended report
            Using Report As New clsICSForms(_typConnection, eReportItem, enumICSFormsOutputDestination.AppendedReport Or Me.ReportDestination, _typForm.NextFormID)
                ' The child shares this instance's format, Criteria table, printer settings and
                ' file name. Its MustHaveData comes from the chaining configuration.
                Report.ReportFormat = Me.ReportFormat
                Report.ReportDestination = enumICSFormsOutputDestination.AppendedReport Or Me.ReportDestination
                Report.MustHaveData = Me._bNextReportMustHaveData
                Report.PrinterSettings = Me.PrinterSettings
                Report.ReportFilename = Me.ReportFilename
                Report.Criteria = Me.Criteria

                If Report.Print() Then
                    Dim psSource As PrintingSystemBase = Report.ReportObject.PrintingSystem
                    ' Pages are copied through a saved and reloaded document because the child's
                    ' layout is disposed just below.
                    Dim psClone As PrintingSystemBase = ClonePrintingSystem(psSource)
                    rptThisReport.PrintingSystem.ContinuousPageNumbering = True
                    rptThisReport.Pages.AddRange(psClone.Pages)
                    rptThisReport.PrintingSystem.ContinuousPageNumbering = True
                    bRetVal = True
                End If
                Report._typForm.Dispose(_typConnection, True)
            End Using

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Saves the document to a memory stream, rewinds the stream and loads it into a new printing
    ''' system, giving a copy that does not depend on the source. On failure it logs the error and
    ''' returns Nothing.
    ''' </summary>
    Private Function ClonePrintingSystem(ByRef psIncoming As PrintingSystemBase) As PrintingSystemBase
        Dim psRetVal As PrintingSystemBase = Nothing
        Try
            Using mStream As New MemoryStream
                psIncoming.SaveDocument(mStream)
                mStream.Position = 0
                psRetVal = New PrintingSystemBase
                psRetVal.LoadDocument(mStream)
            End Using
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return psRetVal
    End Function

    ''' <summary>
    ''' True when the AppendedReport flag is set, which marks a child created by AppendNextReport.
    ''' </summary>
    Private Function IsAppendedReport() As Boolean
        Dim bRetVal As Boolean = False
        Try

            If ReportDestination.HasFlag(enumICSFormsOutputDestination.AppendedReport) Then
                bRetVal = True
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Runs the probe query at most once per Print. A result of 1 (no rows) or an error gives
    ''' False, and the error is logged and then cleared. When rows come back it returns True, reads
    ''' NumberOfCopiesForPrinter from the first row if that column exists, and sets
    ''' _bAlreadyInterrogatedData so that later copies return True at once.
    ''' </summary>
    Private Function InterrogateData(ByVal sQuery As String) As Boolean
        Dim bReturn As Boolean = False
        Try
            If _bAlreadyInterrogatedData Then
                bReturn = True
                Exit Try
            End If
            Dim dstData As DataSet = _typConnection.dbcConnector.GetDataSet(sQuery)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case -1 : _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical) : _typConnection.dbcConnector.ClearErrorException()
                Case 1 : Exit Try
                Case 0
                    bReturn = dstData.Tables(0).Rows.Count > 0
                    If bReturn = True And dstData.Tables(0).Columns.Contains("NumberOfCopiesForPrinter") Then
                        _lNumberOfCopiesForPrinter = CLng(dstData.Tables(0).Rows(0).Item("NumberOfCopiesForPrinter"))
                    End If
                    _bAlreadyInterrogatedData = bReturn
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Sends some or all of a copy's documents to an alternative layout configured for this report
    ''' item, then trims them from hstFilterCriteria so the normal print handles only the rest.
    ''' Nothing happens without an active override record, with a non-positive override type, or
    ''' with blank key fields. Documents qualify when a key-field value equals the override's
    ''' ReferenceID, either directly in Criteria or row by row in the report data. Returns the
    ''' override print's result, or False when nothing qualified.
    ''' </summary>
    Private Function ProcessConfiguredOverrides(ByVal typCopy As CopyDetail, ByRef hstFilterCriteria As Hashtable) As Boolean
        Dim bRetVal As Boolean = False
        Try
            Dim bMatchedOverride As Boolean = True
            Dim lstKeyValues As New List(Of String)
            Dim hstOverrides As New Hashtable
            ' First determine if there is even an override for the selected report type
            Dim lReportItemID As Long = CLng(clsParamVar.GetValue(_typConnection, "ICS_FORMS_REPORT_ITEM", ManageParameters.ReturnTypes.NumField1, ReportItem, ManageParameters.ReturnTypes.ID, False, False))
            Dim typDWZFormOverride As cls_DWZ_FormsOverride = clsDWZ_FormsOverride.GetDWZ_FormsOverride(" WHERE Active = 1 AND ReportItemID = " & lReportItemID, _typConnection)

            If typDWZFormOverride IsNot Nothing AndAlso typDWZFormOverride.ID <> 0 Then
                ' The override type comes from NumField1. TextField2 must be blank for key fields
                ' to be read; otherwise lstKeyValues stays empty, and the scan below can only
                ' refresh the copy count and the data flag.
                Dim iOverrideType As Long = CLng(Val(clsParamVar.GetValue(_typConnection, "DWZ_FORM_OVERRIDE", ManageParameters.ReturnTypes.ID, typDWZFormOverride.OverrideID, ManageParameters.ReturnTypes.NumField1, False, False)))
                ' Get the override type based on the ICS config for the override
                If clsParamVar.GetValue(_typConnection, "DWZ_FORM_OVERRIDE", ManageParameters.ReturnTypes.ID, typDWZFormOverride.OverrideID, ManageParameters.ReturnTypes.TextField2, False, False).Trim = "" Then
                    ' where no key value is provided pass the criteria directly to the system for processing
                    If iOverrideType > 0 Then
                        ' Key fields are a comma-separated list of column names, trimmed one by
                        ' one.
                        Dim sKeyFields As String = clsParamVar.GetValue(_typConnection, "DWZ_FORM_OVERRIDE", ManageParameters.ReturnTypes.ID, typDWZFormOverride.OverrideID, ManageParameters.ReturnTypes.TextField3, False, False)
                        If sKeyFields.Trim = "" Then Exit Try
                        ' Explode the Key values for use in building the controls
                        Dim aryKeyFields() As String = sKeyFields.Split(","c)
                        lstKeyValues = aryKeyFields.Select(Function(x) x.Trim).ToList
                        ' A key field that is itself a criteria entry is compared with ReferenceID
                        ' directly and turns off the row scan below; a match sends the whole copy to
                        ' the override form. That entry goes through CLng, so it must hold a single
                        ' number.
                        For Each sKeyValue As String In lstKeyValues
                            If Criteria.ContainsKey(sKeyValue) Then
                                Dim lValueLookingFor As Long = CLng(Criteria.Item(sKeyValue))
                                If typDWZFormOverride.ReferenceID = lValueLookingFor Then
                                    bRetVal = True ' Use a report override
                                    hstOverrides = hstFilterCriteria
                                End If
                                bMatchedOverride = False
                            End If
                        Next
                    Else
                        Exit Try
                    End If
                End If
            Else
                Exit Try
            End If
            ' Exit try if we have already flagged up that the criteria is met
            If bMatchedOverride = True Then
                ' Set the forn layout globally for all functions
                If _typForm Is Nothing OrElse _typReportFormat.DWZFormID <> _typForm.ID Then
                    ' The layout is reloaded only when none is loaded or when it differs from the
                    ' current format's layout.
                    _typForm = _dbDWZForm.GetDWZ_Form(_typReportFormat.DWZFormID)
                End If

                ' Get the raw data for processing
                Dim dstDataToInterrogate As DataSet = _typConnection.dbcConnector.GetDataSet(BuildReportFilterQuery(_typForm, Criteria, Replacements))
                ' The rows to scan come from the full query over the whole Criteria and
                ' Replacements, not from the per-copy table.
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstDataToInterrogate)
                    Case -1 : _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical) : _typConnection.dbcConnector.ClearErrorException()
                    Case 1 : Exit Try
                    Case 0
                        ' Now when we get to this point the data contains the qualifying criteria
                        Dim bHasData As Boolean = dstDataToInterrogate.Tables(0).Rows.Count > 0
                        If bHasData = True And dstDataToInterrogate.Tables(0).Columns.Contains("NumberOfCopiesForPrinter") Then
                            _lNumberOfCopiesForPrinter = CLng(dstDataToInterrogate.Tables(0).Rows(0).Item("NumberOfCopiesForPrinter"))
                        End If

                        ' ok now lets get a list of all our data
                        For Each sKeyValue As String In lstKeyValues
                            ' Only the first key field that is present as a column gets scanned.
                            ' For example, with Criteria ConsignmentID {1, 2, 3}, key field
                            ' ServiceID and ReferenceID 7, rows give 1→7, 2→5 and 3→7. The
                            ' override then prints ConsignmentID {1, 3}, and the normal print
                            ' keeps {2}.
                            If bHasData And dstDataToInterrogate.Tables(0).Columns.Contains(sKeyValue) Then
                                Dim lstKeysFound As New List(Of Long)
                                For Each dr As DataRow In dstDataToInterrogate.Tables(0).Rows
                                    Dim lReferenceID As Long = CLng(dr(sKeyValue))
                                    'check if this is the item that we want to send to override print
                                    If typDWZFormOverride.ReferenceID = lReferenceID Then
                                        ' The collected IDs are read from the column named by the
                                        ' first filter key, so that column must be in the report's
                                        ' result set.
                                        If Not lstKeysFound.Contains(CLng(dr.Item(hstFilterCriteria.Keys(0)))) Then
                                            lstKeysFound.Add(CLng(dr.Item(hstFilterCriteria.Keys(0))))
                                        End If
                                        bRetVal = True
                                    End If
                                Next
                                ' Only the first filter key is passed to the override print; other
                                ' criteria entries are not passed on.
                                hstOverrides.Add(hstFilterCriteria.Keys(0), lstKeysFound)
                                Exit For
                            End If
                        Next
                        ' Set the qualifying data into the DataLayer object
                        _bAlreadyInterrogatedData = bHasData
                End Select
            End If

            ' DWZFormID is swapped only for the override print and restored afterwards, so the
            ' normal print of this copy still uses the configured layout.
            If bRetVal Then
                'store the default ID for the current report
                Dim lDefaultDWZFormID As Long = _typReportFormat.DWZFormID
                'Override the DWZFormID
                _typReportFormat.DWZFormID = typDWZFormOverride.DWZFormID
                bRetVal = CBool(PrintICSFormsReport(hstOverrides, typCopy, Replacements))
                ' A direct match printed the whole table, so the table becomes Nothing and the
                ' normal print returns True without output; otherwise the printed IDs are removed.
                If hstOverrides Is hstFilterCriteria Then hstFilterCriteria = Nothing Else RemoveHastTableValues(hstFilterCriteria, hstOverrides)
                'restore the default ID for the current report
                _typReportFormat.DWZFormID = lDefaultDWZFormID
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' Removes from hstMaster the IDs listed in hstToRemove. List entries in hstMaster shrink in
    ''' place, walking backwards so that RemoveAt does not shift items not yet visited. A single
    ''' Long entry whose value is listed is removed together with its key. An emptied list keeps its
    ''' key, so hstMaster becomes Nothing only when every key has been removed.
    ''' </summary>
    Private Function RemoveHastTableValues(ByRef hstMaster As Hashtable, ByRef hstToRemove As Hashtable)
        Try
            Dim _lstToRemove As New List(Of Object)

            For Each item As DictionaryEntry In hstToRemove
                'Enumerate through the list of key vaules and remove these from the original criteria
                If TypeOf hstMaster.Item(item.Key) Is List(Of Long) Then

                    Dim lstlngMaster As List(Of Long) = CType(hstMaster.Item(item.Key), List(Of Long))
                    Dim lstlngToRemove As List(Of Long) = CType(item.Value, List(Of Long))

                    For i As Integer = lstlngMaster.Count - 1 To 0 Step -1
                        If lstlngToRemove.Contains(lstlngMaster(i)) Then
                            lstlngMaster.RemoveAt(i)
                        End If
                    Next

                ElseIf TypeOf hstMaster.Item(item.Key) Is List(Of Integer) Then

                    Dim lstintMaster As List(Of Integer) = CType(hstMaster.Item(item.Key), List(Of Integer))
                    Dim lstintToRemove As List(Of Integer) = CType(item.Value, List(Of Integer))

                    For i As Integer = lstintMaster.Count - 1 To 0 Step -1
                        If lstintToRemove.Contains(lstintMaster(i)) Then
                            lstintMaster.RemoveAt(i)
                        End If
                    Next

                ElseIf TypeOf hstMaster.Item(item.Key) Is Long Then

                    Dim lngMaster As Long = CLng(hstMaster.Item(item.Key))
                    Dim lstlngToRemove As List(Of Long) = CType(item.Value, List(Of Long))

                    If lstlngToRemove.Contains(lngMaster) Then
                        _lstToRemove.Add(item.Key)
                    End If

                End If
            Next

            'Remove any single Long values that need to be removed
            For Each item In _lstToRemove
                hstMaster.Remove(item)
            Next

            'If all of the records have been removed then return nothing signifying all records have been used
            If hstMaster.Count = 0 Then
                hstMaster = Nothing
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#Region "Previe events"

    ''' <summary>
    ''' Releases the rendered layout when the standard preview window closes, returning early when
    ''' no layout or report is left.
    ''' </summary>
    Private Sub PreviewForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            If DirectCast(sender, Preview.PrintPreviewFormEx) Is Nothing OrElse _typForm Is Nothing OrElse _typForm._XtraReport Is Nothing Then Exit Sub

            _typForm.Dispose(_typConnection, True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same for the ribbon preview window.
    ''' </summary>
    Private Sub PreviewRibbonForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            If DirectCast(sender, Preview.PrintPreviewRibbonFormEx) Is Nothing OrElse _typForm Is Nothing OrElse _typForm._XtraReport Is Nothing Then Exit Sub

            _typForm.Dispose(_typConnection, True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

#End Region

#Region "Subclasses"

    ''' <summary>
    ''' Per-copy settings. CopyWatermark replaces the default watermark in SetWatermarkDefaults, and
    ''' the whole object is passed with the copy to the print-info query builder.
    ''' </summary>
    Public Class CopyDetail
        Implements System.ICloneable
        Public CopyHeader As String = String.Empty
        Public CopyWatermark As String = String.Empty

        '// shallow copy
        Public Function Clone() As Object Implements ICloneable.Clone
            ' Both fields are strings, which are immutable, so this shallow clone acts as an
            ' independent copy, and the new object has its own identity for IndexOf.
            Return Me.MemberwiseClone()
        End Function

    End Class

    ''' <summary>
    ''' Groups the item, criteria and layout ID that describe one document in a batch.
    ''' </summary>
    Public Class BatchItem
        Public ReportItem As enumICSFormsReportItem
        Public Criteria As New Collections.Hashtable
        Public PrintFormID As Long
    End Class

    ''' <summary>
    ''' Holds batch-level values: the items plus one destination, PDF folder, printer and legacy
    ''' argument array.
    ''' </summary>
    Public Class BatchVariables
        Public BatchItems As New List(Of BatchItem)
        Public OutputDestination As enumICSFormsOutputDestination
        Public PDFOutputFolder As String = ""
        Public PrinterSettings As Printing.PrinterSettings
        Public LegacyArguments() As Object

        ''' <summary>
        ''' The connection is used only to report errors.
        ''' </summary>
        Public Sub SetLegacyArguments(ByVal typConnection As clsConnectionVars, ByVal ParamArray anyArgs() As Object)
            Try
                LegacyArguments = anyArgs
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            End Try
        End Sub
    End Class

#End Region

End Class
