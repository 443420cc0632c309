' Reads, writes and scripts two kinds of configuration rows: grid column definitions in the
' GridInfo table and named queries in the SQL_Statements table. Populate functions copy DataSet
' rows into cls_GridInfo or cls_SQLStatements objects. The GetSQL_ functions build SELECT, INSERT,
' UPDATE and DELETE text by concatenation, with strings passed through Str2SQL, and the Insert,
' Update, Delete and Save functions hand that text to ExecTransaction. Every member takes a
' clsConnectionVars that supplies the database connector, the Err_Handler used for reporting and
' the current and default language IDs. Errors are reported rather than thrown, and release
' scripting writes delete-then-insert statements for one grid to a text file.
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports DBConnector.DBConnector

''' <summary>
''' All members are Shared and the class keeps no fields, so each call depends only on its arguments
''' and on the connector and handler carried in typConnection.
''' </summary>
Public Class clsGridInfo

  ''' <summary>
  ''' Copies row lRow (default 0) of the first table into a new cls_GridInfo. DatasetIsEmpty gives a
  ''' three-way answer. Error reports the connector's stored exception, and any other non-False
  ''' answer skips the mapping. In both cases a blank cls_GridInfo is returned, never Nothing, so
  ''' the return value alone does not show whether a row was found.
  ''' </summary>
  Public Shared Function Populate_GridInfo(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_GridInfo

    Dim typGridInfo As New cls_GridInfo

    Try
      ' Case False (the dataset has rows) is empty on purpose and falls through to the mapping.
      ' Exit Try jumps past the mapping straight to the Return.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                               typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Exit Try
        Case TrueFalseErrorType.False
        Case Else
          Exit Try
      End Select

      ' An lRow beyond the row count throws before any field is set. Fields read with ToString
      ' turn DBNull into an empty string. The other fields depend on the column value converting
      ' to the property type, and a failed conversion stops the mapping at that field, leaving
      ' later fields at their defaults.
      With dtsDataset.Tables(0).Rows(lRow)
        typGridInfo.ID = .Item("ID")
        typGridInfo.Name = .Item("Name").ToString
        ' DBFieldName is trimmed, unlike the other text fields, so padding stored in that column
        ' never reaches the object.
        typGridInfo.DBFieldName = .Item("DBFieldName").ToString.Trim()
        typGridInfo.HeaderText = .Item("HeaderText").ToString
        typGridInfo.FieldType = .Item("FieldType")
        typGridInfo.Format = .Item("Format").ToString
        typGridInfo.Position = .Item("Position")
        typGridInfo.ColWidth = .Item("ColWidth")
        typGridInfo.WebColWidth = .Item("WebColWidth").ToString
        typGridInfo.FixedWidth = .Item("FixedWidth")
        typGridInfo.Alignment = .Item("Alignment")
        typGridInfo.Search_Type = .Item("Search_Type")
        typGridInfo.Search_IsDefault = .Item("Search_IsDefault")
        typGridInfo.Search_Category = .Item("Search_Category")
        typGridInfo.IsWideColumn = .Item("IsWideColumn")
        typGridInfo.IsReferenceField = .Item("IsReferenceField")
        typGridInfo.ParameterName = .Item("ParameterName").ToString
        typGridInfo.MenuName = .Item("MenuName").ToString
        typGridInfo.IsDisplayingCode = .Item("IsDisplayingCode")
        typGridInfo.SummaryType = .Item("SummaryType")
        typGridInfo.URLFormat = .Item("URLFormat").ToString
        typGridInfo.URLDataField = .Item("URLDataField").ToString
        typGridInfo.ReadonlyFlag = .Item("ReadonlyFlag")
        typGridInfo.Target = .Item("Target").ToString
        typGridInfo.WebImageHeight = .Item("WebImageHeight").ToString
        typGridInfo.EditorType = .Item("EditorType")
        typGridInfo.ColumnHeaderImageID = .Item("ColumnHeaderImageID")
        typGridInfo.IsAlwaysExport = .Item("IsAlwaysExport")
        typGridInfo.WebTooltip = .Item("WebTooltip").ToString
      End With

    Catch ex As Exception
      ' The object is still returned after an exception, holding whatever fields were assigned
      ' before the failure.
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typGridInfo

  End Function

  ''' <summary>
  ''' Builds an INSERT covering every GridInfo column except ID, which the statement never supplies.
  ''' The column list and the VALUES list are matched by position, so adding or moving a column
  ''' means editing both lists in the same order. Each fragment ends with vbNewLine, which only
  ''' affects how the text reads when logged.
  ''' </summary>
  Public Shared Function GetSQL_Insert_GridInfo(typGridInfo As cls_GridInfo,
                                               typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typGridInfo

        sSQL = " INSERT INTO [GridInfo] " & vbNewLine
        sSQL = sSQL & " ( " & vbNewLine
        sSQL = sSQL & "  [Name] " & vbNewLine
        sSQL = sSQL & ", [DBFieldName] " & vbNewLine
        sSQL = sSQL & ", [HeaderText] " & vbNewLine
        sSQL = sSQL & ", [FieldType] " & vbNewLine
        sSQL = sSQL & ", [Format] " & vbNewLine
        sSQL = sSQL & ", [Position] " & vbNewLine
        sSQL = sSQL & ", [ColWidth] " & vbNewLine
        sSQL = sSQL & ", [WebColWidth] " & vbNewLine
        sSQL = sSQL & ", [FixedWidth] " & vbNewLine
        sSQL = sSQL & ", [Alignment] " & vbNewLine
        sSQL = sSQL & ", [Search_Type] " & vbNewLine
        sSQL = sSQL & ", [Search_IsDefault] " & vbNewLine
        sSQL = sSQL & ", [Search_Category] " & vbNewLine
        sSQL = sSQL & ", [IsWideColumn] " & vbNewLine
        sSQL = sSQL & ", [IsReferenceField] " & vbNewLine
        sSQL = sSQL & ", [ParameterName] " & vbNewLine
        sSQL = sSQL & ", [MenuName] " & vbNewLine
        sSQL = sSQL & ", [IsDisplayingCode] " & vbNewLine
        sSQL = sSQL & ", [SummaryType] " & vbNewLine
        sSQL = sSQL & ", [URLFormat] " & vbNewLine
        sSQL = sSQL & ", [URLDataField] " & vbNewLine
        sSQL = sSQL & ", [ReadonlyFlag] " & vbNewLine
        sSQL = sSQL & ", [Target] " & vbNewLine
        sSQL = sSQL & ", [WebImageHeight] " & vbNewLine
        sSQL = sSQL & ", [EditorType] " & vbNewLine
        sSQL = sSQL & ", [ColumnHeaderImageID]" & vbNewLine
        sSQL = sSQL & ", [IsAlwaysExport] " & vbNewLine
        sSQL = sSQL & ", [WebTooltip] " & vbNewLine
        sSQL = sSQL & " ) " & vbNewLine
        sSQL = sSQL & " VALUES " & vbNewLine
        sSQL = sSQL & " ( " & vbNewLine
        ' Text members go through Str2SQL, while numeric and flag members such as FieldType are
        ' concatenated bare with the & operator, so their SQL text is whatever VB's string
        ' conversion produces.
        sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Name) & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DBFieldName) & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.HeaderText) & vbNewLine
        sSQL = sSQL & ", " & .FieldType & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Format) & vbNewLine
        sSQL = sSQL & ", " & .Position & vbNewLine
        sSQL = sSQL & ", " & .ColWidth & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.WebColWidth) & vbNewLine
        sSQL = sSQL & ", " & .FixedWidth & vbNewLine
        sSQL = sSQL & ", " & .Alignment & vbNewLine
        sSQL = sSQL & ", " & .Search_Type & vbNewLine
        sSQL = sSQL & ", " & .Search_IsDefault & vbNewLine
        sSQL = sSQL & ", " & .Search_Category & vbNewLine
        sSQL = sSQL & ", " & .IsWideColumn & vbNewLine
        sSQL = sSQL & ", " & .IsReferenceField & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ParameterName) & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.MenuName) & vbNewLine
        sSQL = sSQL & ", " & .IsDisplayingCode & vbNewLine
        sSQL = sSQL & ", " & .SummaryType & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.URLFormat) & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.URLDataField) & vbNewLine
        sSQL = sSQL & ", " & .ReadonlyFlag & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Target) & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.WebImageHeight) & vbNewLine
        sSQL = sSQL & ", " & .EditorType & vbNewLine
        sSQL = sSQL & ", " & .ColumnHeaderImageID & vbNewLine
        sSQL = sSQL & ", " & .IsAlwaysExport & vbNewLine
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.WebTooltip) & vbNewLine
        sSQL = sSQL & " ) " & vbNewLine

      End With
    Catch ex As Exception
      ' On any exception the partial INSERT is discarded and the method returns an EXEC
      ' LogCriticalError call naming this method. A caller that executes the result without
      ' checking it therefore runs the logging procedure instead.
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Full-row UPDATE keyed by ID. It writes every column, including HeaderText, Format, ColWidth,
  ''' ParameterName, MenuName, SummaryType and WebTooltip. UpdateGridInfo uses it only when the
  ''' current language equals the default language.
  ''' </summary>
  Public Shared Function GetSQL_Update_GridInfo(typGridInfo As cls_GridInfo,
                                               typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typGridInfo
        sSQL = " UPDATE [GridInfo] " & vbNewLine
        sSQL = sSQL & " SET " & vbNewLine
        sSQL = sSQL & "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & vbNewLine
        sSQL = sSQL & ", [DBFieldName] = " & typConnection.dbcConnector.Str2SQL(.DBFieldName) & vbNewLine
        sSQL = sSQL & ", [HeaderText] = " & typConnection.dbcConnector.Str2SQL(.HeaderText) & vbNewLine
        sSQL = sSQL & ", [FieldType] = " & .FieldType & vbNewLine
        sSQL = sSQL & ", [Format] = " & typConnection.dbcConnector.Str2SQL(.Format) & vbNewLine
        sSQL = sSQL & ", [Position] = " & .Position & vbNewLine
        sSQL = sSQL & ", [ColWidth] = " & .ColWidth & vbNewLine
        sSQL = sSQL & ", [WebColWidth] = " & typConnection.dbcConnector.Str2SQL(.WebColWidth) & vbNewLine
        sSQL = sSQL & ", [FixedWidth] = " & .FixedWidth & vbNewLine
        sSQL = sSQL & ", [Alignment] = " & .Alignment & vbNewLine
        sSQL = sSQL & ", [Search_Type] = " & .Search_Type & vbNewLine
        sSQL = sSQL & ", [Search_IsDefault] = " & .Search_IsDefault & vbNewLine
        sSQL = sSQL & ", [Search_Category] = " & .Search_Category & vbNewLine
        sSQL = sSQL & ", [IsWideColumn] = " & .IsWideColumn & vbNewLine
        sSQL = sSQL & ", [IsReferenceField] = " & .IsReferenceField & vbNewLine
        sSQL = sSQL & ", [ParameterName] = " & typConnection.dbcConnector.Str2SQL(.ParameterName) & vbNewLine
        sSQL = sSQL & ", [MenuName] = " & typConnection.dbcConnector.Str2SQL(.MenuName) & vbNewLine
        sSQL = sSQL & ", [IsDisplayingCode] = " & .IsDisplayingCode & vbNewLine
        sSQL = sSQL & ", [SummaryType] = " & .SummaryType & vbNewLine
        sSQL = sSQL & ", [URLFormat] = " & typConnection.dbcConnector.Str2SQL(.URLFormat) & vbNewLine
        sSQL = sSQL & ", [URLDataField] = " & typConnection.dbcConnector.Str2SQL(.URLDataField) & vbNewLine
        sSQL = sSQL & ", [ReadonlyFlag] = " & .ReadonlyFlag & vbNewLine
        sSQL = sSQL & ", [Target] = " & typConnection.dbcConnector.Str2SQL(.Target) & vbNewLine
        sSQL = sSQL & ", [WebImageHeight] = " & typConnection.dbcConnector.Str2SQL(.WebImageHeight) & vbNewLine
        sSQL = sSQL & ", [EditorType] = " & .EditorType & vbNewLine
        sSQL = sSQL & ", [ColumnHeaderImageID] = " & .ColumnHeaderImageID & vbNewLine
        sSQL = sSQL & ", [IsAlwaysExport] = " & .IsAlwaysExport & vbNewLine
        sSQL = sSQL & ", [WebTooltip] = " & typConnection.dbcConnector.Str2SQL(.WebTooltip) & vbNewLine
        sSQL = sSQL & " WHERE " & vbNewLine
        ' The key is split over three fragments, so an ID of 42 ends the text as " WHERE ", " [ID]
        ' ", " = " and "42" on separate lines, which SQL reads as WHERE [ID] = 42.
        sSQL = sSQL & " [ID] " & vbNewLine
        sSQL = sSQL & " = " & vbNewLine
        sSQL = sSQL & .ID & vbNewLine
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' UpdateGridInfo uses this UPDATE when the current language differs from the default. It leaves
  ''' HeaderText, Format, ColWidth, ParameterName, MenuName, SummaryType and WebTooltip untouched on
  ''' GridInfo. HeaderText and ColWidth are among the values GetSQL_GridInfo reads through the
  ''' GridInfo_ML join, and UpdateGridInfo follows this statement with a clsGridInfo_ML call.
  ''' </summary>
  Public Shared Function GetSQL_Update_GridInfo_NonML(typGridInfo As cls_GridInfo,
                                                      typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""

    Try
      With typGridInfo
        ' VB's = treats Nothing as equal to "", so a Name of Nothing is rejected too. A rejected
        ' object yields an empty string, not the LogCriticalError text used for exceptions.
        If .Name = "" Then
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        If .DBFieldName = "" Then
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[DBFieldName] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        sSQL = " UPDATE [GridInfo] " & vbNewLine
        sSQL += " SET " & vbNewLine
        sSQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & vbNewLine
        sSQL += ", [DBFieldName] = " & typConnection.dbcConnector.Str2SQL(.DBFieldName) & vbNewLine
        sSQL += ", [FieldType] = " & .FieldType & vbNewLine
        sSQL += ", [Position] = " & .Position & vbNewLine
        sSQL += ", [WebColWidth] = " & typConnection.dbcConnector.Str2SQL(.WebColWidth) & vbNewLine
        sSQL += ", [FixedWidth] = " & .FixedWidth & vbNewLine
        sSQL += ", [Alignment] = " & .Alignment & vbNewLine
        sSQL += ", [Search_Type] = " & .Search_Type & vbNewLine
        sSQL += ", [Search_IsDefault] = " & .Search_IsDefault & vbNewLine
        sSQL += ", [Search_Category] = " & .Search_Category & vbNewLine
        sSQL += ", [IsWideColumn] = " & .IsWideColumn & vbNewLine
        sSQL += ", [IsReferenceField] = " & .IsReferenceField & vbNewLine
        sSQL += ", [IsDisplayingCode] = " & .IsDisplayingCode & vbNewLine
        sSQL += ", [URLFormat] = " & typConnection.dbcConnector.Str2SQL(.URLFormat) & vbNewLine
        sSQL += ", [URLDataField] = " & typConnection.dbcConnector.Str2SQL(.URLDataField) & vbNewLine
        sSQL += ", [ReadonlyFlag] = " & .ReadonlyFlag & vbNewLine
        sSQL += ", [Target] = " & typConnection.dbcConnector.Str2SQL(.Target) & vbNewLine
        sSQL += ", [WebImageHeight] = " & typConnection.dbcConnector.Str2SQL(.WebImageHeight) & vbNewLine
        sSQL += ", [EditorType] = " & .EditorType & vbNewLine
        sSQL += ", [ColumnHeaderImageID] = " & .ColumnHeaderImageID & vbNewLine
        sSQL += ", [IsAlwaysExport] = " & .IsAlwaysExport & vbNewLine
        sSQL += " WHERE [ID] = " & .ID & vbNewLine
      End With

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function

  ''' <summary>
  ''' Removes a single GridInfo row by its ID.
  ''' </summary>
  Public Shared Function GetSQL_Delete_GridInfo(typGridInfo As cls_GridInfo,
                                               typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [GridInfo] "
      sSQL = sSQL & " WHERE "
      sSQL = sSQL & " [ID] = " & typGridInfo.ID

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Removes every GridInfo row whose Name equals sGridName, that is, all column definitions of one
  ''' grid at once.
  ''' </summary>
  Public Shared Function GetSQL_Delete_GridInfoAll(sGridName As String,
                                                 typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [GridInfo] "
      sSQL = sSQL & " WHERE "
      sSQL = sSQL & " [Name] = " & typConnection.dbcConnector.Str2SQL(sGridName)

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function


  ''' <summary>
  ''' Builds the read query for grid columns, with code descriptions and the header image name
  ''' resolved for the current language. sCondition is appended verbatim after the derived table, so
  ''' it must be empty or a complete clause that includes its own WHERE keyword, as in
  ''' GetGridInfoLines. Rows come back ordered by Position.
  ''' </summary>
  Public Shared Function GetSQL_GridInfo(typConnection As clsConnectionVars,
                                         Optional sCondition As String = "") As String

    Dim sSQL As String = ""

    Try
      ' The whole join is wrapped as a derived table aliased GridInfo. This lets sCondition and
      ' ORDER BY refer to the computed columns, such as FieldTypeCode, by their plain names.
      sSQL = "SELECT * FROM ( " & vbNewLine
      sSQL = sSQL & " SELECT " & vbNewLine
      sSQL = sSQL & "  [GridInfo].[ID] " & vbNewLine
      sSQL = sSQL & ", [GridInfo].[Name] " & vbNewLine
      sSQL = sSQL & ", [DBFieldName] " & vbNewLine
      ' Each GetSQL_MLField call passes a base alias and a matching _ML alias, such as FieldParam
      ' and FieldParam_ML. Those strings must match the JOIN aliases declared below, or the
      ' generated query refers to unknown tables.
      sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "HeaderText", "GridInfo", "GridInfo_ML", "HeaderText") & vbNewLine
      sSQL = sSQL & ", [FieldType] " & vbNewLine
      sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FieldParam", "FieldParam_ML", "FieldTypeCode") & vbNewLine
      sSQL = sSQL & ", [Format] " & vbNewLine
      sSQL = sSQL & ", [Position] " & vbNewLine
      sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ColWidth", "GridInfo", "GridInfo_ML", "ColWidth") & vbNewLine
      sSQL = sSQL & ", [WebColWidth] " & vbNewLine
      sSQL = sSQL & ", [FixedWidth] " & vbNewLine
      sSQL = sSQL & ", [Alignment] " & vbNewLine
      sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "AlignParam", "AlignParam_ML", "AlignmentCode") & vbNewLine
      sSQL = sSQL & ", [Search_Type] " & vbNewLine
      sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "SearchTypeParam", "SearchTypeParam_ML", "Search_TypeCode") & vbNewLine
      sSQL = sSQL & ", [Search_IsDefault] " & vbNewLine
      sSQL = sSQL & ", [Search_Category] " & vbNewLine
      sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "SearchCatParam", "SearchCatParam_ML", "Search_CategoryCode") & vbNewLine
      sSQL = sSQL & ", [IsWideColumn] " & vbNewLine
      sSQL = sSQL & ", [IsReferenceField] " & vbNewLine
      sSQL = sSQL & ", [ParameterName] " & vbNewLine
      sSQL = sSQL & ", [MenuName] " & vbNewLine
      sSQL = sSQL & ", [IsDisplayingCode] " & vbNewLine
      sSQL = sSQL & ", [SummaryType] " & vbNewLine
      sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "SummaryTypeParam", "SummaryTypeParam_ML", "SummaryTypeCode") & vbNewLine
      sSQL = sSQL & ", [URLFormat] " & vbNewLine
      sSQL = sSQL & ", [URLDataField] " & vbNewLine
      sSQL = sSQL & ", [ReadonlyFlag] " & vbNewLine
      sSQL = sSQL & ", [Target] " & vbNewLine
      sSQL = sSQL & ", [WebImageHeight] " & vbNewLine
      sSQL = sSQL & ", [EditorType] " & vbNewLine
      sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "EditorTypeParam", "EditorTypeParam_ML", "EditorTypeCode") & vbNewLine
      sSQL = sSQL & ", [ColumnHeaderImageID]" & vbNewLine
      ' This fragment has no vbNewLine. The next fragment starts with ", ", so the SQL stays valid
      ' on one line.
      sSQL = sSQL & ", Images.Name as ColumnHeaderImageName"
      sSQL = sSQL & ", [IsAlwaysExport] " & vbNewLine
      sSQL = sSQL & ", [WebTooltip] " & vbNewLine

      sSQL = sSQL & " FROM [GridInfo] " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [GridInfo_ML] " & vbNewLine
      sSQL = sSQL & "    ON [GridInfo_ML].[GridInfoID] = [GridInfo].[ID] " & vbNewLine
      ' CurrentLanguageID is concatenated as a number into every _ML join. The same SQL text
      ' therefore returns different translations depending on the handler's current language.
      sSQL = sSQL & "    AND [GridInfo_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
      ' Each code lookup is the Param table filtered by a Param key and matched on NumField1. For
      ' example, Alignment = 2 joins the row with Param = 'ALIGNMENT' and NumField1 = 2. LEFT JOIN
      ' keeps grid rows that have no matching Param row, with the code columns then NULL.
      sSQL = sSQL & " LEFT JOIN [Param] AS [FieldParam] ON ([FieldParam].[Param] = 'FIELD_TYPE' AND " & vbNewLine
      sSQL = sSQL & "    [FieldParam].[NumField1] = [GridInfo].[FieldType]) " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [Param_ML] AS [FieldParam_ML] ON ([FieldParam_ML].[ParamID] = [FieldParam].[ID] " & vbNewLine
      sSQL = sSQL & "    AND [FieldParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [Param] AS [AlignParam] ON ([AlignParam].[Param] = 'ALIGNMENT' AND " & vbNewLine
      sSQL = sSQL & "    [AlignParam].[NumField1] = [GridInfo].[Alignment]) " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [Param_ML] AS [AlignParam_ML] ON ([AlignParam_ML].[ParamID] = [AlignParam].[ID] " & vbNewLine
      sSQL = sSQL & "    AND [AlignParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [Param] AS [SearchTypeParam] ON ([SearchTypeParam].[Param] = 'SEARCH_TYPE' " & vbNewLine
      sSQL = sSQL & "    AND [SearchTypeParam].[NumField1] = [GridInfo].[Search_Type] ) " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [Param_ML] AS [SearchTypeParam_ML] ON ([SearchTypeParam_ML].[ParamID] = " & vbNewLine
      sSQL = sSQL & "    [SearchTypeParam].[ID] AND [SearchTypeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
      ' Like the Images fragment, this one has no vbNewLine. The leading space of the next
      ' fragment keeps the tokens apart.
      sSQL = sSQL & " ) "
      sSQL = sSQL & " LEFT JOIN [Param] AS [SearchCatParam] ON ([SearchCatParam].[Param] = 'SEARCH_CATEGORY' " & vbNewLine
      sSQL = sSQL & "    AND [SearchCatParam].[NumField1] = [GridInfo].[Search_Category] ) " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [Param_ML] AS [SearchCatParam_ML] ON ([SearchCatParam_ML].[ParamID] = " & vbNewLine
      sSQL = sSQL & "    [SearchCatParam].[ID] AND [SearchCatParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
      sSQL = sSQL & " ) " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [Param] AS [SummaryTypeParam] ON ( " & vbNewLine
      sSQL = sSQL & "    [SummaryTypeParam].[Param] = 'SUMMARY_TYPE' " & vbNewLine
      sSQL = sSQL & "    AND [SummaryTypeParam].[NumField1] = [GridInfo].[SummaryType] ) " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [Param_ML] AS [SummaryTypeParam_ML] ON ( " & vbNewLine
      sSQL = sSQL & "    [SummaryTypeParam_ML].[ParamID] = [SummaryTypeParam].[ID] " & vbNewLine
      sSQL = sSQL & "    AND [SummaryTypeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [Param] AS [EditorTypeParam] ON ( " & vbNewLine
      sSQL = sSQL & "    [EditorTypeParam].[Param] = 'EDITOR_TYPE' " & vbNewLine
      sSQL = sSQL & "    AND [EditorTypeParam].[NumField1] = [GridInfo].[EditorType] ) " & vbNewLine
      sSQL = sSQL & " LEFT JOIN [Param_ML] AS [EditorTypeParam_ML] ON ( " & vbNewLine
      sSQL = sSQL & "    [EditorTypeParam_ML].[ParamID] = [EditorTypeParam].[ID] " & vbNewLine
      sSQL = sSQL & "    AND [EditorTypeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine
      ' ColumnHeaderImageName comes from this join and is NULL when ColumnHeaderImageID matches no
      ' Images row.
      sSQL = sSQL & " LEFT JOIN Images ON Images.Id = GridInfo.ColumnHeaderImageID"
      sSQL = sSQL & " ) as GridInfo " & vbNewLine

      sSQL = sSQL & sCondition & vbNewLine

      ' Position sets the display order. The same ordering reaches callers of GetGridInfoLines and
      ' the release script.
      sSQL = sSQL & " ORDER BY Position " & vbNewLine

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Loads all column definitions for one grid name through GetSQL_GridInfo and returns the
  ''' DataSet. A connector error is reported but the DataSet is still returned and passed to
  ''' SetDefault. An exception, however, ends the function without a Return, so the caller gets
  ''' Nothing.
  ''' </summary>
  Public Shared Function GetGridInfoLines(sGridName As String, typConnection As clsConnectionVars) As DataSet

    Try

      Dim sSQL As String = ""

      sSQL = GetSQL_GridInfo(typConnection, "WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName))
      Dim dtsGridInfo As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

      ' CDSGRID-5031 Jira
      If typConnection.dbcConnector.DatasetIsEmpty(dtsGridInfo) = TrueFalseErrorType.Error Then
        ' Only the Error result is acted on here. An empty but valid result is passed on
        ' unchanged.
        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

      gcmlFunction.SetDefault(dtsGridInfo, "")

      Return dtsGridInfo

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Saves an edited set of grid columns in array order. Deleted rows with ID &gt; 0 are deleted,
  ''' deleted rows with ID 0 are skipped, other rows with ID 0 are inserted and the rest are
  ''' updated. Each row goes through its own ExecTransaction call, so rows saved before a failure
  ''' stay saved. An empty array returns True.
  ''' </summary>
  Public Shared Function SaveGridInfo(typGridInfo() As cls_GridInfo, typConnection As clsConnectionVars) As Boolean
    Try
      Dim bRes As Boolean = True
      Dim iCount As Integer

      For iCount = 0 To typGridInfo.Length - 1
        ' A skipped deleted row leaves bRes at its previous value. A row that is not deleted but
        ' has a negative ID goes to UpdateGridInfo, because only ID = 0 selects the insert.
        If typGridInfo(iCount)._IsDeleted Then
          If typGridInfo(iCount).ID > 0 Then
            bRes = DeleteGridInfo(typGridInfo(iCount), typConnection)
          Else
            ' otherwise do nothing as we do not need to add a deleted record
          End If
        Else
          If typGridInfo(iCount).ID = 0 Then
            bRes = InsertGridInfo(typGridInfo(iCount), typConnection)
          Else
            bRes = UpdateGridInfo(typGridInfo(iCount), typConnection)
          End If
        End If
        ' The loop stops at the first failed row. For example, with [update succeeds, insert
        ' fails, update] the third row is never attempted and False is returned.
        If Not bRes Then Exit For
      Next

      Return bRes

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      ' A Nothing array also lands here, because the Length read throws, and the function then
      ' returns False.
      SaveGridInfo = False
    End Try

  End Function

  ''' <summary>
  ''' In the default language a single full UPDATE is run. In any other language the reduced NonML
  ''' UPDATE runs first and clsGridInfo_ML.Update_GridInfo_ML runs only if it succeeded. The result
  ''' is then that second call's result, and the first statement's change is not undone when the
  ''' second fails.
  ''' </summary>
  Public Shared Function UpdateGridInfo(typGridInfo As cls_GridInfo, typConnection As clsConnectionVars) As Boolean

    UpdateGridInfo = False

    Try
      Dim sSQL As String = ""

      If typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID Then
        sSQL = GetSQL_Update_GridInfo(typGridInfo, typConnection)
      Else
        sSQL = GetSQL_Update_GridInfo_NonML(typGridInfo, typConnection)
      End If

      ' ExecTransaction receives whatever text the builder returned, including the empty string
      ' from a NonML validation failure or the LogCriticalError call from an exception.
      UpdateGridInfo = typConnection.dbcConnector.ExecTransaction(sSQL)
      If UpdateGridInfo AndAlso typConnection.chlHandler.Language.CurrentLanguageID <> typConnection.chlHandler.Language.DefaultLanguageID Then
        UpdateGridInfo = clsGridInfo_ML.Update_GridInfo_ML(typGridInfo, typConnection)
      End If


    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      UpdateGridInfo = False
    End Try

  End Function

  ''' <summary>
  ''' Inserts through GetSQL_Insert_GridInfo whatever the current language is, so all columns go to
  ''' GridInfo itself. The return value starts as False and stays False if an exception occurs.
  ''' </summary>
  Public Shared Function InsertGridInfo(typGridInfo As cls_GridInfo, typConnection As clsConnectionVars) As Boolean
    InsertGridInfo = False

    Try
      Dim sSQL As String = ""

      sSQL = GetSQL_Insert_GridInfo(typGridInfo, typConnection)

      InsertGridInfo = typConnection.dbcConnector.ExecTransaction(sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Private, and within this class called only from SaveGridInfo for deleted rows that have a
  ''' positive ID.
  ''' </summary>
  Private Shared Function DeleteGridInfo(typGridInfo As cls_GridInfo, typConnection As clsConnectionVars) As Boolean
    Try
      Dim sSQL As String = ""

      sSQL = GetSQL_Delete_GridInfo(typGridInfo, typConnection)

      Return typConnection.dbcConnector.ExecTransaction(sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Returns the first SQL_Statements row matching sCondition, which must be a full clause starting
  ''' with WHERE. If nothing matches, or the query fails, a blank cls_SQLStatements is returned
  ''' instead of Nothing.
  ''' </summary>
  Public Shared Function GetSQLStatement(ByVal sCondition As String, typConnection As clsConnectionVars) As cls_SQLStatements
    Dim typSQLStatement As New cls_SQLStatements
    Try

      Dim strSQL As String = ""
      strSQL = GetSQL_SQLStatements(sCondition, typConnection)
      ' Empty and error results are handled inside PopulateSQLStatement, so no check is needed
      ' here.
      typSQLStatement = PopulateSQLStatement(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typSQLStatement
  End Function

  ''' <summary>
  ''' List version of GetSQLStatement, with one object per matching row and an empty list when
  ''' nothing matches.
  ''' </summary>
  Public Shared Function GetSQLStatements(ByVal sCondition As String, typConnection As clsConnectionVars) As List(Of cls_SQLStatements)
    Dim lstObjects As New List(Of cls_SQLStatements)
    Try

      Dim strSQL As String = ""
      strSQL = GetSQL_SQLStatements(sCondition, typConnection)
      lstObjects = PopulateSQLStatements(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return lstObjects
  End Function

  ''' <summary>
  ''' Runs a stored grid query by name. The placeholders in its SQL_Statement are replaced with
  ''' dicConditions values, sWhere is appended after a WHERE keyword and the stored Order_By after
  ''' ORDER BY. An Error result or an exception returns Nothing, while an empty result set is
  ''' returned as a normal DataSet.
  ''' </summary>
  Public Shared Function GetGridConfigResult(sSQLName As String, dicConditions As Dictionary(Of String, String), sWhere As String, typConnection As clsConnectionVars) As DataSet
    Try
      Dim sbSql As New Text.StringBuilder
      Dim typSQLStmt As cls_SQLStatements = GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(sSQLName), typConnection)
      sbSql.AppendLine(typSQLStmt.SQL_Statement)

      ' StringBuilder.Replace is an exact, case-sensitive match over the whole statement, applied
      ' key by key in dictionary order. A value that contains a later key can therefore be
      ' replaced again by that key.
      For Each s As String In dicConditions.Keys
        sbSql.Replace(s, dicConditions(s))
      Next

      ' sWhere is the bare condition, because this code adds the WHERE keyword itself.
      If sWhere <> "" Then
        sbSql.Append(" WHERE ")
        sbSql.AppendLine(sWhere)
      End If

      ' Order_By is stored without the ORDER BY keyword, for example "Name, Position", which
      ' becomes " ORDER BY " followed by "Name, Position" on the next line.
      If typSQLStmt.Order_By <> "" Then
        sbSql.AppendLine(" ORDER BY ")
        sbSql.AppendLine(typSQLStmt.Order_By)
      End If

      Dim dtsGridConfigResult As DataSet = typConnection.dbcConnector.GetDataSet(sbSql.ToString)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsGridConfigResult)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Return Nothing
      End Select

      Return dtsGridConfigResult
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Builds the SQL_Statements read with sCond appended directly after the FROM. Notes is selected
  ''' twice, and the OriginalNotes copy lets PopulateSQLStatement fill _OriginalNotes alongside the
  ''' editable Notes.
  ''' </summary>
  Public Shared Function GetSQL_SQLStatements(sCond As String, typConnection As clsConnectionVars) As String
    Dim strSQL As String = ""

    Try
      strSQL = "SELECT [ID]"
      strSQL = strSQL & " , [Name] "
      strSQL = strSQL & " , [SQL_Statement] "
      strSQL = strSQL & " , [Order_By] "
      strSQL = strSQL & " , [ManualList] "
      strSQL = strSQL & " , [LastUpdated] "
      strSQL = strSQL & " , [UserID] "
      strSQL = strSQL & " , [IncludeSummary] "
      strSQL = strSQL & " , [IsModified] "
      strSQL = strSQL & " , [PreventInstantSearch] "
      strSQL = strSQL & " , [Notes] "
      strSQL = strSQL & " , [Notes] AS OriginalNotes "
      strSQL = strSQL & " , [Title] "

      strSQL = strSQL & " FROM [SQL_Statements] " & sCond

    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return strSQL

  End Function


  ''' <summary>
  ''' Maps row lRow into a cls_SQLStatements, returning a blank object on an empty or failed result.
  ''' Three columns are read only when present, so DataSets from queries that omit them still map.
  ''' ID, ManualList, UserID, IncludeSummary, IsModified and Title are read unconditionally and must
  ''' exist.
  ''' </summary>
  Public Shared Function PopulateSQLStatement(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_SQLStatements
    Dim typSQLStatements As New cls_SQLStatements
    Try

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Return typSQLStatements
        Case TrueFalseErrorType.True
          Return typSQLStatements
        Case Else
          'do nothing
      End Select

      With dtsDataset.Tables(0).Rows(lRow)
        typSQLStatements.ID = .Item("ID")
        typSQLStatements.Name = .Item("Name").ToString
        typSQLStatements.Order_By = .Item("Order_By").ToString
        typSQLStatements.SQL_Statement = .Item("SQL_Statement").ToString
        typSQLStatements.ManualList = .Item("ManualList")
        ' A NULL LastUpdated leaves the property at its default instead of failing the assignment.
        If Not IsDBNull(.Item("LastUpdated")) Then
          typSQLStatements.LastUpdated = .Item("LastUpdated")
        End If

        typSQLStatements.UserID = .Item("UserID")
        typSQLStatements.IncludeSummary = .Item("IncludeSummary")
        typSQLStatements.IsModified = .Item("IsModified")
        ' The CInt conversion is needed because the column value arrives as Object.
        If dtsDataset.Tables(0).Columns.Contains("PreventInstantSearch") Then
          typSQLStatements.PreventInstantSearch = CInt(.Item("PreventInstantSearch"))
        End If
        If dtsDataset.Tables(0).Columns.Contains("Notes") Then
          typSQLStatements.Notes = .Item("Notes").ToString
        End If
        If dtsDataset.Tables(0).Columns.Contains("OriginalNotes") Then
          typSQLStatements._OriginalNotes = .Item("OriginalNotes").ToString
        End If

        ' Title has neither a column check nor ToString, so the column must exist in the source
        ' query and its value must convert to the property type.
        typSQLStatements.Title = .Item("Title")
      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typSQLStatements
  End Function

  ''' <summary>
  ''' Calls PopulateSQLStatement once per row index. Each call repeats the DatasetIsEmpty check on
  ''' the same DataSet. An empty or failed result yields an empty list.
  ''' </summary>
  Public Shared Function PopulateSQLStatements(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_SQLStatements)
    Dim lstObjects As New List(Of cls_SQLStatements)
    Try

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case TrueFalseErrorType.True
        Case Else
          For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
            lstObjects.Add(PopulateSQLStatement(dtsDataset, typConnection, i))
          Next
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return lstObjects
  End Function

  ''' <summary>
  ''' Chooses INSERT for ID 0 and UPDATE for any other ID, negative values included.
  ''' </summary>
  Public Shared Function GetSQL_SaveSQLStatement(ByVal typSqlStatements As cls_SQLStatements, typConnection As clsConnectionVars) As String
    Dim strSQL As String = ""
    Try

      If typSqlStatements.ID = 0 Then
        strSQL = GetSQL_Insert_SQL_Statements(typSqlStatements, typConnection)
      Else
        strSQL = GetSQL_Update_SQL_Statements(typSqlStatements, typConnection)
      End If

    Catch ex As Exception
      strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return strSQL

  End Function

  ''' <summary>
  ''' INSERT for a new SQL_Statements row. ID is left to the database, and LastUpdated comes from
  ''' the server's GetDate(), not from the object.
  ''' </summary>
  Public Shared Function GetSQL_Insert_SQL_Statements(typSQL_Statements As cls_SQLStatements, typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typSQL_Statements

        sSQL = " INSERT INTO [SQL_Statements] "
        sSQL = sSQL & " ( "
        sSQL = sSQL & "  [Name] "
        sSQL = sSQL & ", [SQL_Statement] "
        sSQL = sSQL & ", [Order_By] "
        sSQL = sSQL & ", [ManualList] "
        sSQL = sSQL & ", [LastUpdated] "
        sSQL = sSQL & ", [UserID] "
        sSQL = sSQL & ", [IncludeSummary] "
        sSQL = sSQL & ", [IsModified] "
        sSQL = sSQL & ", [PreventInstantSearch] "
        sSQL = sSQL & ", [Notes] "
        sSQL = sSQL & ", [Title] "
        sSQL = sSQL & " ) "
        sSQL = sSQL & " VALUES "
        sSQL = sSQL & " ( "
        sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Name)
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Order_By)
        sSQL = sSQL & ", " & .ManualList
        ' The object's LastUpdated value is ignored, so the stored date reflects the time of the
        ' save on the server.
        sSQL = sSQL & ", GetDate() "
        sSQL = sSQL & ", " & .UserID
        sSQL = sSQL & ", " & .IncludeSummary
        sSQL = sSQL & ", " & .IsModified
        sSQL = sSQL & ", " & .PreventInstantSearch
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Title)
        sSQL = sSQL & " ) "

      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Full UPDATE keyed by ID that also restamps LastUpdated with GetDate(). For example, ID 7 ends
  ''' with " WHERE  [ID]  = 7".
  ''' </summary>
  Public Shared Function GetSQL_Update_SQL_Statements(typSQL_Statements As cls_SQLStatements, typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typSQL_Statements
        sSQL = " UPDATE [SQL_Statements] "
        sSQL = sSQL & " SET "
        sSQL = sSQL & " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
        sSQL = sSQL & ", [SQL_Statement] = " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
        sSQL = sSQL & ", [Order_By] = " & typConnection.dbcConnector.Str2SQL(.Order_By)
        sSQL = sSQL & ", [ManualList] = " & .ManualList
        sSQL = sSQL & ", [LastUpdated] = GetDate() "
        sSQL = sSQL & ", [UserID] = " & .UserID
        sSQL = sSQL & ", [IncludeSummary] = " & .IncludeSummary
        sSQL = sSQL & ", [IsModified] = " & .IsModified
        sSQL = sSQL & ", [PreventInstantSearch] = " & .PreventInstantSearch
        sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
        sSQL = sSQL & ", [Title] = " & typConnection.dbcConnector.Str2SQL(.Title)
        sSQL = sSQL & " WHERE "
        sSQL = sSQL & " [ID] "
        sSQL = sSQL & " = "
        sSQL = sSQL & .ID
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Removes one SQL_Statements row by ID.
  ''' </summary>
  Public Shared Function GetSQL_Delete_SQL_Statements(typSQL_Statements As cls_SQLStatements, typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [SQL_Statements] "
      sSQL = sSQL & " WHERE "
      sSQL = sSQL & " [ID] = " & typSQL_Statements.ID

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Returns True only when the lookup for that Name returns at least one row. An Error result is
  ''' reported and returns False. An exception is reported and the function ends with the value set
  ''' so far, which is False before the True branch.
  ''' </summary>
  Public Shared Function CheckExists_SQL_Statements(sGridName As String, ByVal typConnection As clsConnectionVars) As Boolean

    CheckExists_SQL_Statements = False

    Try
      Dim sSQL As String = ""

      sSQL = "  SELECT TOP 1 ID FROM [SQL_Statements] "
      sSQL &= " WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName)

      Dim dtsCheck As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCheck)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case TrueFalseErrorType.False
          CheckExists_SQL_Statements = True
      End Select

      Return CheckExists_SQL_Statements
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ' TPS#3807 - Prevent SQL execution that has potential to modify data.
  Public Shared Function ReplaceCaseInsensitive(ByVal sSQL As String, oldValue As String, newValue As String) As String
    ' oldValue is used as a regular expression, not literal text, so metacharacters such as "." or
    ' "(" in it change what matches. newValue is a replacement pattern in which "$" sequences have
    ' meaning. Every match is replaced regardless of letter case.
    Dim regex = New System.Text.RegularExpressions.Regex(oldValue, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    Return regex.Replace(sSQL, newValue)
  End Function

  ''' <summary>
  ''' Checks that a stored query compiles, without running it. The statement is prepared first, then
  ''' sent to SQL Server between SET NOEXEC ON and OFF. The server's error text is returned, or ""
  ''' when it compiled or the statement is blank. There is no outer Try, so a failure in the Param
  ''' lookup or in the replacements propagates to the caller.
  ''' </summary>
  Public Shared Function ValidateSQLStatement(sSQLStatement As String, typConnection As clsConnectionVars) As String

    If Not sSQLStatement.Trim = "" Then

      ' Replace all SQL variables with default values.
      Dim dtaVariables As New DataTable
      ' Each Param row with Param = 'GRIDCONFIG_VARIABLES' supplies a Code to find and a
      ' Description to put in its place, so placeholders become compilable values.
      dtaVariables = typConnection.dbcConnector.GetDataTable("SELECT Code AS [Variable], Description AS [Value] From Param WHERE Param='GRIDCONFIG_VARIABLES'")
      ' Whole WHERE or AND placeholder phrases are removed before the variable loop, so they do
      ' not leave a dangling keyword. Because case is ignored, "where %generatewhere%" is removed
      ' as well. "AND %InnerWhere%" is handled before "WHERE %InnerWhere%".
      sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %GenerateWhere%", "")
      sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %Generate_Where%", "")
      sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %Where_Condition%", "")
      sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %ConsignmentWhere%", "")
      sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %CreditWhere%", "")
      sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "Where %Inner_Where%", "")
      sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "AND %InnerWhere%", "")
      sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, "WHERE %InnerWhere%", "")
      ' Variables run in table order, and each Code is treated as a regular expression by
      ' ReplaceCaseInsensitive.
      For Each clsRow As DataRow In dtaVariables.Rows
        sSQLStatement = ReplaceCaseInsensitive(sSQLStatement, clsRow.Item("Variable").ToString, clsRow.Item("Value").ToString)
      Next

      ' Add commands to prevent SQL execution
      sSQLStatement = "SET NOEXEC ON" & vbCrLf & sSQLStatement
      ' NOEXEC OFF restores normal execution on this connection, and SELECT 1 then gives the
      ' adapter a result set when compilation succeeds.
      sSQLStatement += vbCrLf & "SET NOEXEC OFF"
      sSQLStatement += vbCrLf & "SELECT 1"

      Dim dtaErrorMessages As New DataTable
      Try
        ' The connection string is rebuilt from the connector's SQLServer properties. A connector
        ' that is not SQLServer fails the cast inside this Try, and its message is returned like a
        ' compile error.
        Using SqlConnection As New SqlClient.SqlConnection("Server=" & CType(typConnection.dbcConnector, SQLServer).IPAddress & "," & CType(typConnection.dbcConnector, SQLServer).PortNo & ";Database=" & CType(typConnection.dbcConnector, SQLServer).DatabaseName & ";User Id=" & CType(typConnection.dbcConnector, SQLServer).UserName & ";Password=" & CType(typConnection.dbcConnector, SQLServer).Password)
          SqlConnection.Open()
          Using SqlAdp As New SqlClient.SqlDataAdapter(sSQLStatement, SqlConnection)
            SqlAdp.Fill(dtaErrorMessages)
          End Using
          SqlConnection.Close()
        End Using
      Catch ex As Exception
        ' A compile error surfaces as an exception from Fill. Its message becomes the single row
        ' of an ErrorsFound column, which the check below uses to tell failure from success.
        dtaErrorMessages.Columns.Add("ErrorsFound")
        dtaErrorMessages.Rows.Add(ex.Message)
      End Try

      ' A successful run fills the table with the SELECT 1 column, which is not ErrorsFound, so
      ' the empty string is returned.
      If dtaErrorMessages.Columns.Contains("ErrorsFound") Then
        Return dtaErrorMessages.Rows(0).Item("ErrorsFound")
      Else
        Return "" ' Error not found.
      End If

    Else
      Return "" ' Error not found.
    End If

  End Function

  ''' <summary>
  ''' Loads a stored query by grid name, adds its ORDER BY when order_by is not empty, and validates
  ''' the result. For example, order_by "Position DESC" adds a line "ORDER BY Position DESC". An
  ''' unknown name or an exception returns "".
  ''' </summary>
  Public Shared Function ValidateSQLStatementUsingGridName(sGridName As String, typConnection As clsConnectionVars) As String
    Dim strSQL As String = ""
    Try

      ' ISNULL turns a NULL order_by into '', so the comparison below sees an empty string rather
      ' than DBNull.
      strSQL = "SELECT SQL_Statement, ISNULL(order_by,'') as order_by FROM SQL_Statements WHERE Name=" & typConnection.dbcConnector.Str2SQL(sGridName)
      Dim dtaTemp As DataTable = typConnection.dbcConnector.GetDataTable(strSQL)
      If dtaTemp.Rows.Count <> 0 Then
        strSQL = dtaTemp.Rows(0).Item("SQL_Statement") & vbCrLf
        If dtaTemp.Rows(0).Item("order_by") <> "" Then
          strSQL = strSQL & ("ORDER BY " & dtaTemp.Rows(0).Item("order_by"))
        End If
        Return ValidateSQLStatement(strSQL, typConnection)
      Else
        Return ""
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      Return ""
    End Try
  End Function


  ''' <summary>
  ''' Generates the insert script of a grid configuration into a file.
  ''' </summary>
  ''' <param name="sGridName"></param>
  ''' <param name="sPathAndFile"></param>
  ''' <param name="typConnection"></param>
  ''' <remarks></remarks>
  Public Shared Function CreateGrid_ReleaseScript(sGridName As String, sPathAndFile As String, typConnection As clsConnectionVars)
    ' Writes a release script for one grid to sPathAndFile, replacing any existing file. It reads
    ' the grid's SQL_Statements row and its GridInfo rows and passes both to
    ' GenerateSQLStatements_Script. The function is declared without a return type and has no
    ' Return, so it returns Nothing.
    Dim dtsSQL_Statements As New DataSet
    Dim dtsGridInfoLines As New DataSet
    Dim strSQL As String = ""
    Try
      If IO.File.Exists(sPathAndFile) Then
        IO.File.Delete(sPathAndFile)
      End If

      Dim stwWriter As New IO.StreamWriter(sPathAndFile)
      strSQL = "SELECT "
      strSQL += "  SQL_Statements.* "
      ' ModifiedDesc and UserName are added to the row, but the script generator reads columns by
      ' name and does not use them.
      strSQL += ", CASE WHEN SQL_Statements.IsModified = 1 THEN 'Yes' ELSE 'No' END AS ModifiedDesc "
      strSQL += ", [User].[Name] AS [UserName] "
      strSQL += " FROM Sql_Statements "
      strSQL += " LEFT JOIN [User] ON [User].[ID] = [SQL_Statements].[UserID] "
      strSQL = strSQL & " WHERE SQL_Statements.Name = " & typConnection.dbcConnector.Str2SQL(sGridName)
      strSQL = strSQL & " ORDER BY [SQL_Statements].[Name]"
      dtsSQL_Statements = typConnection.dbcConnector.GetDataSet(strSQL)
      strSQL = "SELECT GridInfo.* FROM GridInfo "
      ' The INNER JOIN exports GridInfo rows only when a SQL_Statements row of the same name
      ' exists.
      strSQL += "INNER JOIN SQL_Statements ON SQL_Statements.Name = GridInfo.Name "
      strSQL = strSQL & " WHERE GridInfo.Name = " & typConnection.dbcConnector.Str2SQL(sGridName)
      strSQL = strSQL & " ORDER BY [Position]"
      dtsGridInfoLines = typConnection.dbcConnector.GetDataSet(strSQL)

      GenerateSQLStatements_Script(dtsSQL_Statements, dtsGridInfoLines, stwWriter, typConnection)
      stwWriter.Close()
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  '12-09-2011 - This part generating Grid Config cleanup code include Data Inserts
  Public Shared Function GenerateSQLStatements_Script(ByVal dtsSQLStatements As DataSet, dtsGridInfoLines As DataSet, ByVal stwWriter As System.IO.StreamWriter, typConnection As clsConnectionVars) As Boolean
    ' For each SQL_Statements row with a non-blank name, writes a banner, then a DELETE and INSERT
    ' that recreate the row with its original LastUpdated, then the GridInfo statements.
    ' bGenerateGridInfo is fixed at True and bCheckDate at False, so the IF EXISTS guard is not
    ' written with the current values. Returns False after an exception.
    GenerateSQLStatements_Script = True
    Try
      Dim strSQL As String = ""
      Dim datLastUpdated As Date
      Dim bGenerateGridInfo As Boolean = True
      Dim bCheckDate As Boolean = False
      Dim datCheckDate As Date = Date.Today
      Dim sGridName As String = ""

      For Each clsSQL_Statement As DataRow In dtsSQLStatements.Tables(0).Rows
        strSQL = ""
        ' A name that is blank after trimming makes the whole row be skipped.
        sGridName = clsSQL_Statement.Item("Name").trim
        If sGridName <> "" Then
          stwWriter.WriteLine("/*******************************/")
          stwWriter.WriteLine("--    " & sGridName)
          stwWriter.WriteLine("/*******************************/")
          stwWriter.WriteLine("")

          ' When enabled, the guard opens an ELSE BEGIN that is closed by the END written after
          ' the GridInfo statements. Both bCheckDate blocks must stay paired.
          If bCheckDate Then
            strSQL = strSQL & " IF EXISTS ("
            strSQL = strSQL & " SELECT ID FROM SQL_Statements "
            strSQL = strSQL & " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sGridName)
            strSQL = strSQL & " AND LastUpdated > " & typConnection.dbcConnector.Date2SQL(datCheckDate)
            strSQL = strSQL & ") " & vbNewLine
            strSQL = strSQL & " BEGIN " & vbNewLine
            strSQL = strSQL & "     INSERT INTO ScriptErrors(ErrorDescription, DocumentNo, DocumentType, WhenLogged) " & vbNewLine
            strSQL = strSQL & "     VALUES('Grid config [' + " & sGridName & " + '] is flagged as changed since the Check Date.', " & sGridName & " , " & 1 & ", GetDate()) " & vbNewLine
            strSQL = strSQL & "     PRINT 'Grid Config [' + " & sGridName & " + '] is flagged as changed since the Check Date.' " & vbNewLine
            strSQL = strSQL & " END " & vbNewLine
            strSQL = strSQL & " ELSE " & vbNewLine
            strSQL = strSQL & " BEGIN " & vbNewLine
          End If
          ' Deleting by Name before inserting makes the script re-runnable, so running it twice
          ' still leaves one row for the grid.
          strSQL = strSQL & "     DELETE FROM SQL_Statements WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sGridName) & vbNewLine
          strSQL = strSQL & "     INSERT INTO SQL_Statements (Name, SQL_Statement, Order_By, ManualList, LastUpdated, UserID, IncludeSummary, IsModified, PreventInstantSearch, Notes, Title) " & vbNewLine
          strSQL = strSQL & "     VALUES ( " & typConnection.dbcConnector.Str2SQL(sGridName)
          strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(clsSQL_Statement.Item("SQL_Statement").ToString)
          strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(clsSQL_Statement.Item("Order_By").ToString)
          strSQL = strSQL & ", " & clsSQL_Statement.Item("ManualList")
          ' A NULL LastUpdated becomes the Nothing date, and the SQL it produces depends on
          ' Date2SQL.
          If IsDBNull(clsSQL_Statement.Item("LastUpdated")) Then
            datLastUpdated = Nothing
          Else
            datLastUpdated = clsSQL_Statement.Item("LastUpdated")
          End If
          strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(datLastUpdated)
          strSQL = strSQL & ", " & clsSQL_Statement.Item("UserID")
          strSQL = strSQL & ", " & clsSQL_Statement.Item("IncludeSummary")
          strSQL = strSQL & ", " & clsSQL_Statement.Item("IsModified")
          ' The INSERT column list is fixed at eleven names. Missing source columns are given 0 or
          ' '' values so the VALUES list keeps eleven entries.
          If dtsSQLStatements.Tables(0).Columns.Contains("PreventInstantSearch") Then
            strSQL = strSQL & ", " & clsSQL_Statement.Item("PreventInstantSearch")
          Else
            strSQL = strSQL & ", " & 0
          End If
          If dtsSQLStatements.Tables(0).Columns.Contains("Notes") Then
            strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(clsSQL_Statement.Item("Notes").ToString)
          Else
            strSQL = strSQL & ", " & "''"
          End If
          If dtsSQLStatements.Tables(0).Columns.Contains("Title") Then
            strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(clsSQL_Statement.Item("Title").ToString)
          Else
            strSQL = strSQL & ", " & "''"
          End If
          strSQL = strSQL & " ) " & vbNewLine

          ' The SQL_Statements statements are written before the GridInfo statements for the same
          ' grid.
          stwWriter.WriteLine(strSQL)

          If bGenerateGridInfo Then
            GenerateGridStatements_Script(sGridName, dtsGridInfoLines, stwWriter, typConnection)
          End If

          If bCheckDate Then
            stwWriter.WriteLine(" END " & vbNewLine)
          End If

        End If
      Next

      ' Written once after all grids. GO ends the batch for SQL Server script tools, and the rest
      ' of the line is kept as written.
      stwWriter.WriteLine("GO--RUNTOLINE")
      stwWriter.WriteLine()

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      GenerateSQLStatements_Script = False
    End Try
  End Function

  ''' <summary>
  ''' Writes a DELETE for one grid's GridInfo rows, then one INSERT per row of dtsGridInfoLines with
  ''' that Name. The column list comes from the DataTable's columns minus ID, so the script follows
  ''' whatever columns the source SELECT returned. Values are formatted by the column's .NET type
  ''' name.
  ''' </summary>
  Public Shared Sub GenerateGridStatements_Script(ByVal sName As String, dtsGridInfoLines As DataSet, stwWriter As IO.StreamWriter, typConnection As clsConnectionVars)

    Try
      Dim strSQL As String = ""
      Dim iCol As Integer

      stwWriter.WriteLine("--  GridInfo ")
      strSQL = " DELETE FROM GridInfo WHERE [NAME] = " & typConnection.dbcConnector.Str2SQL(sName)
      stwWriter.WriteLine(strSQL)

      For Each clsGridInfo As DataRow In dtsGridInfoLines.Tables(0).Rows
        ' Rows belonging to other grid names are skipped, so a DataSet holding several grids can
        ' be reused for each call.
        If clsGridInfo.Item("Name") = sName Then
          strSQL = " INSERT INTO GridInfo ("
          For iCol = 0 To clsGridInfo.Table.Columns.Count - 1
            If clsGridInfo.Table.Columns(iCol).ColumnName <> "ID" Then
              ' The comma rule relies on ID being column 0, so that index 1 is the first written
              ' column. For example, ID, Name and DBFieldName give "[Name]" then ",
              ' [DBFieldName]".
              If iCol > 1 Then strSQL = strSQL & ", "
              strSQL = strSQL & " [" & clsGridInfo.Table.Columns(iCol).ColumnName & "] "
            End If
          Next
          strSQL = strSQL & " ) " & vbNewLine
          strSQL = strSQL & " VALUES ("
          For iCol = 0 To clsGridInfo.Table.Columns.Count - 1
            If clsGridInfo.Table.Columns(iCol).ColumnName <> "ID" Then
              Dim sColName As String = clsGridInfo.Table.Columns(iCol).ColumnName
              ' This uses the same iCol > 1 rule as the column list, so names and values line up
              ' position by position.
              If iCol > 1 Then strSQL = strSQL & ", "
              Select Case clsGridInfo.Table.Columns(iCol).DataType.Name
                Case "Int16", "Int32", "Int64", "Double", "Single", "Decimal", "Long"
                  strSQL = strSQL & clsGridInfo(iCol)
                Case "String"
                  ' Text values go through Str2SQL, the same treatment the GetSQL_ builders use.
                  strSQL = strSQL & typConnection.dbcConnector.Str2SQL(clsGridInfo(iCol).ToString)
                Case "DateTime"
                  If IsDBNull(clsGridInfo(iCol)) Then
                    ' A NULL date becomes the Nothing date before formatting, matching how
                    ' LastUpdated is handled in the SQL_Statements part.
                    strSQL = strSQL & typConnection.dbcConnector.Date2SQL(Nothing)
                  Else
                    strSQL = strSQL & typConnection.dbcConnector.Date2SQL(clsGridInfo(iCol))
                  End If
              End Select
            End If
          Next
          strSQL = strSQL & " ) " & vbNewLine

          stwWriter.WriteLine(strSQL)
        End If

      Next
      ' The blank line separates one grid's GridInfo block from the next part of the file.
      stwWriter.WriteLine()
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

End Class
