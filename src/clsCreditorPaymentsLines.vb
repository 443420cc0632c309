' Maps rows of the FMS_CreditorPaymentsLines table into cls_FMS_CreditorPaymentsLines objects and
' builds the SELECT, INSERT, UPDATE and DELETE text for that table. Reads build a query, either
' with GetSQL_FMS_CreditorPaymentsLines or from a grid statement stored in the database, fetch it
' with dbcConnector.GetDataSet, and hand each row to Populate_FMS_CreditorPaymentsLines. Writes
' build their text with a GetSQL_ method and run it with dbcConnector.ExecSQL. Failures are
' reported through chlHandler.Err_Handler rather than thrown, so callers get back a default
' object, an empty array, False, or an EXEC LogCriticalError statement instead of the requested
' SQL.
Imports DBConnector

Public Class clsCreditorPaymentsLines

    ''' <summary>
    ''' Fills one object from row lRow of the first table. DatasetIsEmpty gives a three-way answer:
    ''' only False fills the object, Error reports the connector's last exception, and any other
    ''' answer returns the object untouched. lRow is a Long but is narrowed with CInt, so a value
    ''' above the Integer range raises an overflow that lands in the Catch.
    ''' </summary>
    Public Shared Function Populate_FMS_CreditorPaymentsLines(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorPaymentsLines
        Dim typFMS_CreditorPaymentsLines As New cls_FMS_CreditorPaymentsLines

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    'We have a valid dataset, so populate the object.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' The eight base columns are read without DBNull checks, so a null in any
                        ' of them throws inside the Catch. Fields assigned before that column keep
                        ' their values, and the partly filled object is still returned.
                        typFMS_CreditorPaymentsLines.ID = CLng(.Item("ID"))
                        typFMS_CreditorPaymentsLines.CreditorPaymentsHeaderID = CLng(.Item("CreditorPaymentsHeaderID"))
                        typFMS_CreditorPaymentsLines.DocRefTypeID = CLng(.Item("DocRefTypeID"))
                        typFMS_CreditorPaymentsLines.DocRefID = CLng(.Item("DocRefID"))
                        typFMS_CreditorPaymentsLines.AmountPaid = CDec(.Item("AmountPaid"))
                        typFMS_CreditorPaymentsLines.WithholdingTaxAmount = CDec(.Item("WithholdingTaxAmount"))
                        typFMS_CreditorPaymentsLines.Adjustments = CDec(.Item("Adjustments"))
                        typFMS_CreditorPaymentsLines.PaymentReference = CStr(.Item("PaymentReference"))

                        ' Fields from the view/query
                        If dtsDataset.Tables(0).Columns.Contains("OriginalAmount") Then
                            If Not IsDBNull(.Item("OriginalAmount")) Then
                                ' OriginalAmount is converted with CDbl, unlike the amounts above,
                                ' which are converted with CDec.
                                typFMS_CreditorPaymentsLines._OriginalAmount = CDbl(.Item("OriginalAmount"))
                            End If
                        End If

                        If dtsDataset.Tables(0).Columns.Contains("OriginalDate") Then
                            If Not IsDBNull(.Item("OriginalDate")) Then
                                typFMS_CreditorPaymentsLines._OriginalDate = CDate(.Item("OriginalDate"))
                            End If
                        End If

                        If dtsDataset.Tables(0).Columns.Contains("DueDate") Then
                            If Not IsDBNull(.Item("DueDate")) Then
                                typFMS_CreditorPaymentsLines._DueDate = CDate(.Item("DueDate"))
                            End If
                        End If

                        ' Reference has no DBNull check because ToString on DBNull.Value gives an
                        ' empty string, so a null reference arrives as "".
                        If dtsDataset.Tables(0).Columns.Contains("Reference") Then
                            typFMS_CreditorPaymentsLines._Reference = .Item("Reference").ToString
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("ExchangeRate") Then
                            If Not IsDBNull(.Item("ExchangeRate")) Then
                                ' The view's ExchangeRate column is stored in _OrigExchangeRate.
                                typFMS_CreditorPaymentsLines._OrigExchangeRate = CDec(.Item("ExchangeRate"))
                            End If
                        End If

                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else 'Do Nothing.
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The result is never Nothing. On an empty dataset or an error it is the freshly
        ' constructed object, so callers cannot tell "no row" apart from a default record by the
        ' return value alone.
        Return typFMS_CreditorPaymentsLines
    End Function

    ''' <summary>
    ''' Builds the UPDATE through GetSQL_Update_FMS_CreditorPaymentsLines and returns True only when
    ''' ExecSQL reports success. If building the text failed, the LogCriticalError call is what gets
    ''' executed, and its outcome decides the result.
    ''' </summary>
    Public Shared Function UpdateFMS_CreditorPaymentsLines(ByVal typFMS_CreditorPaymentsLines As cls_FMS_CreditorPaymentsLines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRetValue As Boolean = False

        Try
            Dim sSQLQuery As String = ""

            sSQLQuery = GetSQL_Update_FMS_CreditorPaymentsLines(typFMS_CreditorPaymentsLines, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQLQuery) = True Then
                bRetValue = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function

    ''' <summary>
    ''' Same pattern as the update. No header override is passed, so the object's own
    ''' CreditorPaymentsHeaderID is written. ID is not in the column list, so the new row's ID comes
    ''' from the database side and the object's ID is not changed.
    ''' </summary>
    Public Shared Function InsertFMS_CreditorPaymentsLines(ByVal typFMS_CreditorPaymentsLines As cls_FMS_CreditorPaymentsLines, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRetValue As Boolean = False

        Try
            Dim sSQLQuery As String = ""

            sSQLQuery = GetSQL_Insert_FMS_CreditorPaymentsLines(typFMS_CreditorPaymentsLines, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQLQuery) = True Then
                bRetValue = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function

    Public Shared Function GetSQL_Insert_FMS_CreditorPaymentsLines(ByVal typFMS_CreditorPaymentsLines As cls_FMS_CreditorPaymentsLines, ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_CreditorPaymentsHeaderID As String = "") As String
        Dim sSQL As String = ""

        Try
            With typFMS_CreditorPaymentsLines
                sSQL = " INSERT INTO [FMS_CreditorPaymentsLines] "
                sSQL &= " ( "
                sSQL &= "  [CreditorPaymentsHeaderID] " & _
                        ", [DocRefTypeID] " & _
                        ", [DocRefID] " & _
                        ", [AmountPaid] " & _
                        ", [WithholdingTaxAmount] " & _
                        ", [Adjustments] " & _
                        ", [PaymentReference] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' An empty override, which is the default, selects the numeric header ID held on
                ' the object.
                If sSQL_CreditorPaymentsHeaderID = "" Then
                    sSQL &= "  " & .CreditorPaymentsHeaderID
                Else
                    sSQL &= "  " & sSQL_CreditorPaymentsHeaderID
                End If
                ' Numbers are turned into text by string concatenation, so Decimal amounts are
                ' formatted with the current culture's decimal separator. Only PaymentReference
                ' goes through Str2SQL for quoting.
                sSQL &= ", " & .DocRefTypeID & _
                        ", " & .DocRefID & _
                        ", " & .AmountPaid & _
                        ", " & .WithholdingTaxAmount & _
                        ", " & .Adjustments & _
                        ", " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the text returned is a call to the LogCriticalError procedure with this
            ' method's name. A caller that executes the returned string then logs the failure
            ' instead of running a partial statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Overwrites every column except ID from the object and matches the row by the object's ID. A
    ''' change to any one field therefore rewrites all seven, so the object must be fully loaded
    ''' before it is passed in.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CreditorPaymentsLines(ByVal typFMS_CreditorPaymentsLines As cls_FMS_CreditorPaymentsLines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_CreditorPaymentsLines
                sSQL = " UPDATE [FMS_CreditorPaymentsLines] "
                sSQL &= " SET "
                sSQL &= "  [CreditorPaymentsHeaderID] = " & .CreditorPaymentsHeaderID & _
                        ", [DocRefTypeID] = " & .DocRefTypeID & _
                        ", [DocRefID] = " & .DocRefID & _
                        ", [AmountPaid] = " & .AmountPaid & _
                        ", [WithholdingTaxAmount] = " & .WithholdingTaxAmount & _
                        ", [Adjustments] = " & .Adjustments & _
                        ", [PaymentReference] = " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
                sSQL &= " WHERE [ID] = " & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Produces exactly the same statement text as GetSQL_Update_FMS_CreditorPaymentsLines: the
    ''' same columns, the same formatting and the same WHERE on ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CreditorPaymentsLines_NonML(ByVal typFMS_CreditorPaymentsLines As cls_FMS_CreditorPaymentsLines, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_CreditorPaymentsLines
                sSQL = " UPDATE [FMS_CreditorPaymentsLines] "
                sSQL &= " SET "
                sSQL &= "  [CreditorPaymentsHeaderID] = " & .CreditorPaymentsHeaderID & _
                        ", [DocRefTypeID] = " & .DocRefTypeID & _
                        ", [DocRefID] = " & .DocRefID & _
                        ", [AmountPaid] = " & .AmountPaid & _
                        ", [WithholdingTaxAmount] = " & .WithholdingTaxAmount & _
                        ", [Adjustments] = " & .Adjustments & _
                        ", [PaymentReference] = " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
                sSQL &= " WHERE [ID] = " & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Deletes every line belonging to one header rather than a single line. The two trailing line
    ''' breaks keep the statement separate when the string is concatenated with further statements
    ''' into one batch.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CreditorPaymentsLines(ByVal lCreditorPaymentsHeaderID As Long, _
                                                                     ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [FMS_CreditorPaymentsLines] "
            sSQL &= " WHERE "
            sSQL &= " [CreditorPaymentsHeaderID] = " & lCreditorPaymentsHeaderID & vbNewLine & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Removes the lines of every header whose BulkPaymentID matches, using a join back to
    ''' FMS_CreditorPaymentsHeader. The header rows themselves are not deleted, so this must be run
    ''' before any statement that removes those headers if the lines are to be found through them.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CreditorPaymentsLines_WithBulkPaymentID(ByVal lBulkPaymentID As Long, _
                                                                                       ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' In DELETE [L] … FROM … INNER JOIN, only the table aliased L loses rows; H serves
            ' only to filter them.
            sSQL = " DELETE [L] "
            sSQL &= " FROM "
            sSQL &= " [FMS_CreditorPaymentsHeader] AS [H] INNER JOIN [FMS_CreditorPaymentsLines] AS [L] ON H.ID = L.CreditorPaymentsHeaderID "
            sSQL &= " WHERE "
            sSQL &= " H.[BulkPaymentID] = " & lBulkPaymentID & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim right after the FROM clause, so it must carry its own
    ''' leading space and keyword, such as " WHERE [ID] = 5". The empty default returns every row.
    ''' Only the eight base columns are selected, so objects built from this query keep the
    ''' view-only fields at their defaults.
    ''' </summary>
    Public Shared Function GetSQL_FMS_CreditorPaymentsLines(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] " & _
                    ", [CreditorPaymentsHeaderID] " & _
                    ", [DocRefTypeID] " & _
                    ", [DocRefID] " & _
                    ", [AmountPaid] " & _
                    ", [WithholdingTaxAmount] " & _
                    ", [Adjustments] " & _
                    ", [PaymentReference] "
            sSQL &= " FROM [FMS_CreditorPaymentsLines] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the search-clause overload with a WHERE on ID. For example, 42 becomes " WHERE [ID] =
    ''' 42".
    ''' </summary>
    Public Shared Function GetFMS_CreditorPaymentsLines(ByVal lFMS_CreditorPaymentsLinesID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorPaymentsLines
        Dim typFMS_CreditorPaymentsLines As New cls_FMS_CreditorPaymentsLines

        Try
            typFMS_CreditorPaymentsLines = GetFMS_CreditorPaymentsLines(" WHERE [ID] = " & lFMS_CreditorPaymentsLinesID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorPaymentsLines
    End Function

    ''' <summary>
    ''' Populate_FMS_CreditorPaymentsLines is called with its default row of 0, so when the clause
    ''' matches several rows only the first one returned is used and the rest are ignored.
    ''' </summary>
    Public Shared Function GetFMS_CreditorPaymentsLines(ByVal sSearchClause As String, _
                                                          ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorPaymentsLines
        Dim typFMS_CreditorPaymentsLines As New cls_FMS_CreditorPaymentsLines

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_CreditorPaymentsLines(typConnection, sSearchClause)

            typFMS_CreditorPaymentsLines = Populate_FMS_CreditorPaymentsLines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorPaymentsLines
    End Function

    Public Shared Function GetCreditorPaymentsLines(ByVal lCreditorPaymentsHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorPaymentsLines()
        ' A bound of -1 creates a zero-length array, so an empty result or an error returns an
        ' empty array rather than Nothing, and callers can loop over it directly.
        Dim typCreditorPaymentsLines(-1) As cls_FMS_CreditorPaymentsLines

        Try
            Dim sSQL As String = ""
            Dim dtsCreditorPaymentsLines As DataSet

            sSQL = GetSQL_FMS_CreditorPaymentsLines(typConnection, " WHERE [CreditorPaymentsHeaderID] = " & lCreditorPaymentsHeaderID)

            dtsCreditorPaymentsLines = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Empty datasets fall through to Case Else and return the empty array without
            ' reporting anything; only the Error result is passed to the handler.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCreditorPaymentsLines)
                Case TrueFalseErrorType.False
                    'We have a valid dataset, so enumerate through and 
                    'populate the cls_FMS_CreditorPaymentsLines object array.
                    With dtsCreditorPaymentsLines

                        Dim intRecord As Integer = 0
                        For intRecord = 0 To .Tables(0).Rows.Count - 1
                            ' The array grows by one slot per row, using the current Length as the
                            ' new upper bound. For three rows the length goes 1, 2, 3 and rows 0,
                            ' 1 and 2 are stored at indexes 0, 1 and 2, so the final length equals
                            ' the row count.
                            ReDim Preserve typCreditorPaymentsLines(typCreditorPaymentsLines.Length)
                            ' Each call rereads the same dataset at row intRecord. A row that
                            ' fails inside Populate is reported there and still leaves an object
                            ' in its slot, so the loop continues.
                            typCreditorPaymentsLines(typCreditorPaymentsLines.Length - 1) = clsCreditorPaymentsLines.Populate_FMS_CreditorPaymentsLines(dtsCreditorPaymentsLines, typConnection, intRecord)
                        Next intRecord
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else 'Do nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCreditorPaymentsLines
    End Function

    ''' <summary>
    ''' Unlike GetCreditorPaymentsLines, the query text is read from the grid definition named
    ''' grdCreditorPaymentLines. Its result can include OriginalAmount, OriginalDate, DueDate,
    ''' Reference and ExchangeRate, which Populate fills when those columns are present.
    ''' </summary>
    Public Shared Function GetCreditorPaymentsLinesDetails(ByVal lCreditorPaymentsHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorPaymentsLines()
        Dim typCreditorPaymentsLines(-1) As cls_FMS_CreditorPaymentsLines

        Try
            Dim sSQL As String = ""
            Dim dtsCreditorPaymentsLines As DataSet

            ' GetSQLStatement's SQL_Statement holds the stored template, and the placeholders
            ' replaced below are filled in before the query is run.
            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = 'grdCreditorPaymentLines'", typConnection).SQL_Statement

            ' Both header placeholders are replaced, so the stored statement may use either the
            ' bare ID or a complete WHERE clause. A placeholder that is not in the template leaves
            ' the text unchanged, because Replace on a missing token does nothing.
            sSQL = sSQL.Replace("%CreditorPaymentsHeaderID%", CStr(lCreditorPaymentsHeaderID))
            sSQL = sSQL.Replace("%WHERE_Condition%", " WHERE [CreditorPaymentsHeaderID] = " & lCreditorPaymentsHeaderID)

            ' %LangID% is filled from the handler's current language, so any translated text the
            ' stored statement selects follows the user's language setting.
            sSQL = sSQL.Replace("%LangID%", CStr(typConnection.chlHandler.Language.CurrentLanguageID))

            dtsCreditorPaymentsLines = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCreditorPaymentsLines)
                Case TrueFalseErrorType.False
                    'We have a valid dataset, so enumerate through and 
                    'populate the cls_FMS_CreditorPaymentsLines object array.
                    With dtsCreditorPaymentsLines

                        Dim intRecord As Integer = 0
                        For intRecord = 0 To .Tables(0).Rows.Count - 1
                            ReDim Preserve typCreditorPaymentsLines(typCreditorPaymentsLines.Length)
                            ' The growth and population pattern is the same as in
                            ' GetCreditorPaymentsLines. Here the optional columns are usually
                            ' present, so each object also carries the view-only fields.
                            typCreditorPaymentsLines(typCreditorPaymentsLines.Length - 1) = clsCreditorPaymentsLines.Populate_FMS_CreditorPaymentsLines(dtsCreditorPaymentsLines, typConnection, intRecord)
                        Next intRecord
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else 'Do nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCreditorPaymentsLines
    End Function


End Class
