' Builds a complete import template from one pricing code inside a single database transaction.
' CreateTemplateFromPricingCode loads the pricing code's variables and inserts the template name
' row. It then reads back that row's ID and writes, for each pricing table, a field row and an
' order row, followed by link rows that tie the template to the pricing code and to each table,
' and a set of standard date, quantity and value fields. Every later row carries the template ID
' in NumField1, so the name row must be inserted and re-read first. Parameter values come through
' the shared clsParamVar cache, which is reset after the name insert and again on every exit. A
' failed statement rolls the whole transaction back and the method returns False.
Imports DBProcessing
Imports ManageParameters
Imports CommonLibrary
Imports DBInterface
Imports System.Reflection
Imports ICS_Enums
Imports ICS_Security.clsSecurity
Imports DBConnector
Imports Pricing

Partial Public Class clsImport
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when every insert succeeded and the transaction committed. lTemplateID
    ''' receives the new template's ID as soon as the name row is inserted and is not cleared
    ''' afterwards, so after a later failure it can still hold that ID even though its rows were
    ''' rolled back. On early exits it keeps the caller's value.
    ''' </summary>
    Public Function CreateTemplateFromPricingCode(lPricingCodeID As Long, ByRef lTemplateID As Long) As Boolean
        ' Stays False unless the commit at the end succeeds; every Exit Function, rollback and
        ' Catch path leaves it False.
        Dim bVal As Boolean = False
        Try
            Dim prmNew As cls_Param
            Dim sSQL As String = ""
            ' IDs below 1 skip all work and fall through to return False, and the Finally block
            ' still resets the parameter cache.
            If lPricingCodeID >= 1 Then
                ' Loads the pricing code's tables, captions and flags, passing the False argument
                ' through as given; a Nothing result is handled below.
                Dim objVars As clsNewPricingCodeVariables = Pricing.clsPricingCode.GetPricingCodeVars(lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
                ' -1 marks the field counts as not yet loaded, so they are read from the
                ' parameters object on the first call and reused on later calls on the same
                ' instance.
                If _iNumDateFields = -1 Then
                    _iNumDateFields = _typConnection.prmParameters.GetNumberDateFields
                    _iNumFlagFields = _typConnection.prmParameters.GetNumberFlagFields
                    _iNumNumericFields = _typConnection.prmParameters.GetNumberNumFields
                    _iNumTextFields = _typConnection.prmParameters.GetNumberTextFields
                End If
                ' A Nothing variables object skips template creation entirely: no transaction is
                ' opened and the method returns False.
                If objVars IsNot Nothing Then
                    ' Called with the same variables object that every later step uses, before the
                    ' prefix is chosen and before the transaction begins.
                    PrepareToCreateTemplate(objVars)
                    Dim strPrefix As String = ""
                    ' Chooses a text prefix for the template code from the main pricing type; for
                    ' example, a Warehouse_Storage code described as Pallet Storage gives the code
                    ' IMS Pallet Storage before uniqueness is applied.
                    Select Case objVars.MainPricingType
                        Case enumPricingType.Warehouse_Handling, enumPricingType.Warehouse_Storage, enumPricingType.Customs_Handling, enumPricingType.Declarations
                            strPrefix = "IMS "
                        Case enumPricingType.Freight_Movement
                            strPrefix = "WMS "
                        ' Raw values 0 and 100 are cast to enumPricingType so they can be matched
                        ' here; any pricing type not listed gets an empty prefix, so the code is
                        ' the description alone.
                        Case CType(0, enumPricingType), CType(100, enumPricingType)
                            strPrefix = "TMS "
                        Case Else
                            strPrefix = ""
                    End Select
                    'this essentially creates the Parameters to the IMPORT_TEMPLATE_NAMES table
                    'and will insert the ID from the table into lTemplateID

                    If _typConnection.dbcConnector.BeginTransaction Then

                        ' Any exception from here on rolls back the transaction and returns False
                        ' without being passed to Err_Handler, unlike failures that happen before
                        ' the transaction opens.
                        Try

                            ' strPrefix is reused as a working code buffer from here on, first for
                            ' the template name and later for each table's field, order and link
                            ' codes.
                            strPrefix = strPrefix & objVars.prmPricingCode.Description
                            ' Passes the code through GetUniqueParamCode for the
                            ' IMPORT_TEMPLATE_NAMES class; the re-read after the insert finds the
                            ' new row by this exact code, so it must not match an existing row's
                            ' code.
                            strPrefix = GetUniqueParamCode("IMPORT_TEMPLATE_NAMES", strPrefix)
                            prmNew = New cls_Param
                            ' ID 0 is set on every new parameter row built here; the stored ID of
                            ' the template row is read back by code after the insert rather than
                            ' taken from this object.
                            prmNew.ID = 0
                            prmNew.Code = strPrefix
                            ' The description combines the pricing code's description and code, so
                            ' Pallet Storage with code PS01 gives Pallet Storage (PS01), which is
                            ' then passed through GetUniqueParamDesc for the same class.
                            prmNew.Description = GetUniqueParamDesc("IMPORT_TEMPLATE_NAMES", objVars.prmPricingCode.Description & " (" & objVars.prmPricingCode.Code & ")")
                            ' NumField1 holds the ID returned by looking up
                            ' IMPORT_GENERAL_DESTINATION_TYPE with the search value 1 and the
                            ' return type cast from 24; the final False is passed through as
                            ' given.
                            prmNew.NumField1 = clsParamVar.GetID(_typConnection,
                                                                 "IMPORT_GENERAL_DESTINATION_TYPE",
                                                                 1,
                                                                 CType(24, ReturnTypes),
                                                                 False)
                            ' Produces the insert SQL text for the row; the text is executed
                            ' separately through the connector.
                            sSQL = GetSQL_Insert_Param("IMPORT_TEMPLATE_NAMES", prmNew, _typConnection.chlHandler)

                            ' The name row is the only statement run with ExecTransaction; every
                            ' later statement goes through ExecSQL before the commit or rollback
                            ' below.
                            If _typConnection.dbcConnector.ExecTransaction(sSQL) Then
                                clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_NAMES") 'we are clearing the template_names because we will now need to pick up the record that was just added
                                ' Finds the new row by its code and returns its ID, with the final
                                ' True forcing a fresh load; together with the Reset above, this
                                ' makes the cached class include the row just inserted. Every
                                ' child row below stores this value in NumField1.
                                lTemplateID = clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_NAMES", ReturnTypes.Code, prmNew.Code, ReturnTypes.ID, True)

                                'Retrieving the Export Template Column Type from the IMPORT_TEMPLATE_COLUMN_TYPE parameters class.
                                Dim lExportTypeID As Long
                                ' Holds the import column type mapped from the current table's
                                ' type; it is reused by both the field loop and the link loop.
                                Dim lExportTypeColumnType As enumImportTemplateColumnType
                                ' First pass over the pricing tables: each table gets one
                                ' IMPORT_TEMPLATE_FIELDS row and one IMPORT_TEMPLATE_ORDER row,
                                ' each executed at once, so a failure stops the loop and rolls
                                ' everything back. An empty table list adds none, and the template
                                ' still gets its link and standard rows.
                                For Each aTable As clsNewPricingCodeVariables.clsPricingTable In objVars.lstCodeTables
                                    Dim objCol As clsNewPricingCodeVariables.clsTableSQLInfo = Nothing
                                    Dim sCaption As String = String.Empty
                                    ' Caption choice: a table with exactly one SQL column uses
                                    ' that column's grid caption; with several, the first column
                                    ' whose GeneralType is ValueField is used. If SQLColumns is
                                    ' Nothing or empty, or has no ValueField, the caption falls
                                    ' back to the dominant display caption from the pricing
                                    ' variables.
                                    If aTable.SQLColumns IsNot Nothing Then
                                        If aTable.SQLColumns.Count = 1 Then
                                            objCol = aTable.SQLColumns.FirstOrDefault()
                                        Else
                                            objCol = aTable.SQLColumns.Where(Function(x) x.GeneralType = clsNewPricingCodeVariables.enumGeneralFieldType.ValueField).FirstOrDefault()
                                        End If
                                    End If
                                    If objCol IsNot Nothing Then
                                        sCaption = objCol.GridCaption
                                    Else
                                        sCaption = objVars.GetDominantDisplayCaption(aTable)
                                    End If
                                    ' The field code starts from the table parameter class code
                                    ' and is made unique within IMPORT_TEMPLATE_FIELDS; the
                                    ' table's description is copied unchanged.
                                    strPrefix = aTable.TableParamClass.Code
                                    strPrefix = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", strPrefix)
                                    prmNew = New cls_Param
                                    prmNew.ID = 0
                                    prmNew.Code = strPrefix
                                    prmNew.Description = aTable.TableParamClass.Description
                                    prmNew.NumField1 = lTemplateID
                                    ' TextField1 carries the caption chosen above, so the template
                                    ' field shows the column caption or the dominant display
                                    ' caption.
                                    prmNew.TextField1 = sCaption
                                    ' Translates the pricing table type into an import column
                                    ' type; both lookups below search IMPORT_TEMPLATE_COLUMN_TYPE
                                    ' for the row whose NumField1 equals this value.
                                    lExportTypeColumnType = MapPricingTableToImportColumnType(aTable.TableTypeEnum)
                                    ' NumField3 receives the ID of the matching column-type row,
                                    ' converted to a number with Val.
                                    prmNew.NumField3 = Val(clsParamVar.GetValue(_typConnection,
                                                                                     "IMPORT_TEMPLATE_COLUMN_TYPE",
                                                                                     ReturnTypes.NumField1,
                                                                                     lExportTypeColumnType,
                                                                                     ReturnTypes.ID))
                                    ' The same column-type row's NumField2 is read into
                                    ' lExportTypeID and stored as this field's NumField2.
                                    lExportTypeID = Val(clsParamVar.GetValue(_typConnection,
                                                                                  "IMPORT_TEMPLATE_COLUMN_TYPE",
                                                                                  ReturnTypes.NumField1,
                                                                                  lExportTypeColumnType,
                                                                                  ReturnTypes.NumField2))
                                    prmNew.NumField2 = lExportTypeID
                                    sSQL = GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS", prmNew, _typConnection.chlHandler)
                                    ' Each field row runs as its own statement; on failure the
                                    ' transaction is rolled back and Exit Function returns False,
                                    ' and the Finally block still resets the cache.
                                    If Not _typConnection.dbcConnector.ExecSQL(sSQL) Then
                                        _typConnection.dbcConnector.RollbackTransaction()
                                        Exit Function
                                    End If
                                    ' The order row for the same table gets a code made unique
                                    ' within IMPORT_TEMPLATE_ORDER rather than within the fields
                                    ' class.
                                    strPrefix = aTable.TableParamClass.Code
                                    strPrefix = GetUniqueParamCode("IMPORT_TEMPLATE_ORDER", strPrefix)
                                    prmNew = New cls_Param
                                    prmNew.ID = 0
                                    prmNew.Code = strPrefix
                                    prmNew.Description = aTable.TableParamClass.Description
                                    ' Carries the same template ID as the table's field row, so
                                    ' both rows belong to the one template.
                                    prmNew.NumField1 = lTemplateID
                                    ' NumField2 is read from DATA_TYPE by matching NumField1 to
                                    ' enumDataType.String, so every order row built here gets that
                                    ' same value.
                                    prmNew.NumField2 = Val(clsParamVar.GetValue(_typConnection, "DATA_TYPE", ReturnTypes.NumField1, enumDataType.String))
                                    ' TextField1 keeps the table class code exactly as given,
                                    ' while Code above may have been altered to be unique.
                                    prmNew.TextField1 = aTable.TableParamClass.Code
                                    ' The position is 1-based from the table's index in
                                    ' lstCodeTables; for example, the third table gets 3.
                                    prmNew.NumField10 = objVars.lstCodeTables.IndexOf(aTable) + 1
                                    sSQL = GetSQL_Insert_Param("IMPORT_TEMPLATE_ORDER", prmNew, _typConnection.chlHandler)
                                    If Not _typConnection.dbcConnector.ExecSQL(sSQL) Then
                                        _typConnection.dbcConnector.RollbackTransaction()
                                        Exit Function
                                    End If
                                Next


                                ' Link rows are collected into one SQL batch separated by newlines
                                ' and executed together after the loop. This first row links the
                                ' template to the pricing code itself, with NumField5 set to the
                                ' pricing code ID and NumField10 fixed at 1.
                                prmNew = New cls_Param
                                prmNew.ID = 0
                                prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_LINK_PRICING", objVars.prmPricingCode.Code)
                                prmNew.Description = objVars.prmPricingCode.Description
                                prmNew.NumField1 = lTemplateID
                                prmNew.NumField5 = lPricingCodeID
                                prmNew.NumField10 = 1
                                sSQL = GetSQL_Insert_Param("IMPORT_TEMPLATE_LINK_PRICING", prmNew, _typConnection.chlHandler) & vbNewLine

                                ' Second pass over the same tables adds one link row per table,
                                ' appended to the batch rather than executed one at a time.
                                For Each aTable As clsNewPricingCodeVariables.clsPricingTable In objVars.lstCodeTables
                                    strPrefix = aTable.TableParamClass.Code
                                    ' Codes for these rows are made unique within
                                    ' IMPORT_TEMPLATE_LINK_PRICING, the same class as the pricing
                                    ' code link row above.
                                    strPrefix = GetUniqueParamCode("IMPORT_TEMPLATE_LINK_PRICING", strPrefix)
                                    lExportTypeColumnType = MapPricingTableToImportColumnType(aTable.TableTypeEnum)
                                    prmNew = New cls_Param
                                    prmNew.ID = 0
                                    prmNew.Code = strPrefix
                                    prmNew.Description = aTable.TableParamClass.Description
                                    prmNew.NumField1 = lTemplateID
                                    ' NumField2 is the IMPORT_TEMPLATE_COLUMN_TYPE row ID for the
                                    ' mapped column type, the same value stored as NumField3 on
                                    ' the table's field row.
                                    prmNew.NumField2 = Val(clsParamVar.GetValue(_typConnection,
                                                                                     "IMPORT_TEMPLATE_COLUMN_TYPE",
                                                                                     ReturnTypes.NumField1,
                                                                                     lExportTypeColumnType,
                                                                                     ReturnTypes.ID))
                                    ' NumField3 is the ID of the PRICING_TABLE_TYPE_ENUM row whose
                                    ' NumField1 equals the table's own type, so the link records
                                    ' the table type as well as its mapped column type.
                                    prmNew.NumField3 = Val(clsParamVar.GetValue(_typConnection,
                                                                                     "PRICING_TABLE_TYPE_ENUM",
                                                                                     ReturnTypes.NumField1,
                                                                                     aTable.TableTypeEnum,
                                                                                     ReturnTypes.ID))
                                    sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_LINK_PRICING", prmNew, _typConnection.chlHandler) & vbNewLine

                                Next
                                ' Runs the whole link batch in one call; if it fails, the
                                ' transaction is rolled back, taking the template name, field and
                                ' order rows with it.
                                If Not _typConnection.dbcConnector.ExecSQL(sSQL) Then
                                    _typConnection.dbcConnector.RollbackTransaction()
                                    Exit Function
                                End If
                                'the following adds the standard fields EffectiveDate, EndDate, ReviewDate, MaximumQtyType, MaximumQty, Minumum Value, Fixed Value and Unit value if it is QuantityBreak
                                'If any thing changes in the File Format Table needs to be updated here
                                sSQL = ""
                                'Adding the Effective Date field to the template
                                prmNew = New cls_Param
                                ' sSQL was cleared just above, so this batch holds only the
                                ' standard fields. Each one is built the same way: a unique
                                ' IMPORT_TEMPLATE_FIELDS code, the template ID in NumField1, the
                                ' column-type row ID in NumField3, and direct-value IDs looked up
                                ' by a fixed code in IMPORT_INTO_DIRECT_VALUES.
                                prmNew.ID = 0
                                prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", "EFFECTIVEDATE")
                                prmNew.Description = "Pricing Effective date"
                                prmNew.TextField1 = "Effective date"
                                ' The effective date is the only date field with FlagField2 set to
                                ' 1; the end and review dates get 0.
                                prmNew.FlagField2 = 1
                                prmNew.NumField1 = lTemplateID
                                prmNew.NumField3 = Val(clsParamVar.GetValue(
                                    typConnection:=_typConnection,
                                    sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                    eSearchField:=ReturnTypes.NumField1,
                                    objSearchValue:=enumImportTemplateColumnType.EffectiveDate,
                                    eReturnField:=ReturnTypes.ID,
                                     bForceReloadParam:=False))
                                ' NumField8 and NumField9 are both read from the same
                                ' ED.EffectiveDate entry, so they hold the same value.
                                prmNew.NumField8 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.EffectiveDate"))
                                prmNew.NumField9 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.EffectiveDate"))

                                ' Standard field inserts are appended to one batch with newline
                                ' separators and executed together after the last field is built.
                                sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS",
                                                            prmNew,
                                                            _typConnection.chlHandler) &
                                        vbNewLine

                                'Adding the End Date field to the template
                                prmNew = New cls_Param
                                prmNew.ID = 0
                                prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", "ENDDATE")
                                prmNew.Description = "Pricing End date"
                                prmNew.TextField1 = "End Date"
                                prmNew.FlagField2 = 0
                                prmNew.NumField1 = lTemplateID
                                ' The end date field uses the ExpiryDate column type, and both of
                                ' its direct-value fields read the ED.EndDate entry.
                                prmNew.NumField3 = Val(clsParamVar.GetValue(
                                    typConnection:=_typConnection,
                                    sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                    eSearchField:=ReturnTypes.NumField1,
                                    objSearchValue:=enumImportTemplateColumnType.ExpiryDate,
                                    eReturnField:=ReturnTypes.ID,
                                     bForceReloadParam:=False))
                                prmNew.NumField8 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.EndDate"))
                                prmNew.NumField9 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.EndDate"))
                                sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS",
                                                            prmNew,
                                                            _typConnection.chlHandler) & vbNewLine

                                'Adding the Review Date field to the template
                                prmNew = New cls_Param
                                prmNew.ID = 0
                                ' The review date follows the same pattern, with the ReviewDate
                                ' column type and the ED.ReviewDate entry for both direct-value
                                ' fields.
                                prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", "REVIEWDATE")
                                prmNew.Description = "Pricing review date"
                                prmNew.TextField1 = "Review Date"
                                prmNew.FlagField2 = 0
                                prmNew.NumField1 = lTemplateID
                                prmNew.NumField3 = Val(clsParamVar.GetValue(
                                    typConnection:=_typConnection,
                                    sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                    eSearchField:=ReturnTypes.NumField1,
                                    objSearchValue:=enumImportTemplateColumnType.ReviewDate,
                                    eReturnField:=ReturnTypes.ID,
                                     bForceReloadParam:=False))
                                prmNew.NumField8 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.ReviewDate"))
                                prmNew.NumField9 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.ReviewDate"))
                                sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS",
                                                            prmNew,
                                                            _typConnection.chlHandler) & vbNewLine

                                'Adding the Maximum Qty Type field to the template
                                prmNew = New cls_Param
                                prmNew.ID = 0
                                prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", "MAXQTYTYPE")
                                prmNew.Description = "Maximum Qty Type"
                                prmNew.TextField1 = "Max Qty Type"
                                prmNew.FlagField2 = 0
                                prmNew.NumField1 = lTemplateID
                                ' Maximum quantity type is the only standard field that also sets
                                ' NumField2, taken from the column-type row's NumField2 the same
                                ' way the per-table field rows do.
                                prmNew.NumField2 = Val(clsParamVar.GetValue(
                                    typConnection:=_typConnection,
                                    sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                    eSearchField:=ReturnTypes.NumField1,
                                    objSearchValue:=enumImportTemplateColumnType.MaximumQtyType,
                                    eReturnField:=ReturnTypes.NumField2,
                                     bForceReloadParam:=False))
                                prmNew.NumField3 = Val(clsParamVar.GetValue(
                                    typConnection:=_typConnection,
                                    sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                    eSearchField:=ReturnTypes.NumField1,
                                    objSearchValue:=enumImportTemplateColumnType.MaximumQtyType,
                                    eReturnField:=ReturnTypes.ID,
                                     bForceReloadParam:=False))
                                prmNew.NumField8 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.MaximumQtyType"))
                                prmNew.NumField9 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.MaximumQtyType"))
                                sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS",
                                                            prmNew,
                                                            _typConnection.chlHandler) & vbNewLine

                                'Adding the Maximum Qty field to the template
                                prmNew = New cls_Param
                                prmNew.ID = 0
                                ' Maximum quantity follows the same pattern with MaximumQty and
                                ' ED.MaximumQty, and leaves NumField2 at its default.
                                prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", "MAXQTY")
                                prmNew.Description = "Maximum Qty"
                                prmNew.TextField1 = "Maximum Qty"
                                prmNew.FlagField2 = 0
                                prmNew.NumField1 = lTemplateID
                                prmNew.NumField3 = Val(clsParamVar.GetValue(
                                    typConnection:=_typConnection,
                                    sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                    eSearchField:=ReturnTypes.NumField1,
                                    objSearchValue:=enumImportTemplateColumnType.MaximumQty,
                                    eReturnField:=ReturnTypes.ID,
                                     bForceReloadParam:=False))
                                prmNew.NumField8 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.MaximumQty"))
                                prmNew.NumField9 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.MaximumQty"))
                                sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS",
                                                            prmNew,
                                                            _typConnection.chlHandler) & vbNewLine

                                'Adding the Minimum Value field to the template
                                If Not objVars.IsHideMinimumValue Then
                                    ' This field is added only when the pricing variables do not
                                    ' hide the minimum value. Its caption comes from
                                    ' CaptionWithSuffix with the pricing code's TextField2, the
                                    ' same suffix source as the unit value caption below.
                                    prmNew = New cls_Param
                                    prmNew.ID = 0
                                    prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", "Minimum Value")
                                    prmNew.Description = "Pricing Minimum Value"
                                    prmNew.TextField1 = objVars.CaptionWithSuffix("Minimum", objVars.prmPricingCode.TextField2)
                                    prmNew.FlagField2 = 0
                                    prmNew.NumField1 = lTemplateID
                                    prmNew.NumField3 = Val(clsParamVar.GetValue(
                                        typConnection:=_typConnection,
                                        sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                        eSearchField:=ReturnTypes.NumField1,
                                        objSearchValue:=enumImportTemplateColumnType.MinimumCharge,
                                        eReturnField:=ReturnTypes.ID,
                                        bForceReloadParam:=False))
                                    prmNew.NumField8 = Val(clsParamVar.GetValue(_typConnection,
                                                                                "IMPORT_INTO_DIRECT_VALUES",
                                                                                ReturnTypes.Code,
                                                                                "ED.MinimumValue"))
                                    prmNew.NumField9 = Val(clsParamVar.GetValue(_typConnection,
                                                                                "IMPORT_INTO_DIRECT_VALUES",
                                                                                ReturnTypes.Code,
                                                                                "ED.MinimumValue"))
                                    sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS",
                                                                prmNew,
                                                                _typConnection.chlHandler) & vbNewLine

                                End If

                                'these fields are required when there is a quantity break
                                'If we have more QuantityBreak files we need to go into the File Format Table and check what they have and add them here
                                If objVars.IsQuantityBreak Then

                                    'We need to add all the fields that are available for the QuantityBreak Column Types
                                    'Adding the Export QTY From field to the template
                                    prmNew = New cls_Param
                                    ' Quantity-break fields are added only when IsQuantityBreak is
                                    ' set. All three have FlagField2 set to 1 and set only
                                    ' NumField8, from QB entries, leaving NumField9 at its
                                    ' default.
                                    prmNew.ID = 0
                                    prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", "QtyFrom")
                                    prmNew.Description = "Qty From"
                                    prmNew.TextField1 = "QTY FROM"
                                    prmNew.FlagField2 = 1
                                    prmNew.NumField1 = lTemplateID
                                    prmNew.NumField3 = Val(clsParamVar.GetValue(
                                        typConnection:=_typConnection,
                                        sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                        eSearchField:=ReturnTypes.NumField1,
                                        objSearchValue:=enumImportTemplateColumnType.QtyBreakNumericFrom,
                                        eReturnField:=ReturnTypes.ID,
                                        bForceReloadParam:=False))
                                    prmNew.NumField8 = Val(clsParamVar.GetValue(_typConnection,
                                                                                "IMPORT_INTO_DIRECT_VALUES",
                                                                                ReturnTypes.Code,
                                                                                "QB.QtyFrom"))
                                    sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS",
                                                                prmNew,
                                                                _typConnection.chlHandler) & vbNewLine

                                    'Adding the Export QTY To field to the template
                                    prmNew = New cls_Param
                                    prmNew.ID = 0
                                    prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", "QtyTo")
                                    prmNew.Description = "Qty To"
                                    prmNew.TextField1 = "QTY TO"
                                    prmNew.FlagField2 = 1
                                    prmNew.NumField1 = lTemplateID
                                    prmNew.NumField3 = Val(clsParamVar.GetValue(
                                        typConnection:=_typConnection,
                                        sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                        eSearchField:=ReturnTypes.NumField1,
                                        objSearchValue:=enumImportTemplateColumnType.QtyBreakNumericTo,
                                        eReturnField:=ReturnTypes.ID,
                                        bForceReloadParam:=False))
                                    prmNew.NumField8 = Val(clsParamVar.GetValue(_typConnection,
                                                                                "IMPORT_INTO_DIRECT_VALUES",
                                                                                ReturnTypes.Code,
                                                                                "QB.QtyTo"))
                                    sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS",
                                                                prmNew,
                                                                _typConnection.chlHandler) & vbNewLine

                                    'Adding the Unit Value field to the template
                                    prmNew = New cls_Param
                                    prmNew.ID = 0
                                    prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", "UnitValue")
                                    prmNew.Description = "Unit Value"
                                    ' The unit value caption takes its suffix from TextField2,
                                    ' while the fixed value caption below takes it from
                                    ' TextField1.
                                    prmNew.TextField1 = objVars.CaptionWithSuffix("Per Unit", objVars.prmPricingCode.TextField2)
                                    prmNew.FlagField2 = 1
                                    prmNew.NumField1 = lTemplateID
                                    prmNew.NumField3 = Val(clsParamVar.GetValue(
                                        typConnection:=_typConnection,
                                        sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                        eSearchField:=ReturnTypes.NumField1,
                                        objSearchValue:=enumImportTemplateColumnType.Rate_Per_Unit,
                                        eReturnField:=ReturnTypes.ID,
                                         bForceReloadParam:=False))
                                    prmNew.NumField8 = Val(clsParamVar.GetValue(_typConnection,
                                                                                "IMPORT_INTO_DIRECT_VALUES",
                                                                                ReturnTypes.Code,
                                                                                "QB.ValuePerUnit"))
                                    sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS",
                                                                prmNew,
                                                                _typConnection.chlHandler) & vbNewLine

                                End If

                                'Add the Fixed Value
                                prmNew = New cls_Param
                                ' The fixed value field is added whether or not the code uses
                                ' quantity breaks, with FlagField2 set to 1.
                                prmNew.ID = 0
                                prmNew.Code = GetUniqueParamCode("IMPORT_TEMPLATE_FIELDS", "FixedValue")
                                prmNew.Description = "Fixed Value"
                                ' The caption base depends on IsQuantityBreak: Fixed Value
                                ' alongside the per-unit column, plain Value otherwise; both take
                                ' their suffix from TextField1.
                                If objVars.IsQuantityBreak Then
                                    prmNew.TextField1 = objVars.CaptionWithSuffix("Fixed Value", objVars.prmPricingCode.TextField1)
                                Else
                                    prmNew.TextField1 = objVars.CaptionWithSuffix("Value", objVars.prmPricingCode.TextField1)
                                End If
                                prmNew.FlagField2 = 1
                                prmNew.NumField1 = lTemplateID
                                prmNew.NumField3 = Val(clsParamVar.GetValue(
                                    typConnection:=_typConnection,
                                    sParamName:="IMPORT_TEMPLATE_COLUMN_TYPE",
                                    eSearchField:=ReturnTypes.NumField1,
                                    objSearchValue:=enumImportTemplateColumnType.Rate_Fixed_Price,
                                    eReturnField:=ReturnTypes.ID,
                                     bForceReloadParam:=False))
                                ' Unlike the other standard fields, NumField8 and NumField9 come
                                ' from different entries: QB.FixedValue and ED.FixedValue.
                                prmNew.NumField8 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "QB.FixedValue"))
                                prmNew.NumField9 = Val(clsParamVar.GetValue(_typConnection,
                                                                            "IMPORT_INTO_DIRECT_VALUES",
                                                                            ReturnTypes.Code,
                                                                            "ED.FixedValue"))
                                sSQL &= GetSQL_Insert_Param("IMPORT_TEMPLATE_FIELDS",
                                                            prmNew,
                                                            _typConnection.chlHandler) & vbNewLine
                                ' Executes every standard field insert in one call; a failure here
                                ' also rolls back the template name, field, order and link rows.
                                If Not _typConnection.dbcConnector.ExecSQL(sSQL) Then
                                    _typConnection.dbcConnector.RollbackTransaction()
                                    Exit Function
                                End If
                                ' Only a successful commit sets the result to True; a failed
                                ' commit is followed by an explicit rollback.
                                If _typConnection.dbcConnector.CommitTransaction Then
                                    bVal = True
                                Else
                                    _typConnection.dbcConnector.RollbackTransaction()
                                    bVal = False
                                End If
                            Else
                                ' The template name insert failed, so the transaction is rolled
                                ' back and the result stays False.
                                _typConnection.dbcConnector.RollbackTransaction()
                            End If

                        Catch ex As Exception
                            ' Exceptions inside the transaction end here and are not reported
                            ' through Err_Handler, so the caller only sees False.
                            _typConnection.dbcConnector.RollbackTransaction()
                            bVal = False
                        End Try

                    Else

                    End If
                Else
                End If
            Else
            End If
        Catch ex As Exception
            ' Reached for exceptions outside the inner handler, such as while loading the pricing
            ' variables or field counts, or from a rollback in the inner Catch. The error is
            ' reported with the method name and Critical style, and the method returns False.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Resets the connection's parameter cache on every exit, including the Exit Function
            ' paths, so later lookups do not rely on values cached during this call.
            clsParamVar.Reset(_typConnection)
        End Try
        Return bVal
    End Function


End Class
