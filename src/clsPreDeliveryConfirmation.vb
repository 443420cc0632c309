''' <summary>
''' Loads, saves, checks and sends out pre-delivery confirmations: a header for one manifest and
''' sender/receiver, holding lines that each point at a customer or stock order with a result and a
''' confirmed date. Saving goes through InsertOrUpdate_PreDeliveryConfirmation, which first asks
''' IsConfirmed_PreDeliveryConfirmation whether a confirmed record already exists and copies its IDs
''' into the caller's object. RemoveInvalidFromManifest then pulls off-date orders from the manifest
''' and pushes confirmed dates onto consignments and orders. Finally the header and lines are
''' inserted or updated in one transaction, with UpdateInstructions prepending text to order and
''' consignment instructions for each line. The two validation functions report orders whose latest
''' confirmation is missing, not DateConfirmed, or outside the manifest's estimated days. The email
''' and SMS requests check templates and contacts before creating log entries, and two shared flags
''' cache client preferences across all calls.
''' </summary>
Public Class clsPreDeliveryConfirmation

    ''' <summary>
    ''' Cached per process and shared by every caller: UpdateInstructions re-reads the
    ''' COPY_PREDEL_INSTRUCTIONS preference on each call while this is No, and once it becomes Yes
    ''' it is not read again.
    ''' </summary>
    Private Shared _ynCopyInstructions As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' Same caching for COPY_PRE_DELIVERY_LINES, except that UpdateInstructions only ever moves
    ''' this from No to Yes, so after one Yes reading the preference is not consulted again for the
    ''' life of the process.
    ''' </summary>
    Private Shared _ynCopyPreDelLines As DBConnector.YesNoType = DBConnector.YesNoType.No

    ''' <summary>
    ''' Values mirror NumField1 of the PREDELIVERY_CONFIRM_RESULT parameter rows. A line stores a
    ''' Param ID in ConfirmResultID, and the code turns it into one of these by reading that row's
    ''' NumField1, or goes the other way with clsParamVar.GetID. The numbering has gaps, so the
    ''' values are not a contiguous range.
    ''' </summary>
    Public Enum enumResult
        Unknown = 0
        DateConfirmed = 1
        ExpectingReturnCall = 2
        MessageLeft = 3
        CallAgainToday = 4
        CallAgainTomorrow = 5
        CallAgainNextWeek = 6
        DoNotDeliver = 9
        DetailsSentByEmail = 10
        DetailsSentBySMS = 11
        Unreachable = 99
    End Enum
    ''' <summary>
    ''' Matches ReferenceTableTypeID on a confirmation line: 1 points ReferenceTableID at
    ''' CustomerOrder, 2 at StockOrder. The same numbers appear hard-coded in the SQL of
    ''' UpdateInstructions and the validation queries.
    ''' </summary>
    Public Enum enumDocumentType
        Unknown = 0
        CustomerOrder = 1
        StockOrder = 2
    End Enum

