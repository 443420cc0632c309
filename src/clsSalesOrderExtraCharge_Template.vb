''' <summary>
''' Loads, builds and saves rows of the SalesOrderExtraCharge_Template table as shared functions
''' that take a clsConnectionVars, whose dbcConnector runs SQL and whose chlHandler reports errors.
''' Reads go through GetSalesOrderExtraCharge or GetSalesOrderExtraCharges, then
''' GetSQL_SalesOrderExtraCharge, which builds a SELECT joined to Param tables for current-language
''' codes and descriptions, then Populate_SalesOrderExtraCharge for each row. Writes build literal
''' SQL text from the field values, and SaveSalesOrderExtraCharges replaces an order's charges by
''' deleting them all and inserting the order's array. Errors are reported through chlHandler rather
''' than rethrown, so callers get a blank object, Nothing, False, or a LogCriticalError statement
''' instead.
''' </summary>
Public Class clsSalesOrderExtraCharge_Template
#Region "GET/POPULATE/SAVE/DELETE Methods for SalesOrderExtraCharge_Template Table"
#Region "Populate"

  ''' <summary>
  ''' Copies row lRow (default 0) of the first table into a new object. The ChargeCode and
  ''' ChargeDesc columns exist only in the query from GetSQL_SalesOrderExtraCharge, so the dataset
  ''' must come from that query.
  ''' </summary>
  Public Shared Function Populate_SalesOrderExtraCharge( _
  ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrderExtraCharge
    Dim typTmp As New cls_SalesOrderExtraCharge
    Try
      ' DatasetIsEmpty has three results: False fills the object, Error reports the connector's
      ' exception, and the empty case matches no branch, so a blank object is returned.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case DBConnector.TrueFalseErrorType.False
          With dtsDataset.Tables(0).Rows(lRow)
            typTmp.ID = CLng(.Item("ID"))
            typTmp.SalesOrderID = CLng(.Item("SalesOrderID"))
            typTmp.ChargeID = CLng(.Item("ChargeID"))
            typTmp.ChargeTaxID = CLng(.Item("ChargeTaxID"))
            typTmp.Tax = CDbl(.Item("Tax"))
            typTmp.ChargeTotal = CDbl(.Item("ChargeTotal"))
            typTmp.DiscPercent = CDbl(.Item("DiscPercent"))
            typTmp.DiscAmount = CDbl(.Item("DiscAmount"))
            typTmp.OnCostTotal = CDbl(.Item("OnCostTotal"))
            ' The stored value is cast straight to the YesNoType enum.
            typTmp.ManualOverride = CType(.Item("ManualOverride"), DBConnector.YesNoType)


            ' These two values come only from the joined language tables; the insert and update
            ' SQL never write them back.
            typTmp._ChargeCode = .Item("ChargeCode").ToString
            typTmp._ChargeDesc = .Item("ChargeDesc").ToString
          End With


        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    ' Returned in every case; if a conversion above throws, the fields set before it keep their
    ' values and the rest stay at their defaults.
    Return typTmp

  End Function

#End Region
#Region "Save/Update/Insert/Delete"
  ''' <summary>
  ''' Builds the UPDATE text and runs it with ExecSQL; the result is True only when ExecSQL reports
  ''' success. If building the SQL failed, the LogCriticalError statement returned in its place is
  ''' what gets executed.
  ''' </summary>
  Public Shared Function UpdateSalesOrderExtraCharge(ByVal typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As Boolean

    Dim bResults As Boolean = False
    Try
      Dim sSQL As String = ""


      sSQL = GetSQL_Update_SalesOrderExtraCharge(typSalesOrderExtraCharge, typConnection)
      If typConnection.dbcConnector.ExecSQL(sSQL) Then
        bResults = True
      Else
        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bResults

  End Function
  ''' <summary>
  ''' Same flow as the update, but with the INSERT text from GetSQL_Insert_SalesOrderExtraCharge.
  ''' </summary>
  Public Shared Function InsertSalesOrderExtraCharge(ByVal typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As Boolean

    Dim bResults As Boolean = False
    Try
      Dim sSQL As String = ""


      sSQL = GetSQL_Insert_SalesOrderExtraCharge(typSalesOrderExtraCharge, typConnection)
      If typConnection.dbcConnector.ExecSQL(sSQL) Then
        bResults = True
      Else
        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bResults

  End Function

  ''' <summary>
  ''' ID is not in the column list, so the inserted row gets its ID from the database, not from the
  ''' object. Values are appended as bare literals with no quoting.
  ''' </summary>
  Public Shared Function GetSQL_Insert_SalesOrderExtraCharge(ByVal typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""
    Try
      With typSalesOrderExtraCharge
        sSQL = " INSERT INTO [SalesOrderExtraCharge_Template] "
        sSQL = sSQL & " ( "
        sSQL = sSQL & "  [SalesOrderID] "
        sSQL = sSQL & ", [ChargeID] "
        sSQL = sSQL & ", [ChargeTaxID] "
        sSQL = sSQL & ", [Tax] "
        sSQL = sSQL & ", [ChargeTotal] "
        sSQL = sSQL & ", [DiscPercent] "
        sSQL = sSQL & ", [DiscAmount] "
        sSQL = sSQL & ", [OnCostTotal] "
        sSQL = sSQL & ", [ManualOverride] "
        sSQL = sSQL & " ) "
        sSQL = sSQL & " VALUES "
        sSQL = sSQL & " ( "
        ' Each statement starts and ends with a space and has no terminator, so
        ' SaveSalesOrderExtraCharges can join several of them into one batch and whitespace still
        ' separates them.
        sSQL = sSQL & "  " & .SalesOrderID
        sSQL = sSQL & ", " & .ChargeID
        sSQL = sSQL & ", " & .ChargeTaxID
        sSQL = sSQL & ", " & .Tax
        sSQL = sSQL & ", " & .ChargeTotal
        sSQL = sSQL & ", " & .DiscPercent
        sSQL = sSQL & ", " & .DiscAmount
        sSQL = sSQL & ", " & .OnCostTotal
        sSQL = sSQL & ", " & .ManualOverride
        sSQL = sSQL & " ) "

      End With

    Catch ex As Exception
      ' On failure the caller gets an EXEC LogCriticalError statement naming this method instead
      ' of an INSERT, and it runs that statement in its place.
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Sets every column except ID and matches the row by ID. For example, ID 42 ends the text with
  ''' "WHERE [ID] = 42".
  ''' </summary>
  Public Shared Function GetSQL_Update_SalesOrderExtraCharge(ByVal typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""
    Try
      With typSalesOrderExtraCharge
        sSQL = " UPDATE [SalesOrderExtraCharge_Template] "
        sSQL = sSQL & " SET "
        sSQL = sSQL & "  [SalesOrderID] = " & .SalesOrderID
        sSQL = sSQL & ", [ChargeID] = " & .ChargeID
        sSQL = sSQL & ", [ChargeTaxID] = " & .ChargeTaxID
        sSQL = sSQL & ", [Tax] = " & .Tax
        sSQL = sSQL & ", [ChargeTotal] = " & .ChargeTotal
        sSQL = sSQL & ", [DiscPercent] = " & .DiscPercent
        sSQL = sSQL & ", [DiscAmount] = " & .DiscAmount
        sSQL = sSQL & ", [OnCostTotal] = " & .OnCostTotal
        sSQL = sSQL & ", [ManualOverride] = " & .ManualOverride
        sSQL = sSQL & " WHERE [ID] = " & .ID
      End With

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

#End Region '/SAVE

  ''' <summary>
  ''' Wraps the real SELECT in a derived table named after the base table, so sCondition can filter
  ''' on computed or aliased columns such as NetTotal or ChargeCode. sGetChargeType "FREIGHT_COST"
  ''' (any case) adds an inner filter; any other value adds none.
  ''' </summary>
  Public Shared Function GetSQL_SalesOrderExtraCharge(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal sGetChargeType As String = "") As String
    'Added the migrated fields ChargeCode and ChargeDesc from the Param to the SalesOrderExtraCharge_Template
    Dim sSQL As String = ""
    Dim sSQL2 As String = ""

    ' Upper-cased so the FREIGHT_COST test below ignores case.
    sGetChargeType = sGetChargeType.ToUpper()

    Try
      sSQL = " SELECT * FROM ( "
      '    *********************************
      '      Getting Fields for ML
      '    *********************************
      sSQL = sSQL & " SELECT "
      ' ID is qualified because the joined Param tables also have an ID column.
      sSQL = sSQL & "  [SalesOrderExtraCharge_Template].[ID] "
      sSQL = sSQL & ", [SalesOrderID] "
      sSQL = sSQL & ", [ChargeID] "
      sSQL = sSQL & ", [ChargeTaxID] "
      sSQL = sSQL & ", [Tax] "
      sSQL = sSQL & ", [ChargeTotal] "
      sSQL = sSQL & ", [DiscPercent] "
      sSQL = sSQL & ", [DiscAmount] "
      sSQL = sSQL & ", [OnCostTotal] "
      sSQL = sSQL & ", [ManualOverride] "
      ' Net of tax and discount. For example, ChargeTotal 100, Tax 15 and DiscAmount 10 give 105;
      ' in SQL, a NULL in any of the three makes the result NULL.
      sSQL = sSQL & ", [ChargeTotal] + [Tax] - [DiscAmount] AS [NetTotal] "
      ' Always 0 from this query.
      sSQL = sSQL & ", 0 AS LocalChargeTotal "
      ' The table aliases passed here must match the join aliases in the FROM clause below, or the
      ' generated column expression will not resolve.
      sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeParam", "ChargeParam_ML", _
                                          "ChargeCode") 'Could be changed to ComponentCode Or something depending on the parameter category sent.
      sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ChargeParam", "ChargeParam_ML", _
                                          "ChargeDesc")
      sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", _
                                    "ChargeTaxCode")
      ' Comes through a LEFT JOIN, so it is NULL when the charge has no Param row.
      sSQL = sSQL & ", ChargeParam.FlagField1 AS NonEditable" & vbCrLf
      ' isnull turns a missing charge-type row into 0, so _isCost and _isFreight are never NULL.
      sSQL = sSQL & ", isnull( ChgTypeParam.FlagField1, 0) as _isCost " & vbCrLf
      sSQL = sSQL & ", isnull( ChgTypeParam.FlagField2, 0) as _isFreight " & vbCrLf

      '    *********************************
      '          FROM clause
      '    *********************************
      sSQL = sSQL & " FROM [SalesOrderExtraCharge_Template] "
      '    *****  ML Tables ***************
      sSQL = sSQL & "   LEFT JOIN [Param] AS [ChargeParam] "
      ' The LEFT JOINs keep charges whose Param rows are missing, with NULL codes and
      ' descriptions.
      sSQL = sSQL & "     ON [ChargeParam].[ID] = [SalesOrderExtraCharge_Template].[ChargeID] "
      sSQL = sSQL & "   LEFT JOIN [Param_ML] AS [ChargeParam_ML] "
      ' The language test sits in the ON clause, not in a WHERE, so a missing translation leaves
      ' the text columns NULL instead of dropping the charge.
      sSQL = sSQL & "     ON ( [ChargeParam_ML].[ParamID] = [ChargeParam].[ID] AND [ChargeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
      '    *****  Tax ***************
      sSQL = sSQL & "   LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [SalesOrderExtraCharge_Template].[ChargeTaxID] "
      sSQL = sSQL & "   LEFT JOIN [Param_ML] AS [TaxParam_ML] "
      ' The same language rule applies to the tax code.
      sSQL = sSQL & "     ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
      '    *****  Parameter to define if it is freight ***************
      sSQL = sSQL & "  LEFT JOIN dbo.[Param] as ChgTypeParam on ChgTypeParam.id = [ChargeParam].numfield3 " & vbCrLf

      ' Keeps only charges whose type has both flags set, that is, _isCost = 1 and _isFreight = 1.
      ' Because this WHERE sits inside the derived table, sCondition can still add its own outer
      ' WHERE.
      If sGetChargeType = "FREIGHT_COST" Then
        sSQL2 = ""
        sSQL2 = " WHERE chgTypeParam.flagfield1 = 1" & vbCrLf
        sSQL2 = sSQL2 & " AND chgTypeParam.flagfield2 = 1" & vbCrLf
      End If
      sSQL = sSQL & sSQL2
      ' Reusing the base table name as the alias lets conditions written against
      ' [SalesOrderExtraCharge_Template] still resolve.
      sSQL = sSQL & " ) AS [SalesOrderExtraCharge_Template] "
      ' Appended as given, so it must carry its own WHERE keyword; an empty string returns every
      ' row.
      sSQL = sSQL & sCondition
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try
    Return sSQL

  End Function
#End Region


#Region "Helper Functions for SalesOrderExtraCharge_Template" 'Gets/Populate/Save/Delete for SalesOrderExtraCharge
  ''' <summary>
  ''' Turns an ID into " WHERE [ID] = n" (for example n = 42) and hands it to the string overload.
  ''' </summary>
  Public Shared Function GetSalesOrderExtraCharge(ByVal lSalesOrderExtraChargeID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrderExtraCharge
    Dim typTmp As New cls_SalesOrderExtraCharge
    Try

      typTmp = GetSalesOrderExtraCharge(" WHERE [ID] = " & lSalesOrderExtraChargeID, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typTmp


  End Function
  ''' <summary>
  ''' Only the first returned row is used, because Populate_SalesOrderExtraCharge defaults to row 0;
  ''' no match gives a blank object.
  ''' </summary>
  Public Shared Function GetSalesOrderExtraCharge(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SalesOrderExtraCharge
    Dim typTmp As New cls_SalesOrderExtraCharge
    Try
      Dim sSQL As String = ""

      sSQL = GetSQL_SalesOrderExtraCharge(typConnection, sSearchClause)
      typTmp = Populate_SalesOrderExtraCharge(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typTmp

  End Function
  ''' <summary>
  ''' Loads every charge for the order, fills the order's SalesOrderExtraCharges array from the same
  ''' dataset, and returns that dataset, or Nothing after an error.
  ''' </summary>
  Public Shared Function GetSalesOrderExtraCharges(ByVal typSalesOrder As cls_SalesOrder, _
    ByVal typConnection As clsConnectionVars) As DataSet
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_SalesOrderExtraCharge(typConnection, "WHERE SalesOrderID = " & typSalesOrder.ID)
      Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

      ' Called with an empty string on the dataset before it is populated;
      ' PopulateSalesOrderExtraCharges then calls MakeDefault on it too.
      Call Mod_GlobalVariables.gcmlFunction.SetDefault(dtsDataset, "")
      Call PopulateSalesOrderExtraCharges(dtsDataset, typSalesOrder, typConnection)

      Return dtsDataset

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return Nothing

  End Function
  ''' <summary>
  ''' Rebuilds the order's array from the rows, in row order. ReDim to -1 gives an empty array, not
  ''' Nothing, so zero rows still leave a usable array for SaveSalesOrderExtraCharges to measure.
  ''' </summary>
  Public Shared Function PopulateSalesOrderExtraCharges(ByVal dtsDataset As DataSet, ByVal typSalesOrder As cls_SalesOrder, _
    ByVal typConnection As clsConnectionVars) As Boolean
    Try
      Dim lRow As Integer
      ReDim typSalesOrder.SalesOrderExtraCharges(-1)
      Call Mod_GlobalVariables.gcmlFunction.MakeDefault(dtsDataset, "")
      For lRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
        ' Grows the array by one slot per row, keeping the charges already copied.
        ReDim Preserve typSalesOrder.SalesOrderExtraCharges(lRow)
        Dim typTemp As cls_SalesOrderExtraCharge = Populate_SalesOrderExtraCharge(dtsDataset, typConnection, lRow)
        ' Overwrites the stored SalesOrderID with the order's own ID.
        typTemp.SalesOrderID = typSalesOrder.ID
        typSalesOrder.SalesOrderExtraCharges(lRow) = typTemp
      Next
      Return True

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      Return False
    End Try

  End Function
  ''' <summary>
  ''' Replaces all of the order's saved charges with the in-memory array. The delete and the insert
  ''' batch are two separate ExecTransaction calls, and the inserts run only when the delete reports
  ''' success.
  ''' </summary>
  Public Shared Function SaveSalesOrderExtraCharges(ByVal typSalesOrder As cls_SalesOrder, _
    ByVal typConnection As clsConnectionVars) As Boolean
    Dim bSuccessful As Boolean
    Try
      Dim sSQL As String = ""

      ' Removes every row for the order, so a charge taken out of the array disappears from the
      ' table.
      sSQL = "DELETE FROM SalesOrderExtraCharge_Template WHERE SalesOrderID = " & typSalesOrder.ID
      bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

      sSQL = ""

      If Not bSuccessful Then
        Return False
      Else
        Dim lRow As Integer
        ' Needs a non-Nothing array. For example, three charges give three INSERT statements
        ' joined into one batch.
        For lRow = 0 To typSalesOrder.SalesOrderExtraCharges.Length - 1
          With typSalesOrder
            ' Stamps the order's ID on each charge, so a changed order ID carries through to its
            ' charges.
            .SalesOrderExtraCharges(lRow).SalesOrderID = .ID
            sSQL = sSQL & GetSQL_Insert_SalesOrderExtraCharge(.SalesOrderExtraCharges(lRow), typConnection)
          End With
        Next
      End If

      ' An empty array leaves the text empty, which counts as success without a second database
      ' call.
      If sSQL.Length = 0 Then
        bSuccessful = True
      Else
        bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    ' Still False if an exception came before any assignment.
    Return bSuccessful

  End Function
#End Region

End Class
