' Moves invoice header records between the FMS_InvoiceHeader table and cls_FMS_InvoiceHeader
' objects by building SQL text and running it through the connector held in clsConnectionVars.
' Reads go from GetFMS_InvoiceHeader or GetFMS_InvoiceHeaderByInvoiceRun to
' GetSQL_FMS_InvoiceHeader, then GetDataSet, then Populate_FMS_InvoiceHeader, which copies each
' column onto a new object. Writes use the GetSQL_* builders. A builder does not throw; when it
' fails it returns an EXEC LogCriticalError statement, which InsertFMS_InvoiceHeader and
' UpdateFMS_InvoiceHeader spot by its prefix and report as False. GetSQL_TableFields supplies the
' shared tail of the column list, so the SELECT, the INSERT column list and the INSERT values must
' all keep one order. Every method except the disposal pair catches its own exceptions and passes
' them to Err_Handler instead of rethrowing.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
''' <summary>
''' Holds no per-instance state apart from the disposal flag. Every member except GetDetails is
''' Shared, so an instance is only needed when the class must act as an iGetDetails lookup.
''' </summary>
Public Class clsInvoiceHeader
    Implements iGetDetails, IDisposable

    ''' <summary>
    ''' Returns the header built from row lRow of the first table, or a blank new object when the
    ''' dataset is empty, when the emptiness check reports an error, or when anything throws.
    ''' Callers cannot tell a blank result from a real one except by inspecting its fields.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceHeader(ByVal dtsDataset As DataSet,
                    ByVal typConnection As clsConnectionVars,
                    Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceHeader

        ' This default object is what the caller gets in every case except the successful row read
        ' at the False branch.
        Dim typFMS_InvoiceHeader As New cls_FMS_InvoiceHeader

        Try

            ' DatasetIsEmpty gives three outcomes. Error is logged, True (no rows) is silently
            ' ignored, and only False goes on to read a row. That makes an empty result set a
            ' normal, non-error case.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Exit Try jumps straight to the assignment after End Try, so an error returns
                    ' the blank object created above.
                    Exit Try
                Case TrueFalseErrorType.False
                    ' lRow must be below the row count of Tables(0). An out-of-range index throws,
                    ' the Catch below logs it, and the blank object is returned.
                    Return Populate_FMS_InvoiceHeader(dtsDataset.Tables(0).Rows(lRow), _
                                                            typConnection)
            End Select

        Catch typException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      typException, MsgBoxStyle.Critical)
        End Try

        ' Reached only on the empty or error paths, because the successful branch has already
        ' returned.
        Populate_FMS_InvoiceHeader = typFMS_InvoiceHeader

    End Function

    ''' <summary>
    ''' Copies one DataRow column by column into a new object. The row must contain every column
    ''' named below, which the SELECT from GetSQL_FMS_InvoiceHeader provides, or .Item throws for
    ''' the missing name.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceHeader(ByVal rowInvoice As DataRow,
                    ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceHeader

        ' Created before the Try, so a failure partway through returns this object with only the
        ' fields assigned before the failing column.
        Dim typFMS_InvoiceHeader As New cls_FMS_InvoiceHeader

        Try
            With rowInvoice
                ' Numeric and flag columns are assigned directly with no DBNull check. A NULL in
                ' any of them makes the conversion throw, the Catch logs it, and every later
                ' column is left unread.
                typFMS_InvoiceHeader.ID = .Item("ID")
                ' ToString turns a DBNull into an empty string, so text columns may be NULL in the
                ' database without aborting the read.
                typFMS_InvoiceHeader.InvoiceNo = .Item("InvoiceNo").ToString
                typFMS_InvoiceHeader.Type_InvCred = .Item("Type_InvCred")
                typFMS_InvoiceHeader.CreditNotesInvoiceID = .Item("CreditNotesInvoiceID")
                typFMS_InvoiceHeader.CustID = .Item("CustID")
                typFMS_InvoiceHeader.CustCode = .Item("CustCode").ToString
                typFMS_InvoiceHeader.CustName = .Item("CustName").ToString
                typFMS_InvoiceHeader.CustContact = .Item("CustContact").ToString
                typFMS_InvoiceHeader.CustAddrID = .Item("CustAddrID")
                typFMS_InvoiceHeader.SenderID = .Item("SenderID")
                typFMS_InvoiceHeader.SenderAddrID = .Item("SenderAddrID")
                typFMS_InvoiceHeader.SenderCode = .Item("SenderCode").ToString
                typFMS_InvoiceHeader.ReceiverID = .Item("ReceiverID")
                typFMS_InvoiceHeader.ReceiverAddrID = .Item("ReceiverAddrID")
                typFMS_InvoiceHeader.ReceiverCode = .Item("ReceiverCode").ToString
                typFMS_InvoiceHeader.TotalAmount = .Item("TotalAmount")
                typFMS_InvoiceHeader.TotalTax = .Item("TotalTax")
                typFMS_InvoiceHeader.SubTotal = .Item("SubTotal")
                typFMS_InvoiceHeader.TotalExtras = .Item("TotalExtras")
                typFMS_InvoiceHeader.ConsolidateInv = .Item("ConsolidateInv")
                typFMS_InvoiceHeader.PrintingLayoutID = .Item("PrintingLayoutID")
                typFMS_InvoiceHeader.Notes = .Item("Notes").ToString
                typFMS_InvoiceHeader.LanguageID = .Item("LanguageID")
                typFMS_InvoiceHeader.InvoiceUpdated = .Item("InvoiceUpdated")
                typFMS_InvoiceHeader.IsDistributed = .Item("IsDistributed")
                typFMS_InvoiceHeader.StatusID = .Item("StatusID")
                typFMS_InvoiceHeader.TextField1 = .Item("TextField1").ToString
                typFMS_InvoiceHeader.TextField2 = .Item("TextField2").ToString
                typFMS_InvoiceHeader.TextField3 = .Item("TextField3").ToString
                typFMS_InvoiceHeader.TextField4 = .Item("TextField4").ToString
                typFMS_InvoiceHeader.TextField5 = .Item("TextField5").ToString
                typFMS_InvoiceHeader.TextField6 = .Item("TextField6").ToString
                typFMS_InvoiceHeader.TextField7 = .Item("TextField7").ToString
                typFMS_InvoiceHeader.TextField8 = .Item("TextField8").ToString
                typFMS_InvoiceHeader.TextField9 = .Item("TextField9").ToString
                typFMS_InvoiceHeader.TextField10 = .Item("TextField10").ToString
                typFMS_InvoiceHeader.TextField11 = .Item("TextField11").ToString
                typFMS_InvoiceHeader.TextField12 = .Item("TextField12").ToString
                typFMS_InvoiceHeader.TextField13 = .Item("TextField13").ToString
                typFMS_InvoiceHeader.TextField14 = .Item("TextField14").ToString
                typFMS_InvoiceHeader.TextField15 = .Item("TextField15").ToString
                typFMS_InvoiceHeader.NumField1 = .Item("NumField1")
                typFMS_InvoiceHeader.NumField2 = .Item("NumField2")
                typFMS_InvoiceHeader.NumField3 = .Item("NumField3")
                typFMS_InvoiceHeader.NumField4 = .Item("NumField4")
                typFMS_InvoiceHeader.NumField5 = .Item("NumField5")
                typFMS_InvoiceHeader.NumField6 = .Item("NumField6")
                typFMS_InvoiceHeader.NumField7 = .Item("NumField7")
                typFMS_InvoiceHeader.NumField8 = .Item("NumField8")
                typFMS_InvoiceHeader.NumField9 = .Item("NumField9")
                typFMS_InvoiceHeader.NumField10 = .Item("NumField10")
                typFMS_InvoiceHeader.FlagField1 = .Item("FlagField1")
                typFMS_InvoiceHeader.FlagField2 = .Item("FlagField2")
                typFMS_InvoiceHeader.FlagField3 = .Item("FlagField3")
                ' Date columns are the only non-text columns guarded against NULL. A NULL date
                ' leaves the property at whatever value the new object starts with instead of
                ' throwing.
                If Not IsDBNull(.Item("DateField1")) Then typFMS_InvoiceHeader.DateField1 = .Item("DateField1")
                If Not IsDBNull(.Item("DateField2")) Then typFMS_InvoiceHeader.DateField2 = .Item("DateField2")
                If Not IsDBNull(.Item("DateField3")) Then typFMS_InvoiceHeader.DateField3 = .Item("DateField3")
                typFMS_InvoiceHeader.InvoicePrintedFlag = .Item("InvoicePrintedFlag")
                typFMS_InvoiceHeader.GLPeriodID = .Item("GLPeriodID")
                typFMS_InvoiceHeader.TaxReported = .Item("TaxReported")
                typFMS_InvoiceHeader.InvoiceMinimum = .Item("InvoiceMinimum")
                typFMS_InvoiceHeader.CancelledUserID = .Item("CancelledUserID")
                ' Same guard as the DateField columns: a NULL CancelledDate keeps the object's
                ' starting value.
                If Not IsDBNull(.Item("CancelledDate")) Then typFMS_InvoiceHeader.CancelledDate = .Item("CancelledDate")
                typFMS_InvoiceHeader.CancelReasonID = .Item("CancelReasonID")
                typFMS_InvoiceHeader.ReplacementDetailID = .Item("ReplacementDetailID")
                typFMS_InvoiceHeader.CurrencyID = .Item("CurrencyID")
                typFMS_InvoiceHeader.ExchangeRate = .Item("ExchangeRate")
            End With

            ' The line and distribution collections are reset to empty arrays, not loaded. These
            ' two lines run only when every column above was read without an exception.
            typFMS_InvoiceHeader.InvoiceLines = {}
            typFMS_InvoiceHeader.InvoiceDistributions = {}

        Catch typException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      typException, MsgBoxStyle.Critical)
        End Try

        Return typFMS_InvoiceHeader

    End Function

    ''' <summary>
    ''' Fills typInvoice._CreditNotesInvoiceCode with the invoice number of the header that
    ''' CreditNotesInvoiceID points to. The argument is changed in place and nothing is returned.
    ''' </summary>
    Public Shared Sub PopulateCreditNoteInvoice(ByVal typInvoice As cls_FMS_InvoiceHeader,
                                                ByVal typConnection As clsConnectionVars)
        Try
            ' A CreditNotesInvoiceID of 0 means there is no referenced invoice, so no query is
            ' made and _CreditNotesInvoiceCode stays as it was.
            If typInvoice.CreditNotesInvoiceID = 0 Then Exit Sub

            ' GetFMS_InvoiceHeader(Long) calls this method again on the header it loads, so a
            ' chain of references is followed one query per link. For example, if A refers to B
            ' and B refers to C, three SELECTs are run to fill A.
            Dim typCreditNoteInvoice As cls_FMS_InvoiceHeader = GetFMS_InvoiceHeader(typInvoice.CreditNotesInvoiceID,
                                                                                         typConnection)
            ' Only the referenced invoice's number is kept; the rest of the loaded header is
            ' discarded.
            typInvoice._CreditNotesInvoiceCode = typCreditNoteInvoice.InvoiceNo
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the full-row UPDATE for the header and executes it. Returns True only when ExecSQL
    ''' reports success.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceHeader(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader,
                    ByVal typConnection As clsConnectionVars) As Boolean

        ' Stays False on every path except a successful ExecSQL of a real UPDATE.
        Dim blnOK As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_FMS_InvoiceHeader(typFMS_InvoiceHeader, typConnection)

            ' GetSQL_Update_FMS_InvoiceHeader signals its own failure by returning text that
            ' starts with this exact prefix, such as "EXEC LogCriticalError
            ' 'GetSQL_Update_FMS_InvoiceHeader'". The comparison is ordinal, so the prefix must
            ' match character for character.
            If sSQL.StartsWith("EXEC LogCriticalError '", StringComparison.Ordinal) Then
                ' The logging statement is still sent to the database so the failure is recorded.
                ' Its result is ignored and the function returns False, because the builder has
                ' already called Err_Handler.
                typConnection.dbcConnector.ExecSQL(sSQL)
            ElseIf typConnection.dbcConnector.ExecSQL(sSQL) Then
                blnOK = True
            Else
                ' ExecSQL returned False. The connector's stored exception is passed on so the
                ' failure is reported once, from this method.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                          typConnection.dbcConnector.GetErrorException,
                                                          MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      ex, MsgBoxStyle.Critical)
        End Try

        UpdateFMS_InvoiceHeader = blnOK

    End Function

    ''' <summary>
    ''' Same flow as UpdateFMS_InvoiceHeader, applied to an INSERT. The optional builder arguments
    ''' are left out, so the invoice number is quoted from the object and the status is looked up as
    ''' Entered.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceHeader(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader,
                    ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnOK As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_FMS_InvoiceHeader(typFMS_InvoiceHeader, typConnection)

            ' Detects the failure text returned by GetSQL_Insert_FMS_InvoiceHeader. The prefix
            ' must stay identical to the one the builder writes.
            If sSQL.StartsWith("EXEC LogCriticalError '", StringComparison.Ordinal) Then
                ' Records the builder failure in the database, but the insert is still reported as
                ' failed.
                typConnection.dbcConnector.ExecSQL(sSQL)
            ElseIf typConnection.dbcConnector.ExecSQL(sSQL) Then
                blnOK = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                          typConnection.dbcConnector.GetErrorException,
                                                          MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      ex, MsgBoxStyle.Critical)
        End Try

        InsertFMS_InvoiceHeader = blnOK

    End Function

    ''' <summary>
    ''' iGetDetails lookup. Finds exactly one header by ID or by InvoiceNo and writes its ID, number
    ''' and customer name back through the ByRef arguments. Returns False when there is no match,
    ''' more than one match, or an error.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, _
                           ByRef sCode As String, _
                           ByRef sDescription As String, _
                           ByVal sSearch1 As String, _
                           ByVal sSearch2 As String, _
                           ByVal eSearch As eSearchField, _
                           ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        Try
            Dim sSQL As String
            Dim datDataset As DataSet

            'build the SQL string
            sSQL = ""
            ' Only the three columns needed for the ByRef outputs are selected.
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [InvoiceNo] "
            sSQL = sSQL & ", [CustName] "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & " [FMS_InvoiceHeader] "

            'Build the where clause
            Select Case eSearch
                ' ID search: the numeric lID is appended directly. For example, lID = 42 gives "
                ' WHERE ID = 42".
                Case eSearchField.ID
                    sSQL = sSQL & " WHERE ID = " & lID
                Case eSearchField.Code
                    ' Code search: the invoice number is passed through Str2SQL before being
                    ' placed in the WHERE clause.
                    sSQL = sSQL & " WHERE InvoiceNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                Case eSearchField.Description
                    ' Description search adds the condition ID = -1 instead of matching CustName,
                    ' so it only finds a row whose ID is -1.
                    sSQL = sSQL & " WHERE ID = -1 "
            End Select

            ' An eSearch value not listed above adds no WHERE clause, so the whole table is read.
            ' The single-row rule below then returns False unless the table holds exactly one
            ' header.
            datDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)

            ' Error is logged and reported as False. An empty result (True) is a plain no-match
            ' and returns False without any message.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(datDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False
                    ' An ambiguous match is treated as not found. For example, two rows sharing an
                    ' InvoiceNo return False and leave the ByRef values untouched.
                    If datDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' sCode is taken without ToString, so a NULL InvoiceNo throws here; the Catch
                    ' logs it and the function returns False.
                    sCode = datDataset.Tables(0).Rows(0).Item("InvoiceNo")
                    sDescription = datDataset.Tables(0).Rows(0).Item("CustName").ToString
                    ' lID is overwritten last, so after a code search it holds the ID found in the
                    ' database.
                    lID = datDataset.Tables(0).Rows(0).Item("ID")

                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      ex, MsgBoxStyle.Critical)

        End Try
        ' Reached only after an exception. Nothing converts to False for a Boolean, so the caller
        ' sees the same result as a failed lookup.
        Return Nothing

    End Function


    ''' <summary>
    ''' Builds the INSERT text for one header without executing it. sSQLInvNo can replace the quoted
    ''' invoice number with a raw SQL expression, and a positive lStatusID replaces the default
    ''' Entered status. On failure it returns an EXEC LogCriticalError statement instead of
    ''' throwing.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_InvoiceHeader(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader,
                    ByVal typConnection As clsConnectionVars,
                    Optional ByVal sSQLInvNo As String = "",
                    Optional ByVal lStatusID As Long = -1) As String

        ' Starts empty so that a failure before the first assignment still returns a string. In
        ' practice the Catch overwrites it with the logging statement.
        Dim sSQL As String = ""

        Try
            With typFMS_InvoiceHeader
                ' ID is not in the column list, so the statement supplies no value for it.
                sSQL = " INSERT INTO [FMS_InvoiceHeader] "
                sSQL = sSQL & " ( "
                ' The first 17 columns are written out here. Their order must match the first 17
                ' values appended after VALUES, starting with the invoice number.
                sSQL = sSQL & "  [InvoiceNo] " & vbNewLine
                sSQL = sSQL & ", [DateField1] " & vbNewLine
                sSQL = sSQL & ", [DateField2] " & vbNewLine
                sSQL = sSQL & ", [DateField3] " & vbNewLine
                sSQL = sSQL & ", [InvoiceUpdated] " & vbNewLine
                sSQL = sSQL & ", [InvoicePrintedFlag] " & " " & vbNewLine
                sSQL = sSQL & ", [IsDistributed] " & vbNewLine
                sSQL = sSQL & ", [StatusID] " & vbNewLine
                sSQL = sSQL & ", [GLPeriodID] " & vbNewLine
                sSQL = sSQL & ", [TaxReported] " & vbNewLine
                sSQL = sSQL & ", [InvoiceMinimum] " & vbNewLine
                sSQL = sSQL & ", [CancelledUserID] " & vbNewLine
                sSQL = sSQL & ", [CancelledDate] " & vbNewLine
                sSQL = sSQL & ", [CancelReasonID] " & vbNewLine
                sSQL = sSQL & ", [ReplacementDetailID] " & vbNewLine
                sSQL = sSQL & ", [CurrencyID] " & vbNewLine
                sSQL = sSQL & ", [ExchangeRate] " & vbNewLine
                ' Adds the comma that joins the explicit columns to GetSQL_TableFields, whose
                ' first entry has no leading comma.
                sSQL = sSQL & ", " & vbNewLine

                ' Adds the remaining 50 columns, from InvoiceRunID to FlagField3. The values
                ' appended from InvoiceRunID onward follow exactly this order, so adding a column
                ' to GetSQL_TableFields requires a matching value line here.
                sSQL = sSQL & GetSQL_TableFields(typConnection)

                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' A non-empty sSQLInvNo is inserted verbatim and not quoted, so it must already be
                ' a valid SQL expression. For example, passing "'INV-1'" includes its own quotes,
                ' while passing an expression lets the database compute the number.
                If sSQLInvNo <> "" Then
                    sSQL = sSQL & "  " & sSQLInvNo
                Else
                    ' With no override, the object's InvoiceNo is quoted and escaped through
                    ' Str2SQL.
                    sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                End If


                ' Dates go through Date2SQL. The numeric and flag values below are appended with
                ' their own string conversion and no quoting.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateField1)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateField2)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateField3)
                sSQL = sSQL & ", " & .InvoiceUpdated
                sSQL = sSQL & ", " & .InvoicePrintedFlag
                sSQL = sSQL & ", " & .IsDistributed
                ' Only values above zero override the status. The default -1, or 0, falls through
                ' to the Entered lookup; for example lStatusID = 3 writes 3, while lStatusID = 0
                ' writes the Entered status ID.
                If lStatusID > 0 Then
                    sSQL = sSQL & ", " & lStatusID
                Else
                    ' The status ID is looked up through clsInvoiceStatus each time the INSERT is
                    ' built, not cached here.
                    sSQL = sSQL & ", " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection)
                End If


                sSQL = sSQL & ", " & .GLPeriodID
                sSQL = sSQL & ", " & .TaxReported
                sSQL = sSQL & ", " & .InvoiceMinimum
                sSQL = sSQL & ", " & .CancelledUserID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.CancelledDate)
                sSQL = sSQL & ", " & .CancelReasonID
                sSQL = sSQL & ", " & .ReplacementDetailID
                sSQL = sSQL & ", " & .CurrencyID
                sSQL = sSQL & ", " & .ExchangeRate

                ' Start of the values for the GetSQL_TableFields columns, in the same order,
                ' beginning with InvoiceRunID.
                sSQL = sSQL & ", " & .InvoiceRunID
                sSQL = sSQL & ", " & .Type_InvCred
                sSQL = sSQL & ", " & .CreditNotesInvoiceID
                sSQL = sSQL & ", " & .CustID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustCode)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustContact)
                sSQL = sSQL & ", " & .CustAddrID
                sSQL = sSQL & ", " & .SenderID
                sSQL = sSQL & ", " & .SenderAddrID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SenderCode)
                sSQL = sSQL & ", " & .ReceiverID
                sSQL = sSQL & ", " & .ReceiverAddrID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverCode)
                sSQL = sSQL & ", " & .TotalAmount
                sSQL = sSQL & ", " & .TotalTax
                sSQL = sSQL & ", " & .SubTotal
                sSQL = sSQL & ", " & .TotalExtras
                sSQL = sSQL & ", " & .ConsolidateInv
                sSQL = sSQL & ", " & .PrintingLayoutID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & ", " & .LanguageID

                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField4)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField5)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField6)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField7)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField8)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField9)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField10)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField11)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField12)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField13)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField14)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TextField15)
                sSQL = sSQL & ", " & .NumField1
                sSQL = sSQL & ", " & .NumField2
                sSQL = sSQL & ", " & .NumField3
                sSQL = sSQL & ", " & .NumField4
                sSQL = sSQL & ", " & .NumField5
                sSQL = sSQL & ", " & .NumField6
                sSQL = sSQL & ", " & .NumField7
                sSQL = sSQL & ", " & .NumField8
                sSQL = sSQL & ", " & .NumField9
                sSQL = sSQL & ", " & .NumField10
                sSQL = sSQL & ", " & .FlagField1
                sSQL = sSQL & ", " & .FlagField2
                sSQL = sSQL & ", " & .FlagField3

                ' Closes the VALUES list. There are 67 values to match the 17 explicit columns
                ' plus the 50 columns from GetSQL_TableFields.
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            ' Failure text. Callers check for this exact prefix, so the format must not change
            ' independently of the StartsWith checks in the Insert and Update wrappers.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Insert_FMS_InvoiceHeader = sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets InvoiceUpdated, moves the status to match it, and stores the GL
    ''' period, all for one invoice ID.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceUpdatedFlag(ByVal lInvoiceID As Long, ByVal ynValue As YesNoType, ByVal lGLPeriodID As Long,
                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [FMS_InvoiceHeader] "
            sSQL = sSQL & " SET "
            ' YesNoType is concatenated as its underlying numeric value, not its name.
            sSQL = sSQL & " [InvoiceUpdated] = " & ynValue & " "
            ' Yes moves the invoice to the Updated status; any other value moves it back to
            ' Entered. The flag and the status are therefore always written together.
            If ynValue = YesNoType.Yes Then
                sSQL = sSQL & " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Updated, typConnection) & " "
            Else
                sSQL = sSQL & " , [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection) & " "
            End If
            ' GLPeriodID is written on both branches, including when the flag is cleared.
            sSQL = sSQL & " , [GLPeriodID] = " & lGLPeriodID
            sSQL = sSQL & " WHERE "
            ' The vbNewLine at the end lets several of these statements be joined into one batch
            ' without running together.
            sSQL = sSQL & " [ID] = " & lInvoiceID & " " & vbNewLine
        Catch ex As Exception
            ' Same failure text format as the other builders, carrying this method's name.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                               ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_UpdateInvoiceUpdatedFlag = sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets IsDistributed and the matching status for one invoice ID.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceDistributedFlag(ByVal lInvoiceID As Long, ByVal ynValue As YesNoType,
                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE [FMS_InvoiceHeader] "
            sSQL = sSQL & " SET "
            sSQL = sSQL & " [IsDistributed] = " & ynValue & " "
            ' Yes moves the invoice to the Distributed status. Clearing the flag goes back to
            ' Updated rather than Entered, so one step of the status sequence is undone.
            If ynValue = YesNoType.Yes Then
                sSQL = sSQL & " ,[StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Distributed, typConnection) & " "
            Else
                sSQL = sSQL & " ,[StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Updated, typConnection) & " "
            End If
            sSQL = sSQL & " WHERE "
            ' Ends with a newline for the same batching reason as the InvoiceUpdated flag
            ' statement.
            sSQL = sSQL & " [ID] = " & lInvoiceID & " " & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                               ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_UpdateInvoiceDistributedFlag = sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE of InvoicePrintedFlag alone. Unlike the Updated and Distributed flag
    ''' builders, it leaves StatusID unchanged.
    ''' </summary>
    Public Shared Function GetSQL_UpdatePrintedFlag(ByVal lInvoiceID As Long, ByVal ynPrinted As YesNoType,
                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE FMS_InvoiceHeader "
            ' The YesNoType value is written as its numeric value.
            sSQL = sSQL & " SET InvoicePrintedFlag = " & ynPrinted
            sSQL = sSQL & " WHERE ID = " & lInvoiceID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                               ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_UpdatePrintedFlag = sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE of FlagField3 for one invoice ID and changes no other column.
    ''' </summary>
    Public Shared Function GetSQL_UpdateExportedFlag(ByVal lInvoiceID As Long, ByVal ynExported As YesNoType,
                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE FMS_InvoiceHeader "
            ' The exported state is stored in the generic FlagField3 column. The full updates and
            ' the INSERT also write FlagField3 from the object, so a later full save replaces the
            ' value set here with the object's own value.
            sSQL = sSQL & " SET FlagField3 = " & ynExported
            sSQL = sSQL & " WHERE ID = " & lInvoiceID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                               ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_UpdateExportedFlag = sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column except ID and InvoiceRunID from the object,
    ''' matching on the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceHeader(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader,
                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typFMS_InvoiceHeader
                sSQL = " UPDATE [FMS_InvoiceHeader] "
                sSQL = sSQL & " SET "
                ' Every text column, starting here, is quoted through Str2SQL. Numeric columns are
                ' concatenated as they are.
                sSQL = sSQL & "  [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)

                sSQL = sSQL & ", [Type_InvCred] = " & .Type_InvCred
                sSQL = sSQL & ", [CreditNotesInvoiceID] = " & .CreditNotesInvoiceID
                sSQL = sSQL & ", [CustID] = " & .CustID
                sSQL = sSQL & ", [CustCode] = " & typConnection.dbcConnector.Str2SQL(.CustCode)
                sSQL = sSQL & ", [CustName] = " & typConnection.dbcConnector.Str2SQL(.CustName)
                sSQL = sSQL & ", [CustContact] = " & typConnection.dbcConnector.Str2SQL(.CustContact)
                sSQL = sSQL & ", [CustAddrID] = " & .CustAddrID
                sSQL = sSQL & ", [SenderID] = " & .SenderID
                sSQL = sSQL & ", [SenderAddrID] = " & .SenderAddrID
                sSQL = sSQL & ", [SenderCode] = " & typConnection.dbcConnector.Str2SQL(.SenderCode)
                sSQL = sSQL & ", [ReceiverID] = " & .ReceiverID
                sSQL = sSQL & ", [ReceiverAddrID] = " & .ReceiverAddrID
                sSQL = sSQL & ", [ReceiverCode] = " & typConnection.dbcConnector.Str2SQL(.ReceiverCode)
                sSQL = sSQL & ", [TotalAmount] = " & .TotalAmount
                sSQL = sSQL & ", [TotalTax] = " & .TotalTax
                sSQL = sSQL & ", [SubTotal] = " & .SubTotal
                sSQL = sSQL & ", [TotalExtras] = " & .TotalExtras
                sSQL = sSQL & ", [ConsolidateInv] = " & .ConsolidateInv
                sSQL = sSQL & ", [PrintingLayoutID] = " & .PrintingLayoutID
                sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & ", [LanguageID] = " & .LanguageID
                sSQL = sSQL & ", [InvoiceUpdated] = " & .InvoiceUpdated
                sSQL = sSQL & ", [IsDistributed] = " & .IsDistributed
                ' The object's StatusID is ignored; every full update sets the Entered status ID.
                ' This differs from the flag builders, which choose the status from the flag
                ' value.
                sSQL = sSQL & ", [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection)

                sSQL = sSQL & ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSQL = sSQL & ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSQL = sSQL & ", [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sSQL = sSQL & ", [TextField4] = " & typConnection.dbcConnector.Str2SQL(.TextField4)
                sSQL = sSQL & ", [TextField5] = " & typConnection.dbcConnector.Str2SQL(.TextField5)
                sSQL = sSQL & ", [TextField6] = " & typConnection.dbcConnector.Str2SQL(.TextField6)
                sSQL = sSQL & ", [TextField7] = " & typConnection.dbcConnector.Str2SQL(.TextField7)
                sSQL = sSQL & ", [TextField8] = " & typConnection.dbcConnector.Str2SQL(.TextField8)
                sSQL = sSQL & ", [TextField9] = " & typConnection.dbcConnector.Str2SQL(.TextField9)
                sSQL = sSQL & ", [TextField10] = " & typConnection.dbcConnector.Str2SQL(.TextField10)
                sSQL = sSQL & ", [TextField11] = " & typConnection.dbcConnector.Str2SQL(.TextField11)
                sSQL = sSQL & ", [TextField12] = " & typConnection.dbcConnector.Str2SQL(.TextField12)
                sSQL = sSQL & ", [TextField13] = " & typConnection.dbcConnector.Str2SQL(.TextField13)
                sSQL = sSQL & ", [TextField14] = " & typConnection.dbcConnector.Str2SQL(.TextField14)
                sSQL = sSQL & ", [TextField15] = " & typConnection.dbcConnector.Str2SQL(.TextField15)
                sSQL = sSQL & ", [NumField1] = " & .NumField1
                sSQL = sSQL & ", [NumField2] = " & .NumField2
                sSQL = sSQL & ", [NumField3] = " & .NumField3
                sSQL = sSQL & ", [NumField4] = " & .NumField4
                sSQL = sSQL & ", [NumField5] = " & .NumField5
                sSQL = sSQL & ", [NumField6] = " & .NumField6
                sSQL = sSQL & ", [NumField7] = " & .NumField7
                sSQL = sSQL & ", [NumField8] = " & .NumField8
                sSQL = sSQL & ", [NumField9] = " & .NumField9
                sSQL = sSQL & ", [NumField10] = " & .NumField10
                sSQL = sSQL & ", [FlagField1] = " & .FlagField1
                sSQL = sSQL & ", [FlagField2] = " & .FlagField2
                sSQL = sSQL & ", [FlagField3] = " & .FlagField3
                sSQL = sSQL & ", [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1)
                sSQL = sSQL & ", [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2)
                sSQL = sSQL & ", [DateField3] = " & typConnection.dbcConnector.Date2SQL(.DateField3)

                ' The printed flag and the GL period come from the object, so any value set
                ' earlier by the flag builders is replaced unless the object holds the same value.
                sSQL = sSQL & ", [InvoicePrintedFlag] = " & .InvoicePrintedFlag

                sSQL = sSQL & ", [GLPeriodID] = " & .GLPeriodID

                sSQL = sSQL & ", [TaxReported] = " & .TaxReported
                sSQL = sSQL & ", [InvoiceMinimum] = " & .InvoiceMinimum
                sSQL = sSQL & ", [CancelledUserID] = " & .CancelledUserID
                sSQL = sSQL & ", [CancelledDate] = " & typConnection.dbcConnector.Date2SQL(.CancelledDate)
                sSQL = sSQL & ", [CancelReasonID] = " & .CancelReasonID
                sSQL = sSQL & ", [ReplacementDetailID] = " & .ReplacementDetailID

                sSQL = sSQL & ", [CurrencyID] = " & .CurrencyID
                sSQL = sSQL & ", [ExchangeRate] = " & .ExchangeRate

                ' The row is matched on the object's ID. An ID that matches no row makes the
                ' statement affect nothing rather than fail.
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Update_FMS_InvoiceHeader = sSQL

    End Function

    ''' <summary>
    ''' Same UPDATE as GetSQL_Update_FMS_InvoiceHeader, but leaving out every column that goes
    ''' through Str2SQL: InvoiceNo, the customer, sender and receiver codes, the customer name and
    ''' contact, Notes and TextField1 to TextField15. Those stored values are kept.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceHeader_NonML(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader,
                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typFMS_InvoiceHeader
                sSQL = " UPDATE [FMS_InvoiceHeader] "
                sSQL = sSQL & " SET "
                ' The first assignment has no leading comma because it opens the SET list. Every
                ' later line starts with ", ".
                sSQL = sSQL & "  [Type_InvCred] = " & .Type_InvCred
                sSQL = sSQL & ", [CreditNotesInvoiceID] = " & .CreditNotesInvoiceID
                sSQL = sSQL & ", [CustID] = " & .CustID
                sSQL = sSQL & ", [CustAddrID] = " & .CustAddrID
                sSQL = sSQL & ", [SenderID] = " & .SenderID
                sSQL = sSQL & ", [SenderAddrID] = " & .SenderAddrID
                sSQL = sSQL & ", [ReceiverID] = " & .ReceiverID
                sSQL = sSQL & ", [ReceiverAddrID] = " & .ReceiverAddrID
                sSQL = sSQL & ", [TotalAmount] = " & .TotalAmount
                sSQL = sSQL & ", [TotalTax] = " & .TotalTax
                sSQL = sSQL & ", [SubTotal] = " & .SubTotal
                sSQL = sSQL & ", [TotalExtras] = " & .TotalExtras
                sSQL = sSQL & ", [ConsolidateInv] = " & .ConsolidateInv
                sSQL = sSQL & ", [PrintingLayoutID] = " & .PrintingLayoutID
                sSQL = sSQL & ", [LanguageID] = " & .LanguageID
                sSQL = sSQL & ", [InvoiceUpdated] = " & .InvoiceUpdated
                sSQL = sSQL & ", [IsDistributed] = " & .IsDistributed
                ' As in the full update, the status is always reset to Entered, whatever the
                ' object holds.
                sSQL = sSQL & ", [StatusID] = " & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, typConnection)


                sSQL = sSQL & ", [NumField1] = " & .NumField1
                sSQL = sSQL & ", [NumField2] = " & .NumField2
                sSQL = sSQL & ", [NumField3] = " & .NumField3
                sSQL = sSQL & ", [NumField4] = " & .NumField4
                sSQL = sSQL & ", [NumField5] = " & .NumField5
                sSQL = sSQL & ", [NumField6] = " & .NumField6
                sSQL = sSQL & ", [NumField7] = " & .NumField7
                sSQL = sSQL & ", [NumField8] = " & .NumField8
                sSQL = sSQL & ", [NumField9] = " & .NumField9
                sSQL = sSQL & ", [NumField10] = " & .NumField10
                sSQL = sSQL & ", [FlagField1] = " & .FlagField1
                sSQL = sSQL & ", [FlagField2] = " & .FlagField2
                sSQL = sSQL & ", [FlagField3] = " & .FlagField3
                ' Dates still go through Date2SQL; only the Str2SQL text columns are excluded from
                ' this variant.
                sSQL = sSQL & ", [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1)
                sSQL = sSQL & ", [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2)
                sSQL = sSQL & ", [DateField3] = " & typConnection.dbcConnector.Date2SQL(.DateField3)

                sSQL = sSQL & ", [InvoicePrintedFlag] = " & .InvoicePrintedFlag

                sSQL = sSQL & ", [GLPeriodID] = " & .GLPeriodID

                sSQL = sSQL & ", [TaxReported] = " & .TaxReported
                sSQL = sSQL & ", [InvoiceMinimum] = " & .InvoiceMinimum
                sSQL = sSQL & ", [CancelledUserID] = " & .CancelledUserID
                sSQL = sSQL & ", [CancelledDate] = " & typConnection.dbcConnector.Date2SQL(.CancelledDate)
                sSQL = sSQL & ", [CancelReasonID] = " & .CancelReasonID
                sSQL = sSQL & ", [ReplacementDetailID] = " & .ReplacementDetailID

                sSQL = sSQL & ", [CurrencyID] = " & .CurrencyID
                sSQL = sSQL & ", [ExchangeRate] = " & .ExchangeRate

                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Update_FMS_InvoiceHeader_NonML = sSQL

    End Function

    ''' <summary>
    ''' Builds a DELETE for the row whose ID equals the object's ID. Only ID is read from the
    ''' object.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceHeader(ByVal typFMS_InvoiceHeader As cls_FMS_InvoiceHeader,
                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            ' Only the header row is removed; nothing here touches line or distribution rows.
            sSQL = " DELETE [FMS_InvoiceHeader] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typFMS_InvoiceHeader.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Delete_FMS_InvoiceHeader = sSQL

    End Function

    ''' <summary>
    ''' Builds the SELECT whose column set Populate_FMS_InvoiceHeader expects. sCondition is
    ''' appended verbatim after the FROM, so it must begin with a space and its own keyword, as in "
    ''' WHERE [ID] = 42". An empty sCondition selects every header.
    ''' </summary>
    Public Shared Function GetSQL_FMS_InvoiceHeader(ByVal typConnection As clsConnectionVars,
                        Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            ' ID is selected here but is not part of GetSQL_TableFields or the INSERT, because the
            ' INSERT does not write it.
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [InvoiceNo] " & vbNewLine
            sSQL = sSQL & ", [DateField1] " & vbNewLine
            sSQL = sSQL & ", [DateField2] " & vbNewLine
            sSQL = sSQL & ", [DateField3] " & vbNewLine
            sSQL = sSQL & ", [InvoiceUpdated] " & vbNewLine
            sSQL = sSQL & ", [InvoicePrintedFlag] " & " " & vbNewLine
            sSQL = sSQL & ", [IsDistributed] " & vbNewLine
            sSQL = sSQL & ", [StatusID] " & vbNewLine
            sSQL = sSQL & ", [GLPeriodID] " & vbNewLine
            sSQL = sSQL & ", [TaxReported] " & vbNewLine
            sSQL = sSQL & ", [InvoiceMinimum] " & vbNewLine
            sSQL = sSQL & ", [CancelledUserID] " & vbNewLine
            sSQL = sSQL & ", [CancelledDate] " & vbNewLine
            sSQL = sSQL & ", [CancelReasonID] " & vbNewLine
            sSQL = sSQL & ", [ReplacementDetailID] " & vbNewLine
            sSQL = sSQL & ", [CurrencyID] " & vbNewLine
            sSQL = sSQL & ", [ExchangeRate] " & vbNewLine
            ' Joins the tail list after the same 17 leading columns that the INSERT uses, so the
            ' SELECT and the INSERT share one layout.
            sSQL = sSQL & ", " & GetSQL_TableFields(typConnection)
            sSQL = sSQL & " FROM [FMS_InvoiceHeader] "
            ' No space or keyword is added here; the caller's text supplies both.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_FMS_InvoiceHeader = sSQL

    End Function

    ''' <summary>
    ''' Returns the shared tail of the header column list, from InvoiceRunID to FlagField3, for both
    ''' the SELECT and the INSERT. The INSERT relies on this order to match its values.
    ''' </summary>
    Public Shared Function GetSQL_TableFields(ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            ' The first entry has no leading comma, so each caller must put ", " before the
            ' returned text.
            sSQL = sSQL & "  [InvoiceRunID] "
            sSQL = sSQL & ", [Type_InvCred] " & vbNewLine
            sSQL = sSQL & ", [CreditNotesInvoiceID] " & vbNewLine
            sSQL = sSQL & ", [CustID] " & vbNewLine
            sSQL = sSQL & ", [CustCode] " & vbNewLine
            sSQL = sSQL & ", [CustName] " & vbNewLine
            sSQL = sSQL & ", [CustContact] " & vbNewLine
            sSQL = sSQL & ", [CustAddrID] " & vbNewLine
            sSQL = sSQL & ", [SenderID] " & vbNewLine
            sSQL = sSQL & ", [SenderAddrID] " & vbNewLine
            sSQL = sSQL & ", [SenderCode] " & vbNewLine
            sSQL = sSQL & ", [ReceiverID] " & vbNewLine
            sSQL = sSQL & ", [ReceiverAddrID] " & vbNewLine
            sSQL = sSQL & ", [ReceiverCode] " & vbNewLine
            sSQL = sSQL & ", [TotalAmount] " & vbNewLine
            sSQL = sSQL & ", [TotalTax] " & vbNewLine
            sSQL = sSQL & ", [SubTotal] " & vbNewLine
            sSQL = sSQL & ", [TotalExtras] " & vbNewLine
            sSQL = sSQL & ", [ConsolidateInv] " & vbNewLine
            sSQL = sSQL & ", [PrintingLayoutID] " & vbNewLine
            sSQL = sSQL & ", [Notes] " & vbNewLine
            sSQL = sSQL & ", [LanguageID] " & vbNewLine

            sSQL = sSQL & ", [TextField1] " & vbNewLine
            sSQL = sSQL & ", [TextField2] " & vbNewLine
            sSQL = sSQL & ", [TextField3] " & vbNewLine
            sSQL = sSQL & ", [TextField4] " & vbNewLine
            sSQL = sSQL & ", [TextField5] " & vbNewLine
            sSQL = sSQL & ", [TextField6] " & vbNewLine
            sSQL = sSQL & ", [TextField7] " & vbNewLine
            sSQL = sSQL & ", [TextField8] " & vbNewLine
            sSQL = sSQL & ", [TextField9] " & vbNewLine
            sSQL = sSQL & ", [TextField10] " & vbNewLine
            sSQL = sSQL & ", [TextField11] " & vbNewLine
            sSQL = sSQL & ", [TextField12] " & vbNewLine
            sSQL = sSQL & ", [TextField13] " & vbNewLine
            sSQL = sSQL & ", [TextField14] " & vbNewLine
            sSQL = sSQL & ", [TextField15] " & vbNewLine
            sSQL = sSQL & ", [NumField1] " & vbNewLine
            sSQL = sSQL & ", [NumField2] " & vbNewLine
            sSQL = sSQL & ", [NumField3] " & vbNewLine
            sSQL = sSQL & ", [NumField4] " & vbNewLine
            sSQL = sSQL & ", [NumField5] " & vbNewLine
            sSQL = sSQL & ", [NumField6] " & vbNewLine
            sSQL = sSQL & ", [NumField7] " & vbNewLine
            sSQL = sSQL & ", [NumField8] " & vbNewLine
            sSQL = sSQL & ", [NumField9] " & vbNewLine
            sSQL = sSQL & ", [NumField10] " & vbNewLine
            sSQL = sSQL & ", [FlagField1] " & vbNewLine
            sSQL = sSQL & ", [FlagField2] " & vbNewLine
            ' The list ends without a trailing comma, so callers can close it directly with a
            ' parenthesis or FROM.
            sSQL = sSQL & ", [FlagField3] " & vbNewLine

        Catch ex As Exception
            ' If building the list fails, the logging statement is returned in place of the column
            ' list and ends up inside the caller's SQL text.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_TableFields = sSQL

    End Function

    ''' <summary>
    ''' Overload that deletes by raw ID, for callers without a loaded object. Each part ends with a
    ''' newline so the statement can be added to a batch.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceHeader(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_InvoiceHeader] " & vbNewLine
            sSQL = sSQL & " WHERE " & vbNewLine
            sSQL = sSQL & " [ID] = " & lID & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Delete_FMS_InvoiceHeader = sSQL

    End Function

    ''' <summary>
    ''' Returns every header whose InvoiceRunID equals the argument, one object per row, in the
    ''' order the database returns them. The list is empty when nothing matches.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceHeaderByInvoiceRun(ByVal lFMS_InvoiceRunID As Long,
                                                   ByVal typConnection As clsConnectionVars) As List(Of cls_FMS_InvoiceHeader)

        Dim arrFMS_InvoiceHeader As New List(Of cls_FMS_InvoiceHeader)
        ' This starting object is never added to the list; each loop pass replaces it with the
        ' object built from the current row.
        Dim typFMS_InvoiceHeader As New cls_FMS_InvoiceHeader

        Dim sSQL As String = ""
        Dim datDataset As DataSet
        Dim lRow As Long = 0

        Try
            ' The run ID is appended directly as a number. For example, run 7 gives " WHERE
            ' [InvoiceRunID] = 7".
            sSQL = GetSQL_FMS_InvoiceHeader(typConnection, " WHERE [InvoiceRunID] = " & lFMS_InvoiceRunID)
            datDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A failed query that returns no readable dataset throws here; the Catch logs it and
            ' the method returns whatever the list holds, which is empty at that point.
            For lRow = 0 To datDataset.Tables(0).Rows.Count - 1
                ' Each pass goes back through the DataSet overload, which checks DatasetIsEmpty
                ' again before reading row lRow.
                typFMS_InvoiceHeader = Populate_FMS_InvoiceHeader(datDataset, typConnection, lRow)
                ' Unlike GetFMS_InvoiceHeader, this path does not call PopulateCreditNoteInvoice,
                ' so _CreditNotesInvoiceCode is not filled on these objects.
                arrFMS_InvoiceHeader.Add(typFMS_InvoiceHeader)
            Next
        Catch typException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                    typException, MsgBoxStyle.Critical)
        End Try

        ' Any rows added before an exception stay in the returned list.
        Return arrFMS_InvoiceHeader

    End Function

    ''' <summary>
    ''' Loads one header by primary key by turning the ID into a WHERE clause and calling the String
    ''' overload.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceHeader(ByVal lFMS_InvoiceHeaderID As Long,
                        ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceHeader

        Dim typFMS_InvoiceHeader As New cls_FMS_InvoiceHeader

        Try

            ' For example, ID 42 becomes " WHERE [ID] = 42". The argument is a Long, so the String
            ' overload is chosen only because this call passes text.
            typFMS_InvoiceHeader = GetFMS_InvoiceHeader(" WHERE [ID] = " & lFMS_InvoiceHeaderID, typConnection)

        Catch typException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                    typException, MsgBoxStyle.Critical)
        End Try

        Return typFMS_InvoiceHeader

    End Function

    ''' <summary>
    ''' Loads the first row matched by sSearchClause and fills the referenced credit note invoice's
    ''' number. A clause that matches several rows still returns only row 0.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceHeader(ByVal sSearchClause As String,
                        ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceHeader

        Dim typFMS_InvoiceHeader As New cls_FMS_InvoiceHeader

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_InvoiceHeader(typConnection, sSearchClause)

            ' The whole dataset is passed with row 0, so an empty result goes through the empty
            ' branch of Populate_FMS_InvoiceHeader and comes back as a blank object.
            typFMS_InvoiceHeader = Populate_FMS_InvoiceHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

            'Populate CreditNoteInvoice to get CreditNoteInvoiceCode:
            PopulateCreditNoteInvoice(typFMS_InvoiceHeader, typConnection)

        Catch typException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                    typException, MsgBoxStyle.Critical)
        End Try

        ' If GetDataSet or the population step throws, the blank object created at the start is
        ' returned.
        Return typFMS_InvoiceHeader

    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' Set once Dispose has run. The class holds nothing to release, so this flag is the only state
    ''' it changes.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The block is empty, so disposing never releases anything, whether called once or several
        ' times.
        If Not Me.disposedValue Then
        End If
        ' Set on every call, so a second Dispose does nothing different from the first.
        Me.disposedValue = True
    End Sub

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing True follows the standard IDisposable pattern for an explicit Dispose call from
        ' code.
        Dispose(True)
        ' Tells the garbage collector that no finalizer needs to run for this instance once
        ' Dispose has been called.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
