' Maps rows of the StocktakeLine table to and from cls_StocktakeLine objects.
' Populate_StocktakeLine copies one DataView row into an object. The GetSQL_ builders produce
' INSERT, UPDATE, DELETE and SELECT text by joining object values into strings, and Insert/Update
' run that text through the connector's ExecSQL. A single-line read goes GetStocktakeLine(ID),
' then GetStocktakeLine(clause), then GetSQL_StocktakeLine, GetDataView and
' Populate_StocktakeLine. GetStocktakeLines instead takes a stored grid query, fills its
' placeholders and can rearrange lines by package. Errors are passed to chlHandler.Err_Handler
' rather than thrown, so callers get a default object, False, or a substituted SQL string.
Imports CentralHandlerLibrary

Public Class clsStocktakeLine

  ''' <summary>
  ''' Reads row lRow of the view, which defaults to the first row. The Long index goes through CInt,
  ''' so a value beyond Int32 range throws and lands in the Catch. An empty view returns a fresh
  ''' default object and reports no error. Columns are assigned directly with implicit conversion,
  ''' so a DBNull in any of them (other than the ToString and date columns) throws mid-way and the
  ''' partly filled object is still returned.
  ''' </summary>
  Public Shared Function Populate_StocktakeLine(dtvView As DataView,
                                    typConnection As clsConnectionVars,
                                    Optional lRow As Long = 0) As cls_StocktakeLine
    Dim typStocktakeLine As New cls_StocktakeLine
    Try

      If dtvView.Table Is Nothing = False Then
        If dtvView.Count > 0 Then
          With dtvView.Item(CInt(lRow))

            typStocktakeLine.ID = .Item("ID")
            typStocktakeLine.StocktakeID = .Item("StocktakeID")
            typStocktakeLine.WHBatchBinID = .Item("WHBatchBinID")
            typStocktakeLine.WarehouseID = .Item("WarehouseID")
            typStocktakeLine.PrincipalID = .Item("PrincipalID")
            typStocktakeLine.BinLocationID = .Item("BinLocationID")
            typStocktakeLine.ProductID = .Item("ProductID")
            ' ToString turns a DBNull into an empty string, so null text columns load without
            ' error.
            typStocktakeLine.Serial_Batch = .Item("Serial_Batch").ToString
            typStocktakeLine.GradeID = .Item("GradeID")
            ' Null dates are skipped rather than assigned, leaving the property at whatever
            ' default cls_StocktakeLine gives it.
            If IsDBNull(.Item("UseByDate")) = False Then
              typStocktakeLine.UseByDate = .Item("UseByDate")
            End If
            If IsDBNull(.Item("MfgDate")) = False Then
              typStocktakeLine.MfgDate = .Item("MfgDate")
            End If
            typStocktakeLine.SOHQty = .Item("SOHQty")
            typStocktakeLine.CountQty = .Item("CountQty")
            typStocktakeLine.PageNo = .Item("PageNo")
            typStocktakeLine.LineNo = .Item("LineNo")
            typStocktakeLine.JobID = .Item("JobID")
            typStocktakeLine.BatchCardID = .Item("BatchCardID")
            typStocktakeLine.PackageID = .Item("PackageID")
            typStocktakeLine.PreCounted = .Item("PreCounted")
            typStocktakeLine.WIPQty = .Item("WIPQty")
            typStocktakeLine.ReasonID = .Item("ReasonID")
            typStocktakeLine.LineNotes = .Item("LineNotes").ToString
            ' The column check comes first, and AndAlso skips the read when it fails. Views
            ' without IsManualReason, such as the one from GetSQL_StocktakeLine, then load without
            ' error and take ManualReason from its own column when present.
            If dtvView.Table.Columns.Contains("IsManualReason") = True AndAlso .Item("IsManualReason") = DBConnector.YesNoType.Yes Then
              ' When the view flags a manual reason, the text is taken from ReasonDesc and not
              ' from a ManualReason column. If IsManualReason exists but is not Yes, ManualReason
              ' is left unset.
              typStocktakeLine.ManualReason = .Item("ReasonDesc").ToString
            ElseIf dtvView.Table.Columns.Contains("IsManualReason") = False AndAlso dtvView.Table.Columns.Contains("ManualReason") = True Then
              typStocktakeLine.ManualReason = .Item("ManualReason").ToString
            End If
          End With
        End If
      Else
        ' A view with no Table means the query itself failed, so the connector's last error is
        ' reported instead of an exception.
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                typConnection.dbcConnector.GetErrorException,
                                                MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                 ex,
                                 MsgBoxStyle.Critical)
    End Try
    ' Returned even after an error, so callers cannot tell a failed load from an empty result by
    ' the object alone.
    Return typStocktakeLine
  End Function

  ''' <summary>
  ''' The result is whatever ExecSQL returns for the built text. If the builder failed, that text is
  ''' the LogCriticalError statement, so the Boolean then describes that statement rather than an
  ''' update.
  ''' </summary>
  Public Shared Function UpdateStocktakeLine(typStocktakeLine As cls_StocktakeLine,
                             typConnection As clsConnectionVars) As Boolean
    Dim bolOK As Boolean = False
    Try

      Dim sSQL As String = ""
      sSQL = GetSQL_Update_StocktakeLine(typStocktakeLine, typConnection)
      bolOK = typConnection.dbcConnector.ExecSQL(sSQL)
      If bolOK = False Then

        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)


      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                 ex,
                                 MsgBoxStyle.Critical)
    End Try

    Return bolOK
  End Function

  ''' <summary>
  ''' ID is not in the insert column list, so the object's ID is ignored here, and the new row's ID
  ''' is not written back to the object.
  ''' </summary>
  Public Shared Function InsertStocktakeLine(typStocktakeLine As cls_StocktakeLine,
                              typConnection As clsConnectionVars) As Boolean
    Dim bolOK As Boolean = False
    Try

      Dim sSQL As String = ""
      sSQL = GetSQL_Insert_StocktakeLine(typStocktakeLine, typConnection)
      bolOK = typConnection.dbcConnector.ExecSQL(sSQL)
      If bolOK = False Then

        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)


      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                 ex,
                                 MsgBoxStyle.Critical)
    End Try

    Return bolOK
  End Function

  ''' <summary>
  ''' The column list and the VALUES list are matched by position, so a new field must go into both
  ''' at the same place. It must also be added to the update builder, the SELECT and
  ''' Populate_StocktakeLine. Numeric fields are appended with their default string form. For
  ''' example, StocktakeID 12 and WHBatchBinID 40 start the list as "( 12, 40".
  ''' </summary>
  Public Shared Function GetSQL_Insert_StocktakeLine(typStocktakeLine As cls_StocktakeLine,
                                      typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typStocktakeLine

        sSQL = " INSERT INTO [StocktakeLine] "
        sSQL &= " ( "
        sSQL &= "  [StocktakeID] "
        sSQL &= ", [WHBatchBinID] "
        sSQL &= ", [WarehouseID] "
        sSQL &= ", [PrincipalID] "
        sSQL &= ", [BinLocationID] "
        sSQL &= ", [ProductID] "
        sSQL &= ", [Serial_Batch] "
        sSQL &= ", [GradeID] "
        sSQL &= ", [UseByDate] "
        sSQL &= ", [MfgDate] "
        sSQL &= ", [SOHQty] "
        sSQL &= ", [CountQty] "
        sSQL &= ", [PageNo] "
        sSQL &= ", [LineNo] "
        sSQL &= ", [JobID] "
        sSQL &= ", [BatchCardID] "
        sSQL &= ", [PackageID] "
        sSQL &= ", [PreCounted] "
        sSQL &= ", [WIPQty] "
        sSQL &= ", [ReasonID] "
        sSQL &= ", [LineNotes] "
        sSQL &= ", [ManualReason] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        sSQL &= "  " & .StocktakeID
        sSQL &= ", " & .WHBatchBinID
        sSQL &= ", " & .WarehouseID
        sSQL &= ", " & .PrincipalID
        sSQL &= ", " & .BinLocationID
        sSQL &= ", " & .ProductID
        ' Text and date fields go through the connector's Str2SQL and Date2SQL to get their SQL
        ' form, unlike the numeric fields around them.
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
        sSQL &= ", " & .GradeID
        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
        sSQL &= ", " & .SOHQty
        sSQL &= ", " & .CountQty
        sSQL &= ", " & .PageNo
        sSQL &= ", " & .LineNo
        sSQL &= ", " & .JobID
        sSQL &= ", " & .BatchCardID
        sSQL &= ", " & .PackageID
        sSQL &= ", " & .PreCounted
        sSQL &= ", " & .WIPQty
        sSQL &= ", " & .ReasonID
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LineNotes)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ManualReason)
        sSQL &= " ) "
      End With
    Catch ex As Exception
      ' On an exception the caller receives an EXEC LogCriticalError statement naming this method,
      ' so code that executes the returned text runs the logging call instead.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                              ex,
                                                              MsgBoxStyle.Critical)
    End Try
    Return sSQL

  End Function

  ''' <summary>
  ''' Every column is rewritten, including StocktakeID, so the object should be fully loaded first.
  ''' A partly filled object would overwrite the stored values with its defaults. With ID 57 the
  ''' statement ends "WHERE [ID] = 57".
  ''' </summary>
  Public Shared Function GetSQL_Update_StocktakeLine(typStocktakeLine As cls_StocktakeLine,
                                      typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typStocktakeLine

        sSQL = " UPDATE [StocktakeLine] "
        sSQL &= " SET "
        sSQL &= "  [StocktakeID] = " & .StocktakeID
        sSQL &= ", [WHBatchBinID] = " & .WHBatchBinID
        sSQL &= ", [WarehouseID] = " & .WarehouseID
        sSQL &= ", [PrincipalID] = " & .PrincipalID
        sSQL &= ", [BinLocationID] = " & .BinLocationID
        sSQL &= ", [ProductID] = " & .ProductID
        sSQL &= ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
        sSQL &= ", [GradeID] = " & .GradeID
        sSQL &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
        sSQL &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
        sSQL &= ", [SOHQty] = " & .SOHQty
        sSQL &= ", [CountQty] = " & .CountQty
        sSQL &= ", [PageNo] = " & .PageNo
        sSQL &= ", [LineNo] = " & .LineNo
        sSQL &= ", [JobID] = " & .JobID
        sSQL &= ", [BatchCardID] = " & .BatchCardID
        sSQL &= ", [PackageID] = " & .PackageID
        sSQL &= ", [PreCounted] = " & .PreCounted
        sSQL &= ", [WIPQty] = " & .WIPQty
        sSQL &= ", [ReasonID] = " & .ReasonID
        sSQL &= ", [LineNotes] = " & typConnection.dbcConnector.Str2SQL(.LineNotes)
        sSQL &= ", [ManualReason] = " & typConnection.dbcConnector.Str2SQL(.ManualReason)
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        sSQL &= .ID

      End With
    Catch ex As Exception
      ' Same fallback as the insert builder: the returned text becomes a LogCriticalError call.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                              ex,
                                                              MsgBoxStyle.Critical)
    End Try
    Return sSQL

  End Function

  ''' <summary>
  ''' Builds text only and removes a single line by its ID. Nothing in this class executes the
  ''' delete builders, so the caller must run the result.
  ''' </summary>
  Public Shared Function GetSQL_Delete_StocktakeLine(typStocktakeLine As cls_StocktakeLine,
                                      typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [StocktakeLine] "
      sSQL &= " WHERE "
      sSQL &= " [ID] = " & typStocktakeLine.ID

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                              ex,
                                                              MsgBoxStyle.Critical)
    End Try
    Return sSQL

  End Function

  ''' <summary>
  ''' This overload removes every line of one stocktake. For example, lStocktake 12 gives " DELETE
  ''' [StocktakeLine]  WHERE  [StocktakeID] = 12".
  ''' </summary>
  Public Shared Function GetSQL_Delete_StocktakeLine(lStocktake As Long,
                                      typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [StocktakeLine] "
      sSQL &= " WHERE "
      sSQL &= " [StocktakeID] = " & lStocktake

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                              ex,
                                                              MsgBoxStyle.Critical)
    End Try
    Return sSQL

  End Function
  ''' <summary>
  ''' sCondition is appended straight after the FROM clause. It must therefore carry its own leading
  ''' space and WHERE keyword, or be empty to select all rows.
  ''' </summary>
  Public Shared Function GetSQL_StocktakeLine(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
    Dim sSQL As String = ""
    Try

      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [StocktakeID] "
      sSQL &= ", [WHBatchBinID] "
      sSQL &= ", [WarehouseID] "
      sSQL &= ", [PrincipalID] "
      sSQL &= ", [BinLocationID] "
      sSQL &= ", [ProductID] "
      sSQL &= ", [Serial_Batch] "
      sSQL &= ", [GradeID] "
      sSQL &= ", [UseByDate] "
      sSQL &= ", [MfgDate] "
      sSQL &= ", [SOHQty] "
      ' ISNULL maps a missing count to 0, so the direct CountQty assignment in
      ' Populate_StocktakeLine does not meet a DBNull.
      sSQL &= ", ISNULL([CountQty],0) AS CountQty "
      sSQL &= ", [PageNo] "
      sSQL &= ", [LineNo] "
      sSQL &= ", [JobID] "
      sSQL &= ", [BatchCardID] "
      sSQL &= ", [PackageID] "
      sSQL &= ", [PreCounted] "
      sSQL &= ", [WIPQty] "
      sSQL &= ", [ReasonID] "
      sSQL &= ", [LineNotes] "
      sSQL &= ", [ManualReason] "
      sSQL &= " FROM [StocktakeLine] "
      sSQL &= sCondition

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                           ex,
                                           MsgBoxStyle.Critical)
    End Try
    Return sSQL

  End Function

  ''' <summary>  
  ''' Returns a dataview object with StocktakeLines included  for a given StocktakeID   
  ''' </summary>  
  ''' <param name="typConnection">The system connection object</param>  
  ''' <param name="lStocktakeID">The Stocktake </param>  
  Public Shared Function GetStocktakeLines(lStocktakeID As Long,
                                           bUsePackages As Boolean,
                                           typConnection As clsConnectionVars,
                                           Optional bAddFinStockToStocktake As Boolean = False) As DataView
    Dim dtvView As New DataView
    Try

      Dim sSQL As String = ""
      ' The query and its ORDER BY come from the stored grid definition named grdStocktakeLines,
      ' not from GetSQL_StocktakeLine, so its column set can differ.
      Dim typGridInfo_SQLStatement As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE Name = 'grdStocktakeLines'", typConnection)
      sSQL = typGridInfo_SQLStatement.SQL_Statement

      'extra condition to show only items counted for a specific stocktake
      If bAddFinStockToStocktake Then
        ' This is joined with AND, so the stored statement must already end inside a WHERE clause.
        ' It has to be added before ORDER BY, because a filter after it would be invalid SQL.
        sSQL &= " AND StocktakeLine.PageNo = 999 "
      End If

      'how to order the lines produced
      If typGridInfo_SQLStatement.Order_By.Trim <> "" Then
        sSQL &= " ORDER BY " & typGridInfo_SQLStatement.Order_By
      End If

      'include the selected stocktake
      sSQL = sSQL.Replace("%StocktakeID%", lStocktakeID)

      'condition on entire stocktake precounted based on whether it has been counted entirely yet
      sSQL = sSQL.Replace("%ShowPreCount%", 0)

      ' The completed-status value is looked up through clsParamVar.GetID from the
      ' STOCKTAKE_STATUS parameters rather than written into the query.
      sSQL = sSQL.Replace("%EntryCompletedStatusID%", clsParamVar.GetID(typConnection, "STOCKTAKE_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False))

      'language
      sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

      'Get the dataview
      dtvView = typConnection.dbcConnector.GetDataView(sSQL)

      ' A missing Table marks a failed query. The view is then returned as is after the error is
      ' reported.
      If dtvView.Table Is Nothing = False Then


        'Re arrange lines based on package
        If bUsePackages = True Then
          ' Package processing runs only on a successful load and only when the caller asks for
          ' it.
          clsStocktake.ProcessPackagedStock(dtvView, False, typConnection)
        End If

      Else

        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException,
                                             MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                          ex,
                                          MsgBoxStyle.Critical)
    End Try
    Return dtvView

  End Function

  ''' <summary>
  ''' Wraps the ID in a WHERE clause and delegates. ID 57 becomes " WHERE [ID] = 57" appended to the
  ''' SELECT. If no row matches, the result is a default object and no error is raised.
  ''' </summary>
  Public Shared Function GetStocktakeLine(lStocktakeLineID As Long,
                                          typConnection As clsConnectionVars) As cls_StocktakeLine
    Dim typStocktakeLine As New cls_StocktakeLine
    Try
      typStocktakeLine = GetStocktakeLine(" WHERE [ID] = " & lStocktakeLineID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                ex,
                                MsgBoxStyle.Critical)
    End Try
    Return typStocktakeLine
  End Function

  ''' <summary>
  ''' Only row 0 of the result is used, so a clause matching several lines yields the first one in
  ''' whatever order the query returns.
  ''' </summary>
  Public Shared Function GetStocktakeLine(sSearchClause As String,
                                          typConnection As clsConnectionVars) As cls_StocktakeLine
    Dim typStocktakeLine As New cls_StocktakeLine
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_StocktakeLine(typConnection, sSearchClause)
      typStocktakeLine = Populate_StocktakeLine(typConnection.dbcConnector.GetDataView(sSQL), typConnection, 0)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                ex,
                                MsgBoxStyle.Critical)
    End Try
    Return typStocktakeLine
  End Function

End Class
