' Loads, saves and looks up third-party invoice documents in the [ThirdPartyDocument] table, and
' can render one as a PDF. The SQL is built as text by the GetSQL_ functions, and the
' Insert/Update functions run that text through the connector's transaction calls. They also save
' the linked addresses and lines inside the same transaction. Reads go the other way:
' GetThirdPartyDocument builds a SELECT and runs it, and Populate_ThirdPartyDocument maps the
' first row onto a cls_ThirdPartyDocument. Every function takes the shared clsConnectionVars, so
' its connector and error handler carry transaction state and the last error between calls.
Imports DBConnector
Imports CentralHandlerLibrary.Handler
Imports ICS_Enums.ICSEnums

Public Class clsThirdPartyDocument

    ''' <summary>
    ''' Maps row iRow of the first table onto a new cls_ThirdPartyDocument. When the dataset is
    ''' empty, no Case matches, and the caller gets the fresh object with whatever defaults it has.
    ''' An iRow past the last row, or a DBNull in a column read with CLng, throws. That exception is
    ''' passed to the handler and the partly filled object is returned.
    ''' </summary>
    Public Shared Function Populate_ThirdPartyDocument(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_ThirdPartyDocument
        Dim typReturnVars As New cls_ThirdPartyDocument
        Try
            With typConnection

                ' DatasetIsEmpty returns a three-way value, so False here means at least one row
                ' is present.
                Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)

                    Case TrueFalseErrorType.False

                        Dim drRow As DataRow = dtsDataset.Tables(0).Rows(iRow)
                        typReturnVars.ID = CLng(drRow.Item("ID"))
                        typReturnVars.DocumentStorageCatID = CLng(drRow.Item("DocumentStorageCatID"))
                        typReturnVars.InvoiceNumber = drRow.Item("InvoiceNumber").ToString
                        ' Only InvoiceDate, LastUpdated and DateCreated are guarded against
                        ' DBNull; when null they keep the object's default instead of throwing in
                        ' CDate.
                        If Not IsDBNull(drRow.Item("InvoiceDate")) Then typReturnVars.InvoiceDate = CDate(drRow.Item("InvoiceDate"))
                        typReturnVars.OurDocReferenceType = CLng(drRow.Item("OurDocReferenceType"))
                        typReturnVars.OurDocReferenceID = CLng(drRow.Item("OurDocReferenceID"))
                        typReturnVars.OurDebtorID = CLng(drRow.Item("OurDebtorID"))
                        typReturnVars.Warehouse = drRow.Item("Warehouse").ToString
                        typReturnVars.BillToAccount = drRow.Item("BillToAccount").ToString
                        typReturnVars.Carrier = drRow.Item("Carrier").ToString
                        typReturnVars.OrderNumber = drRow.Item("OrderNumber").ToString
                        typReturnVars.SalesRep = drRow.Item("SalesRep").ToString
                        typReturnVars.PaymentTerms = drRow.Item("PaymentTerms").ToString
                        typReturnVars.DueDateText = drRow.Item("DueDateText").ToString
                        typReturnVars.BillToName = drRow.Item("BillToName").ToString
                        typReturnVars.BillToAddressID = CLng(drRow.Item("BillToAddressID"))
                        typReturnVars.BillToContactName = drRow.Item("BillToContactName").ToString
                        typReturnVars.BillToTelephoneNo = drRow.Item("BillToTelephoneNo").ToString
                        typReturnVars.DestinationName = drRow.Item("DestinationName").ToString
                        typReturnVars.DestinationAddressID = CLng(drRow.Item("DestinationAddressID"))
                        typReturnVars.HeaderNote = drRow.Item("HeaderNote").ToString
                        typReturnVars.FooterNote = drRow.Item("FooterNote").ToString
                        ' These columns are assigned without an explicit conversion and rely on
                        ' VB's implicit conversion to the property types; a DBNull in any of them
                        ' lands in the Catch below.
                        typReturnVars.CreatePDF = drRow.Item("CreatePDF")
                        typReturnVars.LinkedToDocReference = drRow.Item("LinkedToDocReference")
                        typReturnVars.Currency = drRow.Item("Currency").ToString
                        typReturnVars.DiscountPercent = drRow.Item("DiscountPercent")
                        typReturnVars.DiscountTotal = drRow.Item("DiscountTotal")
                        typReturnVars.SubTotal = drRow.Item("SubTotal")
                        typReturnVars.TaxTotal = drRow.Item("TaxTotal")
                        typReturnVars.TotalAmount = drRow.Item("TotalAmount")
                        typReturnVars.Active = drRow.Item("Active")

                        If Not IsDBNull(drRow.Item("LastUpdated")) Then typReturnVars.LastUpdated = CDate(drRow.Item("LastUpdated"))
                        If Not IsDBNull(drRow.Item("DateCreated")) Then typReturnVars.DateCreated = CDate(drRow.Item("DateCreated"))
                        drRow = Nothing

                    Case TrueFalseErrorType.Error

                        ' The connector keeps its own last exception, which is passed on here
                        ' because a query failure does not throw into this method.
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturnVars
    End Function

    ''' <summary>
    ''' Rewrites the header row and then its lines. When bWithinTransaction is False, this call
    ''' opens, commits or rolls back its own transaction. When True, the caller owns the transaction
    ''' and must commit or roll back itself. The address IDs already on the object are written as
    ''' they stand, because no address is saved here.
    ''' </summary>
    Public Shared Function UpdateThirdPartyDocument(ByVal typThirdPartyDocument As cls_ThirdPartyDocument, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            With typConnection
                Dim sSql As String = ""
                If bWithinTransaction = False Then .dbcConnector.BeginTransaction()
                ' If InvoiceNumber is empty, the builder reports it and returns an empty string,
                ' which is then what gets executed.
                sSql = GetSQL_Update_ThirdPartyDocument(typThirdPartyDocument, typConnection)
                bReturnValue = .dbcConnector.ExecTransaction(sSql)
                ' Lines are saved only after the header update succeeds, so a failed header skips
                ' the lines and falls through to the rollback below.
                If bReturnValue = True Then bReturnValue = clsThirdPartyDocumentLine.SaveThirdPartyDocumentLines(typThirdPartyDocument, typConnection)
                If bWithinTransaction = False Then
                    ' Commit runs only when every earlier step returned True; a failed commit also
                    ' ends up in the rollback branch.
                    If bReturnValue = True Then bReturnValue = .dbcConnector.CommitTransaction()
                    If bReturnValue = False Then
                        .dbcConnector.RollbackTransaction()
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End With
        Catch ex As Exception
            ' Any exception rolls back on the shared connector, whether or not this call began the
            ' transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Inserts a document together with its two addresses and its lines as one unit. The order is:
    ''' save the bill-to and destination addresses, insert the header with their new IDs, read back
    ''' the identity into typThirdPartyDocument.ID, then save the lines. The passed object is
    ''' changed in place, and the caller sees the new ID and address IDs even if the commit later
    ''' fails.
    ''' </summary>
    Public Shared Function InsertThirdPartyDocument(ByVal typThirdPartyDocument As cls_ThirdPartyDocument, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            With typConnection
                Dim sSql As String = ""
                If bWithinTransaction = False Then .dbcConnector.BeginTransaction()
                ' SaveAddress's return value replaces the ID on the document, so the INSERT below
                ' refers to the address rows just written in this transaction.
                typThirdPartyDocument.BillToAddressID = clsAddress.SaveAddress(typThirdPartyDocument.BillToAddress, typConnection)
                typThirdPartyDocument.DestinationAddressID = clsAddress.SaveAddress(typThirdPartyDocument.DestinationAddress, typConnection)
                sSql = GetSQL_Insert_ThirdPartyDocument(typThirdPartyDocument, typConnection)
                ' An empty statement aborts before execution; the thrown message carries the
                ' invoice and order numbers and is reported by the Catch, which also rolls back.
                If sSql.Trim = "" Then Throw New Exception("Cannot Insert Thirdparty Document Inv:" & typThirdPartyDocument.InvoiceNumber & " Ord:" & typThirdPartyDocument.OrderNumber)
                bReturnValue = .dbcConnector.ExecTransaction(sSql)
                ' Identity is read straight after the INSERT on the same connector, before any
                ' other statement runs that could change it.
                If bReturnValue = True Then typThirdPartyDocument.ID = .dbcConnector.Identity
                ' Lines are saved only after ID is set, so the lines call receives the document
                ' with its new key.
                If bReturnValue = True Then bReturnValue = clsThirdPartyDocumentLine.SaveThirdPartyDocumentLines(typThirdPartyDocument, typConnection)
                If bWithinTransaction = False Then
                    If bReturnValue = True Then bReturnValue = .dbcConnector.CommitTransaction()
                    If bReturnValue = False Then
                        .dbcConnector.RollbackTransaction()
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' Clears the connector's stored error after reporting it, so a later
                        ' caller on the same connection does not report this failure again.
                        .dbcConnector.ClearErrorException()
                    End If
                End If
            End With
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Forces False, because an exception thrown after a successful ExecTransaction would
            ' otherwise leave True in bReturnValue.
            bReturnValue = False
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Builds the INSERT statement text. The column list and the VALUES list must stay in the same
    ''' order, column for column, so any new column needs an entry in both. ID is not listed and is
    ''' left to the database. On an exception, the returned text is instead a call to the
    ''' LogCriticalError procedure naming this method.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ThirdPartyDocument(ByVal typThirdPartyDocument As cls_ThirdPartyDocument, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""
        Dim typDatadictionary As cls_ThirdPartyDocument
        Try
            With typConnection
                typDatadictionary = typThirdPartyDocument

                sSql = " INSERT INTO [ThirdPartyDocument] "
                sSql = sSql & " ( "
                sSql = sSql & "  [DocumentStorageCatID] "
                sSql = sSql & ", [InvoiceNumber] "
                sSql = sSql & ", [InvoiceDate] "
                sSql = sSql & ", [OurDocReferenceType] "
                sSql = sSql & ", [OurDocReferenceID] "
                sSql = sSql & ", [OurDebtorID] "
                sSql = sSql & ", [Warehouse] "
                sSql = sSql & ", [BillToAccount] "
                sSql = sSql & ", [Carrier] "
                sSql = sSql & ", [OrderNumber] "
                sSql = sSql & ", [SalesRep] "
                sSql = sSql & ", [PaymentTerms] "
                sSql = sSql & ", [DueDateText] "
                sSql = sSql & ", [BillToName] "
                sSql = sSql & ", [BillToAddressID] "
                sSql = sSql & ", [BillToContactName] "
                sSql = sSql & ", [BillToTelephoneNo] "
                sSql = sSql & ", [DestinationName] "
                sSql = sSql & ", [DestinationAddressID] "
                sSql = sSql & ", [HeaderNote] "
                sSql = sSql & ", [FooterNote] "
                sSql = sSql & ", [CreatePDF] "
                sSql = sSql & ", [LinkedToDocReference] "
                sSql = sSql & ", [Currency] "
                sSql = sSql & ", [DiscountPercent] "
                sSql = sSql & ", [DiscountTotal] "
                sSql = sSql & ", [SubTotal] "
                sSql = sSql & ", [TaxTotal] "
                sSql = sSql & ", [TotalAmount] "
                sSql = sSql & ", [Active] "
                sSql = sSql & ", [LastUpdated] "
                sSql = sSql & ", [DateCreated] "
                sSql = sSql & " ) "
                sSql = sSql & " VALUES "
                sSql = sSql & " ( "
                ' Numeric IDs are concatenated as their plain ToString text, while strings and
                ' dates go through Str2SQL and Date2SQL on the connector.
                sSql = sSql & "  " & typDatadictionary.DocumentStorageCatID
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.InvoiceNumber)
                sSql = sSql & ", " & .dbcConnector.Date2SQL(typDatadictionary.InvoiceDate)
                sSql = sSql & ", " & typDatadictionary.OurDocReferenceType
                sSql = sSql & ", " & typDatadictionary.OurDocReferenceID
                sSql = sSql & ", " & typDatadictionary.OurDebtorID
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.Warehouse)
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.BillToAccount)
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.Carrier)
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.OrderNumber)
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.SalesRep)
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.PaymentTerms)
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.DueDateText)
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.BillToName)
                sSql = sSql & ", " & typDatadictionary.BillToAddressID
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.BillToContactName)
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.BillToTelephoneNo)
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.DestinationName)
                sSql = sSql & ", " & typDatadictionary.DestinationAddressID
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.HeaderNote)
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.FooterNote)
                sSql = sSql & ", " & typDatadictionary.CreatePDF
                sSql = sSql & ", " & typDatadictionary.LinkedToDocReference
                sSql = sSql & ", " & .dbcConnector.Str2SQL(typDatadictionary.Currency)
                ' InvariantCulture keeps the decimal point a period. For example, 12.5 is written
                ' as 12.5, and a comma-decimal locale would otherwise write 12,5, which SQL reads
                ' as two separate values and shifts every column after it.
                sSql = sSql & ", " & Convert.ToString(typDatadictionary.DiscountPercent, System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", " & Convert.ToString(typDatadictionary.DiscountTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", " & Convert.ToString(typDatadictionary.SubTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", " & Convert.ToString(typDatadictionary.TaxTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", " & Convert.ToString(typDatadictionary.TotalAmount, System.Globalization.CultureInfo.InvariantCulture)
                ' CInt on a VB Boolean gives -1 for True and 0 for False, so one of those two
                ' numbers is sent.
                sSql = sSql & ", " & CInt(typDatadictionary.Active)
                ' LastUpdated always takes the server's clock from getdate(); the object's
                ' LastUpdated is ignored on insert and is not refreshed afterwards.
                sSql = sSql & ", getdate() "
                ' DateCreated is taken from the object rather than the server, so the caller must
                ' set it before inserting.
                sSql = sSql & ", " & .dbcConnector.Date2SQL(typDatadictionary.DateCreated)
                sSql = sSql & " ) "
            End With
            typDatadictionary = Nothing
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Builds the UPDATE statement that overwrites every column of the row whose ID matches the
    ''' object. It returns an empty string, after reporting to the handler, when InvoiceNumber is
    ''' empty. On an exception it returns the LogCriticalError call text instead.
    ''' </summary>
    Public Shared Function GetSQL_Update_ThirdPartyDocument(ByVal typThirdPartyDocument As cls_ThirdPartyDocument, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""
        Dim typDatadictionary As cls_ThirdPartyDocument
        Try
            With typConnection
                typDatadictionary = typThirdPartyDocument
                ' This check runs before any text is built, so the early Return hands back the
                ' initial empty string.
                If typDatadictionary.InvoiceNumber = "" Then
                    .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[InvoiceNumber] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If
                sSql = " UPDATE [ThirdPartyDocument] "
                sSql = sSql & " SET "
                sSql = sSql & "  [DocumentStorageCatID] = " & typDatadictionary.DocumentStorageCatID
                sSql = sSql & ", [InvoiceNumber] = " & .dbcConnector.Str2SQL(typDatadictionary.InvoiceNumber)
                sSql = sSql & ", [InvoiceDate] = " & .dbcConnector.Date2SQL(typDatadictionary.InvoiceDate)
                sSql = sSql & ", [OurDocReferenceType] = " & typDatadictionary.OurDocReferenceType
                sSql = sSql & ", [OurDocReferenceID] = " & typDatadictionary.OurDocReferenceID
                sSql = sSql & ", [OurDebtorID] = " & typDatadictionary.OurDebtorID
                sSql = sSql & ", [Warehouse] = " & .dbcConnector.Str2SQL(typDatadictionary.Warehouse)
                sSql = sSql & ", [BillToAccount] = " & .dbcConnector.Str2SQL(typDatadictionary.BillToAccount)
                sSql = sSql & ", [Carrier] = " & .dbcConnector.Str2SQL(typDatadictionary.Carrier)
                sSql = sSql & ", [OrderNumber] = " & .dbcConnector.Str2SQL(typDatadictionary.OrderNumber)
                sSql = sSql & ", [SalesRep] = " & .dbcConnector.Str2SQL(typDatadictionary.SalesRep)
                sSql = sSql & ", [PaymentTerms] = " & .dbcConnector.Str2SQL(typDatadictionary.PaymentTerms)
                sSql = sSql & ", [DueDateText] = " & .dbcConnector.Str2SQL(typDatadictionary.DueDateText)
                sSql = sSql & ", [BillToName] = " & .dbcConnector.Str2SQL(typDatadictionary.BillToName)
                sSql = sSql & ", [BillToAddressID] = " & typDatadictionary.BillToAddressID
                sSql = sSql & ", [BillToContactName] = " & .dbcConnector.Str2SQL(typDatadictionary.BillToContactName)
                sSql = sSql & ", [BillToTelephoneNo] = " & .dbcConnector.Str2SQL(typDatadictionary.BillToTelephoneNo)
                sSql = sSql & ", [DestinationName] = " & .dbcConnector.Str2SQL(typDatadictionary.DestinationName)
                sSql = sSql & ", [DestinationAddressID] = " & typDatadictionary.DestinationAddressID
                sSql = sSql & ", [HeaderNote] = " & .dbcConnector.Str2SQL(typDatadictionary.HeaderNote)
                sSql = sSql & ", [FooterNote] = " & .dbcConnector.Str2SQL(typDatadictionary.FooterNote)
                sSql = sSql & ", [CreatePDF] = " & typDatadictionary.CreatePDF
                sSql = sSql & ", [LinkedToDocReference] = " & typDatadictionary.LinkedToDocReference
                sSql = sSql & ", [Currency] = " & .dbcConnector.Str2SQL(typDatadictionary.Currency)
                sSql = sSql & ", [DiscountPercent] = " & Convert.ToString(typDatadictionary.DiscountPercent, System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", [DiscountTotal] = " & Convert.ToString(typDatadictionary.DiscountTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", [SubTotal] = " & Convert.ToString(typDatadictionary.SubTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", [TaxTotal] = " & Convert.ToString(typDatadictionary.TaxTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", [TotalAmount] = " & Convert.ToString(typDatadictionary.TotalAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", [Active] = " & CInt(typDatadictionary.Active)
                ' As on insert, LastUpdated is set by the server at execution time and not from
                ' the object.
                sSql = sSql & ", [LastUpdated] = getdate() "
                ' DateCreated is rewritten from the object on every update, so an object loaded
                ' without that column set would overwrite the stored value with its default.
                sSql = sSql & ", [DateCreated] = " & .dbcConnector.Date2SQL(typDatadictionary.DateCreated)
                sSql = sSql & " WHERE "
                sSql = sSql & " [ID] "
                sSql = sSql & " = "
                ' The key is concatenated as a number; an ID of 0, or one not in the table,
                ' matches no row.
                sSql = sSql & typDatadictionary.ID
            End With
            typDatadictionary = Nothing
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the document's ID; nothing here runs it, and its lines and
    ''' addresses are not touched.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ThirdPartyDocument(ByVal typThirdPartyDocument As cls_ThirdPartyDocument, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""
        Try
            sSql = " DELETE [ThirdPartyDocument] "
            sSql = sSql & " WHERE "
            sSql = sSql & " [ID] = " & typThirdPartyDocument.ID
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Builds the SELECT that Populate_ThirdPartyDocument reads. Its column names must match the
    ''' names read there, so a column added to one needs adding to the other. sCondition is appended
    ''' directly after the FROM clause, so it must start with a space and a keyword, as in " WHERE
    ''' [ID] = 42". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_ThirdPartyDocument(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSql As String = ""
        Try
            sSql = " SELECT "
            sSql = sSql & "  [ID] "
            sSql = sSql & ", [DocumentStorageCatID] "
            sSql = sSql & ", [InvoiceNumber] "
            sSql = sSql & ", [InvoiceDate] "
            sSql = sSql & ", [OurDocReferenceType] "
            sSql = sSql & ", [OurDocReferenceID] "
            sSql = sSql & ", [OurDebtorID] "
            sSql = sSql & ", [Warehouse] "
            sSql = sSql & ", [BillToAccount] "
            sSql = sSql & ", [Carrier] "
            sSql = sSql & ", [OrderNumber] "
            sSql = sSql & ", [SalesRep] "
            sSql = sSql & ", [PaymentTerms] "
            sSql = sSql & ", [DueDateText] "
            sSql = sSql & ", [BillToName] "
            sSql = sSql & ", [BillToAddressID] "
            sSql = sSql & ", [BillToContactName] "
            sSql = sSql & ", [BillToTelephoneNo] "
            sSql = sSql & ", [DestinationName] "
            sSql = sSql & ", [DestinationAddressID] "
            sSql = sSql & ", [HeaderNote] "
            sSql = sSql & ", [FooterNote] "
            sSql = sSql & ", [CreatePDF] "
            sSql = sSql & ", [LinkedToDocReference] "
            sSql = sSql & ", [Currency] "
            sSql = sSql & ", [DiscountPercent] "
            sSql = sSql & ", [DiscountTotal] "
            sSql = sSql & ", [SubTotal] "
            sSql = sSql & ", [TaxTotal] "
            sSql = sSql & ", [TotalAmount] "
            sSql = sSql & ", [Active] "
            sSql = sSql & ", [LastUpdated] "
            sSql = sSql & ", [DateCreated] "
            sSql = sSql & " FROM [ThirdPartyDocument] "
            sSql = sSql & sCondition
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Turns an ID into a search clause, for example 42 into " WHERE [ID] = 42", and delegates to
    ''' the string overload.
    ''' </summary>
    Public Shared Function GetThirdPartyDocument(ByVal lThirdPartyDocumentID As Long, ByVal typConnection As clsConnectionVars) As cls_ThirdPartyDocument
        Dim typReturnValue As New cls_ThirdPartyDocument
        Try
            typReturnValue = GetThirdPartyDocument(" WHERE [ID] = " & lThirdPartyDocumentID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturnValue
    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and populates from row 0. When several rows match, the
    ''' first one returned is used, and with no ORDER BY that choice is up to the database. When
    ''' none match, a default object comes back.
    ''' </summary>
    Public Shared Function GetThirdPartyDocument(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ThirdPartyDocument
        Dim typReturnValue As New cls_ThirdPartyDocument
        Try
            Dim sSql As String = ""
            sSql = clsThirdPartyDocument.GetSQL_ThirdPartyDocument(typConnection, sSearchClause)
            typReturnValue = clsThirdPartyDocument.Populate_ThirdPartyDocument(typConnection.dbcConnector.GetDataSet(sSql), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturnValue
    End Function

    ''' <summary>
    ''' Reports whether another document already uses the invoice number sCode. Pass the ID of the
    ''' document being edited as lExceptID so that its own row is not counted. For example, editing
    ''' ID 17 with invoice INV1 returns True only if a row other than 17 has INV1. With the default
    ''' of 0, only a row with ID 0 is excluded.
    ''' </summary>
    Public Shared Function IsExist_ThirdPartyDocument(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bFoundDuplicates As Boolean = False
        Try
            Dim sSql As String = ""
            sSql = GetSQL_ThirdPartyDocument(typConnection, " WHERE [InvoiceNumber] = " & typConnection.dbcConnector.Str2SQL(sCode) _
                 & " AND [ID] <> " & lExceptID)

            Dim dtsResult As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

            ' The three outcomes map as follows: rows found give True, no rows give False, and a
            ' query error is reported and also gives False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)

                Case TrueFalseErrorType.False

                    Return True

                Case TrueFalseErrorType.Error

                    With typConnection
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End With
                    Return False

                Case TrueFalseErrorType.True

                    Return False

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, returning False.
        Return bFoundDuplicates
    End Function

    ''' <summary>
    ''' Renders the document as a PDF through the ICS forms report and returns whether the file
    ''' exists afterwards. Success is judged only by the file's presence on disk, not by anything
    ''' the report object returns. The result starts as True and is set to False only on a missing
    ''' file or an exception.
    ''' </summary>
    Public Shared Function ThirdPartyInvoicePDF(ByVal typThirdPartyDocument As cls_ThirdPartyDocument, ByVal typConnection As clsConnectionVars, Optional ByVal sPathAndFileName As String = "") As Boolean
        ThirdPartyInvoicePDF = True
        Try
            ' Without an explicit path the file goes to a fixed temp folder named after the
            ' invoice; for example, invoice 1001 gives C:\Temp\TPI1001.pdf.
            If sPathAndFileName = "" Then sPathAndFileName = "C:\Temp\TPI" & typThirdPartyDocument.InvoiceNumber & ".pdf"
            If IO.File.Exists(sPathAndFileName) Then ThirdPartyInvoicePDF = True
            ' Create The PDF
            Dim ics As New clsICSForms(typConnection, Nothing, enumICSFormsReportItem.ThirdPartyInvoice)
            ' The report selects its data by the document's ID, so the document must already be
            ' saved with a real ID before this is called.
            ics.Criteria.Item("ID") = typThirdPartyDocument.ID
            ics.ReportDestination = enumICSFormsOutputDestination.SaveToPDF
            ics.ReportFilename = sPathAndFileName
            ics.Print()
            ' Dispose runs only when Print returns normally; if Print throws, the Catch handles it
            ' and the form object is not disposed here.
            ics.Dispose()
            ' File existence is the only failure signal checked, so a report that prints without
            ' writing the file is caught here.
            If Not IO.File.Exists(sPathAndFileName) Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "Failed to create " & sPathAndFileName, MsgBoxStyle.Critical)
                ThirdPartyInvoicePDF = False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ThirdPartyInvoicePDF = False
        End Try
    End Function

End Class
