' Builds SQL text for the FMS_CashReceiptSubLine table and maps query results into
' cls_FMS_CashReceiptSubLine objects. On the save path, GetSQL_SaveCashReceiptSubLines returns one
' batch string: a delete of the header's sublines, one insert per subline, and, on commit,
' payment-note statements built through clsDebtorPaymentNote. On the read path, a select built by
' GetSQL_FMS_CashReceiptSubLine is executed and its first row is mapped by
' Populate_FMS_CashReceiptSubLine, while PopulateCashReceiptSubLines runs a stored grid query and
' maps every row with the richer details mapper. Failures are reported through
' chlHandler.Err_Handler, and each SQL builder then returns an EXEC LogCriticalError call in place
' of its statement.
Imports DBConnector
Imports DBConnector.DBConnector
Imports CentralHandlerLibrary.Handler

Public Class clsCashReceiptSubLine

    ''' <summary>
    ''' Maps one row (lRow, default 0) of the first table into a new subline. When DatasetIsEmpty
    ''' reports empty, the object comes back with default field values; on Error the connector's
    ''' exception is reported. A failed conversion, such as a DBNull in Amount making CDec throw, is
    ''' caught, and the partly filled object is still returned.
    ''' </summary>
    Friend Shared Function Populate_FMS_CashReceiptSubLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CashReceiptSubLine

        Dim typFMS_CashReceiptSubLine As cls_FMS_CashReceiptSubLine = New cls_FMS_CashReceiptSubLine

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)


                        typFMS_CashReceiptSubLine.ID = CLng(.Item("ID"))
                        typFMS_CashReceiptSubLine.CashReceiptsHeaderID = CLng(.Item("CashReceiptsHeaderID"))
                        typFMS_CashReceiptSubLine.DocumentRefID = CLng(.Item("DocumentRefID"))
                        typFMS_CashReceiptSubLine.DocumentType = CType(.Item("DocumentType"), eReceiptSubLineDoctype)
                        typFMS_CashReceiptSubLine.Amount = CDec(.Item("Amount"))
                        typFMS_CashReceiptSubLine.DiscountAmount = CDec(.Item("DiscountAmount"))
                        typFMS_CashReceiptSubLine.InvoiceID = CLng(.Item("InvoiceID"))
                        ' Notes uses ToString, so a DBNull becomes an empty string instead of
                        ' throwing like the numeric casts above.
                        typFMS_CashReceiptSubLine.Notes = .Item("Notes").ToString
                        

                    End With

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CashReceiptSubLine

    End Function

    ''' <summary>
    ''' Builds one SQL batch that replaces all sublines of a header. When sSQL_CashReceiptID is
    ''' given, that text is spliced in as the header id of every insert and no delete is emitted.
    ''' bIsCommit adds payment-note statements for each subline. On exception, the whole batch,
    ''' including statements already built, is replaced by a single LogCriticalError call.
    ''' </summary>
    Public Shared Function GetSQL_SaveCashReceiptSubLines(ByVal typCashReceipt As cls_FMS_CashReceiptsHeader, _
                                                          ByVal bIsCommit As Boolean, _
                                                          ByVal typConnection As clsConnectionVars,
                                                          Optional sSQL_CashReceiptID As String = "") As String

        Dim sSQL As String
        Dim intIndex As Integer

        Try

            'First we need to delete the sublines already saved with the receipt:
            sSQL = ""
            ' A Nothing list yields an empty string, so neither the delete nor any insert is
            ' produced and stored sublines stay as they are.
            If typCashReceipt.SubLines Is Nothing Then Return ""

            ' The delete comes first so that the inserts below recreate the full set instead of
            ' adding duplicates beside the old rows.
            If sSQL_CashReceiptID = "" Then
                sSQL = GetSQL_Delete_FMS_CashReceiptSubLine(typCashReceipt.ID, _
                                                        typConnection)
            End If

            'Now we resave the sublines:
            For intIndex = 0 To typCashReceipt.SubLines.Count - 1
                ' Each subline is stamped with the header ID before its insert; when
                ' sSQL_CashReceiptID is empty, the insert writes this CashReceiptsHeaderID value.
                typCashReceipt.SubLines(intIndex).CashReceiptsHeaderID = typCashReceipt.ID
                ' Statements are joined with no separator; the insert and delete text in this
                ' class begins with a space, which keeps appended statements apart.
                sSQL &= GetSQL_Insert_FMS_CashReceiptSubLine(typCashReceipt.SubLines(intIndex), typConnection, sSQL_CashReceiptID)
                If bIsCommit Then
                    With typCashReceipt.SubLines(intIndex)
                        ' Notes are compared with _OrigNotes after trimming. Text cleared from
                        ' "late payment" to "" emits a delete keyed by DocumentType and
                        ' DocumentRefID, any non-blank text emits a save, and blank before and
                        ' after emits nothing. If either value is Nothing, Trim throws and the
                        ' catch replaces the batch.
                        If .Notes.Trim = "" And Not ._OrigNotes.Trim = "" Then
                            'Delete the existing note data from the table
                            sSQL &= clsDebtorPaymentNote.GetSQL_Delete_FMS_DebtorPaymentNote(.DocumentType, .DocumentRefID, typConnection)
                        ElseIf Not .Notes.Trim = "" Then
                            'Update the existing note data in the table or insert as a new record if it does not previously exists
                            Dim typDebtorPaymentNote As cls_FMS_DebtorPaymentNote = PopulatePaymentNote(typCashReceipt.SubLines(intIndex), typConnection)
                            sSQL &= clsDebtorPaymentNote.GetSQL_Save_FMS_DebtorPaymentNote(typDebtorPaymentNote, typConnection)
                        End If
                    End With
                End If

            Next

        Catch ex As Exception
            ' On failure the batch becomes only the log call, so statements built earlier in the
            ' loop are dropped rather than returned half-finished.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Function used to populate cls_FMS_DebtorPaymentNote that is used to save the payment note of a subline.
    ''' </summary>
    ''' <param name="typSubLine">Instance of cls_FMS_CashReceiptSubLine that holds the record to be use for populating the cls_FMS_DebtorPaymentNote</param>
    ''' <param name="typConnection">clsConnectionVars instance required for error handling</param>
    ''' <returns>return an instance the type of cls_FMS_DebtorPaymentNote</returns>
    Private Shared Function PopulatePaymentNote(ByVal typSubLine As cls_FMS_CashReceiptSubLine, ByVal typConnection As clsConnectionVars) As cls_FMS_DebtorPaymentNote
        Dim vPaymentNote As New cls_FMS_DebtorPaymentNote
        Try
            With vPaymentNote
                .DocumentType = typSubLine.DocumentType
                .DocumentRefID = typSubLine.DocumentRefID
                .InvoiceID = typSubLine.InvoiceID
                .Notes = typSubLine.Notes.Trim()
                .LastUpdated = Now()
                ' PaidFlag is set to 1 only when _NewBalance is exactly 0; any other balance,
                ' including a negative one, leaves the note object's own default.
                If typSubLine._NewBalance = 0 Then
                    .PaidFlag = 1
                End If
                ' The note is stamped with the handler's current user and, above, the local time
                ' from Now().
                .LastUserID = typConnection.chlHandler.UserID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return vPaymentNote
    End Function

    ''' <summary>
    ''' Values are written in the same order as the column list, and ID is left out of it. The
    ''' header slot takes sSQL_CashReceiptID verbatim when non-empty, otherwise
    ''' CashReceiptsHeaderID, so a caller can pass a SQL expression instead of a number.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_FMS_CashReceiptSubLine(ByVal typFMS_CashReceiptSubLine As cls_FMS_CashReceiptSubLine, ByVal typConnection As clsConnectionVars, Optional sSQL_CashReceiptID As String = "") As String

        Dim sSQL As String

        sSQL = ""

        Try

            With typFMS_CashReceiptSubLine
                sSQL = " INSERT INTO [FMS_CashReceiptSubLine] "
                sSQL &= " ( "
                sSQL &= "  [CashReceiptsHeaderID] "
                sSQL &= ", [DocumentRefID] "
                sSQL &= ", [DocumentType] "
                sSQL &= ", [Amount] "
                sSQL &= ", [DiscountAmount] "
                sSQL &= ", [InvoiceID] "
                sSQL &= ", [Notes] "

                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                If sSQL_CashReceiptID <> "" Then
                    sSQL &= "   " & sSQL_CashReceiptID
                Else
                    sSQL &= "   " & CStr(.CashReceiptsHeaderID)
                End If
                sSQL &= ", " & CStr(.DocumentRefID)
                sSQL &= ", " & CStr(.DocumentType)
                ' Decimals use InvariantCulture so the separator is always a period: 1234.5
                ' becomes "1234.5" even where the culture writes "1234,5", which would otherwise
                ' read as two SQL values.
                sSQL &= ", " & .Amount.ToString(Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .DiscountAmount.ToString(Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & CStr(.InvoiceID)
                ' Notes is the only text column and goes through Str2SQL; the other fields are
                ' written as bare numbers.
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rewrites every column, including the header link, for the row whose ID matches. The save
    ''' path in this class deletes and reinserts instead of calling this method.
    ''' </summary>
    Friend Shared Function GetSQL_Update_FMS_CashReceiptSubLine(ByVal typFMS_CashReceiptSubLine As cls_FMS_CashReceiptSubLine, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String

        sSQL = ""

        Try

            With typFMS_CashReceiptSubLine
                sSQL = " UPDATE [FMS_CashReceiptSubLine] "
                sSQL &= " SET "
                sSQL &= "  [CashReceiptsHeaderID] = " & CStr(.CashReceiptsHeaderID)
                sSQL &= ", [DocumentRefID] = " & CStr(.DocumentRefID)
                sSQL &= ", [DocumentType] = " & CStr(.DocumentType)
                sSQL &= ", [Amount] = " & .Amount.ToString(Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [DiscountAmount] = " & .DiscountAmount.ToString(Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [InvoiceID] = " & CStr(.InvoiceID)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Removes every subline of the given receipt. The text starts with a space, so it can sit at
    ''' the front of a batch of inserts.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CashReceiptSubLine(ByVal lCashReceiptID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String

        sSQL = ""

        Try

            sSQL = " DELETE [FMS_CashReceiptSubLine] "
            sSQL &= " WHERE "
            sSQL &= " [CashReceiptsHeaderID] = " & CStr(lCashReceiptID)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause as it stands, so it must carry its own
    ''' leading space and keyword, for example " WHERE [ID] = 5". An empty condition selects all
    ''' rows.
    ''' </summary>
    Friend Shared Function GetSQL_FMS_CashReceiptSubLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String

        sSQL = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [CashReceiptsHeaderID] "
            sSQL &= ", [DocumentRefID] "
            sSQL &= ", [DocumentType] "
            sSQL &= ", [Amount] "
            sSQL &= ", [DiscountAmount] "
            sSQL &= ", [InvoiceID] "
            sSQL &= ", [Notes] "

            sSQL &= " FROM [FMS_CashReceiptSubLine] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Copies every subline of lExistReceiptID under the new header expression with Amount and
    ''' DiscountAmount negated. For example, 150.00 and 5.00 become -150.00 and -5.00, so the old
    ''' and new receipts sum to zero per document. A second statement in the same text resets
    ''' PaidFlag to 0 on payment notes matched to the old receipt's sublines by DocumentRefID and
    ''' DocumentType.
    ''' </summary>
    Public Shared Function GetSQL_CreateReverseEntries(ByVal sSQL_NewCashReceiptID As String, _
                                                       ByVal lExistReceiptID As Long, _
                                                       ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String

        sSQL = ""

        Try

            sSQL = " INSERT INTO [FMS_CashReceiptSubLine] "
            sSQL &= " ( "
            sSQL &= "  [CashReceiptsHeaderID] "
            sSQL &= ", [DocumentRefID] "
            sSQL &= ", [DocumentType] "
            sSQL &= ", [Amount] "
            sSQL &= ", [DiscountAmount] "
            sSQL &= ", [InvoiceID] "
            sSQL &= ", [Notes] "
            sSQL &= " ) "
            sSQL &= " SELECT "
            sSQL &= "  " & sSQL_NewCashReceiptID
            sSQL &= ", DocumentRefID "
            sSQL &= ", DocumentType "
            sSQL &= ", Amount * -1 "
            sSQL &= ", DiscountAmount * -1 "
            sSQL &= ", InvoiceID "
            sSQL &= ", Notes "
            sSQL &= " FROM FMS_CashReceiptSubLine "
            sSQL &= " WHERE CashReceiptsHeaderID = " & lExistReceiptID
            'set the PaidFlag back to 0
            sSQL &= " UPDATE FMS_DebtorPaymentNote SET PaidFlag = " & 0
            sSQL &= " FROM FMS_DebtorPaymentNote "
            sSQL &= " INNER JOIN FMS_CashReceiptSubLine ON FMS_CashReceiptSubLine.DocumentRefID = FMS_DebtorPaymentNote.DocumentRefID "
            sSQL &= " AND FMS_CashReceiptSubLine.DocumentType = FMS_DebtorPaymentNote.DocumentType "
            sSQL &= " WHERE FMS_CashReceiptSubLine.CashReceiptsHeaderID = " & lExistReceiptID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    'Inputs   : lFMS_CashReceiptSubLineID - record id
    'Purpose  : Gets a cls_FMS_CashReceiptSubLine structure for the given record.
    '-----------------------------------------------------------------------------

    Public Shared Function GetFMS_CashReceiptSubLine(ByVal lFMS_CashReceiptSubLineID As Long, _
                                                     ByVal typConnection As clsConnectionVars) As cls_FMS_CashReceiptSubLine

        Dim typFMS_CashReceiptSubLine As cls_FMS_CashReceiptSubLine = New cls_FMS_CashReceiptSubLine

        Try

            ' Delegates to the search overload with a WHERE on ID. If no row matches, an empty
            ' subline with default values is returned rather than Nothing.
            typFMS_CashReceiptSubLine = GetFMS_CashReceiptSubLine(typConnection, " WHERE [ID] = " & CStr(lFMS_CashReceiptSubLineID))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CashReceiptSubLine

    End Function

    'Inputs   : typConnection - Database connection class
    '         : sSearchClause -  If specific records are to be retrived then sSearchClause can
    '         :                  contain the search criteria.
    'Purpose  : Execute SQL to retrieve FMS_CashReceiptSubLine data.
    '-----------------------------------------------------------------------------
    Public Shared Function GetFMS_CashReceiptSubLine(ByVal typConnection As clsConnectionVars, ByVal sSearchClause As String) As cls_FMS_CashReceiptSubLine

        Dim typFMS_CashReceiptSubLine As cls_FMS_CashReceiptSubLine = New cls_FMS_CashReceiptSubLine

        Try

            Dim sSQL As String = ""

            sSQL = clsCashReceiptSubLine.GetSQL_FMS_CashReceiptSubLine(typConnection, sSearchClause)

            ' Only row 0 is mapped, even if the search clause matches several rows.
            typFMS_CashReceiptSubLine = Populate_FMS_CashReceiptSubLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CashReceiptSubLine

    End Function

    ''' <summary>
    ''' Loads candidate invoice sublines from the GetCashInvoiceSubLines table function for a folio,
    ''' a language and a cut-off date. If an exception occurs before the result is assigned, the
    ''' function returns Nothing.
    ''' </summary>
    Public Shared Function GetInvoiceSubLines(ByVal lInvoices As List(Of Long), ByVal dteReceiptDate As Date,
                                              ByVal lFolioID As Long, ByVal typConnection As clsConnectionVars) As DataView

        Try

            Dim sSQL As String = ""

            Dim intIndex As Integer
            Dim dteCutOffDate As Date

            ' The cut-off is the end of the receipt day, so a receipt timed 10:15 still includes
            ' anything up to 23:59:59 of that same day.
            dteCutOffDate = New Date(dteReceiptDate.Year, dteReceiptDate.Month, dteReceiptDate.Day, 23, 59, 59)
            sSQL = "SELECT * FROM dbo.GetCashInvoiceSubLines("
            sSQL &= typConnection.dbcConnector.Date2SQL(dteCutOffDate) & ",'"
            ' Invoice ids are joined into one quoted string of 8-digit zero-padded blocks with no
            ' separator, so 42 and 1234 become '0000004200001234'. An id above 99999999 prints
            ' more than 8 digits and no longer fits the fixed width.
            For intIndex = 0 To lInvoices.Count - 1
                sSQL &= lInvoices(intIndex).ToString("00000000")
            Next
            sSQL &= "'," & lFolioID & ", " & typConnection.chlHandler.Language.CurrentLanguageID & ") "
            Dim dtmData As DataView
            dtmData = typConnection.dbcConnector.GetDataView(sSQL)
            With dtmData
                ' A Nothing Table marks a failed query; the connector's exception is reported and
                ' the view is still returned.
                If .Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
                Else
                    gcmlFunction.SetDefault(.Table.DataSet, "")
                End If
            End With
            GetInvoiceSubLines = dtmData

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Takes its SQL from the stored grid definition named grdCashReceiptAllocation and replaces
    ''' the %CashReceiptID%, %InvoiceID% (0 when not given) and %LangID% placeholders with text.
    ''' Each row is mapped with the details mapper. An empty result, an error or an exception gives
    ''' an empty list, never Nothing.
    ''' </summary>
    Public Shared Function PopulateCashReceiptSubLines(lCashReceiptID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lInvoiceID As Long = 0) As List(Of cls_FMS_CashReceiptSubLine)
        Dim lstCashReceiptSubLines As New List(Of cls_FMS_CashReceiptSubLine)
        Try

            Dim typCashReceiptSubLines As New List(Of cls_FMS_CashReceiptSubLine)
            Dim dtsCashReceiptSubLines As DataSet
            Dim typCashReceiptSubLine As cls_FMS_CashReceiptSubLine
            Dim sSQL As String = ""

            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = 'grdCashReceiptAllocation'", typConnection).SQL_Statement
            sSQL = sSQL.Replace("%CashReceiptID%", lCashReceiptID)
            sSQL = sSQL.Replace("%InvoiceID%", lInvoiceID)
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            dtsCashReceiptSubLines = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCashReceiptSubLines)

                Case TrueFalseErrorType.False

                    For i As Integer = 0 To dtsCashReceiptSubLines.Tables(0).Rows.Count - 1

                        ' The row index i is passed so the mapper reads that row; the mapper
                        ' checks DatasetIsEmpty again on each call.
                        typCashReceiptSubLine = Populate_CashReceiptSubLineDetails(dtsCashReceiptSubLines, typConnection, i)
                        typCashReceiptSubLines.Add(typCashReceiptSubLine)

                    Next

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

            ' The list is assigned only after every row is mapped, so an exception inside the loop
            ' returns the initial empty list, not a partial one.
            lstCashReceiptSubLines = typCashReceiptSubLines

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstCashReceiptSubLines
    End Function

    ''' <summary>
    ''' Performs the same mapping as Populate_FMS_CashReceiptSubLine, plus display fields from the
    ''' grid query: invoice number, document type code, document reference and two dates. It
    ''' therefore needs those extra columns in the row.
    ''' </summary>
    Friend Shared Function Populate_CashReceiptSubLineDetails(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CashReceiptSubLine

        Dim typCashReceiptSubLine As cls_FMS_CashReceiptSubLine = New cls_FMS_CashReceiptSubLine

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)


                        typCashReceiptSubLine.ID = CLng(.Item("ID"))
                        typCashReceiptSubLine.CashReceiptsHeaderID = CLng(.Item("CashReceiptsHeaderID"))
                        typCashReceiptSubLine.DocumentRefID = CLng(.Item("DocumentRefID"))
                        typCashReceiptSubLine.DocumentType = CType(.Item("DocumentType"), eReceiptSubLineDoctype)
                        typCashReceiptSubLine.Amount = CDec(.Item("Amount"))
                        typCashReceiptSubLine.DiscountAmount = CDec(.Item("DiscountAmount"))
                        typCashReceiptSubLine.InvoiceID = CLng(.Item("InvoiceID"))
                        typCashReceiptSubLine.Notes = .Item("Notes").ToString

                        typCashReceiptSubLine._InvoiceNo = .Item("InvoiceNo").ToString

                        ' Dates are set only when the column is not DBNull and otherwise keep
                        ' their default, while the string fields use ToString and become empty.
                        If Not IsDBNull(.Item("InvoiceDate")) Then
                            typCashReceiptSubLine._InvoiceDate = CDate(.Item("InvoiceDate"))
                        End If

                        typCashReceiptSubLine._DocTypeCode = .Item("DocTypeCode").ToString
                        typCashReceiptSubLine._DocReference = .Item("DocReference").ToString

                        If Not IsDBNull(.Item("DocumentDate")) Then
                            typCashReceiptSubLine._DocumentDate = CDate(.Item("DocumentDate"))
                        End If

                    End With

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCashReceiptSubLine

    End Function
End Class
