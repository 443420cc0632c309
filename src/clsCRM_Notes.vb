' Reads, writes and prints CRM note records by building SQL text and running it through the
' DBConnector held by the clsConnectionVars passed to every method. Reads run GetSQL_CRM_Notes,
' then Populate_CRM_Notes maps the first row into a cls_CRM_Notes. Inserts and updates build SQL
' with the GetSQL_ builders and run it inside a transaction, which they open themselves unless the
' caller already holds one. When a recurring note is saved with the closed status, GetNewTask
' makes an open successor task and InsertCRM_Notes stores it in the same transaction. The open and
' closed status IDs are loaded once from parameters and cached in shared fields.
Imports Pricing

''' <summary>
''' Also serves as the lookup source for AdvancedTextBox through iGetDetails, matching notes by
''' TxnNo.
''' </summary>
Public Class clsCRM_Notes
    Implements AdvancedTextBox.iGetDetails

#Region "statuses and their respective IDs"
    ''' <summary>
    ''' Shared cache for the open status ID, so the parameter is read once per process rather than
    ''' once per call.
    ''' </summary>
    Private Shared _lStatusID_Open As Long
    ''' <summary>
    ''' Loads lazily: any cached value below 1 triggers a new lookup, so a failed or zero lookup is
    ''' retried on the next call. The connection is used only for that load. Later calls with a
    ''' different connection get the cached value, and the setter ignores its connection argument.
    ''' </summary>
    Public Shared Property StatusID_Open(ByVal typConnection As clsConnectionVars) As Long
        Get
            If _lStatusID_Open < 1 Then
                _lStatusID_Open = clsParamVar.GetID(typConnection, "CRM_STATUS", 0, ManageParameters.ReturnTypes.NumField1, False)
            End If
            Return _lStatusID_Open
        End Get
        Set(ByVal value As Long)
            _lStatusID_Open = value
        End Set
    End Property

    ''' <summary>
    ''' Shared cache for the closed status ID, filled the same way as the open one.
    ''' </summary>
    Private Shared _lStatusID_Closed As Long
    ''' <summary>
    ''' Same lazy loading as StatusID_Open, using argument 1 instead of 0 for the CRM_STATUS lookup.
    ''' A value set here replaces the cache for every caller.
    ''' </summary>
    Public Shared Property StatusID_Closed(ByVal typConnection As clsConnectionVars) As Long
        Get
            If _lStatusID_Closed < 1 Then
                _lStatusID_Closed = clsParamVar.GetID(typConnection, "CRM_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
            End If
            Return _lStatusID_Closed
        End Get
        Set(ByVal value As Long)
            _lStatusID_Closed = value
        End Set
    End Property
#End Region

#Region "CRUD SUBROUTINES"
    ''' <summary>
    ''' Maps row lRow (default 0) of the first table into a new cls_CRM_Notes. An empty dataset
    ''' returns the blank object without an error. A dataset error, or a bad cast from a DBNull in a
    ''' non-date column, is reported and returns the object as filled so far. The columns read here
    ''' must match those selected by GetSQL_CRM_Notes.
    ''' </summary>
    Public Shared Function Populate_CRM_Notes(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_CRM_Notes
        Dim typCRM_Notes As New cls_CRM_Notes

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow is narrowed to Integer for the row index, so it must lie within Int32
                    ' and within the row count.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typCRM_Notes.ID = CLng(.Item("ID"))
                        typCRM_Notes.TxnNo = .Item("TxnNo").ToString
                        ' Nullable dates are copied only when present, so a DBNull leaves the
                        ' property at whatever value cls_CRM_Notes starts with.
                        If Not IsDBNull(.Item("TxnDate")) Then
                            typCRM_Notes.TxnDate = CDate(.Item("TxnDate"))
                        End If
                        typCRM_Notes.IsProspect = CType(.Item("IsProspect"), DBConnector.YesNoType)
                        typCRM_Notes.DebtorID = CLng(.Item("DebtorID"))
                        typCRM_Notes.CreditorID = CLng(.Item("CreditorID"))
                        typCRM_Notes.ManagerID = CLng(.Item("ManagerID"))
                        If Not IsDBNull(.Item("CompletionDate")) Then
                            typCRM_Notes.CompletionDate = CDate(.Item("CompletionDate"))
                        End If
                        typCRM_Notes.RecurrenceFlag = CType(.Item("RecurrenceFlag"), DBConnector.YesNoType)
                        typCRM_Notes.RecurrenceInterval = CInt(.Item("RecurrenceInterval"))
                        typCRM_Notes.RecurrenceIntervalID = CLng(.Item("RecurrenceIntervalID"))
                        If Not IsDBNull(.Item("NextDueDate")) Then
                            typCRM_Notes.NextDueDate = CDate(.Item("NextDueDate"))
                        End If
                        typCRM_Notes.NotesTypeID = CLng(.Item("NotesTypeID"))
                        typCRM_Notes.PreviousTaskID = CLng(.Item("PreviousTaskID"))
                        typCRM_Notes.ProspectID = CLng(.Item("ProspectID"))
                        typCRM_Notes.Contact = .Item("Contact").ToString
                        typCRM_Notes.Reference = .Item("Reference").ToString
                        typCRM_Notes.DocReferenceType = CType(.Item("DocReferenceType"), ReferenceType)
                        typCRM_Notes.DocReferenceID = CLng(.Item("DocReferenceID"))
                        typCRM_Notes.CategoryID = CLng(.Item("CategoryID"))
                        typCRM_Notes.CodeID = CLng(.Item("CodeID"))
                        typCRM_Notes.Detail = .Item("Detail").ToString
                        typCRM_Notes.StatusID = CLng(.Item("StatusID"))
                        If Not IsDBNull(.Item("FollowupDate")) Then
                            typCRM_Notes.FollowupDate = CDate(.Item("FollowupDate"))
                        End If
                        If Not IsDBNull(.Item("CreatedDateTime")) Then
                            typCRM_Notes.CreatedDateTime = CDate(.Item("CreatedDateTime"))
                        End If
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typCRM_Notes.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typCRM_Notes.CreatedByUserID = CLng(.Item("CreatedByUserID"))
                        typCRM_Notes.LastUpdatedByUserID = CLng(.Item("LastUpdatedByUserID"))
                        typCRM_Notes.AssignedToUserID = CLng(.Item("AssignedToUserID"))
                        typCRM_Notes.ProgressionStatusID = CLng(.Item("ProgressionStatusID"))
                        If Not IsDBNull(.Item("LastReminder")) Then
                            typCRM_Notes.LastReminder = CDate(.Item("LastReminder"))
                        End If
                    End With

                ' A dataset error is routed to the handler here, because the Try block only
                ' catches exceptions.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCRM_Notes
    End Function

    ''' <summary>
    ''' Saves an existing note by ID and returns True only if every step succeeded. With bWithinTxn
    ''' True, the caller owns the transaction: nothing is committed or rolled back here, and the
    ''' caller must act on a False result.
    ''' </summary>
    Public Shared Function UpdateCRM_Notes(ByVal typCRM_Notes As cls_CRM_Notes, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sSql As String = ""
            Dim bExecuteSuccessful As Boolean
            Dim bCreateNewNote As Boolean = False
            Dim typNewNote As cls_CRM_Notes


            ' A recurring note saved as closed gets one open successor. The existence check stops
            ' repeated saves of the same closed note from creating a new successor each time.
            If typCRM_Notes.StatusID = StatusID_Closed(typConnection) AndAlso typCRM_Notes.RecurrenceFlag = DBConnector.YesNoType.Yes Then

                'chech whether notes already exists for the recurrence task
                Select Case DoesNewTaskExist(typCRM_Notes.ID, typConnection)
                    ' No note yet has this one as PreviousTaskID, so a successor is due.
                    Case DBConnector.TrueFalseErrorType.False
                        bCreateNewNote = True

                    Case DBConnector.TrueFalseErrorType.True
                        'do nothing


                    Case DBConnector.TrueFalseErrorType.Error
                        ' The existence check failed. Leaving here returns False before any
                        ' transaction is opened, so there is nothing to roll back.
                        typConnection.chlHandler.MLMsg_Handler("frmCRMNotes_4", MsgBoxStyle.Critical)
                        Exit Try
                End Select
            End If

            ' A failed BeginTransaction leaves through Exit Try with False, skipping both the
            ' update and the rollback.
            If Not bWithinTxn Then
                If Not typConnection.dbcConnector.BeginTransaction Then
                    Exit Try
                End If
            End If
            sSql = GetSQL_Update_CRM_Notes(typCRM_Notes, typConnection)
            bExecuteSuccessful = typConnection.dbcConnector.ExecTransaction(sSql)

            If bExecuteSuccessful Then
                ' The successor is made only after the update succeeded, so it comes from the
                ' values just written.
                If bCreateNewNote Then
                    typNewNote = GetNewTask(typCRM_Notes, typConnection)

                    ' GetNewTask returns a freshly constructed note when it cannot work out the
                    ' interval. This status check decides whether the result is inserted, and any
                    ' other status fails the save.
                    If typNewNote.StatusID = StatusID_Open(typConnection) Then
                        ' Passing True makes the successor join this transaction, so a later
                        ' rollback removes it together with the update.
                        bExecuteSuccessful = InsertCRM_Notes(typNewNote, typConnection, True)
                    Else
                        'something wrong, status should be OPEN since it's newly created task
                        bExecuteSuccessful = False
                    End If
                End If
            End If

            ' Commit runs only when every step succeeded. A failed commit also falls through to
            ' the rollback and error report below.
            If Not bWithinTxn Then
                If bExecuteSuccessful Then
                    bExecuteSuccessful = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not bExecuteSuccessful Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
            bReturn = bExecuteSuccessful
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts the note, writes the new identity back into typCRM_Notes.ID, and for a closed
    ''' recurring note also inserts its open successor. Transaction ownership follows bWithinTxn
    ''' exactly as in UpdateCRM_Notes.
    ''' </summary>
    Public Shared Function InsertCRM_Notes(ByVal typCRM_Notes As cls_CRM_Notes, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sSql As String = ""
            Dim bExecuteSuccessful As Boolean
            Dim typNewNote As cls_CRM_Notes

            ' The SQL is built before the transaction begins, so a failure inside the builder
            ' (which returns the LogCriticalError statement) still opens a transaction and runs
            ' that statement.
            sSql = GetSQL_Insert_CRM_Notes(typCRM_Notes, typConnection)
            If Not bWithinTxn Then
                bExecuteSuccessful = typConnection.dbcConnector.BeginTransaction
                If Not bExecuteSuccessful Then
                    Exit Try
                End If
            End If

            bExecuteSuccessful = typConnection.dbcConnector.ExecTransaction(sSql)
            If bExecuteSuccessful Then
                ' The ID must be set before GetNewTask runs, because the successor's
                ' PreviousTaskID is copied from it.
                typCRM_Notes.ID = typConnection.dbcConnector.Identity
            End If
            ' No existence check is made here, since a row inserted a moment ago cannot already
            ' have a successor. The recursive insert stops after one level because the successor's
            ' status is open.
            If bExecuteSuccessful AndAlso typCRM_Notes.StatusID = StatusID_Closed(typConnection) AndAlso typCRM_Notes.RecurrenceFlag = DBConnector.YesNoType.Yes Then
                typNewNote = GetNewTask(typCRM_Notes, typConnection)
                If typNewNote.StatusID = StatusID_Open(typConnection) Then
                    bExecuteSuccessful = InsertCRM_Notes(typNewNote, typConnection, True)
                Else
                    'something wrong, status should be OPEN since it's newly created task
                    bExecuteSuccessful = False
                End If
            End If

            If Not bWithinTxn Then
                If bExecuteSuccessful Then
                    bExecuteSuccessful = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not bExecuteSuccessful Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
            bReturn = bExecuteSuccessful
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function
    Friend Shared Function GetSQL_Insert_CRM_Notes(ByVal typCRM_Notes As cls_CRM_Notes, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            sSql &= " DECLARE @CRM_NOTESNO AS NVARCHAR(50) "
            ' The generated fragment is wrapped in parentheses so SET takes its result as a
            ' scalar.
            sSql &= " SET @CRM_NOTESNO = (" & clsCommonFunctions.GenerateNumber(typConnection, "CRM_NOTES", "", "", False, "", 0, False) & ") " & vbNewLine
            With typCRM_Notes
                sSql &= " INSERT INTO [CRM_Notes] "
                sSql &= " ( "
                sSql &= "  [TxnNo] "
                sSql &= ", [TxnDate] "
                sSql &= ", [IsProspect] "
                sSql &= ", [DebtorID] "
                sSql &= ", [CreditorID] "
                sSql &= ", [ManagerID] "
                sSql &= ", [CompletionDate] "
                sSql &= ", [RecurrenceFlag] "
                sSql &= ", [RecurrenceInterval] "
                sSql &= ", [RecurrenceIntervalID] "
                sSql &= ", [NextDueDate] "
                sSql &= ", [NotesTypeID] "
                sSql &= ", [PreviousTaskID] "
                sSql &= ", [ProspectID] "
                sSql &= ", [Contact] "
                sSql &= ", [Reference] "
                sSql &= ", [DocReferenceType] "
                sSql &= ", [DocReferenceID] "
                sSql &= ", [CategoryID] "
                sSql &= ", [CodeID] "
                sSql &= ", [Detail] "
                sSql &= ", [StatusID] "
                sSql &= ", [FollowupDate] "
                sSql &= ", [CreatedDateTime] "
                sSql &= ", [LastUpdated] "
                sSql &= ", [CreatedByUserID] "
                sSql &= ", [LastUpdatedByUserID] "
                sSql &= ", [AssignedToUserID] "
                sSql &= ", [ProgressionStatusID] "
                sSql &= ", [LastReminder] "
                sSql &= " ) "
                sSql &= " VALUES "
                sSql &= " ( "
                sSql &= "  @CRM_NOTESNO"
                ' Dates and strings go through Date2SQL and Str2SQL. Enums are written as their
                ' integer values, and numeric IDs are concatenated directly.
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.TxnDate)
                sSql &= ", " & CInt(.IsProspect)
                sSql &= ", " & .DebtorID
                sSql &= ", " & .CreditorID
                sSql &= ", " & .ManagerID
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
                sSql &= ", " & CInt(.RecurrenceFlag)
                sSql &= ", " & .RecurrenceInterval
                sSql &= ", " & .RecurrenceIntervalID
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.NextDueDate)
                sSql &= ", " & .NotesTypeID
                sSql &= ", " & .PreviousTaskID
                sSql &= ", " & .ProspectID
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Contact)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSql &= ", " & CInt(.DocReferenceType)
                sSql &= ", " & .DocReferenceID
                sSql &= ", " & .CategoryID
                sSql &= ", " & .CodeID
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Detail)
                sSql &= ", " & .StatusID
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.FollowupDate)
                ' Both timestamps come from the server clock, and both user columns from the
                ' logged-in handler user. The object's CreatedDateTime, LastUpdated and user IDs
                ' are therefore not stored.
                sSql &= ", getdate() "
                sSql &= ", getdate() "
                sSql &= ", " & typConnection.chlHandler.UserID
                sSql &= ", " & typConnection.chlHandler.UserID
                sSql &= ", " & .AssignedToUserID
                sSql &= ", " & .ProgressionStatusID
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.LastReminder)
                sSql &= " ) "
            End With
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql
    End Function
    ''' <summary>
    ''' Builds an UPDATE for the row with the note's ID. It leaves TxnNo, PreviousTaskID,
    ''' CreatedDateTime and CreatedByUserID untouched, stamping only LastUpdated and
    ''' LastUpdatedByUserID.
    ''' </summary>
    Friend Shared Function GetSQL_Update_CRM_Notes(ByVal typCRM_Notes As cls_CRM_Notes, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            With typCRM_Notes
                sSql &= " UPDATE [CRM_Notes] "
                sSql &= " SET "
                sSql &= "  [TxnDate] = " & typConnection.dbcConnector.Date2SQL(.TxnDate)
                sSql &= ", [IsProspect] = " & CInt(.IsProspect)
                sSql &= ", [DebtorID] = " & .DebtorID
                sSql &= ", [CreditorID] = " & .CreditorID
                sSql &= ", [ManagerID] = " & .ManagerID
                sSql &= ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
                sSql &= ", [RecurrenceFlag] = " & CInt(.RecurrenceFlag)
                sSql &= ", [RecurrenceInterval] = " & .RecurrenceInterval
                sSql &= ", [RecurrenceIntervalID] = " & .RecurrenceIntervalID
                sSql &= ", [NextDueDate] = " & typConnection.dbcConnector.Date2SQL(.NextDueDate)
                sSql &= ", [NotesTypeID] = " & .NotesTypeID
                sSql &= ", [ProspectID] = " & .ProspectID
                sSql &= ", [Contact] = " & typConnection.dbcConnector.Str2SQL(.Contact)
                sSql &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSql &= ", [DocReferenceType] = " & CInt(.DocReferenceType)
                sSql &= ", [DocReferenceID] = " & .DocReferenceID
                sSql &= ", [CategoryID] = " & .CategoryID
                sSql &= ", [CodeID] = " & .CodeID
                sSql &= ", [StatusID] = " & .StatusID
                sSql &= ", [FollowupDate] = " & typConnection.dbcConnector.Date2SQL(.FollowupDate)
                sSql &= ", [LastUpdated] = getdate() "
                sSql &= ", [LastUpdatedByUserID] = " & typConnection.chlHandler.UserID
                sSql &= ", [AssignedToUserID] = " & .AssignedToUserID
                sSql &= ", [ProgressionStatusID] = " & .ProgressionStatusID
                sSql &= ", [LastReminder] = " & typConnection.dbcConnector.Date2SQL(.LastReminder)
                ' Detail is not replaced: the object's Detail text is placed in front of the
                ' stored text. Saving a note whose Detail holds "B" over a stored "A" gives "BA",
                ' so callers should pass only the new text.
                sSql &= ", [Detail] = " & typConnection.dbcConnector.Str2SQL(.Detail) & " + convert(nvarchar(max), [Detail])"
                sSql &= " WHERE "
                sSql &= " [ID] = " & .ID
            End With
        Catch ex As Exception
            ' On failure the returned statement logs the error instead of running a partial
            ' update. The caller still executes it and treats it as a normal statement.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql
    End Function
    ''' <summary>
    ''' Builds a DELETE for the note's ID. The same LogCriticalError statement is returned on
    ''' failure.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_CRM_Notes(ByVal typCRM_Notes As cls_CRM_Notes, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            sSql = " DELETE [CRM_Notes] "
            sSql &= " WHERE "
            sSql &= " [ID] = " & typCRM_Notes.ID

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql
    End Function
    ''' <summary>
    ''' Selects every column Populate_CRM_Notes reads. sCondition is appended verbatim after FROM,
    ''' so it must start with a space or keyword such as " WHERE ...". An empty condition selects
    ''' the whole table.
    ''' </summary>
    Public Shared Function GetSQL_CRM_Notes(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSql As String = ""

        Try
            sSql = " SELECT "
            sSql &= "  [ID] "
            sSql &= ", [TxnNo] "
            sSql &= ", [TxnDate] "
            sSql &= ", [IsProspect] "
            sSql &= ", [DebtorID] "
            sSql &= ", [ProspectID] "
            sSql &= ", [Contact] "
            sSql &= ", [Reference] "
            sSql &= ", [DocReferenceType] "
            sSql &= ", [DocReferenceID] "
            sSql &= ", [CategoryID] "
            sSql &= ", [CodeID] "
            sSql &= ", [Detail] "
            sSql &= ", [StatusID] "
            sSql &= ", [FollowupDate] "
            sSql &= ", [CreatedDateTime] "
            sSql &= ", [LastUpdated] "
            sSql &= ", [CreatedByUserID] "
            sSql &= ", [LastUpdatedByUserID] "
            sSql &= ", [AssignedToUserID] "
            sSql &= ", [ProgressionStatusID] "
            sSql &= ", [CreditorID] "
            sSql &= ", [ManagerID] "
            sSql &= ", [CompletionDate] "
            sSql &= ", [RecurrenceFlag] "
            sSql &= ", [RecurrenceInterval] "
            sSql &= ", [RecurrenceIntervalID] "
            sSql &= ", [NextDueDate] "
            sSql &= ", [NotesTypeID] "
            sSql &= ", [PreviousTaskID] "
            sSql &= ", [LastReminder] "
            sSql &= " FROM [CRM_Notes] "
            sSql &= sCondition
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql
    End Function
#End Region

    ''' <summary>
    ''' Looks up one note by ID. An unknown ID yields the blank object from Populate_CRM_Notes.
    ''' </summary>
    Public Shared Function GetCRM_Notes(ByVal lCRM_NotesID As Long, ByVal typConnection As clsConnectionVars) As cls_CRM_Notes
        Dim typCRM_Notes As New cls_CRM_Notes
        Try

            typCRM_Notes = GetCRM_Notes(" WHERE [ID] = " & lCRM_NotesID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCRM_Notes
    End Function
    ''' <summary>
    ''' The clause can match many rows, but only row 0 is mapped, and the order is whatever the
    ''' query returns.
    ''' </summary>
    Public Shared Function GetCRM_Notes(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CRM_Notes
        Dim typCRM_Notes As New cls_CRM_Notes
        Try
            Dim sSql As String = ""
            sSql = GetSQL_CRM_Notes(typConnection, sSearchClause)
            typCRM_Notes = Populate_CRM_Notes(typConnection.dbcConnector.GetDataSet(sSql), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCRM_Notes
    End Function

    ''' <summary>
    ''' Delegates to clsCommonFunctions.GetDetail against the CRM_Notes table, using TxnNo as both
    ''' the code and the description column. The sSearch1 and sSearch2 arguments are not passed on.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "CRM_Notes", "TxnNo", "TxnNo", False, "", chlHandler, "")

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Splits the note's Detail into pages that fit the report layout and fills each page's
    ''' placeholders from the CRM_Report printing data. It then numbers the pages and opens a print
    ''' preview. Nothing is previewed when the printing data cannot be loaded or Detail yields no
    ''' page.
    ''' </summary>
    Public Shared Function Print(ByVal lNotesID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sRptFormat As String = ""
            Dim szString As New SizeF
            Dim rptFont As Font
            Dim X As Integer
            Dim Y As Integer
            Dim lCheckPoint As Long = 1
            Dim typCRM_Notes As New cls_CRM_Notes
            Dim sText As String = ""
            Dim sPage As String = ""
            Dim arrPages() As String
            Dim arrName As New Hashtable
            Dim lPrintedChars As Long = 1
            Dim dtsData As New DataSet
            Dim htParams As New Hashtable

            ' A DevExpress BrickGraphics in millimetres is used only to measure text for wrapping,
            ' with X and Y as the text area handed to GetWrapText.
            Dim objGraph As DevExpress.XtraPrinting.BrickGraphics = (New DevExpress.XtraPrinting.PrintingSystem).Graph
            objGraph.PageUnit = GraphicsUnit.Millimeter
            rptFont = New Font("Arial", 8, FontStyle.Regular)
            X = 196 : Y = 237
            arrPages = New String() {}

            typCRM_Notes = GetCRM_Notes(lNotesID, typConnection)

            ' The note ID reaches the report query through the %NotesID% parameter.
            htParams("%NotesID%") = lNotesID
            If Not clsPrinting.GetPrintingData("CRM_Report", dtsData, sRptFormat, arrName, typConnection, htParams, 0) Then
                Exit Try
            End If
            ' lCheckPoint is a 1-based position in Detail, matching Mid. Each pass wraps the
            ' remaining text, and lPrintedChars, as left by GetWrapText, advances the position to
            ' the start of the next page.
            Do While lCheckPoint > 0 And lCheckPoint < typCRM_Notes.Detail.Length
                ' Grows the array by one slot: from length 0, ReDim to upper bound 0 gives length
                ' 1, and the new page goes into index 0.
                ReDim Preserve arrPages(arrPages.Length)

                sText = Print_Preview.PrintPreview_CommonFunction.GetWrapText(szString, Mid(typCRM_Notes.Detail, CInt(lCheckPoint)), X, Y, objGraph, rptFont, lPrintedChars)
                ' The wrapped text and every field value are HTML-encoded before substitution,
                ' because they are inserted into the report format text.
                sText = System.Web.HttpUtility.HtmlEncode(sText)
                lCheckPoint += lPrintedChars

                ' Header fields come from row 0 of the printing data and are repeated on every
                ' page. Only %DETAIL% changes between pages.
                With dtsData.Tables(0)
                    sPage = sRptFormat.Replace("%DETAIL%", sText)

                    sPage = sPage.Replace("%TxnNo%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("TxnNo").ToString))
                    sPage = sPage.Replace("%TxnDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Rows(0).Item("TxnDate")), "DATE_AndTime")))
                    sPage = sPage.Replace("%IsProspect%", System.Web.HttpUtility.HtmlEncode(IIf(.Rows(0).Item("IsProspect") = DBConnector.YesNoType.Yes, "Yes", "No")))

                    'Document Reference Data
                    sPage = sPage.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("Reference").ToString))
                    ' DocReference placeholders are replaced only when the report query returns
                    ' that column. Otherwise they stay in the page as written.
                    If .Columns("DocReference") IsNot Nothing Then
                        sPage = sPage.Replace("%DocReference%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("DocReference").ToString))
                        sPage = sPage.Replace("%DocReferenceCode%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("DocReferenceCode").ToString))
                    End If

                    'Reference
                    sPage = sPage.Replace("%Contact%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("Contact").ToString))
                    sPage = sPage.Replace("%DebtorName%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("DebtorName").ToString))
                    sPage = sPage.Replace("%CategoryName%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("CategoryName").ToString))
                    sPage = sPage.Replace("%ProgStatus%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("ProgressionStatus").ToString))
                    sPage = sPage.Replace("%Status%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("Status").ToString))
                    sPage = sPage.Replace("%CodeDescription%", System.Web.HttpUtility.HtmlEncode(.Rows(0).Item("CodeDescription").ToString))
                    sPage = sPage.Replace("%Username%", System.Web.HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
                    sPage = sPage.Replace("%PrintedOn%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Rows(0).Item("PrintedOn")), "DATE_AndTime")))
                End With
                arrPages(arrPages.Length - 1) = sPage
            Loop

            ' Page numbers are filled in only after the loop, because the total is not known
            ' earlier. With three pages, the second page shows "2 / 3".
            If arrPages.Length > 0 Then
                For iCount As Integer = 0 To arrPages.Length - 1
                    arrPages(iCount) = arrPages(iCount).Replace("%PageNo%", (iCount + 1) & " / " & arrPages.Length)
                Next

                clsPrinting.PrintPreviewObject.PrintPreview(arrPages, typConnection.chlHandler.ApplicationObject, arrName, Nothing)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns True when at least one note points at the given document type and ID. An empty
    ''' result returns False, and a query error is reported and also returns False.
    ''' </summary>
    Public Shared Function DoesCRMNoteExist(ByVal eReferenceType As ReferenceType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sSql As String = ""
            Dim typDataSet As DataSet
            sSql &= " SELECT ID FROM CRM_Notes "
            sSql &= " WHERE DocReferenceType = " & CInt(eReferenceType)
            sSql &= " AND   DocReferenceID = " & lReferenceID
            typDataSet = typConnection.dbcConnector.GetDataSet(sSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDataSet)
                Case DBConnector.TrueFalseErrorType.True
                    'Everything is fine; Document Reference does not exist.

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    bReturn = True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns False when no note names lPreviousTaskID as its PreviousTaskID, True when one does,
    ''' and Error when the query fails. An ID below 1 returns True without querying, so callers
    ''' never create a successor for an unsaved note.
    ''' </summary>
    Private Shared Function DoesNewTaskExist(ByVal lPreviousTaskID As Long, ByVal typConnection As clsConnectionVars) As DBConnector.TrueFalseErrorType
        Dim tReturn As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.True
        Try
            If lPreviousTaskID < 1 Then
                Exit Try
            End If

            Dim sSql As String = ""
            Dim typDataSet As DataSet

            sSql = "SELECT ID FROM CRM_Notes WHERE PreviousTaskID = " & lPreviousTaskID
            typDataSet = typConnection.dbcConnector.GetDataSet(sSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDataSet)
                Case DBConnector.TrueFalseErrorType.True
                    'No task has been created from this one yet.
                    tReturn = DBConnector.TrueFalseErrorType.False

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    tReturn = DBConnector.TrueFalseErrorType.Error
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            tReturn = DBConnector.TrueFalseErrorType.Error
        End Try
        Return tReturn
    End Function

    ''' <summary>
    ''' Builds the next occurrence of a recurring task from a clone of typNotes: status open, linked
    ''' back through PreviousTaskID, with empty Detail. The clone is returned only if every step
    ''' succeeds. On an unknown interval type or an exception, the freshly constructed object is
    ''' returned instead.
    ''' </summary>
    Private Shared Function GetNewTask(ByVal typNotes As cls_CRM_Notes, ByVal typConnection As clsConnectionVars) As cls_CRM_Notes
        Dim typNewNotes As New cls_CRM_Notes
        Try
            Dim typTempNotes As cls_CRM_Notes = typNotes.Clone(typConnection)

            With typTempNotes
                .StatusID = StatusID_Open(typConnection)
                ' Read before any change to ID, so the successor points at the source note.
                ' InsertCRM_Notes then assigns the successor its own ID.
                .PreviousTaskID = .ID
                ' The new task starts on the old task's next due date. When that date is not
                ' valid, each interval branch below uses today plus one interval instead.
                .TxnDate = .NextDueDate
                .CreatedByUserID = typConnection.chlHandler.UserID
                .CreatedDateTime = Now
                .LastUpdated = Now
                .Detail = ""

                If typNotes.RecurrenceFlag = DBConnector.YesNoType.Yes AndAlso
               typNotes.RecurrenceIntervalID > 0 Then

                    ' The interval type is read from the INTERVAL parameter for the note's
                    ' RecurrenceIntervalID. Each branch moves NextDueDate one interval past the
                    ' new TxnDate, for example a Week interval of 2 puts it 14 days later.
                    Select Case clsParamVar.GetEnum(typConnection, "INTERVAL", typNotes.RecurrenceIntervalID, ManageParameters.ReturnTypes.NumField1, False)

                        Case EnumIntervalType.Day
                            'Next Due Date Calculation
                            If Not gcmlFunction.ValidDate(.TxnDate) Then
                                .TxnDate = Now.Date.AddDays(typNotes.RecurrenceInterval)
                            End If
                            ' When the fallback ran, TxnDate is already one interval past today,
                            ' so NextDueDate ends up two intervals past today.
                            .NextDueDate = .TxnDate.AddDays(typNotes.RecurrenceInterval)

                        Case EnumIntervalType.Month
                            'Next Due Date Calculation
                            If Not gcmlFunction.ValidDate(.TxnDate) Then
                                .TxnDate = Now.Date.AddMonths(typNotes.RecurrenceInterval)
                            End If
                            .NextDueDate = .TxnDate.AddMonths(typNotes.RecurrenceInterval)

                        Case EnumIntervalType.Week
                            'Next Due Date Calculation
                            If Not gcmlFunction.ValidDate(.TxnDate) Then
                                .TxnDate = Now.Date.AddDays(typNotes.RecurrenceInterval * 7)
                            End If
                            .NextDueDate = .TxnDate.AddDays(typNotes.RecurrenceInterval * 7)

                        Case EnumIntervalType.Year
                            'Next Due Date Calculation
                            If Not gcmlFunction.ValidDate(.TxnDate) Then
                                .TxnDate = Now.Date.AddYears(typNotes.RecurrenceInterval)
                            End If
                            .NextDueDate = .TxnDate.AddYears(typNotes.RecurrenceInterval)

                        ' An interval type outside the four handled cases shows a message and
                        ' abandons the clone.
                        Case Else

                            typConnection.chlHandler.MLMsg_Handler("frmCRMNotes_3", MsgBoxStyle.Critical)
                            Exit Try
                    End Select
                End If

                ' Runs even when RecurrenceIntervalID is 0 or less. In that case NextDueDate keeps
                ' the old value, the same as the new TxnDate, and only the follow-up and
                ' completion dates are reset.
                .FollowupDate = .TxnDate
                .CompletionDate = Nothing
            End With

            typNewNotes = typTempNotes
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typNewNotes
    End Function
End Class
