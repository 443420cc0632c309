''' <summary>
''' Maps rows of the PurchaseCreditExtraCharges table to and from cls_PurchaseCredit's array of
''' cls_PurchaseCreditExtraCharges lines. Reads go GetSQL_PurchaseCreditExtraCharges →
''' GetPurchaseCreditExtraCharges → PopulateExtraChargesLines, which calls
''' Populate_PurchaseCreditExtraCharges once per row. Writes go through
''' SavePurchaseCreditExtraCharges, which deletes every stored line of the credit and then inserts
''' each line in the array again. Every method takes the same clsConnectionVars, whose dbcConnector
''' runs the SQL and whose chlHandler receives errors. The GetSQL_ builders only return text, so
''' callers choose how it is executed.
''' </summary>
Public Class clsPurchaseCreditExtraCharges
    Public Shared Function Populate_PurchaseCreditExtraCharges(ByVal dtvLines As DataView,
                                                               ByVal typConnection As clsConnectionVars,
                                                               Optional ByVal iRow As Integer = 0) As cls_PurchaseCreditExtraCharges
        Dim typPurchaseCreditExtraCharges As New cls_PurchaseCreditExtraCharges

        Try

            ' A missing view or table is reported and gives Nothing, so callers must check the
            ' result before using it.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If

            ' An index past the end leaves through Exit Function with the return value never set,
            ' so it also yields Nothing, not an empty line; with 3 rows, iRow 3 returns Nothing.
            If dtvLines.Count <= iRow Then
                Exit Function
            End If

            ' Column names must match the aliases in GetSQL_PurchaseCreditExtraCharges. A failing
            ' conversion, for example DBNull in a numeric column, jumps to the Catch and leaves
            ' the later fields unset.
            With dtvLines.Item(iRow)
                typPurchaseCreditExtraCharges.ID = .Item("ID")
                typPurchaseCreditExtraCharges.PurchaseCreditID = .Item("PurchaseCreditID")
                typPurchaseCreditExtraCharges.ChargeID = .Item("ChargeID")
                typPurchaseCreditExtraCharges.ChargePriority = .Item("ChargePriority")
                typPurchaseCreditExtraCharges.ChargeQuantity = .Item("ChargeQuantity")
                typPurchaseCreditExtraCharges.ChargeTaxID = .Item("ChargeTaxID")
                typPurchaseCreditExtraCharges.TaxRate = .Item("TaxRate")
                typPurchaseCreditExtraCharges.Tax = .Item("Tax")
                typPurchaseCreditExtraCharges.ChargeTotal = .Item("ChargeTotal")
                ' ToString turns DBNull into an empty string, so Comment, ChargeCode and
                ' ChargeDesc survive null columns where the numeric fields would throw.
                typPurchaseCreditExtraCharges.Comment = .Item("Comment").ToString
                typPurchaseCreditExtraCharges.ManualOverride = .Item("ManualOverride")
                typPurchaseCreditExtraCharges.ChargeUOMID = .Item("ChargeUOMID")
                typPurchaseCreditExtraCharges.ChargeRate = .Item("ChargeRate")
                typPurchaseCreditExtraCharges.ProductGroupID = .Item("ProductGroupID")
                ' ChargeCode and ChargeDesc come from the translated lookup columns of the SELECT;
                ' neither insert nor update writes them back.
                typPurchaseCreditExtraCharges._ChargeCode = .Item("ChargeCode").ToString
                typPurchaseCreditExtraCharges._ChargeDesc = .Item("ChargeDesc").ToString
            End With

        Catch ex As Exception
            ' After an exception the partly filled object is still returned rather than Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseCreditExtraCharges
    End Function

    ''' <summary>
    ''' Saves one existing line by its ID through ExecSQL; returns False, after reporting the
    ''' connector's last error, when execution fails.
    ''' </summary>
    Public Shared Function UpdatePurchaseCreditExtraCharges(ByVal typPurchaseCreditExtraCharges As cls_PurchaseCreditExtraCharges,
                               ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim strSQLQuery As String = ""

            strSQLQuery = GetSQL_Update_PurchaseCreditExtraCharges(typPurchaseCreditExtraCharges, typConnection)

            ' Unlike SavePurchaseCreditExtraCharges, which uses ExecTransaction, the single-line
            ' insert and update use ExecSQL.
            blnResult = typConnection.dbcConnector.ExecSQL(strSQLQuery)

            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Adds one line through ExecSQL and returns whether it ran; the line's PurchaseCreditID must
    ''' already be set, as Save does before each insert.
    ''' </summary>
    Public Shared Function InsertPurchaseCreditExtraCharges(ByVal typPurchaseCreditExtraCharges As cls_PurchaseCreditExtraCharges,
                               ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim strSQLQuery As String = ""

            strSQLQuery = GetSQL_Insert_PurchaseCreditExtraCharges(typPurchaseCreditExtraCharges, typConnection)

            blnResult = typConnection.dbcConnector.ExecSQL(strSQLQuery)

            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Builds the INSERT text for one line without running it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseCreditExtraCharges(ByVal typPurchaseCreditExtraCharges As cls_PurchaseCreditExtraCharges,
                                   ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typPurchaseCreditExtraCharges
                ' ID is not in the column list, so whatever ID the object holds is not written.
                strSQL = " INSERT INTO [PurchaseCreditExtraCharges] "
                strSQL &= " ( "
                strSQL &= "  [PurchaseCreditID] "
                strSQL &= ", [ChargeID] "
                strSQL &= ", [ChargePriority] "
                strSQL &= ", [ChargeQuantity] "
                strSQL &= ", [ChargeTaxID] "
                strSQL &= ", [TaxRate] "
                strSQL &= ", [Tax] "
                strSQL &= ", [ChargeTotal] "
                strSQL &= ", [Comment] "
                strSQL &= ", [ManualOverride] "
                strSQL &= ", [ChargeUOMID] "
                strSQL &= ", [ChargeRate] "
                strSQL &= ", [ProductGroupID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' The thirteen values must stay in the same order as the thirteen columns above;
                ' adding a column means adding to both lists.
                strSQL &= "  " & .PurchaseCreditID
                strSQL &= ", " & .ChargeID
                strSQL &= ", " & .ChargePriority
                ' Decimal values use the invariant culture so the separator is always a point:
                ' 12.5 becomes "12.5", never "12,5", which SQL would read as two values.
                strSQL &= ", " & Convert.ToString(.ChargeQuantity, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .ChargeTaxID
                strSQL &= ", " & Convert.ToString(.TaxRate, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & Convert.ToString(.Tax, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & Convert.ToString(.ChargeTotal, System.Globalization.CultureInfo.InvariantCulture)
                ' Comment is the only text value and the only one passed through Str2SQL; the
                ' others are appended as they are.
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                strSQL &= ", " & .ManualOverride
                strSQL &= ", " & .ChargeUOMID
                strSQL &= ", " & Convert.ToString(.ChargeRate, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .ProductGroupID
                strSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure a call to LogCriticalError with the method name is returned instead of a
            ' half-built statement, so a caller that executes the result runs that call.
            strSQL = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod.Name + "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE text that rewrites every stored column of one line.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseCreditExtraCharges(ByVal typPurchaseCreditExtraCharges As cls_PurchaseCreditExtraCharges,
                                   ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typPurchaseCreditExtraCharges
                strSQL = " UPDATE [PurchaseCreditExtraCharges] "
                strSQL &= " SET "
                strSQL &= "  [PurchaseCreditID] = " & .PurchaseCreditID
                strSQL &= ", [ChargeID] = " & .ChargeID
                strSQL &= ", [ChargePriority] = " & .ChargePriority
                strSQL &= ", [ChargeQuantity] = " & Convert.ToString(.ChargeQuantity, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [ChargeTaxID] = " & .ChargeTaxID
                strSQL &= ", [TaxRate] = " & Convert.ToString(.TaxRate, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [Tax] = " & Convert.ToString(.Tax, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [ChargeTotal] = " & Convert.ToString(.ChargeTotal, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                strSQL &= ", [ManualOverride] = " & .ManualOverride
                strSQL &= ", [ChargeUOMID] = " & .ChargeUOMID
                strSQL &= ", [ChargeRate] = " & Convert.ToString(.ChargeRate, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [ProductGroupID] = " & .ProductGroupID
                ' Only the row whose ID equals the object's ID changes; ChargeCode and ChargeDesc
                ' are not written.
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod.Name + "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes by PurchaseCreditID, so every line of the credit is removed at once, not one line.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseCreditExtraCharges(ByVal lPurchaseCreditID As Long,
                               ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [PurchaseCreditExtraCharges] "
            strSQL &= " WHERE "
            strSQL &= " [PurchaseCreditID] = " & lPurchaseCreditID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod.Name + "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT for lines with their translated charge and tax lookups; sCondition is
    ''' appended after the joins.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseCreditExtraCharges(ByVal typConnection As clsConnectionVars,
                               Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL &= "  [PurchaseCreditExtraCharges].[ID] "
            strSQL &= ", [PurchaseCreditExtraCharges].[PurchaseCreditID] "
            strSQL &= ", [PurchaseCreditExtraCharges].[ChargeID] "
            strSQL &= ", [PurchaseCreditExtraCharges].[ChargePriority] "
            strSQL &= ", [PurchaseCreditExtraCharges].[ChargeQuantity] "
            strSQL &= ", [PurchaseCreditExtraCharges].[ChargeTaxID] "
            strSQL &= ", [PurchaseCreditExtraCharges].[TaxRate] "
            strSQL &= ", [PurchaseCreditExtraCharges].[Tax] "
            strSQL &= ", [PurchaseCreditExtraCharges].[ChargeTotal] "
            strSQL &= ", [PurchaseCreditExtraCharges].[Comment] "
            strSQL &= ", [PurchaseCreditExtraCharges].[ManualOverride] "
            strSQL &= ", [PurchaseCreditExtraCharges].[ChargeUOMID] "
            strSQL &= ", [PurchaseCreditExtraCharges].[ChargeRate] "
            strSQL &= ", [PurchaseCreditExtraCharges].[ProductGroupID] "
            ' GetSQL_MLField is given the aliases ChargeParam, ChargeParam_ML and TaxParam_ML used
            ' in the joins below; renaming an alias means changing it in both places. The last
            ' argument is the result column name Populate reads.
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeParam", "ChargeParam_ML", "ChargeCode")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ChargeParam", "ChargeParam_ML", "ChargeDesc")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "ChargeTaxCode")
            ' TaxPercentage, Editable and ChargeTaxCode are selected for callers of the query;
            ' Populate_PurchaseCreditExtraCharges does not read them.
            strSQL &= ", TaxParam.NumField1 AS TaxPercentage "
            strSQL &= ", TaxParam.NumField2 AS Editable "

            strSQL &= " FROM [PurchaseCreditExtraCharges] "
            ' Param is joined twice under different aliases, once for the tax and once for the
            ' charge; LEFT JOIN keeps lines whose IDs have no Param row, giving null lookups.
            strSQL &= " LEFT JOIN Param AS [TaxParam] ON [TaxParam].[ID] = [PurchaseCreditExtraCharges].[ChargeTaxID] "
            strSQL &= " LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] "
            ' The language test sits in the ON clause, so a line with no translation in the
            ' current language is still returned, only with null text; in a WHERE it would drop
            ' the line.
            strSQL &= "       AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            strSQL &= " LEFT JOIN [Param] AS [ChargeParam] ON [ChargeParam].[ID] = [PurchaseCreditExtraCharges].[ChargeID] "
            strSQL &= " LEFT JOIN [Param_ML] AS [ChargeParam_ML] ON ([ChargeParam_ML].[ParamID] = [ChargeParam].[ID] "
            strSQL &= "       AND [ChargeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            ' The condition is appended verbatim, so it must begin with its own WHERE (or ORDER
            ' BY), as GetPurchaseCreditExtraCharges does.
            If sCondition <> "" Then
                strSQL &= sCondition
            End If

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod.Name + "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Replaces typPurchaseCredit.PurchaseCreditExtraCharges with the stored lines of
    ''' typPurchaseCredit.ID.
    ''' </summary>
    Public Shared Sub PopulateExtraChargesLines(ByVal typPurchaseCredit As cls_PurchaseCredit,
                                   ByVal typConnection As clsConnectionVars)
        Try
            ' Get the lines of the PurchaseCredit
            Dim dsLines As DataSet = GetPurchaseCreditExtraCharges(typPurchaseCredit.ID, typConnection)
            ' When nothing is read or no rows come back the Sub exits without touching the array,
            ' so whatever it held before stays.
            If dsLines Is Nothing Then
                Exit Sub
            End If
            If typConnection.dbcConnector.DatasetIsEmpty(dsLines) = DBConnector.TrueFalseErrorType.True Then
                Exit Sub
            End If
            ' Populate the lines array in typPurchaseCredit
            Dim dtvLines As New DataView(dsLines.Tables(0))

            ' ReDim takes the upper bound, so 3 rows give ReDim (2) and indices 0 to 2; without
            ' Preserve, earlier lines are discarded.
            ReDim typPurchaseCredit.PurchaseCreditExtraCharges(dtvLines.Count - 1)
            Dim i As Integer
            Dim objNewLine As cls_PurchaseCreditExtraCharges
            For i = 0 To dtvLines.Count - 1
                objNewLine = Populate_PurchaseCreditExtraCharges(dtvLines, typConnection, i)
                typPurchaseCredit.PurchaseCreditExtraCharges(i) = objNewLine
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads all charge lines of one credit note. A failed read is passed to the error handler.
    ''' </summary>
    Public Shared Function GetPurchaseCreditExtraCharges(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        Dim dsLines As DataSet = Nothing
        Try
            Dim strSQLQuery As String = ""
            Dim strCondition As String = ""

            strCondition = " WHERE PurchaseCreditID = " & lPurchaseCreditID
            strSQLQuery = GetSQL_PurchaseCreditExtraCharges(typConnection, strCondition)

            dsLines = typConnection.dbcConnector.GetDataSet(strSQLQuery)

            ' Only an error result is reported; an empty result set is a normal outcome and is
            ' returned like one with rows.
            If typConnection.dbcConnector.DatasetIsEmpty(dsLines) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            Else
                gcmlFunction.SetDefault(dsLines, "")
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dsLines
    End Function

    ''' <summary>
    ''' Builds its query from the grid definition named grdPurchaseCreditExtraCharge, filling the
    ''' %PurchaseCreditID% and %LangID% placeholders. Returns Nothing when the query fails.
    ''' </summary>
    Public Shared Function GetPurchaseCreditExtraChargesDV(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvPurchaseCreditExtraCharges As DataView = Nothing
        Try
            Dim strSQLQuery As String = ""
            ' The query text comes from the stored grid definition, not from
            ' GetSQL_PurchaseCreditExtraCharges, so its columns follow that definition.
            strSQLQuery = clsGridInfo.GetSQLStatement("WHERE Name = 'grdPurchaseCreditExtraCharge'", typConnection).SQL_Statement
            strSQLQuery = strSQLQuery.Replace("%PurchaseCreditID%", lPurchaseCreditID.ToString)
            strSQLQuery = strSQLQuery.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID.ToString)
            Dim dsExtraCharges As DataSet = typConnection.dbcConnector.GetDataSet(strSQLQuery)

            Dim eResult As DBConnector.TrueFalseErrorType
            eResult = typConnection.dbcConnector.DatasetIsEmpty(dsExtraCharges)

            If eResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dsExtraCharges, "")
                ' ADO.NET rejects AutoIncrement on a column that has a default value, so the
                ' default ID is cleared before auto-increment is switched on.
                dsExtraCharges.Tables(0).Columns("ID").DefaultValue = Nothing
                dsExtraCharges.Tables(0).Columns("ID").AutoIncrement = True
                ' Rows added through the view get IDs counting up from the current clock ticks, a
                ' very large number that differs between calls.
                dsExtraCharges.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
                ' An empty result still gives a view, so a credit with no lines can have lines
                ' added to it.
                dtvPurchaseCreditExtraCharges = New DataView(dsExtraCharges.Tables(0))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvPurchaseCreditExtraCharges
    End Function
    ''' <summary>
    ''' Rewrites all lines of a credit as delete then reinsert, returning True only when the delete
    ''' and every insert succeed.
    ''' </summary>
    Public Shared Function SavePurchaseCreditExtraCharges(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean
        Try
            Dim strSQLQuery As String = ""

            ' Remove existing PurchaseCreditExtraCharges First
            strSQLQuery = GetSQL_Delete_PurchaseCreditExtraCharges(typPurchaseCredit.ID, typConnection)
            ' The delete runs even when the array is empty or Nothing, so saving a credit with no
            ' lines clears its stored lines.
            blnResult = typConnection.dbcConnector.ExecTransaction(strSQLQuery)

            If blnResult = False Then ' There was an issue in removing existing PurchaseCreditExtraCharge
                Return blnResult
            End If

            ' Insert the lines
            If typPurchaseCredit.PurchaseCreditExtraCharges Is Nothing Then
                ' ReDim to -1 makes a zero-length array, so the Length test below cannot fail on
                ' Nothing.
                ReDim typPurchaseCredit.PurchaseCreditExtraCharges(-1)
            End If

            ' No lines to insert counts as success once the delete has run.
            If typPurchaseCredit.PurchaseCreditExtraCharges.Length = 0 Then
                blnResult = True
                Return blnResult
            End If

            Dim i As Integer
            For i = 0 To typPurchaseCredit.PurchaseCreditExtraCharges.Length - 1
                ' Each line is given the credit's ID before its INSERT is built, so lines of a
                ' credit that has just received its ID point to it.
                typPurchaseCredit.PurchaseCreditExtraCharges(i).PurchaseCreditID = typPurchaseCredit.ID
                strSQLQuery = GetSQL_Insert_PurchaseCreditExtraCharges(typPurchaseCredit.PurchaseCreditExtraCharges(i), typConnection)
                blnResult = typConnection.dbcConnector.ExecTransaction(strSQLQuery)
                ' The first failing insert stops the loop and its False is returned; later lines
                ' are not attempted.
                If blnResult = False Then
                    ' There was an issue in saving a PurchaseCreditExtraCharge line
                    Exit For
                End If
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function


End Class
