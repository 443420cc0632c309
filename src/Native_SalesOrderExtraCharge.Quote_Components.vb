' Loads, saves and builds SQL for the extra charges on a quote sales order, stored in the
' SalesOrderExtraCharge_Quote table. Reads go from GetSQL_SalesOrderExtraCharge through
' DBConnector's GetDataSet into Populate_SalesOrderExtraCharge, which maps one row to a
' cls_SalesOrderExtraCharge. PopulateSalesOrderExtraCharges repeats that mapping for every row and
' fills the order's SalesOrderExtraCharges array. SaveSalesOrderExtraCharges first deletes the
' order's stored charges, then inserts the array's entries as one batch. Every method reports
' failures through the connection's chlHandler.Err_Handler and returns a default value (False, an
' empty object, Nothing or a logging statement) instead of throwing.
Imports DBConnector
Imports ManageParameters

Public Class clsSalesOrderExtraCharge_Quote

    ''' <summary>
    ''' Maps row lRow of the first table to a new object; lRow defaults to 0, so single-record
    ''' callers read only the first row even when the query matched several.
    ''' </summary>
    Public Shared Function Populate_SalesOrderExtraCharge(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Int64 = 0) As cls_SalesOrderExtraCharge
        Dim typSalesOrderExtraCharge As New cls_SalesOrderExtraCharge
        Try
            'Logic to populate SalesOrderExtraCharge object
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' When the dataset is empty, no case matches and the freshly constructed object
                ' with its default field values is returned.
                Case TrueFalseErrorType.False
                    '//assigning
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' These direct assignments convert the cell values, so a DBNull in any of
                        ' these columns raises a cast exception; the Catch reports it and the
                        ' object comes back partly filled.
                        typSalesOrderExtraCharge.ID = .Item("ID")
                        typSalesOrderExtraCharge.SalesOrderID = .Item("SalesOrderID")
                        typSalesOrderExtraCharge.ChargeID = .Item("ChargeID")
                        typSalesOrderExtraCharge.ChargeTaxID = .Item("ChargeTaxID")
                        typSalesOrderExtraCharge.Tax = .Item("Tax")
                        typSalesOrderExtraCharge.ChargeTotal = .Item("ChargeTotal")
                        typSalesOrderExtraCharge.LocalChargeTotal = .Item("LocalChargeTotal")
                        typSalesOrderExtraCharge.DiscPercent = .Item("DiscPercent")
                        typSalesOrderExtraCharge.DiscAmount = .Item("DiscAmount")
                        ' ToString turns a DBNull code or description from the outer joins into an
                        ' empty string, so charges without a matching parameter still load.
                        typSalesOrderExtraCharge._ChargeCode = .Item("ChargeCode").ToString
                        typSalesOrderExtraCharge._ChargeDesc = .Item("ChargeDesc").ToString
                    End With
                Case TrueFalseErrorType.Error
                    '//Handle Error...
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select

        Catch oException As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, oException, vbCritical)
        End Try
        Return typSalesOrderExtraCharge
    End Function
    ''' <summary>
    ''' Returns True only when ExecSQL reports success; a failed execution is reported using the
    ''' connector's stored exception.
    ''' </summary>
    Public Shared Function UpdateSalesOrderExtraCharge(ByVal typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_SalesOrderExtraCharge(typSalesOrderExtraCharge, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bResult = True
            Else
                '//Handle Error...
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, oException, vbCritical)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Same flow as UpdateSalesOrderExtraCharge, but it runs the INSERT text.
    ''' </summary>
    Public Shared Function InsertSalesOrderExtraCharge(ByVal typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_SalesOrderExtraCharge(typSalesOrderExtraCharge, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bResult = True
            Else
                '//Handle Error...
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, oException, vbCritical)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Builds a single INSERT without the ID column, so it can be concatenated with others into one
    ''' batch, as SaveSalesOrderExtraCharges does.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesOrderExtraCharge(ByVal typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typSalesOrderExtraCharge
                sSQL = " INSERT INTO [SalesOrderExtraCharge_Quote] "
                sSQL &= " ( "
                sSQL &= "  [SalesOrderID] "
                sSQL &= ", [ChargeID] "
                sSQL &= ", [ChargeTaxID] "
                sSQL &= ", [Tax] "
                sSQL &= ", [ChargeTotal] "
                sSQL &= ", [LocalChargeTotal] "
                sSQL &= ", [DiscPercent] "
                sSQL &= ", [DiscAmount] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .SalesOrderID
                sSQL &= ", " & .ChargeID
                sSQL &= ", " & .ChargeTaxID
                ' The invariant culture keeps "." as the decimal separator, so a Tax of 1.5 is
                ' written as 1.5 and not as 1,5, which would add an extra value to the list.
                sSQL &= ", " & Convert.ToString(.Tax, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.ChargeTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.LocalChargeTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.DiscPercent, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.DiscAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " ) "
            End With
        Catch oException As Exception
            ' On failure the caller receives an EXEC of LogCriticalError with this method's name
            ' instead of an empty string, so executing the result still runs a statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, oException, vbCritical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Writes every column except ID, and ID selects the row, so the object must come from a loaded
    ''' record.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderExtraCharge(ByVal typSalesOrderExtraCharge As cls_SalesOrderExtraCharge, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typSalesOrderExtraCharge
                sSQL = " UPDATE [SalesOrderExtraCharge_Quote] "
                sSQL &= " SET "
                sSQL &= "  [SalesOrderID] = " & .SalesOrderID
                sSQL &= ", [ChargeID] = " & .ChargeID
                sSQL &= ", [ChargeTaxID] = " & .ChargeTaxID
                sSQL &= ", [Tax] = " & Convert.ToString(.Tax, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [ChargeTotal] = " & Convert.ToString(.ChargeTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [LocalChargeTotal] = " & Convert.ToString(.LocalChargeTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [DiscPercent] = " & Convert.ToString(.DiscPercent, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [DiscAmount] = " & Convert.ToString(.DiscAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " WHERE [ID] = " & .ID
            End With
        Catch oException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, oException, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended as is after the outer query, so it must be a complete clause such as
    ''' "WHERE ...", or empty to return all rows.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderExtraCharge(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            ' The inner select is wrapped in a derived table given the table's own name, so
            ' sCondition can filter on computed or aliased columns such as NetTotal or ChargeCode
            ' as well as on stored ones.
            sSQL = " SELECT * FROM ( "
            sSQL &= " SELECT "
            ' ID is qualified because the joined Param tables also have an ID column.
            sSQL &= "  [SalesOrderExtraCharge_Quote].[ID] "
            sSQL &= ", [SalesOrderID] "
            sSQL &= ", [ChargeID] "
            sSQL &= ", [ChargeTaxID] "
            sSQL &= ", [Tax] "
            sSQL &= ", [ChargeTotal] "
            sSQL &= ", [LocalChargeTotal] "
            sSQL &= ", [DiscPercent] "
            sSQL &= ", [DiscAmount] "
            ' For example, ChargeTotal 100, Tax 10 and DiscAmount 5 give a NetTotal of 105.
            sSQL &= ", [ChargeTotal] + [Tax] - [DiscAmount] AS [NetTotal] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeParam", "ChargeParam_ML", "ChargeCode")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ChargeParam", "ChargeParam_ML", "ChargeDesc")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "ChargeTaxCode")
            ' NonEditable, _isCost and _isFreight stay in the dataset for its users;
            ' Populate_SalesOrderExtraCharge does not read them.
            sSQL &= ", ChargeParam.FlagField1 AS NonEditable" & vbCrLf
            ' isnull returns 0 for both flags when the charge parameter has no linked charge-type
            ' parameter.
            sSQL &= ", isnull( ChgTypeParam.FlagField1, 0) as _isCost " & vbCrLf
            sSQL &= ", isnull( ChgTypeParam.FlagField2, 0) as _isFreight " & vbCrLf
            sSQL &= " FROM [SalesOrderExtraCharge_Quote] "
            sSQL &= "   LEFT JOIN [Param] AS [ChargeParam] "
            sSQL &= "     ON [ChargeParam].[ID] = [SalesOrderExtraCharge_Quote].[ChargeID] "
            sSQL &= "   LEFT JOIN [Param_ML] AS [ChargeParam_ML] "
            ' Joining on the current language as well as the parameter keeps at most the current
            ' language's text per parameter, and the LEFT JOIN keeps a charge that has no
            ' translation.
            sSQL &= "     ON ( [ChargeParam_ML].[ParamID] = [ChargeParam].[ID] AND [ChargeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL &= "   LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [SalesOrderExtraCharge_Quote].[ChargeTaxID] "
            sSQL &= "   LEFT JOIN [Param_ML] AS [TaxParam_ML] "
            sSQL &= "     ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL &= "  LEFT JOIN dbo.[Param] as ChgTypeParam on ChgTypeParam.id = [ChargeParam].numfield3 " & vbCrLf
            sSQL &= " ) AS [SalesOrderExtraCharge_Quote] "
            sSQL &= sCondition
        Catch oException As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, oException, vbCritical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSalesOrderExtraCharge(ByVal lSalesOrderExtraChargeID As Int64, ByVal typConnection As clsConnectionVars) As cls_SalesOrderExtraCharge
        Dim typSalesOrderExtraCharge As New cls_SalesOrderExtraCharge
        Try

            ' Delegates to the clause-based overload with a WHERE on the charge's own ID.
            typSalesOrderExtraCharge = GetSalesOrderExtraCharge(" WHERE [ID] = " & lSalesOrderExtraChargeID, typConnection)
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, oException, vbCritical)
        End Try
        Return typSalesOrderExtraCharge
    End Function

    Public Shared Function GetSalesOrderExtraCharge(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SalesOrderExtraCharge
        Dim typSalesOrderExtraCharge As New cls_SalesOrderExtraCharge
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_SalesOrderExtraCharge(typConnection, sSearchClause)
            ' Runs the built query and maps only its first row; no match gives an empty object.
            typSalesOrderExtraCharge = Populate_SalesOrderExtraCharge(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, oException, vbCritical)
        End Try
        Return typSalesOrderExtraCharge
    End Function

    Public Shared Function GetSalesOrderExtraCharges(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As DataSet
        Try

            Dim sSQL As String = ""
            ' Loads every charge row of the given order, including the computed and flag columns.
            sSQL = GetSQL_SalesOrderExtraCharge(typConnection, "WHERE SalesOrderID = " & typSalesOrder.ID)
            Dim dtsSalesOrderExtraCharge As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' The dataset is passed through SetDefault and then through MakeDefault (inside
            ' PopulateSalesOrderExtraCharges) before being returned to the caller.
            Mod_GlobalVariables.gcmlFunction.SetDefault(dtsSalesOrderExtraCharge, "")
            PopulateSalesOrderExtraCharges(dtsSalesOrderExtraCharge, typSalesOrder, typConnection)
            Return dtsSalesOrderExtraCharge
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, oException, vbCritical)
        End Try
        ' Reached only after an exception, so callers must handle Nothing.
        Return Nothing
    End Function
    ''' <summary>
    ''' Replaces the order's charge array with one object per dataset row, and the rows MakeDefault
    ''' adds are mapped too; returns False after an exception, in which case the array may be partly
    ''' filled.
    ''' </summary>
    Public Shared Function PopulateSalesOrderExtraCharges(ByVal dtsDataset As DataSet, ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try

            '//dataset ok, loop thru the data
            ReDim typSalesOrder.SalesOrderExtraCharges(-1)
            'add default empty row
            Mod_GlobalVariables.gcmlFunction.MakeDefault(dtsDataset, "")
            For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                ' The array grows one slot per row, so after the loop its length equals the row
                ' count.
                ReDim Preserve typSalesOrder.SalesOrderExtraCharges(i)
                Dim typSalesOrderExtraCharge As cls_SalesOrderExtraCharge
                typSalesOrderExtraCharge = Populate_SalesOrderExtraCharge(dtsDataset, typConnection, i)
                ' Overwrites the loaded SalesOrderID with the order's ID, so each array entry
                ' points at the order passed in.
                typSalesOrderExtraCharge.SalesOrderID = typSalesOrder.ID
                typSalesOrder.SalesOrderExtraCharges(i) = typSalesOrderExtraCharge
            Next
            Return True
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, oException, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the order's stored charges as a whole: the deletion and the re-insertion are two
    ''' separate ExecTransaction calls, and the second runs only if the first succeeds.
    ''' </summary>
    Public Shared Function SaveSalesOrderExtraCharges(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Try

            Dim sSQL As String = ""
            ' Removes every existing row for the order first, so charges removed from the array
            ' are not kept.
            sSQL = "DELETE FROM SalesOrderExtraCharge_Quote WHERE SalesOrderID = " & typSalesOrder.ID
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            sSQL = ""
            If Not bResult Then Return False
            For i As Integer = 0 To typSalesOrder.SalesOrderExtraCharges.Length - 1
                With typSalesOrder
                    .SalesOrderExtraCharges(i).SalesOrderID = .ID
                    ' Each entry is stamped with the order's ID before its INSERT is built, and
                    ' the statements are appended into one string so they run in a single
                    ' transaction.
                    sSQL &= GetSQL_Insert_SalesOrderExtraCharge(.SalesOrderExtraCharges(i), typConnection)
                End With
            Next
            ' An empty array produces no SQL, which counts as success because the deletion already
            ' completed.
            If sSQL.Length = 0 Then
                bResult = True
            Else
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
        Catch oException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, oException, vbCritical)
        End Try
        Return bResult
    End Function

End Class
