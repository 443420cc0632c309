' Holds a synced form record that ties a stored report layout to one of several input data
' sources, and builds the SQL text for that source. Fields marked Sync:=False carry runtime state:
' the loaded builder or report object, the data source kind, the layout stream and report
' instance, and original values kept for change checks. The query-name, select, where and order-by
' methods each branch on _eDataSourceType, so it and the matching _DWZBuilder or _DWZReport object
' must be set before they are called. An Unknown kind matches no branch, so the method returns an
' empty string. Each method sends exceptions to the connection's error handler and returns
' whatever text it had built by then. Dispose releases the report's SQL data source and, on
' request, the report itself.
Imports PdfSharp
Imports CommonLibrary
Imports LANTAVIA_Security
Imports DBConnector
Imports icsSync
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraReports.UI
Imports LANTAVIAInterfaces
Imports System.IO

<Serializable()>
<cls_Sync.Table("DWZ_Form", IsSync:=True, SyncType:="lantaviaSync.clsSync")>
Public Class cls_DWZ_Form
  Inherits cls_Sync

  <cls_Sync.Field(Sync:=False)>
  Public ID As Long
  ''' <summary>
  ''' Fields with GUIDLookup name the table and dependant class used to map the stored ID during
  ''' sync.
  ''' </summary>
  <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Builder", GUIDLookup:=True, GUIDLookupTable:="DWZ_Builder")>
  Public DWZBuilderID As Long 'This is nullable
  <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Report", GUIDLookup:=True, GUIDLookupTable:="DWZ_Report")>
  Public DWZReportID As Long 'This is nullable
  <cls_Sync.Field(Sync:=True)>
  Public Name As String = ""
  <cls_Sync.Field(Sync:=True)>
  Public Description As String = ""
  <cls_Sync.Field(Sync:=True)>
  Public Code As String = ""
  <cls_Sync.Field(Sync:=True, DBFieldDataType:="VARBINARY(MAX)")>
  Public ReportLayout As String = "" 'This stores the Report Layout(.REPL) under Base64 characters, not actual bytes.
  <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.LANTAVIA_FORMS_TYPE")>
  Public TypeID As Long 'This is set to Report
  <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DWZ_INPUT_DATASOURCE_TYPE")>
  Public DataSourceTypeID As Long 'DWZBuilder, DWZReport, DevExpressQueryBuilder, SQLServer View
  <cls_Sync.Field(Sync:=True)>
  Public DataSourceName As String = "" 'The saved query name for other data source types (not for DWZ data sources)
  <cls_Sync.Field(Sync:=True)>
  Public IsModified As YesNoType = YesNoType.No 'When a field added/removed - Default to No if allowing DWZ Forms to utilize either DWZ Builder or DWZ Reports
  <cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
  Public CreatedByID As Long
  <cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
  Public UpdatedByID As Long
  <cls_Sync.Field(Sync:=True)>
  Public DateCreated As Date
  <cls_Sync.Field(Sync:=True)>
  Public DateUpdated As Date
  <cls_Sync.Field(Sync:=True)>
  Public Active As YesNoType = YesNoType.Yes
  <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.LANTAVIA_FORMS_REPORT_ITEM")>
  Public ReportItemID As Long 'Holds the report link to LANTAVIA Forms
  <cls_Sync.Field(Sync:=True)>
  Public DesignFilterString As String
  'Ticket #8367 - Retrieve the last configured DesignRows property and
  'apply on load not to have to retrieve the lot again.
  <cls_Sync.Field(Sync:=True)>
  Public DesignPreviewRows As Integer 'This should export the current configured DesignPreviewRows
  ''' <summary>
  ''' Points to another record in this same DWZ_Form table.
  ''' </summary>
  <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Form", GUIDLookup:=True, GUIDLookupTable:="DWZ_Form")>
  Public NextFormID As Long
  ''' <summary>
  ''' XmlIgnore plus Sync:=False keeps these runtime fields out of both XML serialization and sync.
  ''' </summary>
  <Xml.Serialization.XmlIgnore()>
  <cls_Sync.Field(Sync:=False)>
  Public _DWZReport As cls_DWZ_Report
  <Xml.Serialization.XmlIgnore()>
  <cls_Sync.Field(Sync:=False)>
  Public _DWZBuilder As cls_DWZ_Builder
  <Xml.Serialization.XmlIgnore()>
  <cls_Sync.Field(Sync:=False)>
  Public _mstrReportLayout As MemoryStream
  ''' <summary>
  ''' A new report is created with every instance, so Dispose finds it set unless a full dispose has
  ''' already cleared it.
  ''' </summary>
  <Xml.Serialization.XmlIgnore()>
  <cls_Sync.Field(Sync:=False)>
  Public _XtraReport As New XtraReport
  <Xml.Serialization.XmlIgnore()>
  <cls_Sync.Field(Sync:=False)>
  Public _TaskSchedule As cls_TaskSchedule 'This will save the user selected Task Schedule with the report
  <Xml.Serialization.XmlIgnore()>
  <cls_Sync.Field(Sync:=False)>
  Public _Orig_TaskSchedule As cls_TaskSchedule 'This will save the user selected Task Schedule with the report
  <Xml.Serialization.XmlIgnore()>
  <cls_Sync.Field(Sync:=False)>
  Public _Orig_TypeID As Long
  <Xml.Serialization.XmlIgnore()>
  <cls_Sync.Field(Sync:=False)>
  Public _Orig_ID As Long
  <Xml.Serialization.XmlIgnore()>
  <cls_Sync.Field(Sync:=False)>
  Public _AffirmedSaveAsNew As Boolean = False
  ''' <summary>
  ''' This field and _eReportItem have no XmlIgnore, so XML serialization includes them even though
  ''' sync skips them.
  ''' </summary>
  <cls_Sync.Field(Sync:=False)>
  Public _eDataSourceType As enumDWZInputDataSourceType = enumDWZInputDataSourceType.Unknown
  <cls_Sync.Field(Sync:=False)>
  Public _eReportItem As enumICSFormsReportItem = enumICSFormsReportItem.Unknown

  ''' <summary>
  ''' True when EqualClassValues finds a difference between _TaskSchedule and _Orig_TaskSchedule,
  ''' ignoring their _typConnection and ReferenceID properties; the settings list passed in starts
  ''' empty.
  ''' </summary>
  ReadOnly Property IsDirty_Schedule(typConnection As clsConnectionVars) As Boolean
    Get
      Dim blnReturnAnswer As Boolean
      Dim settings As New List(Of String)
      Dim strIgnoreProperties() As String = {"_typConnection", "ReferenceID"}

      If Not clsCommonFunctions.EqualClassValues(typConnection, _TaskSchedule, _Orig_TaskSchedule, settings, strIgnoreProperties) Then
        blnReturnAnswer = True
      Else
        blnReturnAnswer = False
      End If
      Return blnReturnAnswer
    End Get
  End Property

  ''' <summary>
  ''' DWZ sources take their name from the loaded object, and the other kinds use DataSourceName. If
  ''' the matching object is Nothing, the NullReferenceException is handled here and an empty string
  ''' comes back.
  ''' </summary>
  Public Function GenerateQueryName(typConnection As clsConnectionVars) As String
    Dim strReturnAnswer As String = String.Empty
    Try
      Select Case _eDataSourceType
        Case enumDWZInputDataSourceType.DWZBuilder
          strReturnAnswer = _DWZBuilder.Name
        Case enumDWZInputDataSourceType.DWZReport
          strReturnAnswer = _DWZReport.Name
        Case enumDWZInputDataSourceType.SQLView, enumDWZInputDataSourceType.DevExpressQueryBuilder
          strReturnAnswer = DataSourceName
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strReturnAnswer
  End Function
  ''' <summary>
  ''' bIncludeOrderBy is used only by the builder branch, and sIDColumnName only by the view and
  ''' query-builder branch. Example for that branch: DataSourceName "Sales", lTopRows 10, natural
  ''' order on, no ID column gives " SELECT ", " TOP 10 * ", " ,  ID  AS NaturalDisplayOrder" and "
  ''' FROM [_ivSales] " on successive lines.
  ''' </summary>
  Public Function GenerateSelect(typConnection As clsConnectionVars,
                                 bIncludeNaturalDisplayOrder As Boolean,
                                 Optional sIDColumnName As String = "",
                                 Optional lTopRows As Long = 0,
                                 Optional bIncludeOrderBy As Boolean = False) As String
    Dim strReturnAnswer As String = String.Empty
    Try
      Select Case _eDataSourceType
        Case enumDWZInputDataSourceType.DWZBuilder
          ' CInt narrows lTopRows. A value above Integer.MaxValue raises OverflowException, which
          ' the handler catches, and the method returns an empty string.
          strReturnAnswer = _DWZBuilder.SQLString(False, bIncludeOrderBy, CInt(lTopRows), bIncludeNaturalDisplayOrder, False)
        Case enumDWZInputDataSourceType.DWZReport
          strReturnAnswer = _DWZReport.GenerateSelect(bIncludeNaturalDisplayOrder, lTopRows, False)
        Case enumDWZInputDataSourceType.SQLView, enumDWZInputDataSourceType.DevExpressQueryBuilder
          strReturnAnswer = " SELECT " & vbCrLf
          ' Zero or a negative value adds no TOP clause, so every row is returned.
          If lTopRows > 0 Then strReturnAnswer &= " TOP " & lTopRows.ToString
          strReturnAnswer &= " * " & vbCrLf
          If bIncludeNaturalDisplayOrder Then
            strReturnAnswer &= " , "
            If sIDColumnName <> "" _
            Then strReturnAnswer &= " " & sIDColumnName & " " _
            Else strReturnAnswer &= " ID "
            strReturnAnswer &= " AS NaturalDisplayOrder" & vbCrLf
          End If
          ' Doubling each "]" keeps the name inside the bracketed identifier, so "a]b" becomes
          ' [_iva]]b].
          strReturnAnswer &= " FROM [_iv" & Replace(DataSourceName, "]", "]]") & "] " & vbCrLf
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strReturnAnswer
  End Function
  Public Function GenerateWhere(typConnection As clsConnectionVars) As String
    Dim strReturnAnswer As String = String.Empty
    Try
      Select Case _eDataSourceType
        Case enumDWZInputDataSourceType.DWZBuilder
          strReturnAnswer = _DWZBuilder.GenerateSQLWhere
        Case enumDWZInputDataSourceType.DWZReport
          strReturnAnswer = _DWZReport.GenerateWhere
        ' Views and query-builder sources add no filter here.
        Case enumDWZInputDataSourceType.SQLView, enumDWZInputDataSourceType.DevExpressQueryBuilder
          strReturnAnswer = ""
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strReturnAnswer
  End Function
  Public Function GenerateOrderBy(typConnection As clsConnectionVars) As String
    Dim strReturnAnswer As String = String.Empty
    Try
      Select Case _eDataSourceType
        Case enumDWZInputDataSourceType.DWZBuilder
          strReturnAnswer = _DWZBuilder.GenerateSQLSortBy
        Case enumDWZInputDataSourceType.DWZReport
          ' The report branch reads the builder held inside the report, so _DWZReport._DWZBuilder
          ' must be loaded too, not just _DWZReport.
          strReturnAnswer = _DWZReport._DWZBuilder.GenerateSQLSortBy
        Case enumDWZInputDataSourceType.SQLView, enumDWZInputDataSourceType.DevExpressQueryBuilder
          strReturnAnswer = ""
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strReturnAnswer
  End Function
  ''' <summary>
  ''' Closes and disposes the report's SqlDataSource on every call. The report itself is disposed
  ''' only when bFullDispose is True.
  ''' </summary>
  Public Overloads Sub Dispose(typConnection As clsConnectionVars, bFullDispose As Boolean)
    Try
      If _XtraReport IsNot Nothing Then
        With _XtraReport
          ' TypeOf is False for Nothing, so a report with no data source or a different kind skips
          ' this block.
          If TypeOf .DataSource Is SqlDataSource Then
            Dim dsdDataSource = CType(.DataSource, SqlDataSource)
            If dsdDataSource IsNot Nothing Then
              dsdDataSource.Connection.Close()
              dsdDataSource.Dispose()
              dsdDataSource = Nothing
            End If
          End If
          ' A partial dispose leaves _XtraReport set. A full dispose disposes it and sets it to
          ' Nothing, so later calls skip the whole block.
          If bFullDispose Then
            .Dispose()
            _XtraReport = Nothing
          End If
        End With
      End If
      ' The stream is disposed, but the field keeps its reference.
      If _mstrReportLayout IsNot Nothing Then _mstrReportLayout.Dispose()
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub
End Class
