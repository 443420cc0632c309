' Copies rows of the FMS_ReconciliationExtraTemplate table to and from
' cls_FMS_ReconciliationExtraTemplate objects by building SQL text and running it through the
' connector held in clsConnectionVars. Reads go from GetFMS_ReconciliationExtraTemplate (by ID or
' by a where clause) to GetSQL_FMS_ReconciliationExtraTemplate for the SELECT, then to the
' connector's GetDataSet, then to Populate_FMS_ReconciliationExtraTemplate, which maps one row
' into a new object. Writes go from Insert/Update to the matching GetSQL_ builder, then to
' ExecSQL. Exceptions are caught and reported through chlHandler.Err_Handler, so callers get a
' default object, an empty or fallback SQL string, or a Boolean instead. GetDetails serves the
' iGetDetails lookup by ID, code or description, and uses the handler's DatabaseObject rather than
' a clsConnectionVars.
Option Explicit On
Option Strict On


Imports AdvancedTextBox

''' <summary>
''' Every member except GetDetails is Shared and takes its connection as a parameter. GetDetails is
''' an instance method because it implements a member of the iGetDetails interface.
''' </summary>
Public Class clsReconciliationExtraTemplate
    Implements iGetDetails
    ''' <summary>
    ''' Maps row lRow (zero-based) of the first table into a new object. An empty dataset returns
    ''' the object with its default values. If a column holds DBNull, the CLng or CDec call for it
    ''' throws and is caught, so the returned object keeps only the fields assigned before that
    ''' column.
    ''' </summary>
    Public Shared Function Populate_FMS_ReconciliationExtraTemplate(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_ReconciliationExtraTemplate
        Dim typFMS_ReconciliationExtraTemplate As New cls_FMS_ReconciliationExtraTemplate
        Dim drRow As DataRow
        Dim eDatasetEmpty As DBConnector.TrueFalseErrorType
        Try
            ' DatasetIsEmpty answers in three states: Error, True (no rows) or False (has rows).
            ' Only False leads to reading a row.
            eDatasetEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If Not eDatasetEmpty = DBConnector.TrueFalseErrorType.Error Then
                If eDatasetEmpty = DBConnector.TrueFalseErrorType.False Then
                    ' lRow is narrowed to Integer here. A value outside the Int32 range, or past
                    ' the last row, throws into the Catch below.
                    drRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    typFMS_ReconciliationExtraTemplate.ID = CLng(drRow("ID"))
                    typFMS_ReconciliationExtraTemplate.BankAccountID = CLng(drRow("BankAccountID"))
                    typFMS_ReconciliationExtraTemplate.TypeID = CLng(drRow("TypeID"))
                    typFMS_ReconciliationExtraTemplate.GLAccountID = CLng(drRow("GLAccountID"))
                    typFMS_ReconciliationExtraTemplate.GLLocationID = CLng(drRow("GLLocationID"))
                    typFMS_ReconciliationExtraTemplate.Amount = CDec(drRow("Amount"))
                    typFMS_ReconciliationExtraTemplate.TaxAmount = CDec(drRow("TaxAmount"))
                    typFMS_ReconciliationExtraTemplate.TaxRate = CDec(drRow("TaxRate"))
                    typFMS_ReconciliationExtraTemplate.Description = drRow("Description").ToString
                    typFMS_ReconciliationExtraTemplate.GLPeriodID = CLng(drRow("GLPeriodID"))
                    typFMS_ReconciliationExtraTemplate.DocNumber = drRow("DocNumber").ToString
                    typFMS_ReconciliationExtraTemplate.RefCode = drRow("RefCode").ToString
                    typFMS_ReconciliationExtraTemplate.RefName = drRow("RefName").ToString
                    typFMS_ReconciliationExtraTemplate.ABN = drRow("ABN").ToString
                    typFMS_ReconciliationExtraTemplate.BAS_CategoryID = CLng(drRow("BAS_CategoryID"))
                    typFMS_ReconciliationExtraTemplate.BasGSTFreeAmount = CDec(drRow("BasGSTFreeAmount"))
                    ' Active is stored as an integer and cast to the YesNoType enum. The insert
                    ' and update builders write it back with CInt.
                    typFMS_ReconciliationExtraTemplate.Active = CType(CInt(drRow("Active")), DBConnector.YesNoType)
                    typFMS_ReconciliationExtraTemplate.TemplateCode = drRow("TemplateCode").ToString
                    typFMS_ReconciliationExtraTemplate.TemplateDescription = drRow("TemplateDescription").ToString
                    typFMS_ReconciliationExtraTemplate.TemplateNotes = drRow("TemplateNotes").ToString
                    drRow = Nothing
                End If
            Else
                ' On the Error state the connector's last stored exception is reported, and the
                ' untouched default object is still returned.
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Always returns a non-Nothing object, created at the top of the method, whether the row
        ' was read or not.
        Return typFMS_ReconciliationExtraTemplate
    End Function
    ''' <summary>
    ''' Returns True only when ExecSQL reports success. Any failure is reported here, and False is
    ''' returned instead of raising.
    ''' </summary>
    Public Shared Function UpdateFMS_ReconciliationExtraTemplate(ByVal typFMS_ReconciliationExtraTemplate As cls_FMS_ReconciliationExtraTemplate, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_ReconciliationExtraTemplate(typFMS_ReconciliationExtraTemplate, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bolReturn Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function
    ''' <summary>
    ''' The INSERT built here leaves out ID, so the object's ID is not written. The new row's ID is
    ''' not read back into the object.
    ''' </summary>
    Public Shared Function InsertFMS_ReconciliationExtraTemplate(ByVal typFMS_ReconciliationExtraTemplate As cls_FMS_ReconciliationExtraTemplate, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_ReconciliationExtraTemplate(typFMS_ReconciliationExtraTemplate, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bolReturn Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function
    ''' <summary>
    ''' Builds an INSERT for all columns except ID. Text fields go through Str2SQL, while numbers
    ''' and the Active enum are concatenated as their string forms. Returns an empty string, after
    ''' reporting, when TemplateCode is empty.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_ReconciliationExtraTemplate(ByVal typFMS_ReconciliationExtraTemplate As cls_FMS_ReconciliationExtraTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typFMS_ReconciliationExtraTemplate
                ' In Visual Basic, a Nothing string compares equal to "", so an unset TemplateCode
                ' is rejected here as well.
                If .TemplateCode = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, "[TemplateCode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' The column list below and the VALUES list must stay in the same order. Each
                ' value lands in the column at the same position.
                sSQL = " INSERT INTO [FMS_ReconciliationExtraTemplate] "
                sSQL &= " ( "
                sSQL &= "  [BankAccountID] "
                sSQL &= ", [TypeID] "
                sSQL &= ", [GLAccountID] "
                sSQL &= ", [GLLocationID] "
                sSQL &= ", [Amount] "
                sSQL &= ", [TaxAmount] "
                sSQL &= ", [TaxRate] "
                sSQL &= ", [Description] "
                sSQL &= ", [GLPeriodID] "
                sSQL &= ", [DocNumber] "
                sSQL &= ", [RefCode] "
                sSQL &= ", [RefName] "
                sSQL &= ", [ABN] "
                sSQL &= ", [BAS_CategoryID] "
                sSQL &= ", [BasGSTFreeAmount] "
                sSQL &= ", [Active] "
                sSQL &= ", [TemplateCode] "
                sSQL &= ", [TemplateDescription] "
                sSQL &= ", [TemplateNotes] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' For example, BankAccountID 5 and TypeID 2 begin the VALUES list as "  5, 2".
                ' Each later value adds ", " and its text.
                sSQL &= "  " & .BankAccountID
                sSQL &= ", " & .TypeID
                sSQL &= ", " & .GLAccountID
                sSQL &= ", " & .GLLocationID
                sSQL &= ", " & .Amount
                sSQL &= ", " & .TaxAmount
                sSQL &= ", " & .TaxRate
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .GLPeriodID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DocNumber)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RefCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RefName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ABN)
                sSQL &= ", " & .BAS_CategoryID
                sSQL &= ", " & .BasGSTFreeAmount
                ' The enum is written as its integer value, matching the CInt(drRow("Active"))
                ' read in Populate.
                sSQL &= ", " & CInt(.Active)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TemplateCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TemplateDescription)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TemplateNotes)
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' If building fails partway, the partial text is replaced by a call to the
            ' LogCriticalError procedure named with this method. A caller that executes the result
            ' therefore runs that call and not half a statement.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds an UPDATE that sets every column except ID and targets the row whose ID equals the
    ''' object's ID. It rejects an empty TemplateCode the same way the insert builder does.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_ReconciliationExtraTemplate(ByVal typFMS_ReconciliationExtraTemplate As cls_FMS_ReconciliationExtraTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typFMS_ReconciliationExtraTemplate
                If .TemplateCode = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, "[TemplateCode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [FMS_ReconciliationExtraTemplate] "
                sSQL &= " SET "
                sSQL &= "  [BankAccountID] = " & .BankAccountID
                sSQL &= ", [TypeID] = " & .TypeID
                sSQL &= ", [GLAccountID] = " & .GLAccountID
                sSQL &= ", [GLLocationID] = " & .GLLocationID
                sSQL &= ", [Amount] = " & .Amount
                sSQL &= ", [TaxAmount] = " & .TaxAmount
                sSQL &= ", [TaxRate] = " & .TaxRate
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [GLPeriodID] = " & .GLPeriodID
                sSQL &= ", [DocNumber] = " & typConnection.dbcConnector.Str2SQL(.DocNumber)
                sSQL &= ", [RefCode] = " & typConnection.dbcConnector.Str2SQL(.RefCode)
                sSQL &= ", [RefName] = " & typConnection.dbcConnector.Str2SQL(.RefName)
                sSQL &= ", [ABN] = " & typConnection.dbcConnector.Str2SQL(.ABN)
                sSQL &= ", [BAS_CategoryID] = " & .BAS_CategoryID
                sSQL &= ", [BasGSTFreeAmount] = " & .BasGSTFreeAmount
                sSQL &= ", [Active] = " & CInt(.Active)
                sSQL &= ", [TemplateCode] = " & typConnection.dbcConnector.Str2SQL(.TemplateCode)
                sSQL &= ", [TemplateDescription] = " & typConnection.dbcConnector.Str2SQL(.TemplateDescription)
                sSQL &= ", [TemplateNotes] = " & typConnection.dbcConnector.Str2SQL(.TemplateNotes)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' For example, ID 42 ends the statement with " WHERE  [ID]  = 42". An object still
                ' holding ID 0 targets only a row with ID 0.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Uses only the object's ID and makes no TemplateCode check. It only builds the text; the
    ''' caller must execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_ReconciliationExtraTemplate(ByVal typFMS_ReconciliationExtraTemplate As cls_FMS_ReconciliationExtraTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_ReconciliationExtraTemplate] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_ReconciliationExtraTemplate.ID
        Catch ex As Exception
            ' Same fallback as the other builders: a LogCriticalError call replaces the statement
            ' when an exception occurs.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must supply its own leading
    ''' space and keyword, such as " WHERE ...". An empty condition selects every row. Populate
    ''' reads columns by name, so the list order here is not relied on.
    ''' </summary>
    Public Shared Function GetSQL_FMS_ReconciliationExtraTemplate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [BankAccountID] "
            sSQL &= ", [TypeID] "
            sSQL &= ", [GLAccountID] "
            sSQL &= ", [GLLocationID] "
            sSQL &= ", [Amount] "
            sSQL &= ", [TaxAmount] "
            sSQL &= ", [TaxRate] "
            sSQL &= ", [Description] "
            sSQL &= ", [GLPeriodID] "
            sSQL &= ", [DocNumber] "
            sSQL &= ", [RefCode] "
            sSQL &= ", [RefName] "
            sSQL &= ", [ABN] "
            sSQL &= ", [BAS_CategoryID] "
            sSQL &= ", [BasGSTFreeAmount] "
            sSQL &= ", [Active] "
            sSQL &= ", [TemplateCode] "
            sSQL &= ", [TemplateDescription] "
            sSQL &= ", [TemplateNotes] "
            sSQL &= " FROM [FMS_ReconciliationExtraTemplate] "
            ' Whatever text sCondition holds becomes part of the statement unchanged.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name() & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Wraps the ID in " WHERE [ID] = n" and delegates to the where-clause overload. An unknown ID
    ''' yields an object with default values.
    ''' </summary>
    Public Shared Function GetFMS_ReconciliationExtraTemplate(ByVal lFMS_ReconciliationExtraTemplateID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_ReconciliationExtraTemplate
        Dim typFMS_ReconciliationExtraTemplate As New cls_FMS_ReconciliationExtraTemplate
        Try
            typFMS_ReconciliationExtraTemplate = GetFMS_ReconciliationExtraTemplate(" WHERE [ID] = " & lFMS_ReconciliationExtraTemplateID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_ReconciliationExtraTemplate
    End Function
    ''' <summary>
    ''' Even when the clause matches several rows, only the first row is mapped, because Populate is
    ''' called with its default lRow of 0.
    ''' </summary>
    Public Shared Function GetFMS_ReconciliationExtraTemplate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_ReconciliationExtraTemplate
        Dim typFMS_ReconciliationExtraTemplate As New cls_FMS_ReconciliationExtraTemplate
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_ReconciliationExtraTemplate(typConnection, sSearchClause)
            typFMS_ReconciliationExtraTemplate = Populate_FMS_ReconciliationExtraTemplate(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_ReconciliationExtraTemplate
    End Function
    ''' <summary>
    ''' Reports whether any row other than lExceptID already uses sTemplateCode. For example, when
    ''' editing row 7 with code X, another row 9 with code X gives True, while only row 7 having X
    ''' gives False. Database errors and exceptions also return True.
    ''' </summary>
    Public Shared Function IsExist_FMS_ReconciliationExtraTemplate(ByVal sTemplateCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            ' Setup Where clause.
            sWhere = " WHERE [TemplateCode] = " & typConnection.dbcConnector.Str2SQL(sTemplateCode) & " AND ID <> " & lExceptID
            sSQL = GetSQL_FMS_ReconciliationExtraTemplate(typConnection, sWhere)
            Dim dtsTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    ' Failed to check from database and an error has occurred.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' An error is reported and answered as "exists", so a caller checking for
                    ' duplicates treats the code as taken.
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    ' Record found.  Item exists.
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    ' No record.  Not exist.
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception has been caught and reported, and answers True like the
        ' error case.
        Return True
    End Function
    ''' <summary>
    ''' Looks up one template by ID, code or description and, on a unique match, fills all three
    ''' ByRef outputs. It returns False when nothing matches, when more than one row matches, or on
    ''' any error. In those cases the outputs keep the values they had on entry.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            ' For code and description searches, the query is wrapped in SELECT TOP 2. At most two
            ' rows come back, which is enough to tell a unique match from an ambiguous one.
            If eSearch <> eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "    [ID] "
            sSQL &= "  , TemplateCode "
            sSQL &= "  , TemplateDescription "
            sSQL &= " FROM "
            sSQL &= "   [FMS_ReconciliationExtraTemplate] "
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [ID] = " & lID
            Else
                ' The inner query is aliased with the table's own name so the outer WHERE can name
                ' its columns.
                sSQL &= " ) As [FMS_ReconciliationExtraTemplate] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        ' The search value is taken from the ByRef sCode itself; sSearch1 and
                        ' sSearch2 are not used in the query.
                        sSQL &= " [TemplateCode] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL &= " [TemplateDescription] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                    Case Else
                        'Do Nothing
                End Select
            End If
            Dim dtsData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' Two rows mean the code or description is not unique. The method returns
                    ' False without changing the outputs.
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    ' CStr throws on a DBNull value. A NULL code or description therefore ends in
                    ' the Catch below and returns False.
                    sCode = CStr(dtsData.Tables(0).Rows(0).Item("TemplateCode"))
                    sDescription = CStr(dtsData.Tables(0).Rows(0).Item("TemplateDescription"))
                    lID = CLng(dtsData.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select
        Catch ex As Exception
            ' Exceptions here are reported with an exclamation style, while the rest of the class
            ' uses a critical style.
            chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function
End Class
