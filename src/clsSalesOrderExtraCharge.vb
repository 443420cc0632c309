' Reads, writes and rebuilds the extra-charge rows of a sales order, building every SQL statement
' as concatenated text and running it through the connection's dbcConnector. The select builder
' wraps a joined query in a derived table, and the loaders pass its DataSet to
' Populate_SalesOrderExtraCharge one row at a time to fill cls_SalesOrderExtraCharge objects.
' Saving an order deletes all of its charge rows and then reinserts one row per element of the
' order's SalesOrderExtraCharges array, so that array stands for the complete set. Exceptions are
' caught and passed to chlHandler.Err_Handler, after which each method returns the default it set
' beforehand.
Option Strict On

Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsSalesOrderExtraCharge


    ''' <summary>
    ''' Builds one charge object from row lRow of the first table. Fields are read only when
    ''' DatasetIsEmpty yields 0; an Error result is reported, and any other result returns the new
    ''' object with default values. An out-of-range lRow throws inside the Try, so the caller still
    ''' gets an object back.
    ''' </summary>
    Public Shared Function Populate_SalesOrderExtraCharge(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrderExtraCharge
        Dim typSalesOrderExtraCharge As New cls_SalesOrderExtraCharge
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case 0
                    Dim dtrDataRow As DataRow
                    dtrDataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With typSalesOrderExtraCharge
                        ' CLng and CDbl throw on a DBNull value, so a null in any of these columns
                        ' stops filling at that field, and the fields already read keep their
                        ' values.
                        .ID = CLng(dtrDataRow.Item("ID"))
                        .SalesOrderID = CLng(dtrDataRow.Item("SalesOrderID"))
                        .ChargeID = CLng(dtrDataRow.Item("ChargeID"))
                        .ChargeTaxID = CLng(dtrDataRow.Item("ChargeTaxID"))
                        .Tax = CDbl(dtrDataRow.Item("Tax"))
                        .ChargeTotal = CDbl(dtrDataRow.Item("ChargeTotal"))
                        .LocalChargeTotal = CDbl(dtrDataRow.Item("LocalChargeTotal"))
                        .DiscPercent = CDbl(dtrDataRow.Item("DiscPercent"))
                        .DiscAmount = CDbl(dtrDataRow.Item("DiscAmount"))
                        ' NetTotal is a calculated field and is not stored

                        ._ChargeCode = dtrDataRow.Item("ChargeCode").ToString
                        ._ChargeDesc = dtrDataRow.Item("ChargeDesc").ToString
                        ' The optional columns are checked by name, so datasets without them still
                        ' load. The select emits _isCost in lower case, and the lookup still
                        ' matches because DataTable column names are compared without regard to
                        ' case.
                        If dtsDataset.Tables(0).Columns.Contains("OnCostTotal") Then
                            .OnCostTotal = CDbl(dtrDataRow.Item("OnCostTotal"))
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("ManualOverride") Then
                            ' Val reads leading digits and gives 0 for empty text, so a DBNull
                            ' (whose ToString is empty) becomes 0; for example "1" becomes 1.
                            .ManualOverride = CType(Val(dtrDataRow.Item("ManualOverride").ToString), DBConnector.YesNoType)
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("_IsCost") Then
                            ._IsCost = CType(Val(dtrDataRow.Item("_IsCost").ToString), DBConnector.YesNoType)
                            ' _IsFreight is read only inside the _IsCost check, so it relies on
                            ' both columns arriving together, as the select builder provides.
                            ._IsFreight = CType(Val(dtrDataRow.Item("_IsFreight").ToString), DBConnector.YesNoType)
                        End If
                    End With
                    dtrDataRow = Nothing
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Returned even after an error, possibly with only some fields filled.
        Return typSalesOrderExtraCharge
    End Function


    ''' <summary>
    ''' Returns True only when ExecSQL reports success. If the builder failed, it returns an EXEC
    ''' LogCriticalError statement, and that statement is executed here in place of the update.
    ''' </summary>
    Public Shared Function UpdateSalesOrderExtraCharge(typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateSalesOrderExtraCharge = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_SalesOrderExtraCharge(typSalesOrderExtraCharge, typConnection)
            If Not typConnection.dbcConnector.ExecSQL(sSQL) Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                UpdateSalesOrderExtraCharge = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as the update, but uses the insert builder, and the same substituted
    ''' EXEC statement applies on failure.
    ''' </summary>
    Public Shared Function InsertSalesOrderExtraCharge(typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As Boolean
        InsertSalesOrderExtraCharge = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_SalesOrderExtraCharge(typSalesOrderExtraCharge, typConnection)
            If Not typConnection.dbcConnector.ExecSQL(sSQL) Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                InsertSalesOrderExtraCharge = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Values are appended as raw text. Doubles use InvariantCulture, so 12.5 is written as "12.5"
    ''' and never as "12,5", which SQL would read as two values. The enum ManualOverride is appended
    ''' as its numeric value.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesOrderExtraCharge(typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_SalesOrderExtraCharge = ""
        Try
            With typSalesOrderExtraCharge
                GetSQL_Insert_SalesOrderExtraCharge = " INSERT INTO [SalesOrderExtraCharge] "
                GetSQL_Insert_SalesOrderExtraCharge &= " ( "
                ' ID is not in the column list, and neither are NetTotal, the code and description
                ' texts, or the _IsCost and _IsFreight flags.
                GetSQL_Insert_SalesOrderExtraCharge &= "  [SalesOrderID] "
                GetSQL_Insert_SalesOrderExtraCharge &= ", [ChargeID] "
                GetSQL_Insert_SalesOrderExtraCharge &= ", [ChargeTaxID] "
                GetSQL_Insert_SalesOrderExtraCharge &= ", [Tax] "
                GetSQL_Insert_SalesOrderExtraCharge &= ", [ChargeTotal] "
                GetSQL_Insert_SalesOrderExtraCharge &= ", [LocalChargeTotal] "
                GetSQL_Insert_SalesOrderExtraCharge &= ", [DiscPercent] "
                GetSQL_Insert_SalesOrderExtraCharge &= ", [DiscAmount] "
                GetSQL_Insert_SalesOrderExtraCharge &= ", [OnCostTotal] "
                GetSQL_Insert_SalesOrderExtraCharge &= ", [ManualOverride] "

                GetSQL_Insert_SalesOrderExtraCharge &= " ) "
                GetSQL_Insert_SalesOrderExtraCharge &= " VALUES "
                GetSQL_Insert_SalesOrderExtraCharge &= " ( "
                GetSQL_Insert_SalesOrderExtraCharge &= "  " & .SalesOrderID
                GetSQL_Insert_SalesOrderExtraCharge &= ", " & .ChargeID
                GetSQL_Insert_SalesOrderExtraCharge &= ", " & .ChargeTaxID
                GetSQL_Insert_SalesOrderExtraCharge &= ", " & .Tax.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SalesOrderExtraCharge &= ", " & .ChargeTotal.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SalesOrderExtraCharge &= ", " & .LocalChargeTotal.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SalesOrderExtraCharge &= ", " & .DiscPercent.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SalesOrderExtraCharge &= ", " & .DiscAmount.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SalesOrderExtraCharge &= ", " & .OnCostTotal.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SalesOrderExtraCharge &= ", " & .ManualOverride

                GetSQL_Insert_SalesOrderExtraCharge &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives this EXEC statement instead of an empty string, so
            ' ExecSQL or ExecTransaction runs the logging procedure.
            GetSQL_Insert_SalesOrderExtraCharge = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every stored column of the row whose ID equals the object's ID; SalesOrderID is
    ''' rewritten too.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderExtraCharge(typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_SalesOrderExtraCharge = ""
        Try
            With typSalesOrderExtraCharge
                GetSQL_Update_SalesOrderExtraCharge = " UPDATE [SalesOrderExtraCharge] "
                GetSQL_Update_SalesOrderExtraCharge &= " SET "
                GetSQL_Update_SalesOrderExtraCharge &= "  [SalesOrderID] = " & .SalesOrderID
                GetSQL_Update_SalesOrderExtraCharge &= ", [ChargeID] = " & .ChargeID
                GetSQL_Update_SalesOrderExtraCharge &= ", [ChargeTaxID] = " & .ChargeTaxID
                GetSQL_Update_SalesOrderExtraCharge &= ", [Tax] = " & .Tax.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderExtraCharge &= ", [ChargeTotal] = " & .ChargeTotal.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderExtraCharge &= ", [LocalChargeTotal] = " & .LocalChargeTotal.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderExtraCharge &= ", [DiscPercent] = " & .DiscPercent.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderExtraCharge &= ", [DiscAmount] = " & .DiscAmount.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderExtraCharge &= ", [OnCostTotal] = " & .OnCostTotal.ToString(Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SalesOrderExtraCharge &= ", [ManualOverride] = " & .ManualOverride
                GetSQL_Update_SalesOrderExtraCharge &= " WHERE [ID] = " & .ID
            End With
        Catch ex As Exception
            GetSQL_Update_SalesOrderExtraCharge = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inner query: joins the charge's Param row, its language text, the tax Param row and its
    ''' text, and a charge-type Param row, then computes NetTotal. The whole query is wrapped as a
    ''' derived table named SalesOrderExtraCharge, so sCondition (for example " WHERE [ID] = 5") can
    ''' refer to NetTotal and to an unambiguous ID. sCondition is appended as raw text after the
    ''' alias.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderExtraCharge(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional sGetChargeType As String = "") As String
        GetSQL_SalesOrderExtraCharge = ""
        Dim sWhereClause As String = ""

        ' This runs before the Try, so a Nothing argument raises to the caller instead of reaching
        ' Err_Handler. ToUpper makes "freight_cost" match as well.
        sGetChargeType = sGetChargeType.ToUpper


        Try
            GetSQL_SalesOrderExtraCharge = " SELECT * FROM ( "
            GetSQL_SalesOrderExtraCharge &= " SELECT "
            GetSQL_SalesOrderExtraCharge &= "  [SalesOrderExtraCharge].[ID] "
            GetSQL_SalesOrderExtraCharge &= ", [SalesOrderID] "
            GetSQL_SalesOrderExtraCharge &= ", [ChargeID] "
            GetSQL_SalesOrderExtraCharge &= ", [ChargeTaxID] "
            GetSQL_SalesOrderExtraCharge &= ", [Tax] "
            GetSQL_SalesOrderExtraCharge &= ", [ChargeTotal] "
            GetSQL_SalesOrderExtraCharge &= ", [LocalChargeTotal] "
            GetSQL_SalesOrderExtraCharge &= ", [DiscPercent] "
            GetSQL_SalesOrderExtraCharge &= ", [DiscAmount] "
            ' For example, ChargeTotal 100, Tax 15 and DiscAmount 10 give a NetTotal of 105.
            GetSQL_SalesOrderExtraCharge &= ", [ChargeTotal] + [Tax] - [DiscAmount] AS [NetTotal] "
            GetSQL_SalesOrderExtraCharge &= ", [OnCostTotal] " & vbNewLine
            GetSQL_SalesOrderExtraCharge &= ", [ManualOverride] " & vbNewLine
            ' Populate reads ChargeCode and ChargeDesc by name, so these last arguments must stay
            ' in step with it.
            GetSQL_SalesOrderExtraCharge &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeParam", "ChargeParam_ML", "ChargeCode")
            GetSQL_SalesOrderExtraCharge &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ChargeParam", "ChargeParam_ML", "ChargeDesc")
            GetSQL_SalesOrderExtraCharge &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "ChargeTaxCode")
            GetSQL_SalesOrderExtraCharge &= ", ChargeParam.FlagField1 AS NonEditable" & vbNewLine
            ' isnull gives 0 to both flags when a charge has no type row, and Populate parses them
            ' with Val.
            GetSQL_SalesOrderExtraCharge &= ", isnull( ChgTypeParam.FlagField1, 0) as _isCost " & vbNewLine
            GetSQL_SalesOrderExtraCharge &= ", isnull( ChgTypeParam.FlagField2, 0) as _isFreight " & vbNewLine
            GetSQL_SalesOrderExtraCharge &= " FROM [SalesOrderExtraCharge] " & vbNewLine
            GetSQL_SalesOrderExtraCharge &= "   LEFT JOIN [Param] AS [ChargeParam] "
            GetSQL_SalesOrderExtraCharge &= "     ON [ChargeParam].[ID] = [SalesOrderExtraCharge].[ChargeID] " & vbNewLine
            GetSQL_SalesOrderExtraCharge &= "   LEFT JOIN [Param_ML] AS [ChargeParam_ML] "
            ' The current language ID is embedded in the join. Because it is a LEFT JOIN, a charge
            ' with no text in that language still returns, with empty text columns.
            GetSQL_SalesOrderExtraCharge &= "     ON ( [ChargeParam_ML].[ParamID] = [ChargeParam].[ID] AND [ChargeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            GetSQL_SalesOrderExtraCharge &= "   LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [SalesOrderExtraCharge].[ChargeTaxID] " & vbNewLine
            GetSQL_SalesOrderExtraCharge &= "   LEFT JOIN [Param_ML] AS [TaxParam_ML] "
            GetSQL_SalesOrderExtraCharge &= "     ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine
            ' The charge type is reached through the charge's numfield3, not through a column of
            ' SalesOrderExtraCharge.
            GetSQL_SalesOrderExtraCharge &= "  LEFT JOIN dbo.[Param] as ChgTypeParam on ChgTypeParam.id = [ChargeParam].numfield3 " & vbNewLine

            ' Only FREIGHT_COST adds a filter, and it requires both flags to be 1. Rows without a
            ' type row are dropped, because NULL = 1 is not true, even though the join is a LEFT
            ' JOIN.
            If sGetChargeType = "FREIGHT_COST" Then
                sWhereClause = ""
                sWhereClause = " WHERE chgTypeParam.flagfield1 = 1" & vbNewLine
                sWhereClause &= " AND chgTypeParam.flagfield2 = 1" & vbNewLine
            End If

            GetSQL_SalesOrderExtraCharge &= sWhereClause
            ' The alias reuses the table name, so conditions written against
            ' [SalesOrderExtraCharge] still resolve after wrapping.
            GetSQL_SalesOrderExtraCharge &= " ) AS [SalesOrderExtraCharge] "
            GetSQL_SalesOrderExtraCharge &= sCondition
        Catch ex As Exception
            GetSQL_SalesOrderExtraCharge = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the string overload with " WHERE [ID] = n", which applies to the outer derived
    ''' table.
    ''' </summary>
    Public Shared Function GetSalesOrderExtraCharge(ByVal lSalesOrderExtraChargeID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrderExtraCharge
        Dim typSalesOrderExtraCharge As New cls_SalesOrderExtraCharge
        Try
            typSalesOrderExtraCharge = GetSalesOrderExtraCharge(" WHERE [ID] = " & lSalesOrderExtraChargeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderExtraCharge
    End Function

    ''' <summary>
    ''' Only row 0 is read, so any further matching rows are ignored. An empty result gives back an
    ''' object with default values.
    ''' </summary>
    Public Shared Function GetSalesOrderExtraCharge(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SalesOrderExtraCharge
        Dim typSalesOrderExtraCharge As New cls_SalesOrderExtraCharge
        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""
            sSQL = GetSQL_SalesOrderExtraCharge(typConnection, sSearchClause, "")
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typSalesOrderExtraCharge = Populate_SalesOrderExtraCharge(dtsDataset, typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderExtraCharge
    End Function


    ''' <summary>
    ''' Fills typSalesOrder.SalesOrderExtraCharges and also returns the DataSet, so the caller gets
    ''' both the objects and the raw rows from a single query.
    ''' </summary>
    Public Shared Function GetSalesOrderExtraCharges(ByRef typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As DataSet
        GetSalesOrderExtraCharges = Nothing
        Try
            Dim sSQL As String = ""
            Dim lSalesOrderID As Long
            lSalesOrderID = typSalesOrder.ID
            ' An unsaved order with ID 0 queries SalesOrderID = -99, so it matches no rows rather
            ' than any row stored with SalesOrderID 0.
            If lSalesOrderID = 0 Then lSalesOrderID = -99
            sSQL = GetSQL_SalesOrderExtraCharge(typConnection, "WHERE SalesOrderID = " & lSalesOrderID, "")
            GetSalesOrderExtraCharges = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(GetSalesOrderExtraCharges)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' On an Error result the fetched DataSet is returned without filling the
                    ' order's array.
                    Exit Function
            End Select
            gcmlFunction.SetDefault(GetSalesOrderExtraCharges, "")
            PopulateSalesOrderExtraCharges(GetSalesOrderExtraCharges, typSalesOrder, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds the order's charge array from the DataSet and returns False only when an exception
    ''' reaches this method.
    ''' </summary>
    Public Shared Function PopulateSalesOrderExtraCharges(ByVal dtsDataset As DataSet, ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim lCount As Integer
            Dim typSalesOrderExtraCharge As cls_SalesOrderExtraCharge
            ' The array is reset first, so an empty result leaves zero charges instead of charges
            ' from an earlier load.
            typSalesOrder.SalesOrderExtraCharges = New cls_SalesOrderExtraCharge() {}
            gcmlFunction.MakeDefault(dtsDataset, "")
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case 0
                    For lCount = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' The array grows by one slot per row; three rows take it through lengths
                        ' 1, 2 and 3.
                        ReDim Preserve typSalesOrder.SalesOrderExtraCharges(lCount)
                        typSalesOrderExtraCharge = Populate_SalesOrderExtraCharge(dtsDataset, typConnection, lCount)
                        ' Forces each charge onto the order's own ID, whatever SalesOrderID the
                        ' row carried.
                        typSalesOrderExtraCharge.SalesOrderID = typSalesOrder.ID
                        typSalesOrder.SalesOrderExtraCharges(lCount) = typSalesOrderExtraCharge
                    Next
                Case Else
                    Return True
            End Select
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces all stored charges of the order with the contents of its array. The delete runs as
    ''' its own ExecTransaction call, and a failure there returns False before any insert is built.
    ''' </summary>
    Public Shared Function SaveSalesOrderExtraCharges(typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean
        Try
            Dim sSQL As String = ""
            Dim lCount As Integer
            sSQL = "DELETE FROM SalesOrderExtraCharge WHERE SalesOrderID = " & typSalesOrder.ID
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            sSQL = ""
            If Not bSuccessful Then Return False

            With typSalesOrder
                ' If the array is Nothing, .Length throws after the delete has already run, and
                ' the method returns False. Setting SalesOrderID here changes the caller's
                ' objects.
                For lCount = 0 To .SalesOrderExtraCharges.Length - 1
                    .SalesOrderExtraCharges(lCount).SalesOrderID = .ID
                    ' Each INSERT starts and ends with a space, so the concatenated statements
                    ' form one batch that a single ExecTransaction call runs.
                    sSQL &= GetSQL_Insert_SalesOrderExtraCharge(.SalesOrderExtraCharges(lCount), typConnection)
                Next
            End With

            ' An empty array yields no SQL, so the result is True with all of the order's rows
            ' deleted.
            If sSQL.Length = 0 Then
                bSuccessful = True
            Else
                bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            bSuccessful = False
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' False whenever an exception occurs.
        Return bSuccessful
    End Function

End Class
