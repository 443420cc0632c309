' Copies, deletes and loads import templates held as rows of the Param table, where one
' IMPORT_TEMPLATE_NAMES row names a template and its IMPORT_TEMPLATE_FIELDS, IMPORT_TEMPLATE_ORDER
' and IMPORT_TEMPLATE_LINK_PRICING rows point back to that row's ID through Numfield1.
' CopyToNewTemplate and DeleteTemplate change these rows inside one database transaction each.
' Both GetSQL_Insert_Param overloads build their column list from the per-type field counts kept
' in the _iNum fields, and CopyToNewTemplate loads those counts first. The cached Param values in
' clsParamVar are reset around each change so that later lookups see the written rows.
' LoadImportTemplate reads the rows back into _typTemplateName and _TemplateMaps.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ICS_Security
Imports ManageParameters
Imports Pricing

Partial Public Class clsImport
    Implements IDisposable

#Region "Public Variables"

#End Region

#Region "Private Variables"

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Clone all Param information about the current template to a new one
    ''' </summary>
    Public Function CopyToNewTemplate(ByVal sNewTemplateCode As String) As Boolean
        ' Holds the ID of the new IMPORT_TEMPLATE_NAMES row; every copied child row gets it in
        ' Numfield1.
        Dim aParamTableID As Long
        ' Tracks whether the Catch block still has to roll back; it is cleared just before the
        ' explicit commit or rollback so the transaction is never ended twice.
        Dim bTransactionOpen As Boolean

        Try

            ' With no current template there is nothing to copy, and the function returns its
            ' default False.
            If TemplateID = 0 Then Exit Function

            Dim sSQL As String = ""
            Dim dv As DataView
            Dim sCode As String = ""

            ' The cache is dropped first so the name and code checks below see the current
            ' database rows and not stale cached values.
            clsParamVar.Reset(_typConnection)

            ' A value of -1 marks the field counts as not yet loaded; GetSQL_Insert_Param needs
            ' them to know how many TextField, NumField, FlagField and DateField columns to write.
            If _iNumDateFields = -1 Then
                _iNumDateFields = _typConnection.prmParameters.GetNumberDateFields
                _iNumFlagFields = _typConnection.prmParameters.GetNumberFlagFields
                _iNumNumericFields = _typConnection.prmParameters.GetNumberNumFields
                _iNumTextFields = _typConnection.prmParameters.GetNumberTextFields
            End If

            ' Check the name it's not in the DB
            If clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_NAMES", ReturnTypes.Code, sNewTemplateCode, ReturnTypes.Code) <> "" Then Exit Function

            ' An existing name row with the requested code stops the copy above with False before
            ' any transaction is opened.
            Dim lPriority As Long

            ' The function's return value carries the running success state from here on; each
            ' later step runs only while it is still True.
            CopyToNewTemplate = _typConnection.dbcConnector.BeginTransaction
            If CopyToNewTemplate = False Then Exit Function
            bTransactionOpen = True

            ' The value read for TemplateID from NumField1 of the names entry is carried into
            ' Numfield1 of the new name row, so the copy keeps the same setting.
            lPriority = CLng(Val(clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_NAMES", ReturnTypes.Code, CObj(TemplateID), ReturnTypes.NumField1).ToString))

            ' Write first param IMPORT_TEMPLATE_NAMES
            sSQL = " SELECT * FROM "
            ' The source template's field rows are read before the new name row exists, so the
            ' query cannot pick up rows of the copy.
            sSQL &= " Param WHERE Param = 'IMPORT_TEMPLATE_FIELDS' AND Numfield1 = " & Me.TemplateID

            ' The DataView rows are edited in place below and used only to build INSERT
            ' statements; the edits are not saved back through the view.
            dv = _typConnection.dbcConnector.GetDataView(sSQL)

            ' The new name row gets Code and Description both set to the new template code, and
            ' IsModified and Active both set to 1.
            sSQL = " INSERT INTO [Param] " & vbNewLine
            sSQL &= " ([Param],[Code],[Description],[IsModified],[LastUpdated],[UserID],[Active],[Numfield1]) " & vbNewLine
            sSQL &= " VALUES " & vbNewLine
            sSQL &= "(" & _typConnection.dbcConnector.Str2SQL("IMPORT_TEMPLATE_NAMES") & vbNewLine
            sSQL &= "," & _typConnection.dbcConnector.Str2SQL(sNewTemplateCode) & vbNewLine
            sSQL &= "," & _typConnection.dbcConnector.Str2SQL(sNewTemplateCode) & vbNewLine
            sSQL &= ",1" & vbNewLine
            sSQL &= ",GETDATE() " & vbNewLine
            sSQL &= "," & _typConnection.chlHandler.UserID.ToString & vbNewLine
            sSQL &= ",1" & vbNewLine
            sSQL &= "," & lPriority.ToString & vbNewLine
            sSQL &= ") "

            If _typConnection.dbcConnector.ExecSQL(sSQL) Then
                ' Identity gives the ID generated by this INSERT; a result of zero or less counts
                ' as failure, and the field, order and pricing rows are then not written.
                aParamTableID = _typConnection.dbcConnector.Identity

                CopyToNewTemplate = (aParamTableID > 0)
            Else
                CopyToNewTemplate = False
                ' The failure is reported here, and again by the shared check after the loops,
                ' which then rolls back.
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
            End If

            sSQL = ""

            ' Write the table fields in the IMPORT_TEMPLATE_FIELDS variables for the new template
            For Each rowField As DataRowView In dv
                ' The counter restarts for each row, so suffixes are added to the original code
                ' and never stacked onto one another.
                Dim iCounter As Integer = 0

                ' ID is set to zero because GetSQL_Insert_Param does not write the ID column, and
                ' the database gives the new row its own ID.
                rowField.Item("ID") = 0
                rowField.Item("Numfield1") = aParamTableID

                sCode = CStr(rowField.Item("Code"))

                '  Keep looping until we have found a free slot
                While Val(clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_FIELDS", ReturnTypes.Code, sCode, ReturnTypes.Code).ToString) > 0
                    iCounter += 1
                    sCode = CStr(rowField.Item("Code") & iCounter.ToString)
                End While

                rowField.Item("Code") = sCode

                ' All INSERTs are joined with line breaks into one batch, so one ExecSQL call
                ' writes every field row and either succeeds or fails as a whole.
                sSQL &= Me.GetSQL_Insert_Param(rowField.Row, _typConnection.chlHandler) & vbNewLine
            Next

            ' Runs only if the name row was written, so a failed name insert skips the field
            ' batch.
            If CopyToNewTemplate Then CopyToNewTemplate = _typConnection.dbcConnector.ExecSQL(sSQL)

            ' Write the IMPORT_TEMPLATE_ORDER
            If CopyToNewTemplate Then
                sSQL = " SELECT * FROM "
                ' Order rows still hold the source field codes in TextField1, while the copied
                ' field codes may now carry a numeric suffix; LoadImportTemplate matches on
                ' description plus suffix to reconnect them.
                sSQL &= " Param WHERE Param = 'IMPORT_TEMPLATE_ORDER' AND Numfield1 = " & Me.TemplateID

                dv = _typConnection.dbcConnector.GetDataView(sSQL)

                ' The SQL is reset so that the batch for this group holds only order rows.
                sSQL = ""

                For Each rowOrder As DataRowView In dv
                    Dim iCounter As Integer = 0

                    rowOrder.Item("ID") = 0
                    rowOrder.Item("Numfield1") = aParamTableID

                    sCode = CStr(rowOrder.Item("Code"))

                    '  Keep looping until we have found a free slot
                    While Val(clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_ORDER", ReturnTypes.Code, sCode, ReturnTypes.Code).ToString) > 0
                        iCounter += 1
                        sCode = CStr(rowOrder.Item("Code") & iCounter.ToString)
                    End While

                    rowOrder.Item("Code") = sCode

                    sSQL &= Me.GetSQL_Insert_Param(rowOrder.Row, _typConnection.chlHandler) & vbNewLine
                Next

                ' A template with no order rows builds an empty batch, and the check on sSQL skips
                ' the call so the copy still succeeds.
                If CopyToNewTemplate And sSQL <> "" Then CopyToNewTemplate = _typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            ' Write the IMPORT_TEMPLATE_LINK_PRICING
            If CopyToNewTemplate Then
                sSQL = " SELECT * FROM "
                ' Pricing links are copied the same way as order rows, with the same code-suffix
                ' rule applied to this group.
                sSQL &= " Param WHERE Param = 'IMPORT_TEMPLATE_LINK_PRICING' AND Numfield1 = " & Me.TemplateID

                dv = _typConnection.dbcConnector.GetDataView(sSQL)

                sSQL = ""

                For Each rowOrder As DataRowView In dv
                    Dim iCounter As Integer = 0

                    rowOrder.Item("ID") = 0
                    rowOrder.Item("Numfield1") = aParamTableID

                    sCode = CStr(rowOrder.Item("Code"))

                    '  Keep looping until we have found a free slot
                    While Val(clsParamVar.GetValue(_typConnection, "IMPORT_TEMPLATE_LINK_PRICING", ReturnTypes.Code, sCode, ReturnTypes.Code).ToString) > 0
                        iCounter += 1
                        sCode = CStr(rowOrder.Item("Code") & iCounter.ToString)
                    End While

                    rowOrder.Item("Code") = sCode

                    sSQL &= Me.GetSQL_Insert_Param(rowOrder.Row, _typConnection.chlHandler) & vbNewLine
                Next

                ' As for the order rows, an empty pricing-link batch is skipped and does not count
                ' as a failure.
                If CopyToNewTemplate And sSQL <> "" Then CopyToNewTemplate = _typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            ' The transaction covers the name row and every child batch, so any failed step undoes
            ' the whole copy.
            If Not CopyToNewTemplate Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
                bTransactionOpen = False
                _typConnection.dbcConnector.RollbackTransaction()
            Else
                bTransactionOpen = False
                ' The final result is the commit's own outcome, so a failed commit still returns
                ' False.
                CopyToNewTemplate = _typConnection.dbcConnector.CommitTransaction
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' The transaction is only rolled back here if the exception came while it was still
            ' open.
            If bTransactionOpen Then _typConnection.dbcConnector.RollbackTransaction()
            CopyToNewTemplate = False
        Finally
            ' Runs on every path, including early exits, so cached lookups never hold rows from a
            ' half-finished copy.
            clsParamVar.Reset(_typConnection)
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT for a Param row taken from a DataRow, copying Active, LastUpdated and
    ''' IsModified from the row but always writing the current security user as UserID. The column
    ''' list and the value list are both driven by the same _iNum counts in the same order, so they
    ''' always line up. For example, with two text fields, one numeric field and no flag or date
    ''' fields, the columns are Param, Code, Description, TextField1, TextField2, NumField1, Active,
    ''' LastUpdated, UserID and IsModified.
    ''' </summary>
    Private Function GetSQL_Insert_Param(ByVal rowParam As DataRow, ByVal chlHandler As Handler) As String
        Try
            Dim sSQL As String = ""

            ' A row without a Param name is reported and returns "", which the caller appends to
            ' its batch as a blank line.
            If rowParam.Item("Param").ToString = "" Then
                chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Param] cannot be empty.", MsgBoxStyle.Critical)

                Return ""
            End If

            sSQL = " INSERT INTO [Param] "
            sSQL &= " ( "
            sSQL &= " [Param], "
            sSQL &= " [Code], "
            sSQL &= " [Description], "

            ' If the counts are still -1 or 0, these loops run zero times and only the fixed
            ' columns are written.
            For i As Integer = 1 To _iNumTextFields
                sSQL &= " [TextField" & i & "], "
            Next

            For i As Integer = 1 To _iNumNumericFields
                sSQL &= " [NumField" & i & "], "
            Next

            For i As Integer = 1 To _iNumFlagFields
                sSQL &= " [FlagField" & i & "], "
            Next

            For i As Integer = 1 To _iNumDateFields
                sSQL &= " [DateField" & i & "], "
            Next

            sSQL &= " [Active], "
            sSQL &= " [LastUpdated], "
            sSQL &= " [UserID], "
            sSQL &= " [IsModified] "
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "

            sSQL &= chlHandler.DatabaseObject.Str2SQL(rowParam.Item("Param").ToString) & ", "
            sSQL &= chlHandler.DatabaseObject.Str2SQL(rowParam.Item("Code").ToString) & ", "
            sSQL &= chlHandler.DatabaseObject.Str2SQL(rowParam.Item("Description").ToString) & ", "

            For i As Integer = 1 To _iNumTextFields
                sSQL &= chlHandler.DatabaseObject.Str2SQL(rowParam.Item("TextField" & i).ToString) & ", "
            Next

            For i As Integer = 1 To _iNumNumericFields
                ' Numeric and flag values are written as their plain text form without quoting, so
                ' they must already be valid SQL literals.
                sSQL &= rowParam.Item("NumField" & i).ToString & ", "
            Next

            For i As Integer = 1 To _iNumFlagFields
                sSQL &= rowParam.Item("FlagField" & i).ToString & ", "
            Next

            For i As Integer = 1 To _iNumDateFields
                ' A date column that the source row lacks, or that holds DBNull, is written as
                ' NULL so that the column count still matches.
                If rowParam.Table.Columns.Contains("DateField" & i) AndAlso Not IsDBNull(rowParam.Item("DateField" & i)) Then
                    sSQL &= chlHandler.DatabaseObject.Date2SQL(CDate(rowParam.Item("DateField" & i))) & ", "
                Else
                    sSQL &= " NULL, "
                End If
            Next

            sSQL &= " " & rowParam.Item("Active").ToString & ", "
            sSQL &= " " & chlHandler.DatabaseObject.Date2SQL(CDate(rowParam.Item("LastUpdated"))) & ", "
            sSQL &= " " & chlHandler.SecurityObject.UserID & ", "
            sSQL &= " " & rowParam.Item("IsModified") & " "
            sSQL &= " ) "

            Return sSQL
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the same INSERT as the DataRow overload but takes its values from a cls_Param object.
    ''' Active and IsModified are always 1 and LastUpdated is always the server's GETDATE(), so the
    ''' caller does not control them. Every date field passes through Date2SQL, with no NULL branch
    ''' as in the DataRow overload.
    ''' </summary>
    Private Function GetSQL_Insert_Param(ByVal sParamName As String, ByVal typParam As cls_Param, ByVal chlHandler As Handler) As String
        Try
            Dim sSQL As String = ""

            ' An empty parameter name is reported and returns "" rather than building an INSERT
            ' with no Param value.
            If sParamName = "" Then
                chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Param] cannot be empty.", MsgBoxStyle.Critical)

                Return ""
            End If

            sSQL = " INSERT INTO [Param] "
            sSQL &= " ( "
            sSQL &= " [Param], "
            sSQL &= " [Code], "
            sSQL &= " [Description], "

            For i As Integer = 1 To _iNumTextFields
                sSQL &= " [TextField" & i & "], "
            Next

            For i As Integer = 1 To _iNumNumericFields
                sSQL &= " [NumField" & i & "], "
            Next

            For i As Integer = 1 To _iNumFlagFields
                sSQL &= " [FlagField" & i & "], "
            Next

            For i As Integer = 1 To _iNumDateFields
                sSQL &= " [DateField" & i & "], "
            Next

            sSQL &= " [Active], "
            sSQL &= " [LastUpdated], "
            sSQL &= " [UserID], "
            sSQL &= " [IsModified] "
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "

            sSQL &= chlHandler.DatabaseObject.Str2SQL(sParamName) & ", "
            sSQL &= chlHandler.DatabaseObject.Str2SQL(typParam.Code) & ", "
            sSQL &= chlHandler.DatabaseObject.Str2SQL(typParam.Description) & ", "

            For i As Integer = 1 To _iNumTextFields
                sSQL &= chlHandler.DatabaseObject.Str2SQL(typParam.TextField(i).ToString) & ", "
            Next

            For i As Integer = 1 To _iNumNumericFields
                sSQL &= typParam.Numfield(i).ToString & ", "
            Next

            For i As Integer = 1 To _iNumFlagFields
                ' Flag values are concatenated without Str2SQL quoting, in the same way as the
                ' numeric fields.
                sSQL &= typParam.FlagField(i) & ", "
            Next

            For i As Integer = 1 To _iNumDateFields
                sSQL &= chlHandler.DatabaseObject.Date2SQL(typParam.DateField(i)) & ", "
            Next

            sSQL &= " 1, "
            sSQL &= " GETDATE(), "
            sSQL &= " " & chlHandler.SecurityObject.UserID & ", "
            sSQL &= " 1 "
            sSQL &= " ) "

            Return sSQL
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Removes a template and all its child rows in one transaction and returns True only if both
    ''' the batch and the commit succeed.
    ''' </summary>
    Public Function DeleteTemplate(ByVal DeleteTemplateID As Long) As Boolean
        Try
            Dim sSQL As String = ""

            ' IDs of zero or less return False without touching the database.
            If DeleteTemplateID <= 0 Then Exit Function

            DeleteTemplate = _typConnection.dbcConnector.BeginTransaction
            If DeleteTemplate = False Then Exit Function

            ' The name row is matched by its own ID, while the three child groups are matched by
            ' Numfield1, which holds that ID.
            sSQL &= " DELETE FROM Param WHERE Param = 'IMPORT_TEMPLATE_NAMES' AND ID = " & DeleteTemplateID & vbNewLine
            sSQL &= " DELETE FROM Param WHERE Param = 'IMPORT_TEMPLATE_ORDER' AND Numfield1 = " & DeleteTemplateID & vbNewLine
            sSQL &= " DELETE FROM Param WHERE Param = 'IMPORT_TEMPLATE_LINK_PRICING' AND Numfield1 = " & DeleteTemplateID & vbNewLine
            sSQL &= " DELETE FROM Param WHERE Param = 'IMPORT_TEMPLATE_FIELDS' AND Numfield1 = " & DeleteTemplateID & vbNewLine

            ' All four DELETEs run as one batch, so the template is removed either completely or
            ' not at all.
            If DeleteTemplate Then DeleteTemplate = _typConnection.dbcConnector.ExecSQL(sSQL)

            If Not DeleteTemplate Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
                _typConnection.dbcConnector.RollbackTransaction()
            Else
                ' The four caches are reset after the commit so that later lookups of any template
                ' group do not return the deleted rows.
                DeleteTemplate = _typConnection.dbcConnector.CommitTransaction

                ' reset the static values
                clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_NAMES")
                clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_ORDER")
                clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_LINK_PRICING")
                clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_FIELDS")

            End If
        Catch ex As Exception
            ' An exception is only reported here; the function then returns whatever value it held
            ' when the error occurred.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads the current template (TemplateID) into _typTemplateName and _TemplateMaps from the
    ''' Param rows that CreateTemplateFromPricingCode and CopyToNewTemplate write, each tied to the
    ''' template by NumField1:
    ''' IMPORT_TEMPLATE_NAMES (its ID is TemplateID): Code, Description, and NumField1 = the
    ''' IMPORT_GENERAL_DESTINATION_TYPE row of the destination.
    ''' IMPORT_TEMPLATE_FIELDS, one map each in ID order: TextField1 = the file's column name,
    ''' Description, FlagField2 = always required, NumField3 = the IMPORT_TEMPLATE_COLUMN_TYPE row,
    ''' whose NumField1 is its enumImportTemplateColumnType; NumField9 = the IMPORT_INTO_DIRECT_VALUES
    ''' row (TextField1 table, TextField2 field, NumField1 enumDataType) the value goes straight into
    ''' (ValueDirectlyTo), NumField8 = the one for quantity break pricing codes.
    ''' IMPORT_TEMPLATE_ORDER: TextField1 = the code of the field it orders (a copy's field code
    ''' may carry a number suffix), NumField10 = its position, NumField2 = the DATA_TYPE row of its
    ''' type.
    ''' IMPORT_TEMPLATE_LINK_PRICING: a row with no column type (NumField2 = 0) holds the
    ''' template's pricing code in NumField5; a row with one gives every map of that column type its
    ''' pricing link: NumField3 = the PRICING_TABLE_TYPE_ENUM row, NumField5 = pricing code,
    ''' NumField10 = main pricing code priority.
    ''' Only active field, order and link rows count. Returns False when there is no template or
    ''' its name row is missing, leaving no maps.
    ''' </summary>
    Private Function LoadImportTemplate() As Boolean
        ' Stays False unless every step below finishes, so any exception makes the function return
        ' False after the partial maps are left as they are.
        Dim bSuccess As Boolean = False
        Try
            _TemplateMaps.Clear()
            _typTemplateName = New ImportTemplateName

            If TemplateID <= 0 Then Exit Try

            ' Templates are written outside this class too, so the cached rows are dropped first,
            ' as DeleteTemplate does after a change.
            clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_NAMES")
            clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_ORDER")
            clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_LINK_PRICING")
            clsParamVar.Reset(_typConnection, "IMPORT_TEMPLATE_FIELDS")

            Dim prmName As cls_Param = clsParamVar.GetClass(_typConnection, "IMPORT_TEMPLATE_NAMES", TemplateID)
            ' GetClass can return an object whose ID is not the one requested, so the ID is
            ' compared as well as checked for Nothing before it is used.
            If prmName Is Nothing OrElse prmName.ID <> TemplateID Then Exit Try

            _typTemplateName.ID = prmName.ID
            _typTemplateName.Code = prmName.Code
            _typTemplateName.Description = prmName.Description
            Dim lDestinationTypeID As Long = CLng(prmName.NumField1)
            If lDestinationTypeID > 0 Then
                Dim prmDestination As cls_Param = clsParamVar.GetClass(_typConnection, "IMPORT_GENERAL_DESTINATION_TYPE", lDestinationTypeID)
                _typTemplateName._TypeCode = prmDestination.Code
                _typTemplateName._TypeDesc = prmDestination.Description
                ' The destination's enum value is in the column CreateTemplateFromPricingCode finds
                ' the row by; -9999 means the row is missing.
                Dim iDestination As Integer = clsParamVar.GetEnum(_typConnection, "IMPORT_GENERAL_DESTINATION_TYPE", lDestinationTypeID, ReturnTypes.NumField9)
                If iDestination <> -9999 Then _typTemplateName.Type = CType(iDestination, enumImportGenDestinationType)
            End If

            ' Every child group is filtered by the same condition, because Numfield1 always holds
            ' the ID of the owning name row.
            Dim sCondition As String = "NumField1 = " & TemplateID.ToString
            ' Keeps each map's field code, trimmed and upper-cased, so order rows can be matched
            ' to maps without adding a code property to TemplateMap.
            Dim dicFieldCodes As New Dictionary(Of TemplateMap, String)

            For Each prmField As cls_Param In clsParamVar.GetParamList_Condition(_typConnection, "IMPORT_TEMPLATE_FIELDS", sCondition)
                Dim typMap As New TemplateMap
                typMap.ID = prmField.ID
                typMap.InColumnName = prmField.TextField1
                typMap.Description = prmField.Description
                ' Any nonzero FlagField2 counts as True.
                typMap.AlwaysRequired = (prmField.FlagField2 <> 0)
                typMap.TransformScript = ""

                typMap.ColumnType = New TemplateColumnType
                ' A column type ID of 0 leaves the map without a column type; because link rows
                ' with NumField2 = 0 are treated as the template's overall code, such maps never
                ' receive a pricing link.
                typMap.ColumnType.ID = CLng(prmField.NumField3)
                typMap.ColumnType.WorkingFieldName = ""
                If typMap.ColumnType.ID > 0 Then
                    Dim prmColumnType As cls_Param = clsParamVar.GetClass(_typConnection, "IMPORT_TEMPLATE_COLUMN_TYPE", typMap.ColumnType.ID)
                    typMap.ColumnType.Code = prmColumnType.Code
                    typMap.ColumnType.Description = prmColumnType.Description
                    ' The ID check keeps Type at its default when the lookup returns no real row.
                    If prmColumnType.ID > 0 Then typMap.ColumnType.Type = CType(CInt(prmColumnType.NumField1), enumImportTemplateColumnType)
                End If
                ' One direct-value object is built when either the direct or the quantity-break
                ' reference is set, so both lookups run even when one of them is 0.
                If prmField.NumField8 > 0 OrElse prmField.NumField9 > 0 Then
                    Dim prmDirect As cls_Param = clsParamVar.GetClass(_typConnection, "IMPORT_INTO_DIRECT_VALUES", CLng(prmField.NumField9))
                    Dim prmQtyBk As cls_Param = clsParamVar.GetClass(_typConnection, "IMPORT_INTO_DIRECT_VALUES", CLng(prmField.NumField8))
                    typMap.ValueDirectlyTo = New TemplateMap.ValueDirect With {
                        .TableName = prmDirect.TextField1, .FieldName = prmDirect.TextField2, .FieldType = CType(CInt(prmDirect.NumField1), enumDataType),
                        .QtyBkTableName = prmQtyBk.TextField1, .QtyBkFieldName = prmQtyBk.TextField2, .QtyBkFieldType = CType(CInt(prmQtyBk.NumField1), enumDataType)}
                End If

                _TemplateMaps.Add(typMap)
                ' Add throws if the same map is added twice, but each pass creates a new map, so
                ' every field row gets its own entry.
                dicFieldCodes.Add(typMap, prmField.Code.Trim.ToUpper)
            Next

            For Each prmOrder As cls_Param In clsParamVar.GetParamList_Condition(_typConnection, "IMPORT_TEMPLATE_ORDER", sCondition)
                Dim sFieldCode As String = prmOrder.TextField1.Trim.ToUpper
                Dim sOrderDesc As String = prmOrder.Description
                ' An exact code match is tried first; for example, an order row with TextField1
                ' "QTY" matches a field whose code is "QTY".
                Dim typMap As TemplateMap = dicFieldCodes.Where(Function(x) x.Value = sFieldCode).Select(Function(x) x.Key).FirstOrDefault
                If typMap Is Nothing AndAlso sFieldCode <> "" Then
                    ' Fallback for copied templates: the order row with TextField1 "QTY" and
                    ' description "Quantity" matches field code "QTY2" with the same description,
                    ' because the remaining "2" is numeric; an empty remainder fails IsNumeric, so
                    ' this never repeats the exact match.
                    typMap = dicFieldCodes.Where(Function(x) x.Key.Description = sOrderDesc AndAlso x.Value.StartsWith(sFieldCode) AndAlso IsNumeric(x.Value.Substring(sFieldCode.Length))).Select(Function(x) x.Key).FirstOrDefault
                End If
                ' Order rows that match no field map are skipped, and such maps keep their default
                ' ImportOrder and OrderType.
                If typMap Is Nothing Then Continue For

                typMap.ImportOrder = CInt(prmOrder.NumField10)
                Dim iDataType As Integer = clsParamVar.GetEnum(_typConnection, "DATA_TYPE", CLng(prmOrder.NumField2), ReturnTypes.NumField1)
                ' A missing DATA_TYPE row returns -9999, and OrderType then keeps its default
                ' value.
                If iDataType <> -9999 Then typMap.OrderType = CType(iDataType, enumDataType)
            Next

            For Each prmLink As cls_Param In clsParamVar.GetParamList_Condition(_typConnection, "IMPORT_TEMPLATE_LINK_PRICING", sCondition)
                Dim lColumnTypeID As Long = CLng(prmLink.NumField2)
                ' Only the first link row with no column type sets the overall pricing code; later
                ' rows of that kind are ignored.
                If lColumnTypeID = 0 Then
                    If _typTemplateName._OverallPricingCodeID = 0 Then _typTemplateName._OverallPricingCodeID = CLng(prmLink.NumField5)
                    Continue For
                End If

                Dim typLink As New TemplateMap.PricingLinks
                typLink.PricingCodeID = CLng(prmLink.NumField5)
                typLink.MainPricingCodePriority = CInt(prmLink.NumField10)
                If prmLink.NumField3 > 0 Then
                    Dim iTableType As Integer = clsParamVar.GetEnum(_typConnection, "PRICING_TABLE_TYPE_ENUM", CLng(prmLink.NumField3), ReturnTypes.NumField1)
                    If iTableType <> -9999 Then typLink.PricingTableType = CType(iTableType, enumPricingTableType)
                End If

                ' Each link is applied to every map with a matching column type, so if several
                ' link rows share a column type, the last one read is the one that remains.
                For Each typMap As TemplateMap In _TemplateMaps.Where(Function(x) x.ColumnType.ID = lColumnTypeID)
                    ' Each map gets the result of Clone rather than the shared typLink object.
                    typMap.Pricing = CType(typLink.Clone, TemplateMap.PricingLinks)
                Next
            Next

            bSuccess = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Works out the grid flag set for a pricing code and asks that code for its grid SQL using an
    ''' empty search-criteria object. It returns Nothing when typPriceCode is Nothing.
    ''' </summary>
    Private Function PrepareToCreateTemplate(ByVal typPriceCode As clsNewPricingCodeVariables) As Object
        Try
            Dim sSQLGrid As String = String.Empty
            ' The flags form a bit set, so each Or below adds one grid column option without
            ' removing any that are already set.
            Dim eFlags As clsNewPricingCodeVariables.eGridContents = 0

            If typPriceCode Is Nothing Then Exit Function

            ' The minimum, maximum and system minimum and maximum columns are always requested,
            ' whatever the settings of the pricing code.
            eFlags = eFlags Or clsNewPricingCodeVariables.eGridContents.Minimum
            eFlags = eFlags Or clsNewPricingCodeVariables.eGridContents.Maximum
            eFlags = eFlags Or clsNewPricingCodeVariables.eGridContents.SystemMinimumDay
            eFlags = eFlags Or clsNewPricingCodeVariables.eGridContents.SystemMinumum
            eFlags = eFlags Or clsNewPricingCodeVariables.eGridContents.SystemMaximum

            ' A pricing code that hides its minimum value adds DoNotShowMinimumValue on top of the
            ' Minimum flag that was already set.
            If typPriceCode.IsHideMinimumValue Then
                eFlags = eFlags Or clsNewPricingCodeVariables.eGridContents.DoNotShowMinimumValue
            End If

            Dim typCriteria As New cls_PricingSearch

            ' A new cls_PricingSearch with no values set is passed, so the SQL is built for the
            ' pricing code alone, with no extra search filter.
            sSQLGrid = typPriceCode.GetSQL_PricingCode(typCriteria, eFlags)

            If sSQLGrid <> String.Empty Then

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region


End Class