#Region " Population "

    ''' <summary>
    ''' Builds one header object from row lRow (the first by default) of the first table. An empty
    ''' dataset yields a fresh object whose ID stays 0, which GetTMS_PreDeliveryConfirmation and its
    ''' callers treat as not found. A dataset error is reported through the handler and the same
    ''' blank object is returned. Lines are not read here.
    ''' </summary>
    Public Shared Function Populate_TMS_PreDeliveryConfirmation(dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, _
            Optional ByVal lRow As Long = 0) As DBStructure.cls_TMS_PreDeliveryConfirmation

        Dim typTMS_PreDeliveryConfirmation As New cls_TMS_PreDeliveryConfirmation

        Try
            Dim drwCurrentRow As DataRow

            ' The three-way result separates a failed query (Error) from a valid query with no
            ' rows (True), so only the False case touches Rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.True
                    'do nothing

                Case DBConnector.TrueFalseErrorType.False
                    'populate record
                    drwCurrentRow = dtsDataset.Tables(0).Rows(lRow)
                    With drwCurrentRow
                        typTMS_PreDeliveryConfirmation.ID = CLng(.Item("ID"))
                        typTMS_PreDeliveryConfirmation.SenderReceiverID = CLng(.Item("SenderReceiverID"))
                        typTMS_PreDeliveryConfirmation.ManifestID = CLng(.Item("ManifestID"))


                        ' Only the date columns are guarded with IsDBNull; when null the property
                        ' keeps its default value. ID columns are converted directly, and ToString
                        ' turns a DBNull text column into an empty string.
                        If Not IsDBNull(.Item("ManifestStartDate")) Then typTMS_PreDeliveryConfirmation.ManifestStartDate = CDate(.Item("ManifestStartDate"))
                        If Not IsDBNull(.Item("ManifestFinishDate")) Then typTMS_PreDeliveryConfirmation.ManifestFinishDate = CDate(.Item("ManifestFinishDate"))
                        If Not IsDBNull(.Item("ConsignmentDeliveryDate")) Then typTMS_PreDeliveryConfirmation.ConsignmentDeliveryDate = CDate(.Item("ConsignmentDeliveryDate"))
                        If Not IsDBNull(.Item("DateCreated")) Then typTMS_PreDeliveryConfirmation.DateCreated = CDate(.Item("DateCreated"))
                        typTMS_PreDeliveryConfirmation.CreatedByID = CLng(.Item("CreatedByID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_PreDeliveryConfirmation.LastUpdated = CDate(.Item("LastUpdated"))
                        typTMS_PreDeliveryConfirmation.UpdatedByID = CLng(.Item("UpdatedByID"))
                        typTMS_PreDeliveryConfirmation.BookedWith = .Item("BookedWith").ToString
                        ' The underscore-prefixed fields hold display values joined in from
                        ' SenderReceiver by GetSQL_TMS_PreDeliveryConfirmation; the insert and
                        ' update SQL never writes them back.
                        typTMS_PreDeliveryConfirmation._SenderReceiverCode = .Item("SenderReceiverCode").ToString
                        typTMS_PreDeliveryConfirmation._SenderReceiverName = .Item("SenderReceiverName").ToString

                    End With

            End Select

        Catch err As Exception
            ' Any conversion failure lands here and the partly filled object is still returned, so
            ' fields after the failing one keep their defaults.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return typTMS_PreDeliveryConfirmation

    End Function

#End Region

#Region " Update/Validate "

    ''' <summary>
    ''' Saves an existing header and its lines as one unit. The header UPDATE runs first, then for
    ''' each line an insert (ID 0) or an update, then the instruction copy. All of it sits inside
    ''' one transaction that is committed only if every step returned True.
    ''' </summary>
    Public Shared Function UpdateTMS_PreDeliveryConfirmation(ByVal typTMS_PreDeliveryConfirmation As DBStructure.cls_TMS_PreDeliveryConfirmation, ByVal typConnection As clsConnectionVars) As Boolean
        'purpose: updates the TMS_PreDeliveryConfirmation record
        Dim bReturnValue As Boolean = False
        Dim sSQL As String

        Try
            'start SQL transaction
            sSQL = ""
            ' Begun before any statement so the header UPDATE and UpdateInstructions, which both
            ' run through ExecTransaction, share this transaction and roll back together.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection)

            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The first failure stops the loop; remaining lines are left untouched and the
            ' rollback below undoes the work already done.
            For Each typLine As DBStructure.cls_TMS_PreDeliveryConfirmationLine In typTMS_PreDeliveryConfirmation.Lines
                If Not bReturnValue Then Exit For
                ' The parent key is set on every save, so any line in the list, whatever parent
                ' value it carried, ends up under this header.
                typLine.PreDeliveryConfirmationID = typTMS_PreDeliveryConfirmation.ID
                ' ID 0 marks a line not yet stored. IsConfirmed_PreDeliveryConfirmation copies
                ' stored IDs into matching lines, and that is what routes them to the update
                ' branch.
                If typLine.ID = 0 Then
                    bReturnValue = clsPreDeliveryConfirmationLine.InsertTMS_PreDeliveryConfirmationLine(typLine, typConnection, True)
                Else
                    bReturnValue = clsPreDeliveryConfirmationLine.UpdateTMS_PreDeliveryConfirmationLine(typLine, typConnection, True)
                End If
                ' Runs only after the line's own write succeeded. It prepends text each time it is
                ' called for a line, not just the first time.
                If bReturnValue Then bReturnValue = UpdateInstructions(typLine, typConnection)
            Next

            'If ok, commit transaction, else rollback
            If bReturnValue Then bReturnValue = typConnection.dbcConnector.CommitTransaction()
            ' Covers both a failed step and a failed commit; the error shown is whatever the
            ' connector last recorded.
            If bReturnValue = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch err As Exception
            ' An exception skips the commit, so the whole transaction is rolled back before the
            ' error is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Prepends pre-delivery text to the Instructions of the line's order and of that order's
    ''' consignment. The text has up to two parts joined in SQL. The first is the server function
    ''' output, when COPY_PRE_DELIVERY_LINES is on. The second is the line's Notes plus CR LF, when
    ''' COPY_PREDEL_INSTRUCTIONS is on. Returns True without touching the database when both
    ''' preferences are off.
    ''' </summary>
    Public Shared Function UpdateInstructions(ByVal typLine As DBStructure.cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sPreDeliver As String = ""

            ' Preferences are looked up on first use with the connection passed in, rather than
            ' when the class loads.
            If _ynCopyInstructions = DBConnector.YesNoType.No Then
                If clsClientPreferences.GetClientPrefDefaultID("COPY_PREDEL_INSTRUCTIONS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    _ynCopyInstructions = DBConnector.YesNoType.Yes
                Else
                    _ynCopyInstructions = DBConnector.YesNoType.No
                End If
            End If

            If _ynCopyPreDelLines = DBConnector.YesNoType.No Then
                If clsClientPreferences.GetClientPrefDefaultID("COPY_PRE_DELIVERY_LINES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    _ynCopyPreDelLines = DBConnector.YesNoType.Yes
                End If
            End If

            ' With both preferences off there is nothing to copy; True lets the caller's save
            ' continue.
            If _ynCopyInstructions = DBConnector.YesNoType.No And _ynCopyPreDelLines = DBConnector.YesNoType.No Then Return True

            If _ynCopyPreDelLines = DBConnector.YesNoType.Yes Then
                ' This is an SQL expression, not text: the server evaluates the function for this
                ' order. For example, ReferenceTableID 512 and type 1 give "
                ' dbo.GetPreDeliveryAsTextV2(512, 1,1) ".
                sPreDeliver = " dbo.GetPreDeliveryAsTextV2(" & typLine.ReferenceTableID & ", " & typLine.ReferenceTableTypeID & ",1) "
            End If

            ' Notes are copied only when they are non-empty and differ from _OriginalNotes, so
            ' saving an unchanged note does not prepend it again.
            If _ynCopyInstructions = DBConnector.YesNoType.Yes And typLine.Notes <> "" And (typLine.Notes <> typLine._OriginalNotes) Then
                If (typLine.Notes = "" Or typLine.Notes = typLine._OriginalNotes) And _ynCopyPreDelLines <> DBConnector.YesNoType.Yes Then
                    Return True
                Else
                    ' " + " joins the function result and the quoted notes into one SQL string
                    ' expression, with the notes placed after the function output. When only notes
                    ' apply, sPreDeliver is just the quoted literal.
                    If sPreDeliver <> "" Then sPreDeliver += " + "
                    ' Str2SQL turns the notes into an SQL string literal; the trailing CR LF
                    ' separates them from the instructions they are placed in front of.
                    sPreDeliver += typConnection.dbcConnector.Str2SQL(typLine.Notes & Chr(13) & Chr(10))
                End If
            End If

            If sPreDeliver = "" Then sPreDeliver = typConnection.dbcConnector.Str2SQL(sPreDeliver)

            ' Any ReferenceTableTypeID other than 1 or 2 adds no statement, leaving sSQL empty
            ' when it reaches ExecTransaction.
            Select Case typLine.ReferenceTableTypeID
                Case 1 'cust order
                    ' The column is CAST to NVarchar(Max) before it is compared and concatenated.
                    ' When the existing value equals '', only the new text is stored; otherwise
                    ' the new text goes in front of the old.
                    sSQL += " UPDATE CustomerOrder " & vbCrLf
                    sSQL += "   SET Instructions = " & vbCrLf
                    sSQL += "       CASE WHEN CAST (Instructions AS NVarchar(Max)) = '' THEN " & vbCrLf
                    sSQL += "           " & sPreDeliver & vbCrLf
                    sSQL += "       ELSE " & vbCrLf
                    sSQL += "           " & sPreDeliver & " + CAST (Instructions AS NVarchar(Max)) " & vbCrLf
                    sSQL += "       END " & vbCrLf
                    sSQL += " WHERE ID = " & typLine.ReferenceTableID & vbCrLf

                    ' The consignment is found through the order's ConsignmentID in a subquery, so
                    ' it receives the same text without the caller supplying a consignment ID.
                    sSQL += " UPDATE TMS_Consignment " & vbCrLf
                    sSQL += "   SET Instructions = " & vbCrLf
                    sSQL += "       CASE WHEN CAST (Instructions AS NVarchar(Max)) = '' THEN " & vbCrLf
                    sSQL += "           " & sPreDeliver & vbCrLf
                    sSQL += "       ELSE " & vbCrLf
                    sSQL += "           " & sPreDeliver & " + CAST (Instructions AS NVarchar(Max)) " & vbCrLf
                    sSQL += "       END " & vbCrLf
                    sSQL += " WHERE ID = (SELECT ConsignmentID FROM CustomerOrder WHERE ID = " & typLine.ReferenceTableID & ")" & vbCrLf

                Case 2 'stock order
                    ' Same two-statement pattern for stock orders, keyed on StockOrder and its
                    ' ConsignmentID.
                    sSQL += " UPDATE StockOrder " & vbCrLf
                    sSQL += "   SET Instructions = " & vbCrLf
                    sSQL += "       CASE WHEN CAST (Instructions AS NVarchar(Max)) = '' THEN " & vbCrLf
                    sSQL += "           " & sPreDeliver & vbCrLf
                    sSQL += "       ELSE " & vbCrLf
                    sSQL += "           " & sPreDeliver & " + CAST (Instructions AS NVarchar(Max)) " & vbCrLf
                    sSQL += "       END " & vbCrLf
                    sSQL += " WHERE ID = " & typLine.ReferenceTableID & vbCrLf

                    sSQL += " UPDATE TMS_Consignment " & vbCrLf
                    sSQL += "   SET Instructions = " & vbCrLf
                    sSQL += "       CASE WHEN CAST (Instructions AS NVarchar(Max)) = '' THEN " & vbCrLf
                    sSQL += "           " & sPreDeliver & vbCrLf
                    sSQL += "       ELSE " & vbCrLf
                    sSQL += "           " & sPreDeliver & " + CAST (Instructions AS NVarchar(Max)) " & vbCrLf
                    sSQL += "       END " & vbCrLf
                    sSQL += " WHERE ID = (SELECT ConsignmentID FROM StockOrder WHERE ID = " & typLine.ReferenceTableID & ")" & vbCrLf

            End Select

            ' Both UPDATEs are sent as one batch through ExecTransaction, so they run inside
            ' whatever transaction the caller began.
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch err As Exception
            ' Returning False makes both saving callers stop their line loop and roll back.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
            bReturnValue = False
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Runs before a confirmation is saved. Pass one decides which customer and stock order lines
    ''' fall outside the manifest's delivery dates. After a lock check and a user prompt, pass two
    ''' removes those orders' tracking from manifests and writes each set confirmed date onto the
    ''' consignment and customer order. Returns True when there is nothing to do, and False when the
    ''' user declines, the manifest is locked or any step fails.
    ''' </summary>
    Public Shared Function RemoveInvalidFromManifest(ByVal typConnection As clsConnectionVars, ByVal typTMS_PreDeliveryConfirmation As DBStructure.cls_TMS_PreDeliveryConfirmation) As Boolean
        Dim bReturnValue As Boolean = False
        Dim bTransactionStarted As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim sSQL_Update As String = ""
            Dim rwMan_Manifestline As DataView
            Dim rwMsg As String = "" 'used to form the message if any orders not on the predel dates

            ' Nothing to check means the caller may go on saving, so True is returned rather than
            ' False.
            If typTMS_PreDeliveryConfirmation Is Nothing OrElse
                typTMS_PreDeliveryConfirmation.Lines Is Nothing OrElse
                typTMS_PreDeliveryConfirmation.Lines.Count = 0 Then

                Return True
            End If

            ' Without a manifest there are no dates to compare against and no tracking to remove.
            If typTMS_PreDeliveryConfirmation.ManifestID = 0 Then Return True

            For Each typLine As DBStructure.cls_TMS_PreDeliveryConfirmationLine In typTMS_PreDeliveryConfirmation.Lines
                ' Reset on each run so a flag left on the line object by an earlier call cannot
                ' carry over; pass two acts only on this flag.
                typLine._RemoveFromManifest = False
                ' identify orders not on their confirmed dates
                typLine._eResult = CInt(Val(clsParamVar.GetValue(typConnection, "PREDELIVERY_CONFIRM_RESULT", ManageParameters.ReturnTypes.ID, typLine.ConfirmResultID, ManageParameters.ReturnTypes.NumField1, False, False)))
                ' Relies on ReferenceTableTypeID numbers equalling the enumDocumentType values (1
                ' customer order, 2 stock order).
                typLine._eDocumentType = typLine.ReferenceTableTypeID

                Select Case typLine._eDocumentType
                    Case enumDocumentType.CustomerOrder, enumDocumentType.StockOrder
                        ' Only the date part of ConfirmedDeliveryDate is compared.
                        If Not typTMS_PreDeliveryConfirmation.IsWithinManifestDeliveryDates(typLine.ConfirmedDeliveryDate.Date) Then

                            Select Case typLine._eResult
                                ' Only these results remove an order whose date is outside the
                                ' manifest: Unknown, DateConfirmed and DoNotDeliver. Results such
                                ' as MessageLeft or any CallAgain value leave the order on the
                                ' manifest even when their date is outside.
                                Case enumResult.Unknown, enumResult.DateConfirmed, enumResult.DoNotDeliver
                                    typLine._RemoveFromManifest = True
                                    ' Consignment numbers collected one per flagged line form the
                                    ' list shown in the yes/no prompt, so a consignment with two
                                    ' flagged orders appears twice.
                                    rwMsg = rwMsg & typLine._ConsignmentNumber & vbNewLine
                            End Select
                        End If

                    ' Any other document type aborts the whole operation before a transaction is
                    ' started, so nothing needs rolling back.
                    Case Else
                        Return False

                End Select
            Next

            Dim sRecLockUser As String = ""

            ' The manifest lock check and the prompt only happen when something will be removed.
            ' With nothing flagged, the method goes straight to the date updates.
            If rwMsg <> "" Then
                ' got some, check that the manifest is not locked, then advise user
                If clsRecordLock.CheckLock(clsRecordLock.Populate(clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 7, ManageParameters.ReturnTypes.NumField1, False), typTMS_PreDeliveryConfirmation.ManifestID, typConnection, ""), False, typConnection, sRecLockUser, "", False, False, 0) <> DBConnector.TrueFalseErrorType.False Then
                    typConnection.chlHandler.MLMsg_Handler("clsPreDeliveryConfirmation_3", MsgBoxStyle.Exclamation, New String() {typTMS_PreDeliveryConfirmation._ManifestNumber, sRecLockUser})
                    Return False
                End If

                ' The user sees the list of consignments to be removed, and answering No cancels
                ' the save.
                If typConnection.chlHandler.MLMsg_Handler("clsPreDeliveryConfirmation_1", MsgBoxStyle.YesNo, New String() {rwMsg}) = MsgBoxResult.No Then
                    Return False
                End If
            End If

            ' seems we can proceed
            Dim typTrackParams As clsTrackingParams
            Dim lCnsRecLockType As Long
            Dim lOrdRecLockType As Long
            Dim lManRecLockType As Long
            Dim sRecLockMsg As String
            Dim sLockedBy As String
            Dim sDocTable As String

            ' One tracking-parameters object is shared by every RemoveTrackingFromManifest call in
            ' this run.
            typTrackParams = New clsTrackingParams(typConnection) 'To store the data that is being transferred from BackLoad on the Next Delivery.
            ' Lock types are looked up by NumField1. The one found with 1 is used below with
            ' consignment IDs, and the one found with 33 with customer order IDs, before dates are
            ' written.
            lCnsRecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 1, ManageParameters.ReturnTypes.NumField1, False)
            lOrdRecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 33, ManageParameters.ReturnTypes.NumField1, False)
            lManRecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 59, ManageParameters.ReturnTypes.NumField1, False)

            sRecLockMsg = ""
            sLockedBy = ""
            sDocTable = ""
            sSQL_Update = ""

            ' From here on all work is inside one transaction; bTransactionStarted tells the Catch
            ' whether a rollback is needed.
            bReturnValue = typConnection.dbcConnector.BeginTransaction
            bTransactionStarted = True

            For Each typLine As DBStructure.cls_TMS_PreDeliveryConfirmationLine In typTMS_PreDeliveryConfirmation.Lines
                ' Pass two: only lines flagged in pass one lose their manifest tracking.
                If typLine._RemoveFromManifest Then

                    Select Case typLine._eDocumentType
                        Case enumDocumentType.CustomerOrder
                            sDocTable = " CustomerOrder "

                        Case enumDocumentType.StockOrder
                            sDocTable = " StockOrder "

                        Case Else
                            bReturnValue = False
                            sDocTable = ""
                            Return False
                    End Select

                    ' Finds every manifest line of the order's consignment. Because the WHERE
                    ' filters on ML.ManifestType, rows without a manifest line are dropped, so an
                    ' order with no manifest lines yields no rows and nothing is removed.
                    sSQL = " SELECT " & vbCrLf
                    sSQL += "   Doc.ConsignmentID "
                    sSQL += " , Doc.ID as OrderID "
                    sSQL += " , Doc.OrderNo + '-' + Doc.BackOrderNo AS OrderNo "
                    sSQL += " , C.Consignment_Number  "
                    sSQL += " , ML.ID AS ManifestLineID "
                    sSQL += " , ML.ManifestFleetID  "
                    sSQL += " , ML.ManifestID "
                    sSQL += " , ML.ManifestType " & vbCrLf
                    sSQL += " FROM " & sDocTable & " Doc " & vbCrLf
                    sSQL += " LEFT JOIN TMS_Consignment C ON C.ID = Doc.ConsignmentID " & vbCrLf
                    sSQL += " LEFT JOIN TMS_ManifestLine ML ON ML.ConsignmentID = C.ID " & vbCrLf
                    sSQL += " WHERE Doc.ID = " & typLine.ReferenceTableID.ToString
                    ' Only Pickup and BackLoad_Order_NB_Delivery manifest lines are removed; other
                    ' manifest types for the same consignment stay.
                    sSQL += " AND ML.ManifestType IN (" & e_ManifestType.Pickup & ", " & e_ManifestType.BackLoad_Order_NB_Delivery & ")"

                    ' find all trackings on the TMS_ManifestLine that reference the orders to remove
                    rwMan_Manifestline = typConnection.dbcConnector.GetDataView(sSQL)
                    ' A missing view signals a failed query. The pending date updates are
                    ' discarded and the loop ends, which leads to the rollback below.
                    If rwMan_Manifestline Is Nothing OrElse rwMan_Manifestline.Table Is Nothing Then
                        bReturnValue = False
                        sSQL_Update = ""
                        Exit For
                    End If

                    For Each row As DataRowView In rwMan_Manifestline
                        ' Each row's manifest type and IDs are passed to
                        ' RemoveTrackingFromManifest, and the first failure stops both this loop
                        ' and the outer one.
                        Dim eManifestType As e_ManifestType = CInt(row.Item("ManifestType"))
                        bReturnValue = clsTMS_Manifest.RemoveTrackingFromManifest(CLng(row.Item("ManifestLineID")), CLng(row.Item("ManifestFleetID")), eManifestType, typTrackParams, CLng(row.Item("ManifestID")), typConnection, True)
                        If bReturnValue = False Then
                            Exit For
                        End If
                    Next
                    If bReturnValue = False Then Exit For

                End If
                ' Runs for every line, flagged or not. A ConfirmedDeliveryDate left as Nothing is
                ' 1 January of year 1, so the year test skips lines with no confirmed date, such
                ' as those built by EmailConfirmationRequest.
                If bReturnValue = True AndAlso typLine.ConfirmedDeliveryDate.Year > 1900 Then
                    ' A locked consignment only shows a message and is skipped; the rest of the
                    ' run continues and can still commit.
                    If typLine._ConsignmentID > 0 Then

                        If clsRecordLock.CheckLock(lCnsRecLockType, typLine._ConsignmentID, True, typConnection, sRecLockMsg, sLockedBy, 0) <> DBConnector.TrueFalseErrorType.False Then
                            typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_2", MsgBoxStyle.Exclamation, New String() {sLockedBy, sRecLockMsg})
                        Else
                            Select Case typLine._eDocumentType

                                Case enumDocumentType.CustomerOrder
                                    ' Customer orders move the consignment's delivery date and
                                    ' stock orders its pickup date. The SQL is only collected here
                                    ' and executed in one batch after the loop.
                                    sSQL_Update += clsConsignment.GetSQL_Update_DeliveryDate(typLine._ConsignmentID, typLine.ConfirmedDeliveryDate.Date, typConnection) & vbCrLf

                                Case enumDocumentType.StockOrder
                                    sSQL_Update += clsConsignment.GetSQL_Update_PickupDate(typLine._ConsignmentID, typLine.ConfirmedDeliveryDate.Date, typConnection) & vbCrLf

                                Case Else
                                    bReturnValue = False
                                    Return False
                            End Select

                        End If
                    End If

                    ' Update the dates against the Order record
                    If typLine._eDocumentType = enumDocumentType.CustomerOrder Then
                        ' Customer orders also get their own DeliveryDate after a separate order
                        ' lock check; a locked order is skipped with a message. Stock orders have
                        ' no such update here.
                        If clsRecordLock.CheckLock(lOrdRecLockType, typLine.ReferenceTableID, True, typConnection, sRecLockMsg, sLockedBy, 0) <> DBConnector.TrueFalseErrorType.False Then
                            typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_3", MsgBoxStyle.Exclamation, New String() {sLockedBy, sRecLockMsg})

                        Else
                            sSQL_Update &= GetSQL_Update_DeliveryDate(typLine.ReferenceTableID, typLine.ConfirmedDeliveryDate.Date, typConnection) & vbCrLf
                        End If
                    End If
                End If
            Next

            ' All collected date updates run as one batch inside the transaction, and only if
            ' every removal succeeded.
            If bReturnValue AndAlso sSQL_Update <> "" Then
                bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL_Update)
            End If

            If bReturnValue = True Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If
            ' The rollback undoes the removed tracking as well as the dates. The connector's
            ' stored error is cleared after it has been shown.
            If bReturnValue = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If


        Catch err As Exception
            ' Rolls back only if BeginTransaction was reached; an exception during pass one or the
            ' prompt has no transaction to undo.
            If bTransactionStarted Then typConnection.dbcConnector.RollbackTransaction()
            bReturnValue = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Returns SQL text only, for the caller to add to a batch; Date2SQL renders the date in the
    ''' form the server expects.
    ''' </summary>
    Public Shared Function GetSQL_Update_DeliveryDate(lCustomerOrderID As Long, dtNewDate As Date, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' no attempt to update Consignment here - allow that to be CustOrder dates driven
            sSQL = " UPDATE CustomerOrder SET DeliveryDate = " & typConnection.dbcConnector.Date2SQL(dtNewDate)
            sSQL &= " WHERE ID = " & lCustomerOrderID


        Catch err As Exception
            ' On failure the returned text is a call to LogCriticalError naming this method, so
            ' the batch it joins logs the failure instead of updating. Every GetSQL_ builder in
            ' this class follows the same pattern.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Entry point for saving from outside. It runs the IsConfirmed check and optional overwrite
    ''' prompt, then the manifest clean-up and date write-back through RemoveInvalidFromManifest,
    ''' then either UpdateTMS_PreDeliveryConfirmation or a fresh insert.
    ''' </summary>
    Public Shared Function InsertOrUpdate_PreDeliveryConfirmation(ByVal typTMS_PreDeliveryConfirmation As DBStructure.cls_TMS_PreDeliveryConfirmation, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False
        Dim sSQL As String = ""


        Try
            ' Besides answering, this copies the stored header ID and matching line IDs into the
            ' object passed in, which is how the update branch below finds the rows to update.
            Dim bConfirmed As Boolean = IsConfirmed_PreDeliveryConfirmation(typConnection, typTMS_PreDeliveryConfirmation)

            ' Asked only when a DateConfirmed record already exists for this manifest and
            ' sender/receiver; answering No leaves everything unchanged.
            If bConfirmed AndAlso typConnection.chlHandler.MLMsg_Handler("clsPreDeliveryConfirmation_2", MsgBoxStyle.YesNo, New String() {typTMS_PreDeliveryConfirmation._SenderReceiverCode, typTMS_PreDeliveryConfirmation._ManifestNumber}) = MsgBoxResult.No Then
                Return False
            End If


            ' RemoveInvalidFromManifest commits its own transaction before the confirmation is
            ' written, so its removals and date changes stay even if the save below fails. Exit
            ' Function here returns False.
            If RemoveInvalidFromManifest(typConnection, typTMS_PreDeliveryConfirmation) = False Then
                Exit Function
            End If

            'already confirmed, then update the existing one
            If bConfirmed Then
                ' The update path opens and closes its own transaction.
                bReturnValue = UpdateTMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection)
                Return bReturnValue
            End If

            'does not exist, then insert new
            bReturnValue = typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_TMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection)

            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The new identity is read straight after the header insert and before any line
            ' insert, and becomes both the object's ID and each line's parent key. If the insert
            ' failed, the value is still assigned, but the loop below exits at once.
            typTMS_PreDeliveryConfirmation.ID = typConnection.dbcConnector.Identity

            For Each typLine As DBStructure.cls_TMS_PreDeliveryConfirmationLine In typTMS_PreDeliveryConfirmation.Lines
                If Not bReturnValue Then Exit For
                typLine.PreDeliveryConfirmationID = typTMS_PreDeliveryConfirmation.ID
                ' Every line is inserted regardless of its ID, since a new header has no stored
                ' lines.
                bReturnValue = clsPreDeliveryConfirmationLine.InsertTMS_PreDeliveryConfirmationLine(typLine, typConnection, True)
                If bReturnValue Then bReturnValue = UpdateInstructions(typLine, typConnection)
            Next

            'if ok commit transaction else rollback
            If bReturnValue = True Then bReturnValue = typConnection.dbcConnector.CommitTransaction
            If bReturnValue = False Then
                'error
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch err As Exception
            'error handling
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function


#End Region

    ''' <summary>
    ''' Removes the header and its lines in one SQL batch run by ExecSQL, without the transaction
    ''' helpers. Lines come from the in-memory list, so only lines loaded into it are deleted.
    ''' EmailConfirmationRequest uses this to undo a record it has just created.
    ''' </summary>
    Public Shared Function DeletePreDeliveryConfirmation(ByVal typTMS_PreDeliveryConfirmation As DBStructure.cls_TMS_PreDeliveryConfirmation, ByVal typConnection As clsConnectionVars)
        Dim sSQL As String

        Dim bReturnValue As Boolean = False

        Try
            ' Statements are separated by new lines and sent together, with the header delete
            ' first.
            sSQL = GetSQL_Delete_TMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection) & vbNewLine

            For Each typLine As DBStructure.cls_TMS_PreDeliveryConfirmationLine In typTMS_PreDeliveryConfirmation.Lines
                sSQL &= clsPreDeliveryConfirmationLine.GetSQL_Delete_TMS_PreDeliveryConfirmationLine(typLine, typConnection) & vbNewLine
            Next

            bReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch err As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)

        End Try


        Return bReturnValue
    End Function

#Region " SQL Statements "

    ''' <summary>
    ''' Builds the header INSERT. ID comes from the database, DateCreated from the server clock via
    ''' GETDATE() and CreatedByID from the current user, so the object's own values for those are
    ''' not used.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_PreDeliveryConfirmation(ByVal typTMS_PreDeliveryConfirmation As DBStructure.cls_TMS_PreDeliveryConfirmation, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_PreDeliveryConfirmation
                sSQL = " INSERT INTO [TMS_PreDeliveryConfirmation] "
                sSQL &= " ( "
                sSQL &= "  [SenderReceiverID] "
                sSQL &= ", [ManifestID] "
                sSQL &= ", [ManifestStartDate] "
                sSQL &= ", [ManifestFinishDate] "
                sSQL &= ", [ConsignmentDeliveryDate] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [BookedWith] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .SenderReceiverID
                sSQL &= ", " & .ManifestID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ManifestStartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ManifestFinishDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ConsignmentDeliveryDate)
                sSQL &= ", GETDATE() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BookedWith)
                sSQL &= " ) "
            End With
        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the header UPDATE keyed on ID. LastUpdated is set by the server and UpdatedByID to
    ''' the current user, while DateCreated and CreatedByID are left as stored.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_PreDeliveryConfirmation(ByVal typTMS_PreDeliveryConfirmation As DBStructure.cls_TMS_PreDeliveryConfirmation, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
        Try
            With typTMS_PreDeliveryConfirmation
            sSQL = " UPDATE [TMS_PreDeliveryConfirmation] "
            sSQL += " SET "
            sSQL += "  [SenderReceiverID] = " & .SenderReceiverID
            sSQL += ", [ManifestID] = " & .ManifestID
            sSQL += ", [ManifestStartDate] = " & typConnection.dbcConnector.Date2SQL(.ManifestStartDate)
            sSQL += ", [ManifestFinishDate] = " & typConnection.dbcConnector.Date2SQL(.ManifestFinishDate)
            sSQL += ", [ConsignmentDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ConsignmentDeliveryDate)
            sSQL += ", [LastUpdated] = getdate() "
            sSQL += ", [UpdatedByID] = " & typConnection.chlHandler.UserID
            sSQL += ", [BookedWith] = " & typConnection.dbcConnector.Str2SQL(.BookedWith)
            sSQL += " WHERE "
            sSQL += " [ID] "
            sSQL += " = "
            sSQL &= .ID
            End With
        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes by header ID only; DeletePreDeliveryConfirmation adds the line deletes.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_PreDeliveryConfirmation(ByVal typTMS_PreDeliveryConfirmation As DBStructure.cls_TMS_PreDeliveryConfirmation, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
        Try
            sSQL = " DELETE [TMS_PreDeliveryConfirmation] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTMS_PreDeliveryConfirmation.ID

        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the select in a derived table aliased TMS_PreDeliveryConfirmation, so sCondition can
    ''' use bare column names and even begin with JOINs against the alias, as
    ''' IsConfirmed_PreDeliveryConfirmation and EmailConfirmationRequest do. sCondition is appended
    ''' as given, so it must be valid SQL starting with JOIN, WHERE or ORDER BY.
    ''' </summary>
    Public Shared Function GetSQL_TMS_PreDeliveryConfirmation(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT * FROM ("
            sSQL += " SELECT "
            sSQL += "  PDC.[ID] "
            sSQL += ", PDC.[SenderReceiverID] "
            sSQL += ", PDC.[ManifestID] "
            sSQL += ", PDC.[ManifestStartDate] "
            sSQL += ", PDC.[ManifestFinishDate] "
            sSQL += ", PDC.[ConsignmentDeliveryDate] "
            sSQL += ", PDC.[DateCreated] "
            sSQL += ", PDC.[CreatedByID] "
            sSQL += ", PDC.[LastUpdated] "
            sSQL += ", PDC.[UpdatedByID] "
            sSQL += ", PDC.[BookedWith] "
            sSQL += ", SR.Code AS SenderReceiverCode "
            sSQL += ", SR.Name AS SenderReceiverName "
            sSQL += " FROM [TMS_PreDeliveryConfirmation] PDC "
            ' LEFT JOIN keeps confirmations whose SenderReceiver row is missing; code and name
            ' then come back null and Populate turns them into empty strings.
            sSQL += " LEFT JOIN [SenderReceiver] SR ON SR.ID = PDC.SenderReceiverID "
            sSQL += " ) AS TMS_PreDeliveryConfirmation "
            sSQL += sCondition
        Catch err As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' returns the data as found for the row with the TMS_PreDeliveryConfirmationID = lTMS_PreDeliveryConfirmationID, 
    ''' excludes the child table entries if any
    ''' </summary>
    ''' <param name="lTMS_PreDeliveryConfirmationID">the TMS_PreDeliveryConfirmationID whose data is to be retrieved</param>
    ''' <param name="typConnection"></param>
    ''' <returns>cls_TMS_PreDeliveryConfirmation</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTMS_PreDeliveryConfirmation(ByVal lTMS_PreDeliveryConfirmationID As Long, ByVal typConnection As clsConnectionVars) As DBStructure.cls_TMS_PreDeliveryConfirmation
        ' Delegates to the clause overload, so lines are loaded as well when the ID exists.
        Dim typTMS_PreDeliveryConfirmation As New cls_TMS_PreDeliveryConfirmation
        Try
            typTMS_PreDeliveryConfirmation = GetTMS_PreDeliveryConfirmation(" WHERE [ID] = " & lTMS_PreDeliveryConfirmationID, typConnection)
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
        Return typTMS_PreDeliveryConfirmation
    End Function

    ''' <summary>
    ''' returns the data as found for any row matching the searchcondition, 
    ''' excludes the child table entries if any
    ''' </summary>
    ''' <param name="sSearchClause">a valid sql search condition i.e. starts with WHERE</param>
    ''' <param name="typConnection"></param>
    ''' <returns>cls_TMS_PreDeliveryConfirmation</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTMS_PreDeliveryConfirmation(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As DBStructure.cls_TMS_PreDeliveryConfirmation
        ' Populate keeps only the first row, so when a clause matches several rows (for example
        ' through a JOIN to lines), its ORDER BY decides which header is returned. Lines are
        ' fetched with clsPreDeliveryConfirmationLine.GetLines only when a header was found.
        Dim typTMS_PreDeliveryConfirmation As New cls_TMS_PreDeliveryConfirmation
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_PreDeliveryConfirmation(typConnection, sSearchClause)
            typTMS_PreDeliveryConfirmation = Populate_TMS_PreDeliveryConfirmation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typTMS_PreDeliveryConfirmation.ID > 0 Then
                typTMS_PreDeliveryConfirmation.Lines = clsPreDeliveryConfirmationLine.GetLines(typTMS_PreDeliveryConfirmation.ID, typConnection)
            End If
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
        Return typTMS_PreDeliveryConfirmation
    End Function

#End Region

#Region " Common Functions "

    ''' <summary>
    ''' Checks a manifest's BackLoad_Order_NB_Delivery lines for customer orders whose receiver
    ''' requires pre-delivery confirmation. A row passes only when its newest confirmation line is
    ''' DateConfirmed and the confirmed day lies within the manifest's estimated start and finish
    ''' days. Failing orders are listed in sOrders and the result is False. An empty result returns
    ''' True, and a query error returns False without touching sOrders.
    ''' </summary>
    Public Shared Function ValidatePreDeliveryConfirmation(lManifestID As Long, ByRef sOrders As String, typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim dtsDataSet As DataSet
            Dim sSQL As String
            sSQL = ""
            sSQL &= " SELECT " & vbCrLf
            sSQL &= "   CO.OrderNo + '-' + CO.BackOrderNo AS OrderNo " & vbCrLf
            sSQL &= " , C.Consignment_Number " & vbCrLf
            sSQL &= " , C.ReceiverID " & vbCrLf
            sSQL &= " , ML.ID AS ManifestLineID" & vbCrLf
            sSQL &= " , ML.ManifestFleetID " & vbCrLf
            sSQL &= " , ML.ManifestID " & vbCrLf
            sSQL &= " , ML.ManifestType " & vbCrLf
            sSQL &= " , SR.Code" & vbCrLf
            sSQL &= " , SR.PreDeliveryConfirmation" & vbCrLf
            sSQL &= " , PDCL.DateCreated " & vbCrLf
            sSQL &= " , PDCL.ConfirmResultID " & vbCrLf
            sSQL &= " , M.EstStartDateTime " & vbCrLf
            sSQL &= " , M.EstFinishDateTime " & vbCrLf
            sSQL &= " , PDCL.ConfirmedDeliveryDate " & vbCrLf
            sSQL &= " , PDCL.ResultCode " & vbCrLf
            ' ISNULL gives 0 when no confirmation line exists; 0 is Unknown and out of range, so
            ' such orders are reported.
            sSQL &= " , ISNULL(PDCL.ResultEnumValue,0) AS ResultEnumValue " & vbCrLf
            sSQL &= " , ISNULL(PDCL.DateInManifestRange,0) AS DateInManifestRange " & vbCrLf
            sSQL &= " FROM TMS_ManifestLine ML " & vbCrLf
            sSQL &= " LEFT JOIN TMS_CNItemLine CNIL ON CNIL.ID = ML.CNItemLineID " & vbCrLf
            sSQL &= " LEFT JOIN CustomerOrderLine COL ON COL.ID = CNIL.CustomerOrderLineID " & vbCrLf
            sSQL &= " LEFT JOIN CustomerOrder CO ON CO.ID = COL.CustomerOrderID " & vbCrLf
            sSQL &= " LEFT JOIN TMS_Consignment C ON C.ID = ML.ConsignmentID " & vbCrLf
            sSQL &= " LEFT JOIN TMS_Manifest M ON M.ID = ML.ManifestID " & vbCrLf
            ' INNER JOIN with PreDeliveryConfirmation = 1 drops consignments whose receiver needs
            ' no confirmation, so they can never fail this check.
            sSQL &= " INNER JOIN SenderReceiver SR ON SR.ID = C.ReceiverID AND SR.PreDeliveryConfirmation = 1" & vbCrLf

            ' OUTER APPLY picks at most one confirmation line per manifest line: the newest by
            ' DateCreated, for this customer order, under a header for the same manifest and
            ' receiver. Manifest lines without one keep their row, with nulls.
            sSQL &= " OUTER APPLY" & vbCrLf
            sSQL &= " ( SELECT TOP 1 " & vbCrLf
            sSQL &= "   PDCL.ConfirmResultID " & vbCrLf
            sSQL &= "   , PDCL.ConfirmedDeliveryDate " & vbCrLf
            sSQL &= "   , PDCL.DateCreated " & vbCrLf
            sSQL &= "   , PRESULT.Code AS ResultCode" & vbCrLf
            sSQL &= "   , PRESULT.Description AS ResultDesc " & vbCrLf
            sSQL &= "   , CAST(PRESULT.NumField1 AS INT) AS ResultEnumValue     " & vbCrLf
            sSQL &= "   , CASE " & vbCrLf
            ' Day-level range test. With the estimated start on day 10 and finish on day 12, a
            ' confirmed day 12 gives DATEDIFF values 2 and 0, both at least 0, so the result is 1.
            ' Day 13 gives 3 and -1, so the result is 0.
            sSQL &= "       WHEN DATEDIFF(d,M.EstStartDateTime,PDCL.ConfirmedDeliveryDate) >= 0 " & vbCrLf
            sSQL &= "        AND DATEDIFF(d,PDCL.ConfirmedDeliveryDate,M.EstFinishDateTime) >= 0  " & vbCrLf
            sSQL &= "     THEN 1 ELSE 0 END AS DateInManifestRange " & vbCrLf
            sSQL &= "   FROM TMS_PreDeliveryConfirmationLine PDCL " & vbCrLf
            sSQL &= "   INNER JOIN TMS_PreDeliveryConfirmation PDC ON PDC.ID = PDCL.PreDeliveryConfirmationID " & vbCrLf
            sSQL &= "         AND PDC.ManifestID = ML.ManifestID  " & vbCrLf
            sSQL &= "         AND PDC.SenderReceiverID = C.ReceiverID " & vbCrLf
            sSQL &= "   LEFT JOIN Param PRESULT ON PRESULT.ID = PDCL.ConfirmResultID AND PRESULT.Param = 'PREDELIVERY_CONFIRM_RESULT' " & vbCrLf
            sSQL &= "   WHERE PDCL.ReferenceTableID = CO.ID AND PDCL.ReferenceTableTypeID = 1 -- 1 Cust Order " & vbCrLf
            sSQL &= "   ORDER BY PDCL.DateCreated DESC" & vbCrLf
            sSQL &= " ) AS PDCL" & vbCrLf
            sSQL &= " WHERE ML.ManifestType = " & e_ManifestType.BackLoad_Order_NB_Delivery & vbCrLf
            sSQL &= " AND M.ID = " & lManifestID & vbCrLf
            sSQL &= " ORDER BY Consignment_Number, CO.OrderNo + '-' + CO.BackOrderNo" & vbCrLf

            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.True
                    bReturnValue = True

                Case DBConnector.TrueFalseErrorType.False
                    bReturnValue = True
                    ' Cleared only here, so on the empty and error paths the caller's value is
                    ' left as it was.
                    sOrders = ""

                    For Each row As DataRow In dtsDataSet.Tables(0).Rows
                        ' ResultEnumValue is the Param NumField1 cast to INT in the query; Val
                        ' turns a non-numeric value into 0.
                        Dim eResult As enumResult = CInt(Val(row.Item("ResultEnumValue").ToString))
                        ' Both conditions are needed to pass: a DateConfirmed result with a date
                        ' outside the manifest still fails, and an in-range date with any other
                        ' result also fails.
                        If (Not (row.Item("DateInManifestRange") = 1 And eResult = enumResult.DateConfirmed)) Then
                            Dim sTemp As String = row.Item("Consignment_Number").ToString & vbTab & vbTab & row.Item("OrderNo").ToString & vbNewLine
                            ' Several manifest lines can belong to the same order, so an identical
                            ' consignment and order entry is added only once.
                            If Not sOrders.Contains(sTemp) Then
                                sOrders &= sTemp
                            End If
                            bReturnValue = False
                        End If
                    Next

            End Select
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Same check as ValidatePreDeliveryConfirmation, but it also covers stock orders and pickup
    ''' manifest lines. The confirming party is the consignment's receiver for customer orders and
    ''' its sender for stock orders. sDocuments lists each failing consignment, document type and
    ''' number, separated by tabs.
    ''' </summary>
    Public Shared Function ValidatePrePickupDelivConfirmation(lManifestID As Long, ByRef sDocuments As String, typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim dtsDataSet As DataSet
            Dim sSQL As String = ""
            ' When the USE_CONSIGN_PRE_DELIV preference is Yes, the check is skipped and
            ' everything passes.
            If clsClientPreferences.GetClientPrefDefaultID("USE_CONSIGN_PRE_DELIV", typConnection) = clsYesNoVar.Yes(typConnection) Then
                Return True
            End If

            sSQL &= " SELECT * FROM ( " & vbCrLf
            sSQL &= "  SELECT " & vbCrLf
            sSQL &= " 	  CASE " & vbCrLf
            ' DocumentType follows which order line the consignment item points at: 1 customer, 2
            ' stock, 0 neither. Rows with 0 are dropped by the SenderReceiver join, which needs
            ' one of the two IDs above zero.
            sSQL &= " 		WHEN CNIL.CustomerOrderLineID > 0 THEN 1 " & vbCrLf
            sSQL &= " 		WHEN CNIL.StockOrderLineID > 0 THEN 2 " & vbCrLf
            sSQL &= " 		ELSE 0 " & vbCrLf
            sSQL &= " 	  END AS DocumentType " & vbCrLf
            sSQL &= " 	, CASE " & vbCrLf
            sSQL &= " 		WHEN CNIL.CustomerOrderLineID > 0 THEN 'Cust. Order' " & vbCrLf
            sSQL &= " 		WHEN CNIL.StockOrderLineID > 0 THEN 'Stock Order' " & vbCrLf
            sSQL &= " 		ELSE '' " & vbCrLf
            sSQL &= " 	  END AS DocumentTypeDesc " & vbCrLf
            sSQL &= " 	, CASE " & vbCrLf
            sSQL &= " 		WHEN CNIL.CustomerOrderLineID > 0 THEN CO.OrderNo + '-' + CO.BackOrderNo " & vbCrLf
            sSQL &= " 		WHEN CNIL.StockOrderLineID > 0 THEN SO.OrderNo + '-' + SO.BackOrderNo " & vbCrLf
            sSQL &= " 		ELSE '' " & vbCrLf
            sSQL &= " 	  END AS DocumentNo " & vbCrLf
            sSQL &= " 	, C.Consignment_Number " & vbCrLf
            sSQL &= " 	, ML.ID AS ManifestLineID " & vbCrLf
            sSQL &= " 	, ML.ManifestFleetID " & vbCrLf
            sSQL &= " 	, ML.ManifestID " & vbCrLf
            sSQL &= " 	, ML.ManifestType " & vbCrLf
            sSQL &= " 	, M.EstStartDateTime " & vbCrLf
            sSQL &= " 	, M.EstFinishDateTime " & vbCrLf
            sSQL &= " 	, SR.ID AS SenderReceiverID " & vbCrLf
            sSQL &= " 	, SR.Code AS SenderReceiverCode " & vbCrLf
            sSQL &= " 	, SR.PreDeliveryConfirmation " & vbCrLf
            sSQL &= " 	, PDCL.DateCreated " & vbCrLf
            sSQL &= "	, PDCL.ConfirmResultID " & vbCrLf
            sSQL &= " 	, PDCL.ConfirmedDeliveryDate " & vbCrLf
            sSQL &= " 	, PDCL.ResultCode " & vbCrLf
            sSQL &= " 	, ISNULL(PDCL.ResultEnumValue,0) AS ResultEnumValue " & vbCrLf
            sSQL &= " 	, ISNULL(PDCL.DateInManifestRange,0) AS DateInManifestRange " & vbCrLf
            sSQL &= " FROM TMS_ManifestLine ML " & vbCrLf
            sSQL &= " LEFT JOIN TMS_CNItemLine CNIL ON CNIL.ID = ML.CNItemLineID " & vbCrLf
            sSQL &= " LEFT JOIN TMS_Consignment C ON C.ID = ML.ConsignmentID " & vbCrLf
            sSQL &= " LEFT JOIN TMS_Manifest M ON M.ID = ML.ManifestID " & vbCrLf
            sSQL &= " INNER JOIN SenderReceiver SR " & vbCrLf
            ' Chooses the party that must confirm: the receiver for customer-order items, the
            ' sender for stock-order items. The row is kept only when that party has
            ' PreDeliveryConfirmation = 1.
            sSQL &= "   		ON ((SR.ID = C.ReceiverID AND CNIL.CustomerOrderLineID > 0) " & vbCrLf
            sSQL &= " 			 OR (SR.ID = C.SenderID AND CNIL.StockOrderLineID > 0)) " & vbCrLf
            sSQL &= " 					AND SR.PreDeliveryConfirmation = 1 " & vbCrLf
            sSQL &= " LEFT JOIN CustomerOrderLine COL ON COL.ID = CNIL.CustomerOrderLineID AND CNIL.CustomerOrderLineID > 0 " & vbCrLf
            sSQL &= " LEFT JOIN CustomerOrder CO ON CO.ID = COL.CustomerOrderID " & vbCrLf
            sSQL &= " LEFT JOIN StockOrderLine SOL ON SOL.ID = CNIL.StockOrderLineID AND CNIL.StockOrderLineID > 0 " & vbCrLf
            sSQL &= " LEFT JOIN StockOrder SO ON SO.ID = SOL.StockOrderID " & vbCrLf
            sSQL &= " OUTER APPLY  " & vbCrLf
            sSQL &= " (	SELECT TOP 1 " & vbCrLf
            sSQL &= "         PDCL.ConfirmResultID " & vbCrLf
            sSQL &= " 		, PDCL.ConfirmedDeliveryDate " & vbCrLf
            sSQL &= " 		, PDCL.DateCreated " & vbCrLf
            sSQL &= " 		, PDCL.ReferenceTableTypeID AS DocumentType " & vbCrLf
            sSQL &= " 		, P_Result.Code AS ResultCode " & vbCrLf
            sSQL &= " 		, P_Result.Description AS ResultDesc " & vbCrLf
            sSQL &= " 		, CAST(P_Result.NumField1 AS INT) AS ResultEnumValue " & vbCrLf
            sSQL &= " 		, CASE " & vbCrLf
            sSQL &= " 			WHEN DATEDIFF(d,M.EstStartDateTime,PDCL.ConfirmedDeliveryDate) >= 0 " & vbCrLf
            sSQL &= " 			AND DATEDIFF(d,PDCL.ConfirmedDeliveryDate,M.EstFinishDateTime) >= 0 " & vbCrLf
            sSQL &= " 				THEN 1 ELSE 0 END AS DateInManifestRange " & vbCrLf
            sSQL &= " 	FROM TMS_PreDeliveryConfirmationLine PDCL " & vbCrLf
            sSQL &= " 	INNER JOIN TMS_PreDeliveryConfirmation PDC ON PDC.ID = PDCL.PreDeliveryConfirmationID " & vbCrLf
            sSQL &= " 			AND PDC.ManifestID = ML.ManifestID " & vbCrLf
            ' The header must belong to the same party chosen above, paired with the line's
            ' document type.
            sSQL &= " 			AND (PDC.SenderReceiverID = C.ReceiverID AND PDCL.ReferenceTableTypeID = 1 " & vbCrLf
            sSQL &= " 				OR PDC.SenderReceiverID = C.SenderID AND PDCL.ReferenceTableTypeID = 2) " & vbCrLf
            sSQL &= " 	LEFT JOIN Param P_Result ON P_Result.ID = PDCL.ConfirmResultID AND P_Result.Param = 'PREDELIVERY_CONFIRM_RESULT' " & vbCrLf
            sSQL &= "   WHERE ((PDCL.ReferenceTableID = CO.ID AND PDCL.ReferenceTableTypeID = 1) " & vbCrLf
            sSQL &= " 	   OR  (PDCL.ReferenceTableID = SO.ID AND PDCL.ReferenceTableTypeID = 2)) " & vbCrLf
            sSQL &= " 	ORDER BY PDCL.DateCreated DESC " & vbCrLf
            sSQL &= " ) AS PDCL " & vbCrLf
            ' Both pickup and BackLoad_Order_NB_Delivery manifest lines are included here, unlike
            ' in ValidatePreDeliveryConfirmation.
            sSQL &= " WHERE ML.ManifestType IN (" & e_ManifestType.Pickup & ", " & e_ManifestType.BackLoad_Order_NB_Delivery & ")" & vbCrLf
            sSQL &= " AND M.ID = " & lManifestID & vbCrLf
            sSQL &= " ) AS Documents " & vbCrLf
            ' Sorted by consignment, then document, so each consignment's documents are listed
            ' together in sDocuments.
            sSQL &= " ORDER BY Consignment_Number, DocumentType, DocumentNo " & vbCrLf

            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.True
                    bReturnValue = True

                Case DBConnector.TrueFalseErrorType.False
                    bReturnValue = True
                    sDocuments = ""

                    For Each row As DataRow In dtsDataSet.Tables(0).Rows
                        Dim eResult As enumResult = CInt(Val(row.Item("ResultEnumValue").ToString))
                        ' Same pass rule as the customer-order check: the date must be in range
                        ' and the result DateConfirmed.
                        If (Not (row.Item("DateInManifestRange") = 1 And eResult = enumResult.DateConfirmed)) Then
                            Dim sTemp As String = row.Item("Consignment_Number").ToString & vbTab & row.Item("DocumentTypeDesc").ToString & vbTab & row.Item("DocumentNo").ToString & vbNewLine
                            If Not sDocuments.Contains(sTemp) Then
                                sDocuments &= sTemp
                            End If
                            bReturnValue = False
                        End If
                    Next

            End Select
        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Emails a confirmation request for a manifest and sender/receiver, creating the confirmation
    ''' record if none exists. Returns False without any message when either ID is 0.
    ''' bInfoMessagesOnly only switches the message icon between Information and Exclamation.
    ''' </summary>
    Public Shared Function EmailConfirmationRequest(ByVal typConnection As clsConnectionVars, ByVal lManifestID As Long, ByVal lSenderReceiverID As Long, ByVal bInfoMessagesOnly As Boolean) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            If lManifestID = 0 Or lSenderReceiverID = 0 Then Exit Function
            Dim bHasBeenCreated As Boolean = False

            Dim typTMS_PreDeliveryConfirmation As New cls_TMS_PreDeliveryConfirmation
            Dim typPreDeliveryConfirmationLine As cls_TMS_PreDeliveryConfirmationLine
            Dim typSenderReceiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(lSenderReceiverID, typConnection)
            Dim colEmails As New List(Of cls_Email)
            Dim sCondition As String = ""
            Dim icsIcon As MsgBoxStyle = MsgBoxStyle.Information

            If Not bInfoMessagesOnly Then
                icsIcon = MsgBoxStyle.Exclamation
            End If

            'ensure that we have at least one valid email
            colEmails = clsEmail.GetDefaultEmails(ReferenceType.SENDERRECEIVER, lSenderReceiverID, typConnection)
            ' This only checks that the sender/receiver has default email addresses; the overload
            ' resolves the actual recipients separately.
            If colEmails Is Nothing OrElse colEmails.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_40", icsIcon, New String() {typSenderReceiver.Name})
                Exit Function
            End If

            'check if the PreDeliveryConfirmation exists
            'sub select so we get one result

            'Prediliveryconfirmation only for CustomerOrder
            sCondition = " 		LEFT JOIN TMS_PreDeliveryConfirmationLine PDCL " & vbNewLine
            ' The LEFT JOIN to lines can return a header several times. The ORDER BY puts rows
            ' whose result NumField1 is 1 (DateConfirmed) first, so the header Populate keeps is a
            ' confirmed one when there is one.
            sCondition &= " 		ON PDCL.PreDeliveryConfirmationID = TMS_PreDeliveryConfirmation.ID AND PDCL.ReferenceTableTypeID = 1 -- Cust Order" & vbNewLine
            sCondition &= " 		LEFT JOIN Param PRESULT ON PRESULT.ID = PDCL.ConfirmResultID" & vbNewLine
            sCondition &= "       WHERE ManifestID = " & lManifestID & " AND SenderReceiverID = " & lSenderReceiverID & vbNewLine
            sCondition &= "       ORDER BY CASE WHEN ISNULL(PRESULT.Numfield1,0) = 1 THEN 1 ELSE 0 END DESC " & vbNewLine

            typTMS_PreDeliveryConfirmation = GetTMS_PreDeliveryConfirmation(sCondition, typConnection)

            ' Called with the freshly loaded object, so its own lines are compared against the
            ' stored confirmed lines. An existing confirmation stops the request with a message
            ' and False.
            If IsConfirmed_PreDeliveryConfirmation(typConnection, typTMS_PreDeliveryConfirmation) Then
                typConnection.chlHandler.MLMsg_Handler("clsPreDeliveryConfirmation_4", icsIcon)
                Exit Function
            End If

            ' ID 0 means no record was found; lines are then built from the SQL statement stored
            ' under grdPrePickupDeliveryConfirmation_Lines.
            If typTMS_PreDeliveryConfirmation.ID <= 0 Then

                typTMS_PreDeliveryConfirmation = New cls_TMS_PreDeliveryConfirmation

                typTMS_PreDeliveryConfirmation.ManifestID = lManifestID
                typTMS_PreDeliveryConfirmation.SenderReceiverID = lSenderReceiverID
                typTMS_PreDeliveryConfirmation.Lines = New List(Of cls_TMS_PreDeliveryConfirmationLine)
                typTMS_PreDeliveryConfirmation._SenderReceiverCode = typSenderReceiver.Code
                typTMS_PreDeliveryConfirmation._SenderReceiverName = typSenderReceiver.Name

                Dim rwTMS_PreDeliveryConfirmationLine As DataView

                Dim typGridInfo As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE Name = 'grdPrePickupDeliveryConfirmation_Lines'", typConnection)

                ' Without that stored statement no lines can be built, so the request ends and
                ' returns False.
                If typGridInfo.ID = 0 Then Exit Function

                sCondition = typGridInfo.SQL_Statement
                ' Placeholders are replaced by plain text substitution. The statement must return
                ' Notes, DocumentType, DocumentID, ConsignmentID and Consignment_Number columns.
                sCondition = sCondition.Replace("%SenderReceiverID%", lSenderReceiverID.ToString)
                sCondition = sCondition.Replace("%ManifestID%", lManifestID.ToString)
                sCondition = sCondition.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)

                rwTMS_PreDeliveryConfirmationLine = typConnection.dbcConnector.GetDataView(sCondition)
                For Each row As DataRowView In rwTMS_PreDeliveryConfirmationLine
                    typPreDeliveryConfirmationLine = New cls_TMS_PreDeliveryConfirmationLine
                    ' New lines start at the result whose NumField1 is 0 (Unknown), with no
                    ' confirmed date.
                    typPreDeliveryConfirmationLine.ConfirmResultID = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", 0, ManageParameters.ReturnTypes.NumField1, False)
                    With typPreDeliveryConfirmationLine
                        .ConfirmedDeliveryDate = Nothing
                        .Notes = row.Item("Notes").ToString
                        .ReferenceTableTypeID = CLng(row.Item("DocumentType"))
                        .ReferenceTableID = CLng(row.Item("DocumentID"))
                        .AttemptNumber = 1
                        ._ConsignmentID = CLng(row.Item("ConsignmentID"))
                        ._ConsignmentNumber = CStr(row.Item("Consignment_Number"))
                        ._eResult = enumResult.Unknown
                    End With

                    typTMS_PreDeliveryConfirmation.Lines.Add(typPreDeliveryConfirmationLine)
                Next

                'does not exist, then insert new
                bReturnValue = InsertOrUpdate_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection)

                ' InsertOrUpdate_PreDeliveryConfirmation has already run the overwrite prompt and
                ' manifest clean-up for these lines; a False from it ends the request. On success,
                ' the object holds the new ID that the email overload requires.
                If bReturnValue = False Then Exit Function
                ' Recorded so that a failed send removes only a record made by this call, never
                ' one that already existed.
                bHasBeenCreated = True
            End If


            ' For an existing record, the loaded object and its lines are sent.
            bReturnValue = EmailConfirmationRequest(typConnection, typTMS_PreDeliveryConfirmation, bInfoMessagesOnly)
            If bReturnValue Then
                'set the result to DetailsSentByEmail
                For Each typLine As DBStructure.cls_TMS_PreDeliveryConfirmationLine In typTMS_PreDeliveryConfirmation.Lines
                    ' After a successful send, every line is set to DetailsSentByEmail with no
                    ' confirmed date and saved in one update, which also re-runs
                    ' UpdateInstructions for each line.
                    typLine.ConfirmResultID = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", clsPreDeliveryConfirmation.enumResult.DetailsSentByEmail, ManageParameters.ReturnTypes.NumField1, False)
                    typLine.ConfirmedDeliveryDate = Nothing
                    typLine._eResult = clsPreDeliveryConfirmation.enumResult.DetailsSentByEmail
                Next
                bReturnValue = UpdateTMS_PreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection)
            Else
                ' DeletePreDeliveryConfirmation uses the in-memory lines, which here are exactly
                ' the ones just inserted.
                If bHasBeenCreated Then DeletePreDeliveryConfirmation(typTMS_PreDeliveryConfirmation, typConnection)
            End If

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Sends for a record that is already saved; ID 0 returns False. It needs a
    ''' PreDeliveryConfirmation email template and at least one recipient, and reports whichever is
    ''' missing. The send and its logging are done by clsEmailLog.PreDeliveryConfirmation, which
    ''' Using disposes whatever the outcome.
    ''' </summary>
    Public Shared Function EmailConfirmationRequest(typConnection As clsConnectionVars, typConfirm As cls_TMS_PreDeliveryConfirmation, bInfoMessagesOnly As Boolean) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            If typConfirm.ID = 0 Then Exit Function

            Dim icsIcon As MsgBoxStyle = MsgBoxStyle.Information

            If Not bInfoMessagesOnly Then
                icsIcon = MsgBoxStyle.Exclamation
            End If

            If Not clsEmailDocumentTemplate.IsExist_EmailTemplate(EnumEmailAndExportType.PreDeliveryConfirmation, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_19", icsIcon, New String() {typConfirm._SenderReceiverName})
                Exit Function
            End If

            Dim colEmails As List(Of cls_Email) = clsEmail_PreDeliveryConfirmation.GetPreDeliveryConfirmation_ReceiverEmail(typConfirm, typConnection, 0)
            If colEmails Is Nothing OrElse colEmails.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_40", icsIcon, New String() {typConfirm._SenderReceiverName})
                Exit Function
            End If
            Using typEmailLog As New clsEmailLog.PreDeliveryConfirmation(typConnection)
                bReturnValue = typEmailLog.EmailPreDeliveryConfirmation(typConfirm, EnumEmailLogRunType.PreDeliveryConfirmation)
            End Using

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' SMS counterpart for a saved record. It finds the SMS template whose TemplateForID is the
    ''' EXPORT_MAILING_TYPE Param for pre-delivery confirmation, and checks that the sender/receiver
    ''' has a number of the template's receiver telephone type. It then creates an SMS log entry.
    ''' Unlike the email path, no line result is changed here.
    ''' </summary>
    Public Shared Function SMSConfirmationRequest(typConnection As clsConnectionVars, typPreDelivery As cls_TMS_PreDeliveryConfirmation, bInfoMessagesOnly As Boolean) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            If typPreDelivery.ID = 0 Then Exit Function

            Dim icsIcon As MsgBoxStyle = MsgBoxStyle.Information

            If Not bInfoMessagesOnly Then
                icsIcon = MsgBoxStyle.Exclamation
            End If

            'does sms template exist
            Dim typSMSTemplate As DBStructure.cls_SMSTemplate
            ' Param ID whose NumField1 equals the PreDeliveryConfirmation export type value.
            Dim lTemplateForID As Long = clsParamVar.GetID(typConnection, "EXPORT_MAILING_TYPE", EnumEmailAndExportType.PreDeliveryConfirmation, ManageParameters.ReturnTypes.NumField1, False)
            typSMSTemplate = clsSMSTemplate.GetSMSTemplate("WHERE TemplateForID = " & lTemplateForID, typConnection)

            If typSMSTemplate.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_52", icsIcon)
                Exit Function
            End If

            'does senderreceiver has any sms number
            Dim colTelephone As List(Of cls_Telephone) = clsTelephone.GetTelephoneByType(typConnection, ReferenceType.SENDERRECEIVER, typPreDelivery.SenderReceiverID, typSMSTemplate.ReceiverTelephoneTypeID)
            If colTelephone Is Nothing OrElse colTelephone.Count = 0 Then
                ' The sender/receiver is loaded only to name it in the message.
                Dim typSenderReceiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(typPreDelivery.SenderReceiverID, typConnection)
                typConnection.chlHandler.MLMsg_Handler("EmailTemplate_53", icsIcon, New String() {typSenderReceiver.Name})
                Exit Function
            End If

            bReturnValue = clsSMSLog.CreateSMSLog(EnumEmailAndExportType.PreDeliveryConfirmation, typPreDelivery.ID, typConnection, 0, False)


        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Answers whether a DateConfirmed record already exists for the object's manifest and
    ''' sender/receiver and covers at least one of its documents. As a side effect, each in-memory
    ''' line matching a stored DateConfirmed line receives the stored header ID, line ID and parent
    ''' ID. Later saves then update those rows instead of inserting new ones.
    ''' </summary>
    Private Shared Function IsConfirmed_PreDeliveryConfirmation(ByVal typConnection As clsConnectionVars, ByVal typTMS_PreDeliveryConfirmation As DBStructure.cls_TMS_PreDeliveryConfirmation)
        Dim bReturnValue As Boolean = False

        Try
            Dim sCondition As String = ""
            Dim typConfirm As DBStructure.cls_TMS_PreDeliveryConfirmation
            sCondition = ""
            ' The INNER JOIN on the DateConfirmed Param ID limits the header search to records
            ' with at least one confirmed line; the lines loaded afterwards are all lines of that
            ' header.
            sCondition &= " INNER JOIN TMS_PreDeliveryConfirmationLine PLINE ON PLINE.PreDeliveryConfirmationID = TMS_PreDeliveryConfirmation.ID " & vbNewLine
            sCondition &= "       AND PLINE.ConfirmResultID = " & clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", clsPreDeliveryConfirmation.enumResult.DateConfirmed, ManageParameters.ReturnTypes.NumField1, False) & vbNewLine
            sCondition &= " WHERE ManifestID = " & typTMS_PreDeliveryConfirmation.ManifestID & vbNewLine
            sCondition &= " AND SenderReceiverID = " & typTMS_PreDeliveryConfirmation.SenderReceiverID & vbNewLine

            typConfirm = GetTMS_PreDeliveryConfirmation(sCondition, typConnection)

            If typConfirm.ID > 0 Then

                For Each typNewLine As DBStructure.cls_TMS_PreDeliveryConfirmationLine In typConfirm.Lines
                    For Each typLine As DBStructure.cls_TMS_PreDeliveryConfirmationLine In typTMS_PreDeliveryConfirmation.Lines
                        ' Matching on both type and reference ID keeps a customer order and a
                        ' stock order with the same ID apart. A stored confirmed line of type 1
                        ' and ID 512 gives its ID to an in-memory line of type 1 and ID 512, but
                        ' not to one of type 2 and ID 512.
                        If typLine.ReferenceTableTypeID = typNewLine.ReferenceTableTypeID AndAlso typLine.ReferenceTableID = typNewLine.ReferenceTableID Then
                            ' The enum is recomputed from ConfirmResultID through the Param's
                            ' NumField1 before it is tested.
                            typNewLine._eResult = CInt(Val(clsParamVar.GetValue(typConnection, "PREDELIVERY_CONFIRM_RESULT", ManageParameters.ReturnTypes.ID, typNewLine.ConfirmResultID, ManageParameters.ReturnTypes.NumField1, False, False)))
                            If typNewLine._eResult = enumResult.DateConfirmed Then
                                typTMS_PreDeliveryConfirmation.ID = typConfirm.ID
                                bReturnValue = True
                                typLine.ID = typNewLine.ID
                                typLine.PreDeliveryConfirmationID = typNewLine.PreDeliveryConfirmationID
                            End If
                        End If
                    Next
                Next

            End If

        Catch err As Exception
            ' On error the method returns False, which InsertOrUpdate_PreDeliveryConfirmation
            ' treats as no existing confirmation.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function


#End Region

End Class
