' Reads, writes, cancels and reverses purchase requests stored in the PurchaseRequest table, using
' cls_PurchaseRequest objects as the in-memory form. Reads build a SELECT with
' GetSQL_PurchaseRequest, then Populate_PurchaseRequest copies one row into a new object, with
' optional follow-up loads of the receiver address or the lines. Saves write the receiver address
' first, then the header SQL, then the lines, all inside one transaction so a failing step can be
' rolled back. Cancel and reverse check a record lock, validate header and line statuses, then
' change statuses inside a lock and a transaction, unless the caller says it already owns the
' transaction. The record lock type and its description are cached in shared fields and used by
' both of those methods.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' Every member except GetDetails is Shared; an instance is needed only when this class is used
''' through iGetDetails.
''' </summary>
Public Class clsPurchaseRequest
    Implements iGetDetails

    ''' <summary>
    ''' Cached record-lock type ID used by CancelPurchaseRequest and ReversePurchaseRequest. Zero
    ''' means it has not been looked up yet, so the first of those calls made outside a transaction
    ''' fills it, and the value then persists for the life of the process.
    ''' </summary>
    Private Shared _lLockTypeID As Long
    ''' <summary>
    ''' Description matching _lLockTypeID, filled together with it and used only as a message
    ''' argument when the request is locked by another user.
    ''' </summary>
    Private Shared _sLockTypeDesc As String

#Region "clsPurchaseRequest - Purchase Request Procedures"
    ''' <summary>
    ''' Never throws to the caller and always returns an object. An empty dataset returns the object
    ''' as constructed, and a conversion failure part way through returns it with only the fields
    ''' assigned before the failure. lRow must be a valid index into the first table's rows;
    ''' otherwise the exception is caught and reported.
    ''' </summary>
    Public Shared Function Populate_PurchaseRequest(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, _
    Optional ByVal lRow As Long = 0) As cls_PurchaseRequest
        Dim typPurchaseRequest As New cls_PurchaseRequest

        Try
            ' DatasetIsEmpty gives three outcomes, and only False (rows exist) leads to the field
            ' copy.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.False
                    ' Column names here must match those selected by GetSQL_PurchaseRequest. CLng,
                    ' CInt and CDate throw on DBNull, so a null in any column not guarded below
                    ' aborts the copy at that field.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typPurchaseRequest.ID = CLng(.Item("ID"))
                        typPurchaseRequest.RequestNo = .Item("RequestNo").ToString
                        typPurchaseRequest.RequestTypeID = CLng(.Item("RequestTypeID"))
                        typPurchaseRequest.Reference = .Item("Reference").ToString
                        typPurchaseRequest.PrincipalID = CLng(.Item("PrincipalID"))
                        typPurchaseRequest.WarehouseID = CLng(.Item("WarehouseID"))
                        typPurchaseRequest.ReceiverManFlag = CInt(.Item("ReceiverManFlag"))
                        typPurchaseRequest.ReceiverName = .Item("ReceiverName").ToString
                        typPurchaseRequest.ReceiverAddressID = CLng(.Item("ReceiverAddressID"))
                        typPurchaseRequest.ReceiverContact = .Item("ReceiverContact").ToString
                        typPurchaseRequest.ReceiverTelephone = .Item("ReceiverTelephone").ToString
                        ' Only the date columns are checked for DBNull; a null date leaves that
                        ' property as the constructor set it.
                        If Not IsDBNull(.Item("RequiredDate")) Then typPurchaseRequest.RequiredDate = CDate(.Item("RequiredDate"))
                        ' The stored integer is converted to YesNoType, mirroring the
                        ' CInt(.EmergencyFlag) used when writing.
                        typPurchaseRequest.EmergencyFlag = CType(CInt(.Item("EmergencyFlag")), YesNoType)
                        typPurchaseRequest.EmergencyReasonID = CLng(.Item("EmergencyReasonID"))
                        typPurchaseRequest.PrintedFlag = CInt(.Item("PrintedFlag"))
                        typPurchaseRequest.StatusID = CLng(.Item("StatusID"))
                        typPurchaseRequest.RequestNotes = .Item("RequestNotes").ToString
                        If Not IsDBNull(.Item("RequestDate")) Then typPurchaseRequest.RequestDate = CDate(.Item("RequestDate"))
                        typPurchaseRequest.EnteredByID = CLng(.Item("EnteredByID"))
                        If Not IsDBNull(.Item("EnteredDate")) Then typPurchaseRequest.EnteredDate = CDate(.Item("EnteredDate"))
                        typPurchaseRequest.ApprovedByID = CLng(.Item("ApprovedByID"))
                        If Not IsDBNull(.Item("ApprovedDate")) Then typPurchaseRequest.ApprovedDate = CDate(.Item("ApprovedDate"))
                        typPurchaseRequest.LastUpdatedByID = CLng(.Item("LastUpdatedByID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typPurchaseRequest.LastUpdated = CDate(.Item("LastUpdated"))
                    End With

                ' On a query error the connector's stored exception is reported and the default
                ' object is still returned through the Finally block.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' No row found: no message is shown and the caller receives the object unchanged
                ' from construction.
                Case TrueFalseErrorType.True

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Assigning the result in Finally makes every path, including the Catch path, return
            ' the object built so far.
            Populate_PurchaseRequest = typPurchaseRequest
        End Try
    End Function

    ' //------------------------------------------------------------------------------
    ' // Function.......: UpdatePurchaseRequest
    ' //------------------------------------------------------------------------------
    Public Shared Function UpdatePurchaseRequest(ByVal typPurchaseRequest As cls_PurchaseRequest, ByVal typConnection As clsConnectionVars) As Boolean
        ' This method always opens its own transaction. The address save, the header UPDATE, the
        ' line save and the commit run in that order, each only if everything before it succeeded.
        ' The first failure skips the rest and rolls back.
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            ' The address is saved first because the header stores its ID. SaveAddress's return
            ' value becomes ReceiverAddressID; any value above -1 counts as success. For example,
            ' 42 lets the update proceed, while -1 stops all further steps.
            typPurchaseRequest.ReceiverAddressID = clsAddress.SaveAddress(typPurchaseRequest.ReceiverAddress, typConnection)
            If typPurchaseRequest.ReceiverAddressID > -1 Then bSuccess = True

            If bSuccess = True Then
                ' The generated UPDATE overwrites every column, including RequestNo, with the
                ' object's values, so the object must be fully loaded before saving.
                sSQL = GetSQL_Update_PurchaseRequest(typPurchaseRequest, typConnection)

                bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            ' Lines are saved after the header within the same transaction, so a line failure also
            ' undoes the header and address changes.
            If bSuccess = True Then bSuccess = clsPurchaseRequestLine.SavePurchaseRequestLines(typPurchaseRequest, typConnection)

            ' A failed commit also sets bSuccess to False and falls into the rollback below.
            If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            ' Any failed step ends here. The error reported is whatever exception the connector
            ' last recorded, which belongs to the step that failed.
            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception from any step is reported here and the method returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' True only if the address, header, lines and commit all succeeded.
        Return bSuccess
    End Function

    ' //------------------------------------------------------------------------------
    ' // Function.......: InsertPurchaseRequest
    ' //------------------------------------------------------------------------------
    Public Shared Function InsertPurchaseRequest(ByVal typPurchaseRequest As cls_PurchaseRequest, ByVal typConnection As clsConnectionVars, Optional ByVal bInTransaction As Boolean = False) As String
        ' Returns the request number assigned by the database, or "" on any failure. When
        ' bInTransaction is True, the caller owns the transaction: this method neither begins,
        ' commits nor rolls back, so the caller must roll back when it receives "".
        Dim sRequestNumber As String = ""

        Try
            Dim sSQL As String = ""
            Dim bSuccess As Boolean = False

            If bInTransaction = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' Same rule as the update: the address is saved first and a returned ID of -1 or below
            ' stops the insert.
            typPurchaseRequest.ReceiverAddressID = clsAddress.SaveAddress(typPurchaseRequest.ReceiverAddress, typConnection)
            If typPurchaseRequest.ReceiverAddressID > -1 Then bSuccess = True

            If bSuccess = True Then
                ' The request number is produced inside the same SQL batch. A T-SQL variable is
                ' declared and set from the expression returned by GenerateNumber, and the INSERT
                ' then references @RequestNo. The statement from GetSQL_Insert_PurchaseRequest
                ' therefore cannot run without this prefix.
                sSQL = "DECLARE @RequestNo as nvarchar(20)" & vbNewLine
                sSQL = sSQL & "SET @RequestNo = (" & _
                     clsCommonFunctions.GenerateNumber("PURCHASE_REQUEST", typConnection, "", "", False, "", 0, False) & ")" & vbNewLine

                sSQL = sSQL & GetSQL_Insert_PurchaseRequest(typPurchaseRequest, typConnection)

                ' The declaration, number generation and insert are sent as one batch, so the
                ' variable is still in scope when the INSERT uses it.
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bSuccess = True Then
                ' The new row's ID is taken from the connector's Identity immediately after the
                ' insert batch, before any other statement runs on the connection.
                typPurchaseRequest.ID = typConnection.dbcConnector.Identity

                'Read the request number back, in case it has been incremented
                sSQL = "SELECT RequestNo FROM PurchaseRequest WHERE ID = " & typPurchaseRequest.ID
                ' The object's RequestNo was not part of the insert, so the stored value is read
                ' back. If this read returns no row, RequestNo keeps whatever the object held
                ' before.
                Dim dstPurchaseRequest As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dstPurchaseRequest) = TrueFalseErrorType.False Then
                    typPurchaseRequest.RequestNo = dstPurchaseRequest.Tables(0).Rows(0).Item("RequestNo").ToString
                End If
            End If

            If bSuccess = True Then
                ' Lines are saved only after ID and RequestNo are set on the object, so
                ' SavePurchaseRequestLines sees the new header's values.
                bSuccess = clsPurchaseRequestLine.SavePurchaseRequestLines(typPurchaseRequest, typConnection)
            End If

            ' Commit or rollback happens only when this method opened the transaction; otherwise
            ' the outcome is signalled to the caller only through the return value.
            If bInTransaction = False Then
                If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction()

                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                End If
            End If

            ' The number is returned only on full success; a header that was inserted but whose
            ' lines failed still yields "".
            If bSuccess = True Then
                sRequestNumber = typPurchaseRequest.RequestNo
            Else
                sRequestNumber = ""
            End If
        Catch ex As Exception
            ' After an exception the return value stays "".
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRequestNumber
    End Function

    ' //------------------------------------------------------------------------------
    ' // Function.......: GetSQL_Insert_PurchaseRequest
    ' //------------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_PurchaseRequest(ByVal typPurchaseRequest As cls_PurchaseRequest, ByVal typConnection As clsConnectionVars) As String
        ' Builds the INSERT text for one header row. It expects @RequestNo to be declared earlier
        ' in the same batch and leaves ID to the database. String values pass through Str2SQL and
        ' dates through Date2SQL, while numeric values are concatenated directly. The column list
        ' and the VALUES list must stay in the same order, each with 23 entries.
        Dim sSQL As String = ""

        Try
            With typPurchaseRequest

                sSQL = " INSERT INTO [PurchaseRequest] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [RequestNo] "
                sSQL = sSQL & ", [RequestTypeID] "
                sSQL = sSQL & ", [Reference] "
                sSQL = sSQL & ", [PrincipalID] "
                sSQL = sSQL & ", [WarehouseID] "
                sSQL = sSQL & ", [ReceiverManFlag] "
                sSQL = sSQL & ", [ReceiverName] "
                sSQL = sSQL & ", [ReceiverAddressID] "
                sSQL = sSQL & ", [ReceiverContact] "
                sSQL = sSQL & ", [ReceiverTelephone] "
                sSQL = sSQL & ", [RequiredDate] "
                sSQL = sSQL & ", [PrintedFlag] "
                sSQL = sSQL & ", [EmergencyFlag] "
                sSQL = sSQL & ", [EmergencyReasonID] "
                sSQL = sSQL & ", [StatusID] "
                sSQL = sSQL & ", [RequestNotes] "
                sSQL = sSQL & ", [RequestDate] "
                sSQL = sSQL & ", [EnteredByID] "
                sSQL = sSQL & ", [EnteredDate] "
                sSQL = sSQL & ", [ApprovedByID] "
                sSQL = sSQL & ", [ApprovedDate] "
                sSQL = sSQL & ", [LastUpdatedByID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' The database-generated variable is inserted here, not the object's RequestNo.
                sSQL = sSQL & "  @RequestNo "
                sSQL = sSQL & ", " & .RequestTypeID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL = sSQL & ", " & .PrincipalID
                sSQL = sSQL & ", " & .WarehouseID
                sSQL = sSQL & ", " & .ReceiverManFlag
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQL = sSQL & ", " & .ReceiverAddressID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverContact)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephone)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.RequiredDate)
                sSQL = sSQL & ", " & .PrintedFlag
                ' CInt stores the enum's underlying integer, which Populate_PurchaseRequest
                ' converts back with CType.
                sSQL = sSQL & ", " & CInt(.EmergencyFlag)
                sSQL = sSQL & ", " & .EmergencyReasonID
                sSQL = sSQL & ", " & .StatusID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.RequestNotes)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.RequestDate)
                sSQL = sSQL & ", " & .EnteredByID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL = sSQL & ", " & .ApprovedByID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
                sSQL = sSQL & ", " & .LastUpdatedByID
                ' LastUpdated is stamped with the database server's clock; the object's
                ' LastUpdated value is not written.
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            ' On failure, the returned text is a call to the LogCriticalError procedure instead of
            ' an INSERT. A caller executing the result then runs that procedure, and the error is
            ' also reported locally.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ' //------------------------------------------------------------------------------
    ' // Function.......: GetSQL_Update_PurchaseRequest
    ' //------------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_PurchaseRequest(ByVal typPurchaseRequest As cls_PurchaseRequest, ByVal typConnection As clsConnectionVars) As String
        ' Builds an UPDATE that sets every column except ID from the object and targets the single
        ' row whose ID equals the object's ID. Formatting follows the same rules as the insert
        ' builder.
        Dim sSQL As String = ""

        Try
            With typPurchaseRequest
                sSQL = " UPDATE [PurchaseRequest] "
                sSQL = sSQL & " SET "
                ' Unlike the insert, RequestNo is written from the object here, so a changed or
                ' empty RequestNo on the object is stored as is.
                sSQL = sSQL & "  [RequestNo] = " & typConnection.dbcConnector.Str2SQL(.RequestNo)
                sSQL = sSQL & ", [RequestTypeID] = " & .RequestTypeID
                sSQL = sSQL & ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQL = sSQL & ", [PrincipalID] = " & .PrincipalID
                sSQL = sSQL & ", [WarehouseID] = " & .WarehouseID
                sSQL = sSQL & ", [ReceiverManFlag] = " & .ReceiverManFlag
                sSQL = sSQL & ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQL = sSQL & ", [ReceiverAddressID] = " & .ReceiverAddressID
                sSQL = sSQL & ", [ReceiverContact] = " & typConnection.dbcConnector.Str2SQL(.ReceiverContact)
                sSQL = sSQL & ", [ReceiverTelephone] = " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephone)
                sSQL = sSQL & ", [RequiredDate] = " & typConnection.dbcConnector.Date2SQL(.RequiredDate)
                sSQL = sSQL & ", [PrintedFlag] = " & .PrintedFlag
                sSQL = sSQL & ", [EmergencyFlag] = " & CInt(.EmergencyFlag)
                sSQL = sSQL & ", [EmergencyReasonID] = " & .EmergencyReasonID
                sSQL = sSQL & ", [StatusID] = " & .StatusID
                sSQL = sSQL & ", [RequestNotes] = " & typConnection.dbcConnector.Str2SQL(.RequestNotes)
                sSQL = sSQL & ", [RequestDate] = " & typConnection.dbcConnector.Date2SQL(.RequestDate)
                sSQL = sSQL & ", [EnteredByID] = " & .EnteredByID
                sSQL = sSQL & ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL = sSQL & ", [ApprovedByID] = " & .ApprovedByID
                sSQL = sSQL & ", [ApprovedDate] = " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
                sSQL = sSQL & ", [LastUpdatedByID] = " & .LastUpdatedByID
                ' As with inserts, the server time replaces the object's LastUpdated.
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' ID is appended as a bare number, for example "WHERE [ID] = 15".
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ' //------------------------------------------------------------------------------
    ' // Function.......: GetSQL_Delete_PurchaseRequest
    ' //------------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_PurchaseRequest(ByVal typPurchaseRequest As cls_PurchaseRequest, ByVal typConnection As clsConnectionVars) As String
        ' Builds a DELETE for the header row with the object's ID. Only the PurchaseRequest table
        ' is touched; lines and address rows are not included in this statement.
        Dim sSQL As String = ""

        Try
            ' DELETE without FROM is accepted by T-SQL and removes rows from the named table.
            sSQL = " DELETE [PurchaseRequest] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typPurchaseRequest.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Selects the columns that Populate_PurchaseRequest reads. sCondition is appended verbatim
    ''' after the FROM clause, so it must begin with a space and a keyword, as in " WHERE [ID] =
    ''' 15". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseRequest(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [RequestNo] "
            sSQL = sSQL & ", [RequestTypeID] "
            sSQL = sSQL & ", [Reference] "
            sSQL = sSQL & ", [PrincipalID] "
            sSQL = sSQL & ", [WarehouseID] "
            sSQL = sSQL & ", [ReceiverManFlag] "
            sSQL = sSQL & ", [ReceiverName] "
            sSQL = sSQL & ", [ReceiverAddressID] "
            sSQL = sSQL & ", [ReceiverContact] "
            sSQL = sSQL & ", [ReceiverTelephone] "
            sSQL = sSQL & ", [RequiredDate] "
            sSQL = sSQL & ", [PrintedFlag] "
            sSQL = sSQL & ", [EmergencyFlag] "
            sSQL = sSQL & ", [EmergencyReasonID] "
            sSQL = sSQL & ", [StatusID] "
            sSQL = sSQL & ", [RequestNotes] "
            sSQL = sSQL & ", [RequestDate] "
            sSQL = sSQL & ", [EnteredByID] "
            sSQL = sSQL & ", [EnteredDate] "
            sSQL = sSQL & ", [ApprovedByID] "
            sSQL = sSQL & ", [ApprovedDate] "
            sSQL = sSQL & ", [LastUpdatedByID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & " FROM [PurchaseRequest] "
            ' The condition is concatenated into the SQL text with no quoting applied here, so any
            ' values inside it must already be formatted for SQL.
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Loads the header by ID and then its receiver address. Lines are not loaded;
    ''' GetPurchaseRequestDetails loads lines instead of the address.
    ''' </summary>
    Public Shared Function GetPurchaseRequest(ByVal lPurchaseRequestID As Long, _
                                              ByVal typConnection As clsConnectionVars) As cls_PurchaseRequest
        Dim typPurchaseRequest As New cls_PurchaseRequest

        Try
            ' The numeric ID becomes a WHERE clause for the string overload. For example, 15
            ' becomes " WHERE [ID] = 15".
            typPurchaseRequest = GetPurchaseRequest(" WHERE [ID] = " & lPurchaseRequestID, _
                                                    typConnection)

            ' GetAddress fills the object's ReceiverAddress from ReceiverAddressID. If no header
            ' was found, it is called with whatever ReceiverAddressID the default object holds.
            clsAddress.GetAddress(typConnection, typPurchaseRequest.ReceiverAddressID, typPurchaseRequest.ReceiverAddress)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseRequest
    End Function

    ''' <summary>
    ''' Runs any search clause but populates only the first returned row, because
    ''' Populate_PurchaseRequest defaults to row 0. Further matches are ignored, and no address or
    ''' lines are loaded.
    ''' </summary>
    Public Shared Function GetPurchaseRequest(ByVal sSearchClause As String, _
                                              ByVal typConnection As clsConnectionVars) As cls_PurchaseRequest
        Dim typPurchaseRequest As New cls_PurchaseRequest

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_PurchaseRequest(typConnection, sSearchClause)
            ' Query errors and empty results are handled inside Populate_PurchaseRequest, so this
            ' always receives an object.
            typPurchaseRequest = Populate_PurchaseRequest(typConnection.dbcConnector.GetDataSet(sSQL), _
                                                          typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseRequest
    End Function

#End Region

#Region "clsPurchaseRequest - Code to allow the Purchase Request to be picked from an adjustable grid"
    ''' <summary>
    ''' Resolves a request either by ID or by request number and writes ID and RequestNo back
    ''' through the ByRef arguments. It returns True only when exactly one row matches. Outputs
    ''' change only on success. Database access goes through chlHandler.DatabaseObject rather than a
    ''' clsConnectionVars.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            ' Non-ID searches are wrapped in an outer SELECT TOP 2. Two rows are enough to prove
            ' the match is ambiguous without fetching every match.
            If eSearch <> eSearchField.ID Then
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [RequestNo] "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "   [PurchaseRequest] "

            Dim dstDataset As DataSet
            If eSearch = eSearchField.ID Then
                ' An ID search is a plain filtered select with no TOP wrapper.
                sSQL = sSQL & " WHERE [PurchaseRequest].[ID] = " & lID
            Else
                ' The derived table is re-aliased as [PurchaseRequest] so the outer WHERE can use
                ' the same column names.
                sSQL = sSQL & " ) As [PurchaseRequest] "
                sSQL = sSQL & " WHERE "
                ' Only eSearchField.Code adds a predicate after WHERE.
                Select Case eSearch

                    Case eSearchField.Code
                        ' Exact, quoted match on the stored request number, so partial numbers do
                        ' not match.
                        sSQL = sSQL & " [RequestNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                End Select
            End If

            dstDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstDataset)

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False
                    ' An ambiguous match is rejected and the outputs are left untouched. For
                    ' example, if two requests share RequestNo "PR1", TOP 2 returns both rows and
                    ' the method returns False.
                    If dstDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' sCode is overwritten with the stored value, so a search by ID also returns
                    ' the request number; sDescription is cleared because requests have no
                    ' description column here.
                    sCode = CStr(dstDataset.Tables(0).Rows(0).Item("RequestNo"))
                    sDescription = ""
                    lID = CLng(dstDataset.Tables(0).Rows(0).Item("ID"))
                    Return True

            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after a caught exception or when no Select Case branch returned.
        Return False

    End Function
#End Region

#Region "clsPurchaseRequest - Other Procedures"
    ''' <summary>
    ''' Loads the header by ID and then its lines into the same object. The receiver address is not
    ''' loaded here, unlike GetPurchaseRequest by ID.
    ''' </summary>
    Public Shared Function GetPurchaseRequestDetails(ByVal lPurchaseRequestID As Long, _
                                                     ByVal typConnection As clsConnectionVars) As cls_PurchaseRequest
        Dim typPurchaseRequest As New cls_PurchaseRequest

        Try
            typPurchaseRequest = GetPurchaseRequest(" WHERE [ID] = " & lPurchaseRequestID, _
                                                    typConnection)

            ' PopulatePurchaseRequestLines fills the lines on the object passed in, using the
            ' header just loaded.
            clsPurchaseRequestLine.PopulatePurchaseRequestLines(typPurchaseRequest, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseRequest
    End Function
#End Region

#Region "clsPurchaseRequest - Transactions"
    ''' <summary>
    ''' Marks the request as printed with a single standalone UPDATE. No lock, status check or
    ''' transaction is involved, and failures are reported rather than returned.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(ByVal lPurchaseRequestID As Long, _
                                        ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            ' The flag is always set to 1; nothing in this method clears it.
            sSQL = " UPDATE PurchaseRequest SET PrintedFlag = " & 1
            sSQL = sSQL & " WHERE ID = " & lPurchaseRequestID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels a request and all its lines. When bWithinTxn is False, it checks for a foreign lock,
    ''' validates statuses, takes its own lock and transaction, updates, commits or rolls back, then
    ''' unlocks. When bWithinTxn is True, the caller must hold the lock and transaction, and only
    ''' validation and updates run. Every early exit returns False.
    ''' </summary>
    Public Shared Function CancelPurchaseRequest(ByVal lPurchaseRequestID As Long, _
                                                  ByVal typConnection As clsConnectionVars, _
                                                  Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bSuccess As Boolean
        Dim udtRecordLock As New cls_RecordLock

        Try
            Dim sSQL As String = ""
            Dim typPurchaseRequest As cls_PurchaseRequest
            Dim lngLockedByUserID As String = ""

            ' The header is read directly without address or lines; only ID, RequestNo and
            ' StatusID are used below.
            sSQL = GetSQL_PurchaseRequest(typConnection, " WHERE ID = " & lPurchaseRequestID)
            typPurchaseRequest = Populate_PurchaseRequest(typConnection.dbcConnector.GetDataSet(sSQL), _
                                                            typConnection, 0)

            If bWithinTxn = False Then
                ' // Can not update/delete - check/create record lock entry
                If _lLockTypeID = 0 Then
                    ' The lock type is fetched once by parameter code, and its description is then
                    ' fetched by the resulting ID. Val turns a non-numeric result into 0, which
                    ' leaves the cache empty so the lookup is retried on the next call.
                    _lLockTypeID = CLng(Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Code, 87, SearchParam_SortByTypes.Code)))
                    _sLockTypeDesc = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", _
                        SearchParam_Types.ID, _lLockTypeID, SearchParam_SortByTypes.Description)
                End If

                ' Builds the lock descriptor for this lock type and request ID; it is only checked
                ' here, not yet taken.
                udtRecordLock = clsRecordLock.Populate(_lLockTypeID, lPurchaseRequestID, typConnection, "")

                ' A True result means another user holds the lock, and that user is returned in
                ' lngLockedByUserID for the message. An Error result returns False without a
                ' message, and False lets processing continue.
                Select Case clsRecordLock.CheckLock(udtRecordLock, False, typConnection, lngLockedByUserID, "", False, False, 0)
                    Case TrueFalseErrorType.True
                        typConnection.chlHandler.MLMsg_Handler("stdRecordLocked_2", MsgBoxStyle.Exclamation, _
                                                               New String() {_sLockTypeDesc, _
                                                                typPurchaseRequest.RequestNo, _
                                                                lngLockedByUserID})
                        Return False
                    Case TrueFalseErrorType.Error
                        Return False
                End Select
            End If

            ' //------------------------------------------------------------------------------
            ' // Cancel the entire purchase request and its lines
            ' //------------------------------------------------------------------------------
            ' // Can not cancel when already cancelled or completed
            Select Case typPurchaseRequest.StatusID
                ' Each Case value is a status ID looked up from parameters at run time, so the
                ' comparison matches database IDs rather than enum ordinals. Already cancelled and
                ' completed requests are rejected with different messages.
                Case clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID)
                    typConnection.chlHandler.MLMsg_Handler("CancelPurchaseRequest_1", MsgBoxStyle.Exclamation, New String() {typPurchaseRequest.RequestNo})
                    Return False

                Case clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Completed, typConnection, ManageParameters.ReturnTypes.ID)
                    typConnection.chlHandler.MLMsg_Handler("CancelPurchaseRequest_3", MsgBoxStyle.Exclamation)
                    Return False
            End Select

            ' //------------------------------------------------------------------------------
            ' // All the lines must be on status < Sourced  
            ' //------------------------------------------------------------------------------
            If clsPurchaseRequestLine.GetMaxLineStatus(typPurchaseRequest.ID, typConnection) >= ePurchaseRequestLineStatus.Sourced Then
                ' Reached when any line has reached Sourced or a later status. The comparison uses
                ' enum ordering, so GetMaxLineStatus must return values on the
                ' ePurchaseRequestLineStatus scale.
                typConnection.chlHandler.MLMsg_Handler("CancelPurchaseRequest_4", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' The lock is taken only after every validation has passed, so the earlier returns
            ' need no unlock. ReferenceCode is set first, and the Catch block uses it to detect
            ' that locking was reached.
            If bWithinTxn = False Then
                ' // Create the lock
                udtRecordLock.ReferenceCode = typPurchaseRequest.RequestNo
                ' If locking fails, the method returns before any transaction is started.
                If clsRecordLock.LockRecord(udtRecordLock, typConnection) = False Then Return False

                ' //---------------------------------------------------------------------------
                If typConnection.dbcConnector.BeginTransaction = False Then Return False
            End If

            ' The header's status becomes the Cancelled status ID looked up from parameters.
            sSQL = " UPDATE PurchaseRequest "
            sSQL = sSQL & " SET StatusID = " & clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID)
            sSQL = sSQL & " WHERE ID = " & lPurchaseRequestID
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            'Cancel all the lines for mainly display purposes
            sSQL = sSQL & " UPDATE PurchaseRequestLine "
            ' Line statuses come from GetLineStatusValue, a lookup separate from the header
            ' statuses.
            sSQL = sSQL & "    SET LineStatusID = " & clsPurchaseRequestVar.GetLineStatusValue(ePurchaseRequestLineStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID)
            sSQL = sSQL & " WHERE PurchaseRequestID = " & lPurchaseRequestID
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit, rollback and unlock happen only when this method opened the lock and
            ' transaction. The unlock runs whether or not the commit succeeded.
            If bWithinTxn = False Then
                If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction()

                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' An error is reported only when the connector recorded an exception.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If

                ' // UnLock the record 
                clsRecordLock.UnLockRecord(udtRecordLock, typConnection, True)
            End If

        Catch ex As Exception
            ' On an exception, the transaction is rolled back and the lock released only if this
            ' method owns them. A non-empty ReferenceCode shows that the lock step was reached.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If udtRecordLock.ReferenceCode <> "" Then clsRecordLock.UnLockRecord(udtRecordLock, typConnection, True)
            End If
        End Try

        ' Validation exits return False before this point, so this value comes from the SQL
        ' execution and commit.
        Return bSuccess
    End Function

    ''' <summary>
    ''' Moves an Approved request and all its lines back to Entered. It uses the same lock,
    ''' transaction and bWithinTxn rules as CancelPurchaseRequest.
    ''' </summary>
    Public Shared Function ReversePurchaseRequest(ByVal lPurchaseRequestID As Long, _
                                                  ByVal typConnection As clsConnectionVars, _
                                                  Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bSuccess As Boolean
        Dim udtRecordLock As New cls_RecordLock

        Try
            Dim sSQL As String = ""
            Dim typPurchaseRequest As cls_PurchaseRequest
            Dim lngLockedByUserID As String = ""

            sSQL = GetSQL_PurchaseRequest(typConnection, " WHERE ID = " & lPurchaseRequestID)
            typPurchaseRequest = Populate_PurchaseRequest(typConnection.dbcConnector.GetDataSet(sSQL), _
                                                            typConnection, 0)

            If bWithinTxn = False Then
                ' // Can not update/delete - check/create record lock entry
                If _lLockTypeID = 0 Then
                    ' Uses and fills the same shared lock-type cache as CancelPurchaseRequest, so
                    ' either method may populate it first.
                    _lLockTypeID = CLng(Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Code, 87, SearchParam_SortByTypes.Code)))
                    _sLockTypeDesc = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", _
                        SearchParam_Types.ID, _lLockTypeID, SearchParam_SortByTypes.Description)
                End If

                ' The lock descriptor uses the same lock type as cancellation, so the two
                ' operations block each other on the same request.
                udtRecordLock = clsRecordLock.Populate(_lLockTypeID, lPurchaseRequestID, typConnection, "")

                ' Same three outcomes as in cancellation: True reports the holder, Error exits
                ' silently, and False continues.
                Select Case clsRecordLock.CheckLock(udtRecordLock, False, typConnection, lngLockedByUserID, "", False, False, 0)
                    Case TrueFalseErrorType.True
                        typConnection.chlHandler.MLMsg_Handler("stdRecordLocked_2", MsgBoxStyle.Exclamation, _
                                                               New String() {_sLockTypeDesc, _
                                                                typPurchaseRequest.RequestNo, _
                                                                lngLockedByUserID})
                        Return False
                    Case TrueFalseErrorType.Error
                        Return False
                End Select
            End If

            ' //------------------------------------------------------------------------------
            ' // Reverse the entire purchase request and its lines
            ' //------------------------------------------------------------------------------
            ' // Can only reverse when approved 
            If typPurchaseRequest.StatusID <> clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Approved, typConnection, ManageParameters.ReturnTypes.ID) Then
                ' Any status other than Approved is rejected, including Entered, Cancelled and
                ' Completed.
                typConnection.chlHandler.MLMsg_Handler("ReversePurchaseRequest_1", MsgBoxStyle.Exclamation, New String() {typPurchaseRequest.RequestNo})
                Return False
            End If

            ' // All the lines must be on status < Sourced
            If clsPurchaseRequestLine.GetMaxLineStatus(typPurchaseRequest.ID, typConnection) >= ePurchaseRequestLineStatus.Sourced Then
                ' Lines already Sourced or beyond block reversal, with the same enum-ordinal
                ' comparison as in cancellation.
                typConnection.chlHandler.MLMsg_Handler("ReversePurchaseRequest_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Start of transaction
            If bWithinTxn = False Then
                ' // Create the lock
                udtRecordLock.ReferenceCode = typPurchaseRequest.RequestNo
                ' As in cancellation, the lock is taken only after validation, and its failure
                ' returns before a transaction begins.
                If clsRecordLock.LockRecord(udtRecordLock, typConnection) = False Then Return False

                ' //---------------------------------------------------------------------------
                If typConnection.dbcConnector.BeginTransaction = False Then Return False
            End If

            sSQL = " UPDATE PurchaseRequest "
            ' The header goes back to the Entered status ID from parameters, which makes it
            ' editable and approvable again.
            sSQL = sSQL & " SET StatusID = " & clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID)
            sSQL = sSQL & " WHERE ID = " & lPurchaseRequestID
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            sSQL = sSQL & " UPDATE PurchaseRequestLine "
            ' Lines also return to the Entered line status, looked up separately from the header
            ' statuses.
            sSQL = sSQL & "    SET LineStatusID = " & clsPurchaseRequestVar.GetLineStatusValue(ePurchaseRequestLineStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID)
            sSQL = sSQL & " WHERE PurchaseRequestID = " & lPurchaseRequestID
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit, rollback and unlock happen only when this method opened them, and the unlock
            ' follows the commit or rollback.
            If bWithinTxn = False Then
                If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction()

                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If

                ' // UnLock the record 
                clsRecordLock.UnLockRecord(udtRecordLock, typConnection, True)
            End If

        Catch ex As Exception
            ' On an exception, rollback and unlock follow the same ownership rules as in
            ' CancelPurchaseRequest.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If udtRecordLock.ReferenceCode <> "" Then clsRecordLock.UnLockRecord(udtRecordLock, typConnection, True)
            End If
        End Try

        ' False after any validation exit or failure; otherwise the result of the updates and
        ' commit.
        Return bSuccess
    End Function
#End Region
End Class
