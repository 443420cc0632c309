' Maps rows of the FMS_CashReceiptsLines table to cls_FMS_CashReceiptsLines objects and builds the
' INSERT, UPDATE, DELETE and SELECT text used to store them. Reads go from a SQL builder to
' typConnection.dbcConnector.GetDataSet and then to a populate routine that copies one DataRow
' into a new object. The list readers call that routine once per row and grow an array as they go.
' Writes build their SQL text and pass it to ExecSQL. Every method reports failures through
' typConnection.chlHandler.Err_Handler and returns a default value (a blank object, an empty
' array, False or a LogCriticalError call) instead of throwing.
Imports DBConnector.TrueFalseErrorType
''' <summary>
''' All members are Shared, so the class keeps no state; the connection and error handler always
''' arrive through the typConnection argument.
''' </summary>
Public Class clsCashReceiptsLines
#Region "Module Area"


    ''' <summary>
    ''' Copies row lRow (default 0, the first row) of the dataset's first table. On an empty or
    ''' failed dataset, the object comes back with its default field values. CLng or CDec on a
    ''' DBNull column throws, so the Catch runs and the partly filled object is returned.
    ''' </summary>
    Public Shared Function Populate_FMS_CashReceiptsLines(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CashReceiptsLines
        Dim typFMS_CashReceiptsLines As New cls_FMS_CashReceiptsLines

        Try
            ' DatasetIsEmpty gives a three-way result. The [True], [False] and [Error] names come
            ' from the imported TrueFalseErrorType.
            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))
                Case [True]
                    'Do Nothing
                Case [False]
                    ' lRow is a Long but row indexes are Integer. A value beyond Integer range
                    ' overflows in CInt and lands in the Catch.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typFMS_CashReceiptsLines.ID = CLng(.Item("ID"))
                        typFMS_CashReceiptsLines.CashReceiptsHeaderID = CLng(.Item("CashReceiptsHeaderID"))
                        typFMS_CashReceiptsLines.DocRefTypeID = CLng(.Item("DocRefTypeID"))
                        typFMS_CashReceiptsLines.DocRefID = CLng(.Item("DocRefID"))
                        typFMS_CashReceiptsLines.AmountPaid = CDec(.Item("AmountPaid"))
                        typFMS_CashReceiptsLines.DiscountAllowed = CDec(.Item("DiscountAllowed"))
                        typFMS_CashReceiptsLines.WithholdingTaxAmount = CDec(.Item("WithholdingTaxAmount"))
                        typFMS_CashReceiptsLines.Adjustments = CDec(.Item("Adjustments"))
                    End With
                Case [Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_CashReceiptsLines
    End Function
    ''' <summary>
    ''' Returns True only when ExecSQL reports success. On failure, the connector's last exception
    ''' is passed to the handler and False is returned.
    ''' </summary>
    Public Shared Function UpdateFMS_CashReceiptsLines(ByVal typFMS_CashReceiptsLines As cls_FMS_CashReceiptsLines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            ' If the builder failed, sSQL holds the EXEC LogCriticalError statement, so that
            ' procedure call is what ExecSQL runs here.
            sSQL = GetSQL_Update_FMS_CashReceiptsLines(typFMS_CashReceiptsLines, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' The optional header-ID text of the builder is not passed, so the object's own
    ''' CashReceiptsHeaderID is written. The new row's ID is not read back into the object.
    ''' </summary>
    Public Shared Function InsertFMS_CashReceiptsLines(ByVal typFMS_CashReceiptsLines As cls_FMS_CashReceiptsLines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_CashReceiptsLines(typFMS_CashReceiptsLines, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' The ID column is left out of the column list, so its value comes from the table itself. When
    ''' sSQL_CashReceiptHeaderID is not empty, it is placed verbatim as SQL text instead of the
    ''' numeric header ID, so it may be any expression valid inside VALUES. For example, header 12,
    ''' type 3, doc 45 and amount 1500.5 give "VALUES ( 12, 3, 45, 1500.5, ...".
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_CashReceiptsLines(ByVal typFMS_CashReceiptsLines As cls_FMS_CashReceiptsLines, ByVal typConnection As clsConnectionVars, Optional sSQL_CashReceiptHeaderID As String = "") As String
        Dim sSQL As String = ""

        Try
            With typFMS_CashReceiptsLines
                sSQL = " INSERT INTO [FMS_CashReceiptsLines] "
                sSQL &= " ( "
                sSQL &= "  [CashReceiptsHeaderID] "
                sSQL &= ", [DocRefTypeID] "
                sSQL &= ", [DocRefID] "
                sSQL &= ", [AmountPaid] "
                sSQL &= ", [DiscountAllowed] "
                sSQL &= ", [WithholdingTaxAmount] "
                sSQL &= ", [Adjustments] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' An empty string is the marker for "use the object's numeric header ID".
                If sSQL_CashReceiptHeaderID = "" Then
                    sSQL &= "  " & .CashReceiptsHeaderID
                Else
                    sSQL &= "  " & sSQL_CashReceiptHeaderID
                End If
                sSQL &= ", " & .DocRefTypeID
                sSQL &= ", " & .DocRefID
                ' InvariantCulture always writes the decimal point as '.'. Under a comma-decimal
                ' culture, 1500.5 would otherwise become "1500,5", which SQL reads as two separate
                ' values.
                sSQL &= ", " & .AmountPaid.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .DiscountAllowed.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .WithholdingTaxAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .Adjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' Any partial statement is replaced by a call to LogCriticalError naming this method,
            ' so a caller that executes the result runs that procedure and not half-built SQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            'Store Error Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites all seven non-key columns of the row whose ID matches. An object that was never
    ''' loaded keeps its default ID, so the WHERE clause only matches a row carrying that same
    ''' value.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CashReceiptsLines(ByVal typFMS_CashReceiptsLines As cls_FMS_CashReceiptsLines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_CashReceiptsLines
                sSQL = " UPDATE [FMS_CashReceiptsLines] "
                sSQL &= " SET "
                sSQL &= "  [CashReceiptsHeaderID] = " & .CashReceiptsHeaderID
                sSQL &= ", [DocRefTypeID] = " & .DocRefTypeID
                sSQL &= ", [DocRefID] = " & .DocRefID
                sSQL &= ", [AmountPaid] = " & .AmountPaid.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [DiscountAllowed] = " & .DiscountAllowed.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [WithholdingTaxAmount] = " & .WithholdingTaxAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [Adjustments] = " & .Adjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' The decimal columns use InvariantCulture for the same separator reason as the
                ' insert. The Long values are joined with plain concatenation.
                sSQL &= " WHERE [ID] = " & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            'Store Error Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Removes every line belonging to one receipt header, not a single line. "DELETE [table]
    ''' WHERE" without FROM is valid T-SQL.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CashReceiptsLines(ByVal lCashReceiptHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_CashReceiptsLines] "
            sSQL &= " WHERE "
            ' The statement ends with two line breaks, which keep it apart from any text appended
            ' after it.
            sSQL &= " [CashReceiptsHeaderID] = " & lCashReceiptHeaderID & vbNewLine & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            'Store Error Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim right after the FROM clause, so it must carry its own
    ''' keyword and leading space, as in " WHERE [ID] = 7". An empty condition selects the whole
    ''' table.
    ''' </summary>
    Public Shared Function GetSQL_FMS_CashReceiptsLines(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [CashReceiptsHeaderID] "
            sSQL &= ", [DocRefTypeID] "
            sSQL &= ", [DocRefID] "
            sSQL &= ", [AmountPaid] "
            sSQL &= ", [DiscountAllowed] "
            sSQL &= ", [WithholdingTaxAmount] "
            sSQL &= ", [Adjustments] "
            sSQL &= " FROM [FMS_CashReceiptsLines] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            'Store Error Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The Long argument picks this overload. It builds " WHERE [ID] = n" and delegates to the
    ''' String overload below.
    ''' </summary>
    Public Shared Function GetFMS_CashReceiptsLines(ByVal lFMS_CashReceiptsLinesID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_CashReceiptsLines
        Dim typFMS_CashReceiptsLines As New cls_FMS_CashReceiptsLines

        Try
            typFMS_CashReceiptsLines = GetFMS_CashReceiptsLines(" WHERE [ID] = " & lFMS_CashReceiptsLinesID, typConnection)

        Catch ex As Exception
            'Store Error Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CashReceiptsLines
    End Function

    ''' <summary>
    ''' Only the first returned row is mapped, because Populate is called with its default row 0.
    ''' Further matches are ignored, and no match yields a blank object.
    ''' </summary>
    Public Shared Function GetFMS_CashReceiptsLines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_CashReceiptsLines
        Dim typFMS_CashReceiptsLines As New cls_FMS_CashReceiptsLines

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_CashReceiptsLines(typConnection, sSearchClause)

            typFMS_CashReceiptsLines = Populate_FMS_CashReceiptsLines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            'Store Error Handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CashReceiptsLines
    End Function
#End Region
#Region "Added 010315"
    ''' <summary>
    ''' Returns every line of one receipt header as an array, which has zero length when there are
    ''' no rows or an error occurs. The query is built only when bUseViewGridConfig is False.
    ''' </summary>
    Shared Function GetCashReceiptLines(ByVal lCashReceiptHeaderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bUseViewGridConfig As Boolean = False) As cls_FMS_CashReceiptsLines()
        ' Declaring the upper bound as -1 makes a zero-length array rather than Nothing, so
        ' callers can always read Length or loop over the result.
        Dim typCashReceiptLines(-1) As cls_FMS_CashReceiptsLines
        Try
            Dim sSQL As String = ""
            If bUseViewGridConfig = False Then
                sSQL = GetSQL_FMS_CashReceiptsLines(typConnection, " WHERE [CashReceiptsHeaderID] = " & lCashReceiptHeaderID)
            End If

            Dim dtsCashReceiptLines As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dtsCashReceiptLines))
                Case [True]
                    'dtsDataset is empty for e.g No record found
                    'Do Nothing
                Case [False]
                    ' Row order follows the dataset as returned, since the query has no ORDER BY.
                    For iCashReceiptLines As Integer = 0 To dtsCashReceiptLines.Tables(0).Rows.Count - 1

                        ' Grows the array by one slot per row. After three rows, Length is 3 and
                        ' the third row sits at index 2. Each resize copies the whole array.
                        ReDim Preserve typCashReceiptLines(typCashReceiptLines.Length)

                        ' Passing the loop index makes Populate map this row rather than its
                        ' default first row.
                        typCashReceiptLines(typCashReceiptLines.Length - 1) = Populate_FMS_CashReceiptsLines(dtsCashReceiptLines, typConnection, iCashReceiptLines)

                    Next
                Case [Error]
                    'Error Filling DataSet
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCashReceiptLines
    End Function


    ''' <summary>
    ''' The query text is not built here. It is the SQL_Statement of the grid configuration record
    ''' named grdCashReceiptLines, with its placeholders filled in. Rows are mapped by
    ''' PopulateCashReceiptsLinesDetails, so that query must return the display columns the routine
    ''' reads.
    ''' </summary>
    Shared Function GetCashReceiptLinesDetails(ByVal lCashReceiptID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_CashReceiptsLines()
        Dim typCashReceiptLines(-1) As cls_FMS_CashReceiptsLines
        Try
            Dim sSQL As String = ""

            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = 'grdCashReceiptLines'", typConnection).SQL_Statement
            ' Every occurrence of %CashReceiptsHeaderID% becomes the bare numeric ID, for example
            ' "57".
            sSQL = sSQL.Replace("%CashReceiptsHeaderID%", CStr(lCashReceiptID))
            ' %WHERE_Condition% becomes a whole clause including the WHERE keyword, so the stored
            ' query must not supply its own WHERE at that spot.
            sSQL = sSQL.Replace("%WHERE_Condition%", " WHERE [CashReceiptsHeaderID] = " & lCashReceiptID)
            ' %LangID% is filled from the handler's current language, so the same stored query can
            ' return text for the user's language.
            sSQL = sSQL.Replace("%LangID%", CStr(typConnection.chlHandler.Language.CurrentLanguageID))

            Dim dtsCashReceiptLines As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dtsCashReceiptLines))
                Case [True]
                    'dtsDataset is empty for e.g No record found
                    'Do Nothing
                Case [False]
                    For iCashReceiptLines As Integer = 0 To dtsCashReceiptLines.Tables(0).Rows.Count - 1

                        ' The array grows one slot per row, as in GetCashReceiptLines.
                        ReDim Preserve typCashReceiptLines(typCashReceiptLines.Length)

                        typCashReceiptLines(typCashReceiptLines.Length - 1) = PopulateCashReceiptsLinesDetails(dtsCashReceiptLines, typConnection, iCashReceiptLines)

                    Next
                Case [Error]
                    'Error Filling DataSet
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCashReceiptLines
    End Function

    ''' <summary>
    ''' Maps the same eight table columns as Populate_FMS_CashReceiptsLines, plus the display fields
    ''' returned by the grid query. Debtor, DocType, DocumentNo, ConsolidateInv and ServiceInv must
    ''' be present and not null. Otherwise the cast throws, the Catch runs, and the partly filled
    ''' object is returned.
    ''' </summary>
    Shared Function PopulateCashReceiptsLinesDetails(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CashReceiptsLines
        Dim typCashReceiptsLines As New cls_FMS_CashReceiptsLines
        Try
            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))
                Case [True]
                    'Do Nothing
                Case [False]
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typCashReceiptsLines.ID = CLng(.Item("ID"))
                        typCashReceiptsLines.CashReceiptsHeaderID = CLng(.Item("CashReceiptsHeaderID"))
                        typCashReceiptsLines.DocRefTypeID = CLng(.Item("DocRefTypeID"))
                        typCashReceiptsLines.DocRefID = CLng(.Item("DocRefID"))
                        typCashReceiptsLines.AmountPaid = CDec(.Item("AmountPaid"))
                        typCashReceiptsLines.DiscountAllowed = CDec(.Item("DiscountAllowed"))
                        typCashReceiptsLines.WithholdingTaxAmount = CDec(.Item("WithholdingTaxAmount"))
                        typCashReceiptsLines.Adjustments = CDec(.Item("Adjustments"))
                        typCashReceiptsLines._DebtorNo = CStr(.Item("Debtor"))
                        typCashReceiptsLines._DocType = CStr(.Item("DocType"))
                        typCashReceiptsLines._DocumentNo = CStr(.Item("DocumentNo"))
                        ' Reference and DocumentDate may be null. When they are, these fields keep
                        ' the object's default values.
                        If Not IsDBNull(.Item("Reference")) Then
                            typCashReceiptsLines._Reference = CStr(.Item("Reference"))
                        End If
                        If Not IsDBNull(.Item("DocumentDate")) Then
                            typCashReceiptsLines._DocumentDate = CDate(.Item("DocumentDate"))
                        End If
                        ' The column value must convert to DBConnector.YesNoType; a value that
                        ' cannot be converted throws and ends in the Catch.
                        typCashReceiptsLines._ConsolidateInv = CType(.Item("ConsolidateInv"), DBConnector.YesNoType)
                        typCashReceiptsLines._ServiceInv = CType(.Item("ServiceInv"), DBConnector.YesNoType)
                        ' ExchangeRate is read only when the query includes that column, so grid
                        ' queries without it still load. When it is absent, _OrigExchangeRate
                        ' keeps its default.
                        If dtsDataset.Tables(0).Columns.Contains("ExchangeRate") Then
                            typCashReceiptsLines._OrigExchangeRate = CDec(.Item("ExchangeRate"))
                        End If
                    End With
                Case [Error]
                    'Error Filling DataSet
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCashReceiptsLines
    End Function
#End Region
End Class
