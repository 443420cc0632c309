''' <summary>
''' Maps rows of the ThaiTax_ManualEntry table to cls_ThaiTax_ManualEntry objects and builds the SQL
''' text to select, insert, update and delete them, running it through the connector in
''' clsConnectionVars. Reads flow from GetThaiTax_ManualEntry to GetSQL_ThaiTax_ManualEntry, then
''' the connector's GetDataSet, then Populate_ThaiTax_ManualEntry. Writes build one statement string
''' and hand it to ExecSQL. SaveManualTax joins a generated number, the entry insert and its tax
''' detail inserts into one batch run as a transaction. Every method catches its own exceptions,
''' reports them to chlHandler and returns a default value instead of throwing.
''' </summary>
Public Class clsThaiTax_ManualEntry
#Region "Public Functions"

    ''' <summary>
    ''' Copies row lRow of the first table into a new entry; lRow defaults to 0, the first row. Only
    ''' the Error and False results of DatasetIsEmpty are handled, so any other result, such as an
    ''' empty dataset, returns the new entry with all fields at their defaults.
    ''' </summary>
    Public Shared Function Populate_ThaiTax_ManualEntry(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As DBStructure.cls_ThaiTax_ManualEntry

        Dim typThaiTax_ManualEntry As New DBStructure.cls_ThaiTax_ManualEntry
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    ' CInt throws for an lRow beyond the Integer range, and a row index past the
                    ' last row throws too; both land in the catch below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' Numeric and date columns other than DocDate are converted directly, so a
                        ' null in any of them throws and the catch returns a blank entry. String
                        ' columns turn a null into an empty string through ToString.
                        typThaiTax_ManualEntry.ID = CLng(.Item("ID"))
                        typThaiTax_ManualEntry.ManualTaxNo = .Item("ManualTaxNo").ToString
                        typThaiTax_ManualEntry.GLPeriodID = CLng(.Item("GLPeriodID"))
                        typThaiTax_ManualEntry.TaxCategory = CInt(.Item("TaxCategory"))
                        typThaiTax_ManualEntry.TaxCodeID = CLng(.Item("TaxCodeID"))
                        typThaiTax_ManualEntry.GrossAmount = CDbl(.Item("GrossAmount"))
                        typThaiTax_ManualEntry.NetAmount = CDbl(.Item("NetAmount"))
                        typThaiTax_ManualEntry.TaxAmount = CDbl(.Item("TaxAmount"))
                        typThaiTax_ManualEntry.Percentage = CDbl(.Item("Percentage"))
                        typThaiTax_ManualEntry.TaxFreeAmount = CDbl(.Item("TaxFreeAmount"))
                        typThaiTax_ManualEntry.TaxFreeCodeID = CLng(.Item("TaxFreeCodeID"))
                        typThaiTax_ManualEntry.DocTypeID = CLng(.Item("DocTypeID"))
                        typThaiTax_ManualEntry.DocNo = .Item("DocNo").ToString
                        If Not IsDBNull(.Item("DocDate")) Then
                            typThaiTax_ManualEntry.DocDate = CDate(.Item("DocDate"))
                        End If
                        typThaiTax_ManualEntry.RefCode = .Item("RefCode").ToString
                        typThaiTax_ManualEntry.RefName = .Item("RefName").ToString
                        typThaiTax_ManualEntry.TaxIDCode = .Item("TaxIDCode").ToString
                        typThaiTax_ManualEntry.Description = .Item("Description").ToString
                        typThaiTax_ManualEntry.UserID = CLng(.Item("UserID").ToString)
                        typThaiTax_ManualEntry.LastUpdated = CDate(.Item("LastUpdated").ToString)
                    End With
            End Select

        Catch ex As Exception
            ' Replaces the partly filled object so a caller never receives an entry with only some
            ' fields copied.
            typThaiTax_ManualEntry = New DBStructure.cls_ThaiTax_ManualEntry
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typThaiTax_ManualEntry

    End Function


#Region "Database changing Functions"
    ''' <summary>
    ''' Builds the UPDATE through GetSQL_Update_ThaiTax_ManualEntry and runs it with ExecSQL. When
    ''' ExecSQL returns False, the connector's last error is reported, and the method returns False.
    ''' </summary>
    Public Shared Function UpdateThaiTax_ManualEntry(ByVal typThaiTax_ManualEntry As DBStructure.cls_ThaiTax_ManualEntry, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessfulUpdate As Boolean = False
        Try
            Dim strUpdateSQL As String = ""

            strUpdateSQL = GetSQL_Update_ThaiTax_ManualEntry(typThaiTax_ManualEntry, typConnection)
            bSuccessfulUpdate = typConnection.dbcConnector.ExecSQL(strUpdateSQL)

            If Not bSuccessfulUpdate Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (bSuccessfulUpdate)

    End Function

    ''' <summary>
    ''' Passes no sManualTaxNo to the SQL builder, so the entry's own ManualTaxNo must be non-empty
    ''' and is written as a quoted string.
    ''' </summary>
    Public Shared Function InsertThaiTax_ManualEntry(ByVal typThaiTax_ManualEntry As DBStructure.cls_ThaiTax_ManualEntry, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessfulInsert As Boolean = False
        Try
            Dim strInsertSQL As String = ""


            strInsertSQL = GetSQL_Insert_ThaiTax_ManualEntry(typThaiTax_ManualEntry, typConnection)
            bSuccessfulInsert = typConnection.dbcConnector.ExecSQL(strInsertSQL)

            If Not bSuccessfulInsert Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (bSuccessfulInsert)

    End Function

    Public Shared Function GetSQL_Insert_ThaiTax_ManualEntry(ByVal typThaiTax_ManualEntry As DBStructure.cls_ThaiTax_ManualEntry, ByVal typConnection As clsConnectionVars, Optional ByVal sManualTaxNo As String = "") As String

        Dim strInsertSQL As String = ""
        Try

            With typThaiTax_ManualEntry
                If .ManualTaxNo = "" And sManualTaxNo = "" Then

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[ManualTaxNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return strInsertSQL
                End If

                ' ID is left out of the column list, so the database assigns it; SaveManualTax
                ' reads that value back through @@IDENTITY.
                strInsertSQL = " INSERT INTO [ThaiTax_ManualEntry] "

                strInsertSQL += " ( "

                strInsertSQL += "  [ManualTaxNo] "
                strInsertSQL += ", [GLPeriodID] "
                strInsertSQL += ", [TaxCategory] "
                strInsertSQL += ", [TaxCodeID] "
                strInsertSQL += ", [GrossAmount] "
                strInsertSQL += ", [NetAmount] "
                strInsertSQL += ", [TaxAmount] "
                strInsertSQL += ", [Percentage] "
                strInsertSQL += ", [TaxFreeAmount] "
                strInsertSQL += ", [TaxFreeCodeID] "
                strInsertSQL += ", [DocTypeID] "
                strInsertSQL += ", [DocNo] "
                strInsertSQL += ", [DocDate] "
                strInsertSQL += ", [RefCode] "
                strInsertSQL += ", [RefName] "
                strInsertSQL += ", [TaxIDCode] "
                strInsertSQL += ", [Description] "
                strInsertSQL += ", [UserID] "
                strInsertSQL += ", [LastUpdated] "
                strInsertSQL += " ) "
                strInsertSQL += " VALUES "
                strInsertSQL += " ( "
                ' Values are appended in the same order as the column list above; adding or moving
                ' a column means changing both lists together.
                If sManualTaxNo = "" Then
                    strInsertSQL += "  " & typConnection.dbcConnector.Str2SQL(.ManualTaxNo)
                Else
                    strInsertSQL += "  " & sManualTaxNo
                End If
                strInsertSQL += ", " & .GLPeriodID
                strInsertSQL += ", " & .TaxCategory
                strInsertSQL += ", " & .TaxCodeID
                strInsertSQL += ", " & .GrossAmount
                strInsertSQL += ", " & .NetAmount
                strInsertSQL += ", " & .TaxAmount
                strInsertSQL += ", " & .Percentage
                strInsertSQL += ", " & .TaxFreeAmount
                strInsertSQL += ", " & .TaxFreeCodeID
                strInsertSQL += ", " & .DocTypeID
                strInsertSQL += ", " & typConnection.dbcConnector.Str2SQL(.DocNo)
                strInsertSQL += ", " & typConnection.dbcConnector.Date2SQL(.DocDate)
                strInsertSQL += ", " & typConnection.dbcConnector.Str2SQL(.RefCode)
                strInsertSQL += ", " & typConnection.dbcConnector.Str2SQL(.RefName)
                strInsertSQL += ", " & typConnection.dbcConnector.Str2SQL(.TaxIDCode)
                strInsertSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strInsertSQL += ", " & .UserID
                strInsertSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strInsertSQL += " ) "

            End With

        Catch ex As Exception
            ' On failure the result becomes a call to LogCriticalError naming this method, so a
            ' caller that executes the returned text runs that call instead of a half-built
            ' statement.
            strInsertSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (strInsertSQL)

    End Function

    ''' <summary>
    ''' Overwrites every column except ID for the row whose ID matches the entry. For example, ID 42
    ''' makes the statement end with " WHERE  [ID]  = 42". An empty ManualTaxNo is reported and
    ''' yields an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Update_ThaiTax_ManualEntry(ByVal typThaiTax_ManualEntry As DBStructure.cls_ThaiTax_ManualEntry, ByVal typConnection As clsConnectionVars) As String

        Dim strUpdateSQL As String = ""
        Try

            With typThaiTax_ManualEntry
                If .ManualTaxNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[ManualTaxNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return strUpdateSQL
                End If


                strUpdateSQL = " UPDATE [ThaiTax_ManualEntry] "
                strUpdateSQL += " SET "
                strUpdateSQL += "  [ManualTaxNo] = " & typConnection.dbcConnector.Str2SQL(.ManualTaxNo)
                strUpdateSQL += ", [GLPeriodID] = " & .GLPeriodID
                strUpdateSQL += ", [TaxCategory] = " & .TaxCategory
                strUpdateSQL += ", [TaxCodeID] = " & .TaxCodeID
                strUpdateSQL += ", [GrossAmount] = " & .GrossAmount
                strUpdateSQL += ", [NetAmount] = " & .NetAmount
                strUpdateSQL += ", [TaxAmount] = " & .TaxAmount
                strUpdateSQL += ", [Percentage] = " & .Percentage
                strUpdateSQL += ", [TaxFreeAmount] = " & .TaxFreeAmount
                strUpdateSQL += ", [TaxFreeCodeID] = " & .TaxFreeCodeID
                strUpdateSQL += ", [DocTypeID] = " & .DocTypeID
                strUpdateSQL += ", [DocNo] = " & typConnection.dbcConnector.Str2SQL(.DocNo)
                strUpdateSQL += ", [DocDate] = " & typConnection.dbcConnector.Date2SQL(.DocDate)
                strUpdateSQL += ", [RefCode] = " & typConnection.dbcConnector.Str2SQL(.RefCode)
                strUpdateSQL += ", [RefName] = " & typConnection.dbcConnector.Str2SQL(.RefName)
                strUpdateSQL += ", [TaxIDCode] = " & typConnection.dbcConnector.Str2SQL(.TaxIDCode)
                strUpdateSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strUpdateSQL += ", [UserID] = " & .UserID
                strUpdateSQL += ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strUpdateSQL += " WHERE "
                strUpdateSQL += " [ID] "
                strUpdateSQL += " = "
                strUpdateSQL += CStr(.ID)


            End With

        Catch ex As Exception
            strUpdateSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (strUpdateSQL)

    End Function

    ''' <summary>
    ''' Keys the delete on ID alone, with no ManualTaxNo check. For example, ID 42 gives " DELETE
    ''' [ThaiTax_ManualEntry]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_ThaiTax_ManualEntry(ByVal typThaiTax_ManualEntry As DBStructure.cls_ThaiTax_ManualEntry, ByVal typConnection As clsConnectionVars) As String

        Dim strDeleteSQL As String = ""
        Try

            strDeleteSQL = " DELETE [ThaiTax_ManualEntry] "
            strDeleteSQL += " WHERE "
            strDeleteSQL += " [ID] = " & typThaiTax_ManualEntry.ID


        Catch ex As Exception
            strDeleteSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (strDeleteSQL)

    End Function

#End Region


#Region "Database fetching Functions"
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, which already ends in a space. It
    ''' must therefore carry its own WHERE or ORDER BY keyword. An empty condition selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_ThaiTax_ManualEntry(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""
        Try

            strSQL = " SELECT "

            strSQL += "  [ID] "
            strSQL += ", [ManualTaxNo] "
            strSQL += ", [GLPeriodID] "
            strSQL += ", [TaxCategory] "
            strSQL += ", [TaxCodeID] "
            strSQL += ", [GrossAmount] "
            strSQL += ", [NetAmount] "
            strSQL += ", [TaxAmount] "
            strSQL += ", [Percentage] "
            strSQL += ", [TaxFreeAmount] "
            strSQL += ", [TaxFreeCodeID] "
            strSQL += ", [DocTypeID] "
            strSQL += ", [DocNo] "
            strSQL += ", [DocDate] "
            strSQL += ", [RefCode] "
            strSQL += ", [RefName] "
            strSQL += ", [TaxIDCode] "
            strSQL += ", [Description] "
            strSQL += ", [UserID] "
            strSQL += ", [LastUpdated] "
            strSQL += " FROM [ThaiTax_ManualEntry] "

            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (strSQL)

    End Function

    ''' <summary>
    ''' Delegates to the string overload with a WHERE clause on ID; for example, 42 becomes " WHERE
    ''' [ID] = 42".
    ''' </summary>
    Public Shared Function GetThaiTax_ManualEntry(ByVal lThaiTax_ManualEntryID As Long, ByVal typConnection As clsConnectionVars) As DBStructure.cls_ThaiTax_ManualEntry

        Dim typThaiTax_ManualEntry As New DBStructure.cls_ThaiTax_ManualEntry
        Try
            typThaiTax_ManualEntry = GetThaiTax_ManualEntry(" WHERE [ID] = " & lThaiTax_ManualEntryID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (typThaiTax_ManualEntry)

    End Function

    ''' <summary>
    ''' Runs the select and populates from row 0 only. When several rows match, the rest are
    ''' ignored; when none match, the result is a default entry with ID 0.
    ''' </summary>
    Public Shared Function GetThaiTax_ManualEntry(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As DBStructure.cls_ThaiTax_ManualEntry

        Dim typThaiTax_ManualEntry As New DBStructure.cls_ThaiTax_ManualEntry
        Try
            Dim strSelectSQL As String = ""

            strSelectSQL = GetSQL_ThaiTax_ManualEntry(typConnection, sSearchClause)
            typThaiTax_ManualEntry = Populate_ThaiTax_ManualEntry(typConnection.dbcConnector.GetDataSet(strSelectSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (typThaiTax_ManualEntry)

    End Function
#End Region

    ''' <summary>
    ''' Builds one detail line whose tax code and amounts come from the caller, while period,
    ''' category, document and counterparty fields are copied from the manual entry. TxnDate is
    ''' stamped with the current time. Percentage is not set and stays 0.
    ''' </summary>
    Private Shared Function GetSingleTaxDetail(ByVal typManualTax As cls_ThaiTax_ManualEntry, ByVal lTaxCodeID As Long, ByVal decGrossAmount As Decimal, ByVal decNetAmount As Decimal, ByVal decTaxAmount As Decimal, ByVal typConnection As clsConnectionVars) As cls_ThaiTax_Detail
        Dim typTaxDetail As New cls_ThaiTax_Detail
        Try
            With typTaxDetail
                .TaxCategory = typManualTax.TaxCategory
                .TaxCodeID = lTaxCodeID
                .GLPeriodID = typManualTax.GLPeriodID
                .DocDate = typManualTax.DocDate
                .DocID = typManualTax.ID
                .DocTypeID = typManualTax.DocTypeID
                .GrossAmount = decGrossAmount
                .TaxAmount = decTaxAmount
                .NetAmount = decNetAmount
                .RefCode = typManualTax.RefCode
                .RefName = typManualTax.RefName
                .TaxIDCode = typManualTax.TaxIDCode
                .TxnDate = Now
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTaxDetail
    End Function
    ''' <summary>
    ''' Always yields the taxed line first. A second, tax-free line is added only when TaxFreeAmount
    ''' is above zero; it uses TaxFreeCodeID, with gross and net both equal to the tax-free amount
    ''' and a tax of 0. For example, Gross 1000, Tax 70 and TaxFree 200 give lines (1000, net, 70)
    ''' and (200, 200, 0).
    ''' </summary>
    Private Shared Function GetTaxDetail(ByVal typManualTax As cls_ThaiTax_ManualEntry, ByVal typConnection As clsConnectionVars) As cls_ThaiTax_Detail()
        Dim typTaxDetail(-1) As cls_ThaiTax_Detail
        Try
            With typManualTax

                ' The new upper bound equals the old length, so the array grows by exactly one and
                ' the new slot is at Length - 1. For example, the empty array with upper bound -1
                ' becomes one element at index 0.
                ReDim Preserve typTaxDetail(typTaxDetail.Length)
                typTaxDetail(typTaxDetail.Length - 1) = GetSingleTaxDetail(typManualTax, .TaxCodeID, .GrossAmount, .NetAmount, .TaxAmount, typConnection)

                If .TaxFreeAmount > 0 Then
                    ReDim Preserve typTaxDetail(typTaxDetail.Length)
                    typTaxDetail(typTaxDetail.Length - 1) = GetSingleTaxDetail(typManualTax, .TaxFreeCodeID, .TaxFreeAmount, .TaxFreeAmount, 0, typConnection)
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTaxDetail
    End Function
    Public Shared Function SaveManualTax(ByVal typManualTax As cls_ThaiTax_ManualEntry, ByVal bInTransaction As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim strSQL As String = ""
            Dim typTaxDetail As cls_ThaiTax_Detail() = GetTaxDetail(typManualTax, typConnection)
            ' The generated number must fit in the declared 20 characters.
            strSQL += "DECLARE @ManualTaxNo AS Nvarchar(20)"
            strSQL += " SET @ManualTaxNo = ("
            ' The text from GenerateNumber is placed inside the parentheses of a SET, so it must
            ' be a SQL expression that yields a single value.
            strSQL += clsCommonFunctions.GenerateNumber("MANUAL_TAX", typConnection, "", "", False, "", 0, False)
            strSQL += " ) "

            strSQL += "DECLARE @ManualTaxID AS BIGINT "
            strSQL += GetSQL_Insert_ThaiTax_ManualEntry(typManualTax, typConnection, "@ManualTaxNo")

            ' Must follow the entry insert directly, before any detail insert, because @@IDENTITY
            ' holds the identity created by the most recent insert.
            strSQL += " SET @ManualTaxID = @@IDENTITY "
            For i As Integer = 0 To typTaxDetail.Length - 1
                strSQL += clsThaiTax_Detail.GetSQL_Insert_ThaiTax_Detail(typTaxDetail(i), typConnection, "@ManualTaxID") & vbNewLine & vbNewLine
            Next

            ' When bInTransaction is True, the batch goes to the connector's ExecTransaction;
            ' otherwise clsCommonFunctions.CompleteTransaction runs it.
            If bInTransaction Then
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            Else
                bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

#End Region


End Class
