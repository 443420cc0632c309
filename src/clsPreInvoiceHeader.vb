''' <summary>
''' Maps rows of the FMS_PreInvoiceHeader table to and from cls_FMS_PreInvoiceHeader objects through
''' shared methods only. The GetSQL_ functions compose INSERT, UPDATE, DELETE and SELECT text by
''' string concatenation. The wrapper functions pass that text to typConnection.dbcConnector for
''' execution, or for reads hand the fetched DataSet to Populate_FMS_PreInvoiceHeader.
''' UpdateTotalsFromLines rolls line sums up into one header and, when a stored default asks for it,
''' recomputes tax in the same transaction. Every method catches exceptions, passes them to
''' typConnection.chlHandler.Err_Handler and still returns a result: False, a possibly blank object,
''' or a LogCriticalError statement.
''' </summary>
Public Class clsPreInvoiceHeader

    ''' <summary>
    ''' Shared cache of the "WMS_GEN_DEFAULTS" settings, built on the first call to
    ''' UpdateTotalsFromLines and reused by later calls from then on. Because it is shared, it stays
    ''' bound to the connection passed on that first call, even when later calls pass a different
    ''' typConnection.
    ''' </summary>
    Private Shared _typWMSDefaults As clsDefaultValueVar

#Region "Class specific Functions"
    ''' <summary>
    ''' Copies one row of the first table in dtsDataset into a new header object. Columns are read
    ''' by name, so the dataset must contain every column that GetSQL_FMS_PreInvoiceHeader selects.
    ''' lRow defaults to 0, the first row, and GetFMS_PreInvoiceHeader always passes 0.
    ''' </summary>
    Public Shared Function Populate_FMS_PreInvoiceHeader(ByVal dtsDataset As DataSet,
                                          ByVal typConnection As clsConnectionVars,
                                          Optional ByVal lRow As Long = 0) As cls_FMS_PreInvoiceHeader

        ' Created before the Try so that a blank object is still returned when the dataset is
        ' empty, when the connector reports an error, or when a read below throws part way
        ' through.
        Dim typFMS_PreInvoiceHeader As New cls_FMS_PreInvoiceHeader

        Try
            Dim datRow As DataRow
            ' DatasetIsEmpty gives a three-way answer. Only False (there is data) fills the
            ' object. Error is reported. The empty case has no branch, so the caller gets an
            ' unfilled object and no error message.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow must be a valid index into the first table. With a dataset of 3 rows,
                    ' lRow = 3 throws, the Catch reports it, and the blank object is returned.
                    datRow = dtsDataset.Tables(0).Rows(lRow)

                    ' Numeric, ID and flag columns are assigned directly, relying on VB's implicit
                    ' conversion into the property types. The text columns below go through
                    ' ToString instead.
                    typFMS_PreInvoiceHeader.ID = datRow.Item("ID")
                    typFMS_PreInvoiceHeader.InvoiceRunID = datRow.Item("InvoiceRunID")
                    ' ToString turns a database NULL (DBNull) into an empty string, so text
                    ' properties come back as "" rather than Nothing for NULL columns.
                    typFMS_PreInvoiceHeader.InvoiceNo = datRow.Item("InvoiceNo").ToString
                    typFMS_PreInvoiceHeader.Type_InvCred = datRow.Item("Type_InvCred")
                    typFMS_PreInvoiceHeader.CreditNotesInvoiceID = datRow.Item("CreditNotesInvoiceID")
                    typFMS_PreInvoiceHeader.CustID = datRow.Item("CustID")
                    typFMS_PreInvoiceHeader.CustCode = datRow.Item("CustCode").ToString
                    typFMS_PreInvoiceHeader.CustName = datRow.Item("CustName").ToString
                    typFMS_PreInvoiceHeader.CustContact = datRow.Item("CustContact").ToString
                    typFMS_PreInvoiceHeader.CustAddrID = datRow.Item("CustAddrID")
                    typFMS_PreInvoiceHeader.SenderID = datRow.Item("SenderID")
                    typFMS_PreInvoiceHeader.SenderAddrID = datRow.Item("SenderAddrID")
                    typFMS_PreInvoiceHeader.SenderCode = datRow.Item("SenderCode").ToString
                    typFMS_PreInvoiceHeader.ReceiverID = datRow.Item("ReceiverID")
                    typFMS_PreInvoiceHeader.ReceiverAddrID = datRow.Item("ReceiverAddrID")
                    typFMS_PreInvoiceHeader.ReceiverCode = datRow.Item("ReceiverCode").ToString
                    typFMS_PreInvoiceHeader.TotalAmount = datRow.Item("TotalAmount")
                    typFMS_PreInvoiceHeader.TotalTax = datRow.Item("TotalTax")
                    typFMS_PreInvoiceHeader.SubTotal = datRow.Item("SubTotal")
                    typFMS_PreInvoiceHeader.TotalExtras = datRow.Item("TotalExtras")
                    typFMS_PreInvoiceHeader.ConsolidateInv = datRow.Item("ConsolidateInv")
                    typFMS_PreInvoiceHeader.PrintingLayoutID = datRow.Item("PrintingLayoutID")
                    typFMS_PreInvoiceHeader.Notes = datRow.Item("Notes").ToString
                    typFMS_PreInvoiceHeader.LanguageID = datRow.Item("LanguageID")
                    typFMS_PreInvoiceHeader.TextField1 = datRow.Item("TextField1").ToString
                    typFMS_PreInvoiceHeader.TextField2 = datRow.Item("TextField2").ToString
                    typFMS_PreInvoiceHeader.TextField3 = datRow.Item("TextField3").ToString
                    typFMS_PreInvoiceHeader.TextField4 = datRow.Item("TextField4").ToString
                    typFMS_PreInvoiceHeader.TextField5 = datRow.Item("TextField5").ToString
                    typFMS_PreInvoiceHeader.TextField6 = datRow.Item("TextField6").ToString
                    typFMS_PreInvoiceHeader.TextField7 = datRow.Item("TextField7").ToString
                    typFMS_PreInvoiceHeader.TextField8 = datRow.Item("TextField8").ToString
                    typFMS_PreInvoiceHeader.TextField9 = datRow.Item("TextField9").ToString
                    typFMS_PreInvoiceHeader.TextField10 = datRow.Item("TextField10").ToString
                    typFMS_PreInvoiceHeader.TextField11 = datRow.Item("TextField11").ToString
                    typFMS_PreInvoiceHeader.TextField12 = datRow.Item("TextField12").ToString
                    typFMS_PreInvoiceHeader.TextField13 = datRow.Item("TextField13").ToString
                    typFMS_PreInvoiceHeader.TextField14 = datRow.Item("TextField14").ToString
                    typFMS_PreInvoiceHeader.TextField15 = datRow.Item("TextField15").ToString
                    typFMS_PreInvoiceHeader.NumField1 = datRow.Item("NumField1")
                    typFMS_PreInvoiceHeader.NumField2 = datRow.Item("NumField2")
                    typFMS_PreInvoiceHeader.NumField3 = datRow.Item("NumField3")
                    typFMS_PreInvoiceHeader.NumField4 = datRow.Item("NumField4")
                    typFMS_PreInvoiceHeader.NumField5 = datRow.Item("NumField5")
                    typFMS_PreInvoiceHeader.NumField6 = datRow.Item("NumField6")
                    typFMS_PreInvoiceHeader.NumField7 = datRow.Item("NumField7")
                    typFMS_PreInvoiceHeader.NumField8 = datRow.Item("NumField8")
                    typFMS_PreInvoiceHeader.NumField9 = datRow.Item("NumField9")
                    typFMS_PreInvoiceHeader.NumField10 = datRow.Item("NumField10")
                    typFMS_PreInvoiceHeader.FlagField1 = datRow.Item("FlagField1")
                    typFMS_PreInvoiceHeader.FlagField2 = datRow.Item("FlagField2")
                    typFMS_PreInvoiceHeader.FlagField3 = datRow.Item("FlagField3")
                    ' The date columns are the only non-text columns checked for NULL. When
                    ' DateField1 is NULL, the property keeps the value a new
                    ' cls_FMS_PreInvoiceHeader starts with.
                    If IsDBNull(datRow.Item("DateField1")) = False Then
                        typFMS_PreInvoiceHeader.DateField1 = datRow.Item("DateField1")
                    End If
                    If IsDBNull(datRow.Item("DateField2")) = False Then
                        typFMS_PreInvoiceHeader.DateField2 = datRow.Item("DateField2")
                    End If
                    ' Clears the local reference only. The DataSet passed in still holds the row.
                    datRow = Nothing
                ' The connector itself failed while checking the dataset, so its stored exception
                ' is reported rather than a local one.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            ' Any failure part way through the field copying lands here. The fields read before
            ' the failure stay set on the returned object.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_PreInvoiceHeader
    End Function
#End Region

    ''' <summary>
    ''' Writes every column of an existing row, matched by its ID, using the statement from
    ''' GetSQL_Update_FMS_PreInvoiceHeader. Returns True only when ExecSQL reports success. A False
    ''' result has already been reported to the error handler.
    ''' </summary>
    Public Shared Function UpdateFMS_PreInvoiceHeader(ByVal typFMS_PreInvoiceHeader As cls_FMS_PreInvoiceHeader, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_PreInvoiceHeader(typFMS_PreInvoiceHeader, typConnection)
            ' When the statement builder failed, sSQL holds the LogCriticalError call instead of
            ' an UPDATE. Executing it can still return True, so True means the text ran, not that
            ' the row changed.
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                bReturnValue = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Adds a new header row using GetSQL_Insert_FMS_PreInvoiceHeader. The object's ID is not used
    ''' for the insert, and this method does not read back the ID the new row receives.
    ''' </summary>
    Public Shared Function InsertFMS_PreInvoiceHeader(ByVal typFMS_PreInvoiceHeader As cls_FMS_PreInvoiceHeader, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_PreInvoiceHeader(typFMS_PreInvoiceHeader, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                bReturnValue = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Builds an INSERT naming each column except ID, followed by a VALUES list in the same order.
    ''' Columns and values are paired by position, so adding or moving a field means editing both
    ''' lists at the same place.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_PreInvoiceHeader(ByVal typFMS_PreInvoiceHeader As cls_FMS_PreInvoiceHeader, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typFMS_PreInvoiceHeader
                ' Everything inside the With block reads properties of typFMS_PreInvoiceHeader;
                ' the dotted names below are its fields.
                sSQL = " INSERT INTO [FMS_PreInvoiceHeader] "

                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [InvoiceRunID] "
                sSQL = sSQL & ", [InvoiceNo] "
                sSQL = sSQL & ", [Type_InvCred] "
                sSQL = sSQL & ", [CreditNotesInvoiceID] "
                sSQL = sSQL & ", [CustID] "
                sSQL = sSQL & ", [CustCode] "
                sSQL = sSQL & ", [CustName] "
                sSQL = sSQL & ", [CustContact] "
                sSQL = sSQL & ", [CustAddrID] "
                sSQL = sSQL & ", [SenderID] "
                sSQL = sSQL & ", [SenderAddrID] "
                sSQL = sSQL & ", [SenderCode] "
                sSQL = sSQL & ", [ReceiverID] "
                sSQL = sSQL & ", [ReceiverAddrID] "
                sSQL = sSQL & ", [ReceiverCode] "
                sSQL = sSQL & ", [TotalAmount] "
                sSQL = sSQL & ", [TotalTax] "
                sSQL = sSQL & ", [SubTotal] "
                sSQL = sSQL & ", [TotalExtras] "
                sSQL = sSQL & ", [ConsolidateInv] "
                sSQL = sSQL & ", [PrintingLayoutID] "
                sSQL = sSQL & ", [Notes] "
                sSQL = sSQL & ", [LanguageID] "
                sSQL = sSQL & ", [TextField1] "
                sSQL = sSQL & ", [TextField2] "
                sSQL = sSQL & ", [TextField3] "
                sSQL = sSQL & ", [TextField4] "
                sSQL = sSQL & ", [TextField5] "
                sSQL = sSQL & ", [TextField6] "
                sSQL = sSQL & ", [TextField7] "
                sSQL = sSQL & ", [TextField8] "
                sSQL = sSQL & ", [TextField9] "
                sSQL = sSQL & ", [TextField10] "
                sSQL = sSQL & ", [TextField11] "
                sSQL = sSQL & ", [TextField12] "
                sSQL = sSQL & ", [TextField13] "
                sSQL = sSQL & ", [TextField14] "
                sSQL = sSQL & ", [TextField15] "
                sSQL = sSQL & ", [NumField1] "
                sSQL = sSQL & ", [NumField2] "
                sSQL = sSQL & ", [NumField3] "
                sSQL = sSQL & ", [NumField4] "
                sSQL = sSQL & ", [NumField5] "
                sSQL = sSQL & ", [NumField6] "
                sSQL = sSQL & ", [NumField7] "
                sSQL = sSQL & ", [NumField8] "
                sSQL = sSQL & ", [NumField9] "
                sSQL = sSQL & ", [NumField10] "
                sSQL = sSQL & ", [FlagField1] "
                sSQL = sSQL & ", [FlagField2] "
                sSQL = sSQL & ", [FlagField3] "
                sSQL = sSQL & ", [DateField1] "
                sSQL = sSQL & ", [DateField2] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Numeric, ID and flag values are appended as VB renders them. Text values are
                ' passed through Str2SQL and dates through Date2SQL, so each kind reaches the SQL
                ' in the form the connector produces.
                sSQL = sSQL & "  " & .InvoiceRunID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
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
                ' Dates go through Date2SQL even when the object never had a date set. The null
                ' check in Populate_FMS_PreInvoiceHeader has no counterpart here.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateField1)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateField2)
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a call to the LogCriticalError procedure, carrying
            ' this method's name, instead of a half-built INSERT. The wrappers then execute that
            ' call in place of the intended statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every column except ID with the object's current values.
    ''' Fields the caller never loaded are written back as whatever the object holds, so load the
    ''' row with GetFMS_PreInvoiceHeader before changing it.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_PreInvoiceHeader(ByVal typFMS_PreInvoiceHeader As cls_FMS_PreInvoiceHeader, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typFMS_PreInvoiceHeader
                sSQL = " UPDATE [FMS_PreInvoiceHeader] "
                sSQL = sSQL & " SET "
                ' Each SET item ends in ", " except the last, DateField2, so the WHERE clause
                ' follows directly. Adding a column after DateField2 means moving that final
                ' comma.
                sSQL = sSQL & " [InvoiceRunID] = " & .InvoiceRunID & ", "
                sSQL = sSQL & " [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNo) & ", "
                sSQL = sSQL & " [Type_InvCred] = " & .Type_InvCred & ", "
                sSQL = sSQL & " [CreditNotesInvoiceID] = " & .CreditNotesInvoiceID & ", "
                sSQL = sSQL & " [CustID] = " & .CustID & ", "
                sSQL = sSQL & " [CustCode] = " & typConnection.dbcConnector.Str2SQL(.CustCode) & ", "
                sSQL = sSQL & " [CustName] = " & typConnection.dbcConnector.Str2SQL(.CustName) & ", "
                sSQL = sSQL & " [CustContact] = " & typConnection.dbcConnector.Str2SQL(.CustContact) & ", "
                sSQL = sSQL & " [CustAddrID] = " & .CustAddrID & ", "
                sSQL = sSQL & " [SenderID] = " & .SenderID & ", "
                sSQL = sSQL & " [SenderAddrID] = " & .SenderAddrID & ", "
                sSQL = sSQL & " [SenderCode] = " & typConnection.dbcConnector.Str2SQL(.SenderCode) & ", "
                sSQL = sSQL & " [ReceiverID] = " & .ReceiverID & ", "
                sSQL = sSQL & " [ReceiverAddrID] = " & .ReceiverAddrID & ", "
                sSQL = sSQL & " [ReceiverCode] = " & typConnection.dbcConnector.Str2SQL(.ReceiverCode) & ", "
                sSQL = sSQL & " [TotalAmount] = " & .TotalAmount & ", "
                sSQL = sSQL & " [TotalTax] = " & .TotalTax & ", "
                sSQL = sSQL & " [SubTotal] = " & .SubTotal & ", "
                sSQL = sSQL & " [TotalExtras] = " & .TotalExtras & ", "
                sSQL = sSQL & " [ConsolidateInv] = " & .ConsolidateInv & ", "
                sSQL = sSQL & " [PrintingLayoutID] = " & .PrintingLayoutID & ", "
                sSQL = sSQL & " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
                sSQL = sSQL & " [LanguageID] = " & .LanguageID & ", "
                sSQL = sSQL & " [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1) & ", "
                sSQL = sSQL & " [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2) & ", "
                sSQL = sSQL & " [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3) & ", "
                sSQL = sSQL & " [TextField4] = " & typConnection.dbcConnector.Str2SQL(.TextField4) & ", "
                sSQL = sSQL & " [TextField5] = " & typConnection.dbcConnector.Str2SQL(.TextField5) & ", "
                sSQL = sSQL & " [TextField6] = " & typConnection.dbcConnector.Str2SQL(.TextField6) & ", "
                sSQL = sSQL & " [TextField7] = " & typConnection.dbcConnector.Str2SQL(.TextField7) & ", "
                sSQL = sSQL & " [TextField8] = " & typConnection.dbcConnector.Str2SQL(.TextField8) & ", "
                sSQL = sSQL & " [TextField9] = " & typConnection.dbcConnector.Str2SQL(.TextField9) & ", "
                sSQL = sSQL & " [TextField10] = " & typConnection.dbcConnector.Str2SQL(.TextField10) & ", "
                sSQL = sSQL & " [TextField11] = " & typConnection.dbcConnector.Str2SQL(.TextField11) & ", "
                sSQL = sSQL & " [TextField12] = " & typConnection.dbcConnector.Str2SQL(.TextField12) & ", "
                sSQL = sSQL & " [TextField13] = " & typConnection.dbcConnector.Str2SQL(.TextField13) & ", "
                sSQL = sSQL & " [TextField14] = " & typConnection.dbcConnector.Str2SQL(.TextField14) & ", "
                sSQL = sSQL & " [TextField15] = " & typConnection.dbcConnector.Str2SQL(.TextField15) & ", "
                sSQL = sSQL & " [NumField1] = " & .NumField1 & ", "
                sSQL = sSQL & " [NumField2] = " & .NumField2 & ", "
                sSQL = sSQL & " [NumField3] = " & .NumField3 & ", "
                sSQL = sSQL & " [NumField4] = " & .NumField4 & ", "
                sSQL = sSQL & " [NumField5] = " & .NumField5 & ", "
                sSQL = sSQL & " [NumField6] = " & .NumField6 & ", "
                sSQL = sSQL & " [NumField7] = " & .NumField7 & ", "
                sSQL = sSQL & " [NumField8] = " & .NumField8 & ", "
                sSQL = sSQL & " [NumField9] = " & .NumField9 & ", "
                sSQL = sSQL & " [NumField10] = " & .NumField10 & ", "
                sSQL = sSQL & " [FlagField1] = " & .FlagField1 & ", "
                sSQL = sSQL & " [FlagField2] = " & .FlagField2 & ", "
                sSQL = sSQL & " [FlagField3] = " & .FlagField3 & ", "
                sSQL = sSQL & " [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1) & ", "
                sSQL = sSQL & " [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2) & " "
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' The row is chosen by the object's ID alone. An object with an ID that matches no
                ' row updates nothing.
                sSQL = sSQL & "" & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Same UPDATE as GetSQL_Update_FMS_PreInvoiceHeader, but without InvoiceNo, the Cust, Sender
    ''' and Receiver code, name and contact texts, Notes and TextField1 to TextField15. Those
    ''' columns keep their stored values while the numeric, flag, ID and date columns are
    ''' overwritten.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_PreInvoiceHeader_NonML(ByVal typFMS_PreInvoiceHeader As cls_FMS_PreInvoiceHeader, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typFMS_PreInvoiceHeader
                sSQL = " UPDATE [FMS_PreInvoiceHeader] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & " [InvoiceRunID] = " & .InvoiceRunID & ", "
                sSQL = sSQL & " [Type_InvCred] = " & .Type_InvCred & ", "
                sSQL = sSQL & " [CreditNotesInvoiceID] = " & .CreditNotesInvoiceID & ", "
                sSQL = sSQL & " [CustID] = " & .CustID & ", "
                sSQL = sSQL & " [CustAddrID] = " & .CustAddrID & ", "
                sSQL = sSQL & " [SenderID] = " & .SenderID & ", "
                sSQL = sSQL & " [SenderAddrID] = " & .SenderAddrID & ", "
                sSQL = sSQL & " [ReceiverID] = " & .ReceiverID & ", "
                sSQL = sSQL & " [ReceiverAddrID] = " & .ReceiverAddrID & ", "
                sSQL = sSQL & " [TotalAmount] = " & .TotalAmount & ", "
                sSQL = sSQL & " [TotalTax] = " & .TotalTax & ", "
                sSQL = sSQL & " [SubTotal] = " & .SubTotal & ", "
                sSQL = sSQL & " [TotalExtras] = " & .TotalExtras & ", "
                sSQL = sSQL & " [ConsolidateInv] = " & .ConsolidateInv & ", "
                sSQL = sSQL & " [PrintingLayoutID] = " & .PrintingLayoutID & ", "
                sSQL = sSQL & " [LanguageID] = " & .LanguageID & ", "
                sSQL = sSQL & " [NumField1] = " & .NumField1 & ", "
                sSQL = sSQL & " [NumField2] = " & .NumField2 & ", "
                sSQL = sSQL & " [NumField3] = " & .NumField3 & ", "
                sSQL = sSQL & " [NumField4] = " & .NumField4 & ", "
                sSQL = sSQL & " [NumField5] = " & .NumField5 & ", "
                sSQL = sSQL & " [NumField6] = " & .NumField6 & ", "
                sSQL = sSQL & " [NumField7] = " & .NumField7 & ", "
                sSQL = sSQL & " [NumField8] = " & .NumField8 & ", "
                sSQL = sSQL & " [NumField9] = " & .NumField9 & ", "
                sSQL = sSQL & " [NumField10] = " & .NumField10 & ", "
                sSQL = sSQL & " [FlagField1] = " & .FlagField1 & ", "
                sSQL = sSQL & " [FlagField2] = " & .FlagField2 & ", "
                sSQL = sSQL & " [FlagField3] = " & .FlagField3 & ", "
                sSQL = sSQL & " [DateField1] = " & typConnection.dbcConnector.Date2SQL(.DateField1) & ", "
                sSQL = sSQL & " [DateField2] = " & typConnection.dbcConnector.Date2SQL(.DateField2) & " "
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' The row is matched on ID, exactly as in the full update.
                sSQL = sSQL & "" & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the single row whose ID equals the object's ID. No other field of the
    ''' object is used.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_PreInvoiceHeader(ByVal typFMS_PreInvoiceHeader As cls_FMS_PreInvoiceHeader, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_PreInvoiceHeader] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typFMS_PreInvoiceHeader.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overload taking the ID directly. It puts line breaks between the clauses, which does not
    ''' change what the statement does.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_PreInvoiceHeader(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_PreInvoiceHeader] " & vbNewLine
            sSQL = sSQL & " WHERE " & vbNewLine
            sSQL = sSQL & " [ID] = " & lID & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a SELECT of every column that Populate_FMS_PreInvoiceHeader reads, including ID. The
    ''' two column lists must stay in step, or Populate fails on the missing name.
    ''' </summary>
    Public Shared Function GetSQL_FMS_PreInvoiceHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [InvoiceRunID] "
            sSQL = sSQL & ", [InvoiceNo] "
            sSQL = sSQL & ", [Type_InvCred] "
            sSQL = sSQL & ", [CreditNotesInvoiceID] "
            sSQL = sSQL & ", [CustID] "
            sSQL = sSQL & ", [CustCode] "
            sSQL = sSQL & ", [CustName] "
            sSQL = sSQL & ", [CustContact] "
            sSQL = sSQL & ", [CustAddrID] "
            sSQL = sSQL & ", [SenderID] "
            sSQL = sSQL & ", [SenderAddrID] "
            sSQL = sSQL & ", [SenderCode] "
            sSQL = sSQL & ", [ReceiverID] "
            sSQL = sSQL & ", [ReceiverAddrID] "
            sSQL = sSQL & ", [ReceiverCode] "
            sSQL = sSQL & ", [TotalAmount] "
            sSQL = sSQL & ", [TotalTax] "
            sSQL = sSQL & ", [SubTotal] "
            sSQL = sSQL & ", [TotalExtras] "
            sSQL = sSQL & ", [ConsolidateInv] "
            sSQL = sSQL & ", [PrintingLayoutID] "
            sSQL = sSQL & ", [Notes] "
            sSQL = sSQL & ", [LanguageID] "
            sSQL = sSQL & ", [TextField1] "
            sSQL = sSQL & ", [TextField2] "
            sSQL = sSQL & ", [TextField3] "
            sSQL = sSQL & ", [TextField4] "
            sSQL = sSQL & ", [TextField5] "
            sSQL = sSQL & ", [TextField6] "
            sSQL = sSQL & ", [TextField7] "
            sSQL = sSQL & ", [TextField8] "
            sSQL = sSQL & ", [TextField9] "
            sSQL = sSQL & ", [TextField10] "
            sSQL = sSQL & ", [TextField11] "
            sSQL = sSQL & ", [TextField12] "
            sSQL = sSQL & ", [TextField13] "
            sSQL = sSQL & ", [TextField14] "
            sSQL = sSQL & ", [TextField15] "
            sSQL = sSQL & ", [NumField1] "
            sSQL = sSQL & ", [NumField2] "
            sSQL = sSQL & ", [NumField3] "
            sSQL = sSQL & ", [NumField4] "
            sSQL = sSQL & ", [NumField5] "
            sSQL = sSQL & ", [NumField6] "
            sSQL = sSQL & ", [NumField7] "
            sSQL = sSQL & ", [NumField8] "
            sSQL = sSQL & ", [NumField9] "
            sSQL = sSQL & ", [NumField10] "
            sSQL = sSQL & ", [FlagField1] "
            sSQL = sSQL & ", [FlagField2] "
            sSQL = sSQL & ", [FlagField3] "
            sSQL = sSQL & ", [DateField1] "
            sSQL = sSQL & ", [DateField2] "
            sSQL = sSQL & " FROM [FMS_PreInvoiceHeader] "
            ' sCondition is appended verbatim right after the table name, so it must start with a
            ' space or a keyword such as " WHERE [ID] = 5". With the default empty string, every
            ' row is selected.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that copies per-header sums from FMS_PreInvoiceLines into the header row
    ''' lPreInvoiceID. Amount goes to TotalAmount, NumField2 to SubTotal, NumField3 to TotalTax and
    ''' NumField4 to TotalExtras.
    ''' </summary>
    Public Shared Function GetSQL_UpdateTotalsFromLines(ByVal lPreInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= " UPDATE FMS_PreInvoiceHeader SET " & vbNewLine
            sSQL &= "   TotalAmount = InvoiceLines.Amount " & vbNewLine
            sSQL &= " , SubTotal = InvoiceLines.NumField2 " & vbNewLine
            sSQL &= " , TotalTax = InvoiceLines.NumField3 " & vbNewLine
            sSQL &= " , TotalExtras = InvoiceLines.NumField4 " & vbNewLine
            sSQL &= " FROM FMS_PreInvoiceHeader " & vbNewLine
            ' The derived table InvoiceLines holds one row of sums for the requested header. For
            ' two lines with Amount 50 and 60, TotalAmount becomes 110.
            sSQL &= " INNER JOIN ( " & vbNewLine
            sSQL &= "     SELECT SUM(Amount) AS Amount " & vbNewLine
            sSQL &= "     , SUM(NumField2) AS NumField2 " & vbNewLine
            sSQL &= "     , SUM(NumField3) AS NumField3 " & vbNewLine
            sSQL &= "     , SUM(NumField4) AS NumField4 " & vbNewLine
            sSQL &= "     , FMS_PreInvoiceLines.PreInvoiceHeaderID " & vbNewLine
            sSQL &= "    FROM FMS_PreInvoiceLines " & vbNewLine
            ' The header ID filters both the lines and the header. If the header has no lines, the
            ' inner join finds nothing and its totals stay as they were.
            sSQL &= "    WHERE FMS_PreInvoiceLines.PreInvoiceHeaderID = " & lPreInvoiceID & vbNewLine
            sSQL &= "    GROUP BY FMS_PreInvoiceLines.PreInvoiceHeaderID " & vbNewLine
            sSQL &= " ) AS InvoiceLines ON InvoiceLines.PreInvoiceHeaderID = FMS_PreInvoiceHeader.ID " & vbNewLine
            sSQL &= " WHERE FMS_PreInvoiceHeader.ID = " & lPreInvoiceID & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Recalculates one header's totals from its lines and, when configured, recomputes tax on the
    ''' header. Returns what ExecTransaction returns, or False after an exception.
    ''' </summary>
    Public Shared Function UpdateTotalsFromLines(ByVal lPreInvoiceID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The line-sum UPDATE is always built first. The tax statement below is appended to
            ' the same text so that both run in one transaction.
            sSQL = GetSQL_UpdateTotalsFromLines(lPreInvoiceID, typConnection)

            ' Lazily loads the shared defaults on first use. See _typWMSDefaults for what that
            ' sharing implies.
            If _typWMSDefaults Is Nothing Then _typWMSDefaults = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            ' Tax is recalculated only when this setting holds the ID of the Yes entry, as the
            ' other Yes/No preferences do. Val returns 0 for a missing or non-numeric setting.
            If Val(_typWMSDefaults.GetValue("WMS_CALC_TAX_ON_TOTAL", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then

                ' Val gives 0 for a missing or non-numeric setting, and that 0 means no tax is
                ' configured here.
                Dim lTaxID As Long = CLng(Val(_typWMSDefaults.GetValue("WMS_DEFAULT_TAX", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                ' Falls back to the tax ID that clsTax considers the default.
                If lTaxID = 0 Then lTaxID = clsTax.GetDefaultTaxID(typConnection)

                ' The rate comes from NumField1 of the TAX parameter for lTaxID and is treated as
                ' a percentage, divided by 100 below.
                Dim dTaxRate As Decimal = CDec(typConnection.prmParameters.GetParamClass("TAX", lTaxID).NumField1)

                ' Runs after the line-sum UPDATE in the same batch, so it reads the freshly summed
                ' SubTotal and TotalExtras. The first statement ends with a line break, which
                ' keeps the two statements apart.
                sSQL &= " UPDATE FMS_PreInvoiceHeader "
                ' The rate is formatted with the invariant culture, so the decimal point is always
                ' a period. For a rate of 21, SubTotal 100 and TotalExtras 10: TotalTax =
                ' ROUND(110 * 0.21, 2) = 23.10, and TotalAmount = 110 + 23.10 = 133.10. This
                ' replaces the tax and total summed from the lines.
                sSQL &= "   SET TotalTax = ROUND((SubTotal + TotalExtras) * " & (dTaxRate / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", 2) "
                sSQL &= "     , TotalAmount = SubTotal + TotalExtras + ROUND((SubTotal + TotalExtras) * " & (dTaxRate / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", 2)"
                sSQL &= " FROM FMS_PreInvoiceHeader "
                sSQL &= " WHERE ID = " & lPreInvoiceID
            End If

            ' Both statements, or only the first when tax is not recalculated, go to the connector
            ' as one transaction, so either all the header changes apply or none do.
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Loads one header by its ID by building a WHERE clause and delegating to the string overload.
    ''' If no row has that ID, a blank object comes back rather than Nothing.
    ''' </summary>
    Public Shared Function GetFMS_PreInvoiceHeader(ByVal lFMS_PreInvoiceHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceHeader
        Dim typFMS_PreInvoiceHeader As New cls_FMS_PreInvoiceHeader
        Try
            ' The ID is a Long, so the clause it forms is always a plain numeric comparison.
            typFMS_PreInvoiceHeader = GetFMS_PreInvoiceHeader(" WHERE [ID] = " & lFMS_PreInvoiceHeaderID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_PreInvoiceHeader
    End Function

    ''' <summary>
    ''' Loads the first header that matches sSearchClause, which must follow the format described at
    ''' GetSQL_FMS_PreInvoiceHeader. When several rows match, only the first row of the result is
    ''' used, in whatever order the query returns them.
    ''' </summary>
    Public Shared Function GetFMS_PreInvoiceHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_PreInvoiceHeader
        Dim typFMS_PreInvoiceHeader As New cls_FMS_PreInvoiceHeader
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_PreInvoiceHeader(typConnection, sSearchClause)
            ' Runs the SELECT and maps row 0. An empty result gives the blank object described at
            ' Populate_FMS_PreInvoiceHeader.
            typFMS_PreInvoiceHeader = Populate_FMS_PreInvoiceHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_PreInvoiceHeader
    End Function

End Class
