' Maps rows of the CustomerOrderExtraCharges table to and from cls_CustomerOrderExtraCharges
' objects, and to and from the charge arrays held on cls_CustomerOrder. Reads go through
' GetSQL_CustomerOrderExtraCharges, which joins the charge, tax, unit and product-group parameters
' and derives display columns. Populate_CustomerOrderExtraCharges then turns the resulting dataset
' into objects one row at a time. Writes are plain SQL text built by the insert and update
' builders and run through the connector. SaveCustomerOrderExtraCharges replaces an order's whole
' set of charges by deleting them and inserting them again. Each method catches exceptions, passes
' them to the connection's error handler and then returns a default or failure value.
Option Explicit On
Option Strict On
Imports DBConnector
Imports CentralHandlerLibrary

''' <summary>
''' Holds only Shared methods and no fields, so it carries no state between calls. Everything a call
''' needs comes from the clsConnectionVars argument: its dbcConnector runs SQL, its chlHandler
''' reports errors and supplies the current language, and its prmParameters reads parameter lists.
''' </summary>
Public Class clsCustomerOrderExtraCharges

    ''' <summary>
    ''' Populates a variable of type cls_CustomerOrderExtraCharges with details based on the clsCustomerOrderExtraCharges structure
    ''' </summary>
    ''' <param name="dtsDataset">Dataset containing the records to populate from</param>
    ''' <param name="typConnection"></param>
    ''' <param name="lRow">Row in the dataset to populate from</param>
    ''' <returns></returns>
    Public Shared Function Populate_CustomerOrderExtraCharges(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_CustomerOrderExtraCharges
        ' Returned as is when the dataset is empty or the emptiness check fails, so callers get a
        ' fresh object rather than Nothing when no row matched.
        Dim typCustomerOrderExtraCharges As New cls_CustomerOrderExtraCharges
        Dim lResult As Long = 0

        Try
            'Check the dataset actually contains records
            lResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' DatasetIsEmpty gives a three-way result. Error is reported here, True (empty) falls
            ' through untouched, and only False (has rows) reads the row.
            If lResult = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf lResult = TrueFalseErrorType.False Then
                'Arrays are 0 indexed! Make sure you pass in the row you EXACTLY require, not 1 off.
                With dtsDataset.Tables(0).Rows(CInt(lRow))
                    ' Each column below is required: a missing column, or a DBNull in a CLng, CInt
                    ' or CDec conversion, throws. The catch reports it and the object comes back
                    ' with only the fields set before that column. The select query wraps the
                    ' pricing and service-type columns in ISNULL, so those never arrive as DBNull.
                    typCustomerOrderExtraCharges.ID = CLng(.Item("ID"))
                    typCustomerOrderExtraCharges.CustomerOrderID = CLng(.Item("CustomerOrderID"))
                    typCustomerOrderExtraCharges.ChargeID = CLng(.Item("ChargeID"))
                    typCustomerOrderExtraCharges.ChargePriority = CInt(.Item("ChargePriority"))
                    typCustomerOrderExtraCharges.ChargeQuantity = CDec(.Item("ChargeQuantity"))
                    typCustomerOrderExtraCharges.ChargeRate = CDec(.Item("ChargeRate"))
                    typCustomerOrderExtraCharges.ChargeUOMID = CLng(.Item("ChargeUOMID"))
                    typCustomerOrderExtraCharges.ChargeTaxID = CLng(.Item("ChargeTaxID"))
                    typCustomerOrderExtraCharges.TaxRate = CDec(.Item("TaxRate"))
                    typCustomerOrderExtraCharges.Tax = CDec(.Item("Tax"))
                    typCustomerOrderExtraCharges.ChargeTotal = CDec(.Item("ChargeTotal"))
                    typCustomerOrderExtraCharges.Comment = .Item("Comment").ToString
                    ' ManualOverride and AutoPopulated are stored as integers and cast to
                    ' YesNoType here, and both builders write them back with CInt, so the round
                    ' trip keeps the numeric value.
                    typCustomerOrderExtraCharges.ManualOverride = CType(CInt(.Item("ManualOverride")), YesNoType)
                    typCustomerOrderExtraCharges.ProductGroupID = CLng((.Item("ProductGroupID")))
                    typCustomerOrderExtraCharges.AutoPopulated = CType(CInt(.Item("AutoPopulated")), YesNoType)
                    typCustomerOrderExtraCharges.AutoPopulatedByContext = CInt(.Item("AutoPopulatedByContext"))
                    typCustomerOrderExtraCharges.AutoPopulatedLinkID = CLng(.Item("AutoPopulatedLinkID"))
                    ' The underscore fields come from derived columns of the select query rather
                    ' than the table itself. ChargeDesc is the resolved description, so the row's
                    ' own Description column is not read here.
                    typCustomerOrderExtraCharges._ChargeCode = .Item("ChargeCode").ToString
                    typCustomerOrderExtraCharges._ChargeDesc = .Item("ChargeDesc").ToString
                    typCustomerOrderExtraCharges._PricingCodeID = CLng(.Item("PricingCodeID"))
                    typCustomerOrderExtraCharges._PricingCodeEnumValue = CInt(.Item("PricingCodeEnumValue"))
                    ' ServiceCodeTypeEnum is optional: a dataset that lacks the column or holds
                    ' DBNull leaves the field at its default. Val parses the text leniently, so
                    ' "2" gives 2 and "abc" gives 0 rather than throwing.
                    If dtsDataset.Tables(0).Columns.Contains("ServiceCodeTypeEnum") Then
                        If Not IsDBNull(.Item("ServiceCodeTypeEnum")) Then
                            typCustomerOrderExtraCharges._ServiceCodeTypeEnum = CInt(Val(.Item("ServiceCodeTypeEnum").ToString))
                        End If
                    End If
                End With
            End If

        Catch Ex As Exception
            ' Exceptions are reported and swallowed, and the partly filled object is still
            ' returned below.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typCustomerOrderExtraCharges

    End Function


    ''' <summary>
    ''' Writes every field of an existing row, matched by its ID, and returns True only when the
    ''' connector reports that the statement ran. Otherwise the connector's last error goes to the
    ''' handler and False is returned.
    ''' </summary>
    Public Shared Function UpdateCustomerOrderExtraCharges(typCustomerOrderExtraCharges As cls_CustomerOrderExtraCharges, typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim sSQL As String = ""
            'Build update SQL
            sSQL = GetSQL_Update_CustomerOrderExtraCharges(typCustomerOrderExtraCharges, typConnection)
            ' If the builder failed, it returns the EXEC LogCriticalError statement instead of an
            ' UPDATE, and that statement is what runs here.
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                blnResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function


    ''' <summary>
    ''' Adds one new row built from the object. The object's ID is not part of the insert, and
    ''' nothing here reads back the row that was created. Success and failure handling match
    ''' UpdateCustomerOrderExtraCharges.
    ''' </summary>
    Public Shared Function InsertCustomerOrderExtraCharges(typCustomerOrderExtraCharges As cls_CustomerOrderExtraCharges, typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim sSQL As String = ""
            'Build insert SQL
            sSQL = GetSQL_Insert_CustomerOrderExtraCharges(typCustomerOrderExtraCharges, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                blnResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function


    ''' <summary>
    ''' Build the insertion SQL for the specified table type
    ''' </summary>
    ''' <param name="typCustomerOrderExtraCharges">Variable of type cls_CustomerOrderExtraCharges containing data</param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetSQL_Insert_CustomerOrderExtraCharges(typCustomerOrderExtraCharges As cls_CustomerOrderExtraCharges, typConnection As clsConnectionVars) As String
        ' Builds a single INSERT by concatenating the object's values into the text. The column
        ' list and the VALUES list must stay in the same order, so add or remove a column in both
        ' places together.
        Dim sSQL As String = ""

        Try

            With typCustomerOrderExtraCharges
                ' The statement starts and ends with spaces, which lets
                ' SaveCustomerOrderExtraCharges join several of them into one batch without
                ' separators.
                sSQL = " INSERT INTO [CustomerOrderExtraCharges] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [CustomerOrderID] "
                sSQL = sSQL & ", [ChargeID] "
                sSQL = sSQL & ", [ChargePriority] "
                sSQL = sSQL & ", [ChargeQuantity] "
                sSQL = sSQL & ", [ChargeRate] "
                sSQL = sSQL & ", [ChargeUOMID] "
                sSQL = sSQL & ", [ChargeTaxID] "
                sSQL = sSQL & ", [TaxRate] "
                sSQL = sSQL & ", [Tax] "
                sSQL = sSQL & ", [ChargeTotal] "
                sSQL = sSQL & ", [Comment] "
                sSQL = sSQL & ", [ManualOverride] "
                sSQL = sSQL & ", [ProductGroupID] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [AutoPopulated] "
                sSQL = sSQL & ", [AutoPopulatedByContext] "
                sSQL = sSQL & ", [AutoPopulatedLinkID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Numeric values are appended through Visual Basic's string conversion with no
                ' quoting, while text fields are passed through the connector's Str2SQL before
                ' being appended.
                sSQL = sSQL & "  " & .CustomerOrderID
                sSQL = sSQL & ", " & .ChargeID
                sSQL = sSQL & ", " & .ChargePriority
                sSQL = sSQL & ", " & .ChargeQuantity
                sSQL = sSQL & ", " & .ChargeRate
                sSQL = sSQL & ", " & .ChargeUOMID
                sSQL = sSQL & ", " & .ChargeTaxID
                sSQL = sSQL & ", " & .TaxRate
                sSQL = sSQL & ", " & .Tax
                sSQL = sSQL & ", " & .ChargeTotal
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                ' Enum values are written as their integer value via CInt, matching how
                ' Populate_CustomerOrderExtraCharges reads them back.
                sSQL = sSQL & ", " & CInt(.ManualOverride)
                sSQL = sSQL & ", " & .ProductGroupID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", " & CInt(.AutoPopulated)
                sSQL = sSQL & ", " & .AutoPopulatedByContext
                sSQL = sSQL & ", " & .AutoPopulatedLinkID
                sSQL = sSQL & " ) "
            End With
        Catch Ex As Exception
            ' On failure the returned text is an EXEC LogCriticalError call naming this method.
            ' Callers still receive runnable SQL and will execute that call instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL

    End Function


    ''' <summary>
    ''' Builds the UPDATE for one row, keyed on the object's ID. Every column written by the insert
    ''' is set again here, in a different order, so changes to the column set must be made in both
    ''' builders.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderExtraCharges(typCustomerOrderExtraCharges As cls_CustomerOrderExtraCharges, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typCustomerOrderExtraCharges
                sSQL = " UPDATE [CustomerOrderExtraCharges] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "   [CustomerOrderID] = " & .CustomerOrderID
                sSQL = sSQL & ", [ChargeID] = " & .ChargeID
                sSQL = sSQL & ", [ChargePriority] = " & .ChargePriority
                sSQL = sSQL & ", [ChargeQuantity] = " & .ChargeQuantity
                sSQL = sSQL & ", [ChargeUOMID] = " & .ChargeUOMID
                sSQL = sSQL & ", [ChargeTaxID] = " & .ChargeTaxID
                sSQL = sSQL & ", [TaxRate] = " & .TaxRate
                sSQL = sSQL & ", [Tax] = " & .Tax
                sSQL = sSQL & ", [ChargeTotal] = " & .ChargeTotal
                sSQL = sSQL & ", [ChargeRate] = " & .ChargeRate
                sSQL = sSQL & ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL = sSQL & ", [ManualOverride] = " & CInt(.ManualOverride)
                sSQL = sSQL & ", [ProductGroupID] = " & .ProductGroupID
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [AutoPopulated] = " & CInt(.AutoPopulated)
                sSQL = sSQL & ", [AutoPopulatedByContext] = " & .AutoPopulatedByContext
                sSQL = sSQL & ", [AutoPopulatedLinkID] = " & .AutoPopulatedLinkID

                ' Only the WHERE on ID limits the update. An ID that matches no row updates
                ' nothing, and the connector is still asked to run the statement.
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = " & .ID
            End With

        Catch Ex As Exception
            ' Same fallback as the insert builder: the failure logging call is returned in place
            ' of the UPDATE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Returns the SQL to select CustomerOrderExtraCharges
    ''' </summary>
    ''' <param name="typConnection">Database connection</param>
    ''' <param name="sCondition">Optional condition clause.  Must be in valid SQL format, 
    ''' eg: "WHERE [CustomerOrderExtraCharges].[ID] = 1" or "WHERE [CustomerOrderExtraCharges].[ID] IN (1,2,3)".   
    ''' If you want to specify a sort order use: "ORDER BY [CustomerOrderExtraCharges].[ID]" etc</param>
    ''' <returns>String</returns>
    Public Shared Function GetSQL_CustomerOrderExtraCharges(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        ' The whole select is wrapped in a derived table given the table's own name, so sCondition
        ' applies to the projected columns. "WHERE [ID] = 5" therefore resolves to the charge's ID
        ' even though the joined Param tables also have ID columns. Conditions may also use
        ' derived columns such as ChargeCode or ServiceCodeTypeEnum.
        Dim sSQL As String = ""

        Try
            sSQL = sSQL & " SELECT * FROM ( "
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [CustomerOrderExtraCharges].[ID] "
            sSQL = sSQL & ", [CustomerOrderID] "
            sSQL = sSQL & ", [ChargeID] "
            ' This helper call is the source of the ChargeCode column read by
            ' Populate_CustomerOrderExtraCharges. The UOM and tax calls below add ChargeUOMCode
            ' and ChargeTaxCode the same way.
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeParam", "ChargeParam_ML", "ChargeCode")
            ' ChargeDesc prefers the description stored on the charge row. When that is an empty
            ' string it uses the charge parameter's text in the current language, and it falls
            ' back to the base parameter description when no language row joined. For example, a
            ' row with Description '' and no Param_ML match shows ChargeParam.Description.
            sSQL = sSQL & ", CASE WHEN [CustomerOrderExtraCharges].[Description] = '' THEN "
            sSQL = sSQL & "       CASE WHEN [ChargeParam_ML].ID IS NULL THEN "
            sSQL = sSQL & "           [ChargeParam].[Description]"
            sSQL = sSQL & "       ELSE "
            sSQL = sSQL & "           [ChargeParam_ML].[Description]"
            sSQL = sSQL & "       END"
            sSQL = sSQL & " ELSE "
            sSQL = sSQL & "       [CustomerOrderExtraCharges].[Description]"
            sSQL = sSQL & " END AS [ChargeDesc] "
            sSQL = sSQL & ", CustomerOrderExtraCharges.[ChargePriority] "
            sSQL = sSQL & ", CustomerOrderExtraCharges.[ChargeQuantity] "
            sSQL = sSQL & ", CustomerOrderExtraCharges.[ChargeRate] "
            sSQL = sSQL & ", CustomerOrderExtraCharges.[ChargeUOMID] "
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "UOMParam", "UOMParam_ML", "ChargeUOMCode")
            sSQL = sSQL & ", CustomerOrderExtraCharges.[ChargeTaxID] "
            sSQL = sSQL & "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "ChargeTaxCode")
            sSQL = sSQL & ", CustomerOrderExtraCharges.[TaxRate] "
            sSQL = sSQL & ", CustomerOrderExtraCharges.[Tax] "
            sSQL = sSQL & ", CustomerOrderExtraCharges.[ChargeTotal] "
            sSQL = sSQL & ", CustomerOrderExtraCharges.[Comment] "
            sSQL = sSQL & ", CustomerOrderExtraCharges.[ManualOverride] "
            sSQL = sSQL & ", PG.Code AS [ProductGroupCode] "
            sSQL = sSQL & ", CustomerOrderExtraCharges.ProductGroupID "
            sSQL = sSQL & ", CustomerOrderExtraCharges.AutoPopulated "
            sSQL = sSQL & ", CustomerOrderExtraCharges.AutoPopulatedByContext "
            sSQL = sSQL & ", CustomerOrderExtraCharges.AutoPopulatedLinkID "
            ' These three columns follow chains of Param links. The charge parameter's Numfield5
            ' points at a pricing code, whose Numfield10 points at a parameter whose Numfield1 is
            ' the pricing enum value. The charge's Numfield2 points at the service code type.
            ' ISNULL turns a broken link anywhere in a chain into 0.
            sSQL = sSQL & ", ISNULL(PCODE.ID,0) AS PricingCodeID "
            sSQL = sSQL & ", ISNULL(PENUM.Numfield1,0) AS PricingCodeEnumValue "
            sSQL = sSQL & ", ISNULL(SERVICECODETYPE.Numfield1,0) AS ServiceCodeTypeEnum "
            ' RowBackColour holds colour text only for rows whose service code type value is 3,
            ' and an empty string otherwise. The colour is looked up from the parameters once,
            ' while the SQL is built, and embedded as a literal, so every matching row gets the
            ' same value.
            sSQL = sSQL & ", CASE WHEN ISNULL(SERVICECODETYPE.Numfield1,0) = " & 3 & " THEN " & vbCrLf
            sSQL = sSQL & "      " & typConnection.dbcConnector.Str2SQL(clsParamVar.GetValue(typConnection, "ICS_SYSTEM_COLOUR", CType(1, ManageParameters.ReturnTypes), "CUSTOMER_ORDER_FREIGHT_COST", CType(15, ManageParameters.ReturnTypes), False, False)) & vbCrLf
            sSQL = sSQL & "ELSE " & vbCrLf
            sSQL = sSQL & "      ''" & vbCrLf
            sSQL = sSQL & " END AS RowBackColour "
            sSQL = sSQL & " FROM [CustomerOrderExtraCharges] "
            ' All joins are LEFT JOINs, so a charge row is returned even when its charge, tax,
            ' unit or product group parameter is missing; the joined columns then come back NULL.
            sSQL = sSQL & "   LEFT JOIN [Param] AS [ChargeParam] "
            sSQL = sSQL & "     ON [ChargeParam].[ID] = [CustomerOrderExtraCharges].[ChargeID] "
            sSQL = sSQL & "   LEFT JOIN [Param_ML] AS [ChargeParam_ML] "
            ' The language ID is embedded at build time, so the multilingual joins resolve text
            ' for the language current when this SQL was built, not when it runs.
            sSQL = sSQL & "     ON ( [ChargeParam_ML].[ParamID] = [ChargeParam].[ID] AND [ChargeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL = sSQL & "   LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [CustomerOrderExtraCharges].[ChargeTaxID] "
            sSQL = sSQL & "   LEFT JOIN [Param_ML] AS [TaxParam_ML] "
            sSQL = sSQL & "     ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL = sSQL & "   LEFT JOIN Param AS UOMParam ON UOMParam.ID = CustomerOrderExtraCharges.ChargeUOMID "
            sSQL = sSQL & "   LEFT JOIN Param_ML AS UOMParam_ML ON UOMParam_ML.ParamID = UOMParam.ID AND UOMParam_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL = sSQL & "   LEFT JOIN Param AS PG ON PG.ID = CustomerOrderExtraCharges.ProductGroupID "
            sSQL = sSQL & "   LEFT JOIN Param_ML AS PG_ML ON (PG_ML.ParamID = PG.ID AND PG_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL = sSQL & "   LEFT JOIN Param PCODE ON PCODE.ID = [ChargeParam].Numfield5 "
            sSQL = sSQL & "   LEFT JOIN Param PENUM ON PENUM.ID = PCODE.Numfield10 "
            sSQL = sSQL & "   LEFT JOIN Param SERVICECODETYPE ON SERVICECODETYPE.ID = ChargeParam.Numfield2 "
            sSQL = sSQL & " ) AS [CustomerOrderExtraCharges] "
            ' sCondition is appended after the closing alias with no separator added. It must
            ' begin with WHERE or ORDER BY, and it needs no leading space because the alias text
            ' already ends in one.
            sSQL = sSQL & sCondition

        Catch Ex As Exception
            ' On failure the logging call replaces the query, so callers receive that statement
            ' instead of the select.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Returns a cls_CustomerOrderExtraCharges object based on the selected CustomerOrderExtraChargesID
    ''' </summary>
    ''' <param name="lCustomerOrderExtraChargesID">ID of the record to get and populate the cls_CustomerOrderExtraCharges object from</param>
    ''' <param name="typConnection"></param>
    ''' <returns>cls_CustomerOrderExtraCharges</returns>
    Public Shared Function GetCustomerOrderExtraCharges(lCustomerOrderExtraChargesID As Long, typConnection As clsConnectionVars) As cls_CustomerOrderExtraCharges
        ' Delegates to the String overload with a WHERE on ID; the Long parameter type is what
        ' selects this overload. When no row has that ID, the result is a fresh, unfilled object
        ' rather than Nothing.
        Dim typCustomerOrderExtraCharges As New cls_CustomerOrderExtraCharges
        Try
            typCustomerOrderExtraCharges = GetCustomerOrderExtraCharges(" WHERE [ID] = " & lCustomerOrderExtraChargesID, typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderExtraCharges
    End Function

    ''' <summary>
    ''' Returns a cls_CustomerOrderExtraCharges object representing the service code that matches the required enum value
    ''' </summary>
    ''' <param name="eMatchingEnumValue"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>cls_CustomerOrderExtraCharges</returns>
    Public Shared Function GetExtraChargeServiceCode(eMatchingEnumValue As Integer, typConnection As clsConnectionVars) As cls_CustomerOrderExtraCharges

        ' Finds the active SERVICE_CODE parameter whose pricing code chain ends at the given enum
        ' value, following the PCODE and PENUM joins of the select query in reverse. The match is
        ' shaped as a new, unsaved, auto-populated charge.
        Dim typCustomerOrderExtraCharges As New cls_CustomerOrderExtraCharges

        Try
            Dim sSQL As String = ""
            Dim dstData As DataSet
            Dim drvData As DataRowView

            ' This is a filter passed to GetParamDataset, not a full query. Numfield5 must name a
            ' parameter whose NumField10 names a parameter with NumField1 equal to the enum value.
            ' For example, with enum value 4, a service code qualifies only if that two-step chain
            ' reaches a parameter whose NumField1 is 4.
            sSQL = " Active = 1 "
            sSQL &= " AND Numfield5 IN ("
            sSQL &= " SELECT ID FROM [Param] WHERE NumField10 IN ("
            sSQL &= " SELECT ID FROM [Param] WHERE NumField1 = " & eMatchingEnumValue
            sSQL &= " )) "
            dstData = typConnection.prmParameters.GetParamDataset("SERVICE_CODE", True, False, sSQL)
            'Check the dataset actually contains records
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Each row overwrites the same object, so when several service codes match,
                    ' the last row in the default view's order wins. With no match the object
                    ' stays unfilled.
                    For Each drvData In dstData.Tables(0).DefaultView
                        typCustomerOrderExtraCharges.ChargeID = CLng(drvData.Item("ID"))
                        typCustomerOrderExtraCharges._ChargeDesc = CStr(drvData.Item("Description"))
                        typCustomerOrderExtraCharges._ChargeCode = CStr(drvData.Item("Code"))
                        ' The charge is marked auto-populated and not manually overridden.
                        ' Quantity, rate, tax, totals and CustomerOrderID are not set here;
                        ' SaveCustomerOrderExtraCharges assigns CustomerOrderID when saving.
                        typCustomerOrderExtraCharges.AutoPopulated = YesNoType.Yes
                        typCustomerOrderExtraCharges.ManualOverride = YesNoType.No
                        typCustomerOrderExtraCharges.ProductGroupID = CLng(drvData.Item("Numfield3"))
                        typCustomerOrderExtraCharges.ChargeUOMID = CLng(drvData.Item("Numfield4"))
                        typCustomerOrderExtraCharges.Description = CStr(drvData.Item("Description"))
                        typCustomerOrderExtraCharges._PricingCodeEnumValue = eMatchingEnumValue
                        ' _PricingCodeID takes the pricing code ID straight from Numfield5.
                        ' _ServiceCodeTypeID holds the service type parameter's ID from Numfield2,
                        ' not the enum value that the select query exposes as ServiceCodeTypeEnum.
                        typCustomerOrderExtraCharges._PricingCodeID = CLng(drvData.Item("Numfield5"))
                        typCustomerOrderExtraCharges._ServiceCodeTypeID = CLng(drvData.Item("Numfield2"))
                    Next
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typCustomerOrderExtraCharges

    End Function


    ''' <summary>
    ''' Returns a cls_CustomerOrderExtraCharges record from the requested search clause
    ''' </summary>
    ''' <param name="sSearchClause">Search clause to apply</param>
    ''' <param name="typConnection"></param>
    ''' <returns>Returns a cls_CustomerOrderExtraCharges variable containing the details from the specified record</returns>
    Public Shared Function GetCustomerOrderExtraCharges(sSearchClause As String, typConnection As clsConnectionVars) As cls_CustomerOrderExtraCharges

        ' Reads only the first row of the result: extra matches are ignored, and with no match
        ' Populate returns an unfilled object. An ORDER BY in the clause therefore decides which
        ' row is returned.
        Dim typCustomerOrderExtraCharges As New cls_CustomerOrderExtraCharges
        Try
            Dim sSQL As String = ""
            'Build SQL
            sSQL = GetSQL_CustomerOrderExtraCharges(typConnection, sSearchClause)
            typCustomerOrderExtraCharges = Populate_CustomerOrderExtraCharges(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderExtraCharges

    End Function


    ''' <summary>
    ''' Returns a dataset of extra charges for the specified customer order.
    ''' </summary>
    ''' <param name="typCustomerOrder">cls_CustomerOrder containing the CustomerOrderID to get the extra charges for</param>
    ''' <param name="typConnection">clsConnectionVars Database Connection to use</param>
    ''' <returns>Dataset containing the extra charges for the customer order</returns>
    Public Shared Function GetCustomerExtraChargesDataset(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars) As DataSet
        ' Runs the select once and uses the same dataset twice. It is returned to the caller and
        ' also loaded into the order's CustomerOrderExtraCharges array, replacing whatever the
        ' order held. On an exception the caller gets the function's implicit return value,
        ' Nothing.
        Try
            Dim sSQL As String = ""

            'build the sql for the extra charges
            sSQL = GetSQL_CustomerOrderExtraCharges(typConnection, "WHERE CustomerOrderID = " & typCustomerOrder.ID)
            Dim DSExtraCharges As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            'Set allnone to default value
            gcmlFunction.SetDefault(DSExtraCharges, "")
            'Populate typCustomerOrder's extra charges array so we already have the data from a single event
            PopulateCustomerExtraCharges(DSExtraCharges, typCustomerOrder, typConnection)

            GetCustomerExtraChargesDataset = DSExtraCharges

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Populates the CustomerOrderExtraCharges array within the specified customer order
    ''' </summary>
    ''' <param name="typCustomerOrder">cls_CustomerOrder containing the CustomerOrderExtraCharges to populate</param>
    ''' <param name="typConnection">clsConnectionVars Database Connection to use</param>
    ''' <returns>Boolean indicating success or failure</returns>
    Public Shared Function PopulateCustomerExtraCharges(dtsDataset As DataSet, typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars) As Boolean
        Try

            ' Starting from an empty array discards any charges already on the order, so an empty
            ' dataset leaves the order with zero charges rather than Nothing.
            typCustomerOrder.CustomerOrderExtraCharges = {}
            'Set All none to default
            gcmlFunction.MakeDefault(dtsDataset, "")
            'Populate base array
            For i = 0 To dtsDataset.Tables(0).Rows.Count - 1
                ' The array grows by one slot per row, with Preserve keeping earlier entries, so
                ' index i always matches dataset row i.
                ReDim Preserve typCustomerOrder.CustomerOrderExtraCharges(0 To i)
                Dim cloExtraCharge As cls_CustomerOrderExtraCharges = Populate_CustomerOrderExtraCharges(dtsDataset, typConnection, i)
                ' The order's ID overrides the row's value so every entry points at the order
                ' being populated.
                cloExtraCharge.CustomerOrderID = typCustomerOrder.ID
                typCustomerOrder.CustomerOrderExtraCharges(i) = cloExtraCharge
            Next
            'Success
            Return True

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            ' Any charges added before the failure remain in the array.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves unsaved CustomerOrderExtraCharges for the specified customer order
    ''' </summary>
    ''' <param name="typCustomerOrder">cls_CustomerOrder containing the CustomerOrderExtraCharges to save</param>
    ''' <param name="typConnection">clsConnectionVars Database Connection to use</param>
    ''' <returns>Boolean indicating success or failure</returns>
    Public Shared Function SaveCustomerOrderExtraCharges(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars) As Boolean
        ' Replaces the order's stored charges with the in-memory array. All rows for the order are
        ' deleted first, then each array entry is inserted again. Rows are never updated in place,
        ' and the inserts do not carry the IDs the entries were loaded with.
        Dim blnTransResult As Boolean
        Try
            'First, we want to delete all the existing CustomerOrderExtraCharges for this order so we just save the current array
            Dim sSQL As String = ""
            'Delete Existing Extra Charges within the Transaction
            sSQL = "DELETE FROM CustomerOrderExtraCharges WHERE CustomerOrderID = " & typCustomerOrder.ID
            ' The delete runs through its own ExecTransaction call. If it fails, nothing is
            ' inserted and False is returned.
            blnTransResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            With typCustomerOrder
                sSQL = ""
                'Loop Through Array and Save Extra Charges
                If blnTransResult = False Then Return False
                ' A Nothing array means the order should have no charges, so success is reported
                ' right after the delete.
                If .CustomerOrderExtraCharges Is Nothing Then
                    Return True
                Else
                    ' Every insert is appended to one string, so all new rows go to the database
                    ' in a single ExecTransaction call. Each entry's CustomerOrderID is set to the
                    ' order's ID first, which also changes the objects in the caller's array.
                    For i = 0 To .CustomerOrderExtraCharges.Length - 1
                        .CustomerOrderExtraCharges(i).CustomerOrderID = .ID
                        sSQL &= GetSQL_Insert_CustomerOrderExtraCharges(.CustomerOrderExtraCharges(i), typConnection)
                    Next
                End If
                ' An empty array leaves the string empty, which counts as success without another
                ' database call.
                If sSQL.Length = 0 Then blnTransResult = True Else blnTransResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End With
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            blnTransResult = False
        End Try
        Return blnTransResult
    End Function


End Class
