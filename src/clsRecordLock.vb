' Manages record locks stored as rows in the RecordLock table. Each lock is keyed by a type ID, a
' ReferenceID, four further reference IDs and an optional ReferenceDate. Populate builds a key for
' the current user, and LockRecord inserts a row only when no row with that key exists. CheckLock
' reports whether a row exists and may release disconnected or stale locks, while UnLockRecord and
' UnLockRecords delete rows. All SQL is built as text by the private GetSQL_ helpers and run
' through typConnection.dbcConnector, and each caller branches on DatasetIsEmpty, which the code
' reads as -1 for an error, 0 for rows found and 1 for no rows. Lock and unlock join a caller's
' open transaction when there is one and otherwise begin, commit or roll back their own, with
' errors sent to chlHandler.Err_Handler and turned into a False, Error or blank result instead of
' being thrown.
Option Explicit On

Imports CentralHandlerLibrary
Imports ManageParameters

''' <summary>
''' All members are Shared, and the only state kept between calls is the cached auto-release time
''' below.
''' </summary>
Public Class clsRecordLock
    ''' <summary>
    ''' Minutes after which a disconnected lock is released automatically, shared by all callers. -1
    ''' means not yet read, and CheckLock loads it once from the RECORD_LOCK default value
    ''' AUTO_RELEASE_TIME, keeping it for the life of the process, so a later change to that setting
    ''' is not seen. A value of 0, which is also what Val gives for a non-numeric setting, turns
    ''' auto release off and is never reloaded.
    ''' </summary>
    Private Shared _iDisconnectAutoReleaseTime As Integer = -1

#Region "Private Functions"
    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_RecordLock. When the dataset has no rows,
    ''' the blank object is returned unchanged. When DatasetIsEmpty reports an error, it is logged
    ''' and the blank object is still returned, so callers cannot tell failure from absence by the
    ''' result alone. The column names read here must match the SELECT built by GetSQL_RecordLock.
    ''' </summary>
    Private Shared Function Populate_RecordLock(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_RecordLock

        Dim typData As New cls_RecordLock

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case 0
                    'init class vars

                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' Non-nullable columns are cast directly. A DBNull in any of them throws
                        ' and is logged by the Catch, and the fields filled so far are kept.
                        typData.ID = CType(.Item("ID"), Int64)
                        typData.RefTypeID = CType(.Item("RefTypeID"), Int64)
                        typData.ReferenceID = CType(.Item("ReferenceID"), Int64)
                        typData.ReferenceCode = .Item("ReferenceCode").ToString()

                        ' Nullable date columns are copied only when present, so a NULL leaves the
                        ' property as a new cls_RecordLock has it. The SQL builders treat any year
                        ' up to 1900 as NULL.
                        If Not IsDBNull(.Item("WhenSet")) Then typData.WhenSet = CType(.Item("WhenSet"), Date)
                        typData.UserID = CType(.Item("UserID"), Int64)
                        typData.SessionName = .Item("SessionName").ToString()
                        typData.IsDisconnected = CType(.Item("IsDisconnected"), Int32)
                        If Not IsDBNull(.Item("DisconnectedDate")) Then typData.DisconnectedDate = CType(.Item("DisconnectedDate"), Date)
                        If Not IsDBNull(.Item("ReferenceDate")) Then typData.ReferenceDate = CType(.Item("ReferenceDate"), Date)
                        typData.ReferenceID_2 = CType(.Item("ReferenceID_2"), Int64)
                        typData.ReferenceID_3 = CType(.Item("ReferenceID_3"), Int64)
                        typData.ReferenceID_4 = CType(.Item("ReferenceID_4"), Int64)
                        typData.ReferenceID_5 = CType(.Item("ReferenceID_5"), Int64)
                    End With
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typData
    End Function

    ''' <summary>
    ''' Builds the INSERT for one lock row. The column list and the value list are in the same
    ''' order, so adding a column means adding it at the same position in both.
    ''' </summary>
    Private Shared Function GetSQL_Insert_RecordLock(ByVal typRecordLock As cls_RecordLock, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_RecordLock = ""
        Dim typData As cls_RecordLock

        Try

            typData = typRecordLock

            'insert record
            GetSQL_Insert_RecordLock = " INSERT INTO [RecordLock] "
            GetSQL_Insert_RecordLock &= " ( "
            GetSQL_Insert_RecordLock &= "  [RefTypeID] "
            GetSQL_Insert_RecordLock &= ", [ReferenceID] "
            GetSQL_Insert_RecordLock &= ", [ReferenceDate] "
            GetSQL_Insert_RecordLock &= ", [ReferenceID_2] "
            GetSQL_Insert_RecordLock &= ", [ReferenceID_3] "
            GetSQL_Insert_RecordLock &= ", [ReferenceID_4] "
            GetSQL_Insert_RecordLock &= ", [ReferenceID_5] "
            GetSQL_Insert_RecordLock &= ", [ReferenceCode] "
            GetSQL_Insert_RecordLock &= ", [WhenSet] "
            GetSQL_Insert_RecordLock &= ", [UserID] "
            GetSQL_Insert_RecordLock &= ", [SessionName] "
            GetSQL_Insert_RecordLock &= ", [IsDisconnected] "
            GetSQL_Insert_RecordLock &= ", [DisconnectedDate] "
            GetSQL_Insert_RecordLock &= " ) "
            GetSQL_Insert_RecordLock &= " VALUES "
            GetSQL_Insert_RecordLock &= " ( "
            ' Numeric fields are written as bare numbers, while text and dates go through the
            ' connector's Str2SQL and Date2SQL.
            GetSQL_Insert_RecordLock &= "  " & typData.RefTypeID
            GetSQL_Insert_RecordLock &= ", " & typData.ReferenceID
            GetSQL_Insert_RecordLock &= ", " & typConnection.dbcConnector.Date2SQL(typData.ReferenceDate)
            GetSQL_Insert_RecordLock &= ", " & typData.ReferenceID_2
            GetSQL_Insert_RecordLock &= ", " & typData.ReferenceID_3
            GetSQL_Insert_RecordLock &= ", " & typData.ReferenceID_4
            GetSQL_Insert_RecordLock &= ", " & typData.ReferenceID_5
            GetSQL_Insert_RecordLock &= ", " & typConnection.dbcConnector.Str2SQL(typData.ReferenceCode)
            'when locking a record the date must be the SQL server date, not the client date
            GetSQL_Insert_RecordLock &= ", GetDate() "
            GetSQL_Insert_RecordLock &= ", " & typData.UserID
            GetSQL_Insert_RecordLock &= ", " & typConnection.dbcConnector.Str2SQL(typData.SessionName)
            GetSQL_Insert_RecordLock &= ", " & typData.IsDisconnected
            GetSQL_Insert_RecordLock &= ", " & typConnection.dbcConnector.Date2SQL(typData.DisconnectedDate)
            GetSQL_Insert_RecordLock &= " ) "

        Catch ex As Exception
            ' On failure, the result becomes a call to the LogCriticalError procedure naming this
            ' method, so a caller that runs the returned text still sends a complete statement.
            GetSQL_Insert_RecordLock = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the DELETE that removes one lock row. It always filters on UserID, so only a row
    ''' owned by typRecordLock.UserID is removed, even when the caller's existence check ignored the
    ''' user. CheckLock passes the stored row itself, whose UserID is the owner's, so its releases
    ''' still match.
    ''' </summary>
    Private Shared Function GetSQL_Delete_RecordLock(ByVal typRecordLock As cls_RecordLock, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [RecordLock] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [UserID] = " & typRecordLock.UserID
            strSQL = strSQL & " AND [RefTypeID] = " & typRecordLock.RefTypeID
            strSQL = strSQL & " AND [ReferenceID] = " & typRecordLock.ReferenceID
            strSQL = strSQL & " AND ReferenceID_2 = " & typRecordLock.ReferenceID_2
            strSQL = strSQL & " AND ReferenceID_3 = " & typRecordLock.ReferenceID_3
            strSQL = strSQL & " AND ReferenceID_4 = " & typRecordLock.ReferenceID_4
            strSQL = strSQL & " AND ReferenceID_5 = " & typRecordLock.ReferenceID_5

            ' An unset Date, which has year 1, falls to IS NULL because SQL equality never matches
            ' a NULL ReferenceDate. The same 1900 cutoff is used in GetSQL_RecordLock and
            ' GetSQL_IsRecordLockExist, so all three select the same rows.
            If typRecordLock.ReferenceDate.Year > 1900 Then
                strSQL = strSQL & " AND ReferenceDate = " & typConnection.dbcConnector.Date2SQL(typRecordLock.ReferenceDate)
            Else
                strSQL = strSQL & " AND ReferenceDate IS NULL "
            End If

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Full-column SELECT over RecordLock. sCondition is appended as-is after the FROM clause, so
    ''' it has to carry its own WHERE keyword, and an empty condition returns every lock.
    ''' </summary>
    Private Shared Function GetSQL_RecordLock(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_RecordLock = ""

        Try
            GetSQL_RecordLock = " SELECT "
            GetSQL_RecordLock &= "  [ID] "
            GetSQL_RecordLock &= ", [RefTypeID] "
            GetSQL_RecordLock &= ", [ReferenceID] "
            GetSQL_RecordLock &= ", [ReferenceDate] "
            GetSQL_RecordLock &= ", [ReferenceID_2] "
            GetSQL_RecordLock &= ", [ReferenceID_3] "
            GetSQL_RecordLock &= ", [ReferenceID_4] "
            GetSQL_RecordLock &= ", [ReferenceID_5] "
            GetSQL_RecordLock &= ", [ReferenceCode] "
            GetSQL_RecordLock &= ", [WhenSet] "
            GetSQL_RecordLock &= ", [UserID] "
            GetSQL_RecordLock &= ", [SessionName] "
            GetSQL_RecordLock &= ", [IsDisconnected] "
            GetSQL_RecordLock &= ", [DisconnectedDate] "

            GetSQL_RecordLock &= " FROM [RecordLock] "
            GetSQL_RecordLock &= sCondition
        Catch ex As Exception
            GetSQL_RecordLock = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the lock search for one key. With bCheckExistUserID set, the match is narrowed to the
    ''' given UserID and, when SessionName is not blank, to that session as well, so only the
    ''' caller's own lock is found.
    ''' </summary>
    Private Shared Function GetSQL_RecordLock(ByVal typRecordLock As cls_RecordLock, ByVal typConnection As clsConnectionVars, Optional ByVal bCheckExistUserID As Boolean = False) As String
        GetSQL_RecordLock = ""

        Dim strSearchCondition As String = ""

        Try
            strSearchCondition = " WHERE "
            strSearchCondition = strSearchCondition & " RefTypeID = " & typRecordLock.RefTypeID
            strSearchCondition = strSearchCondition & " AND ReferenceID = " & typRecordLock.ReferenceID
            strSearchCondition = strSearchCondition & " AND ReferenceID_2 = " & typRecordLock.ReferenceID_2
            strSearchCondition = strSearchCondition & " AND ReferenceID_3 = " & typRecordLock.ReferenceID_3
            strSearchCondition = strSearchCondition & " AND ReferenceID_4 = " & typRecordLock.ReferenceID_4
            strSearchCondition = strSearchCondition & " AND ReferenceID_5 = " & typRecordLock.ReferenceID_5
            If typRecordLock.ReferenceDate.Year > 1900 Then
                strSearchCondition = strSearchCondition & " AND ReferenceDate = " & typConnection.dbcConnector.Date2SQL(typRecordLock.ReferenceDate)
            Else
                strSearchCondition = strSearchCondition & " AND ReferenceDate IS NULL "
            End If
            If bCheckExistUserID Then
                strSearchCondition = strSearchCondition & " AND UserID = " & typRecordLock.UserID
                If typRecordLock.SessionName <> "" Then strSearchCondition = strSearchCondition & " AND SessionName = " & typConnection.dbcConnector.Str2SQL(typRecordLock.SessionName)
            End If

            ' Hands the WHERE clause to the other overload so the column list stays in one place.
            GetSQL_RecordLock = GetSQL_RecordLock(typConnection, strSearchCondition)

        Catch ex As Exception
            GetSQL_RecordLock = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same key match as GetSQL_RecordLock but selects only UserID. The text can then sit
    ''' inside IF EXISTS(...) and also serve as a scalar subquery returning the holder's ID. The
    ''' user filter here never adds SessionName.
    ''' </summary>
    Private Shared Function GetSQL_IsRecordLockExist(ByVal typRecordLock As cls_RecordLock, ByVal typConnection As clsConnectionVars, Optional ByVal bCheckExistUserID As Boolean = False) As String
        GetSQL_IsRecordLockExist = ""
        Try
            GetSQL_IsRecordLockExist = " SELECT [UserID] FROM RecordLock WHERE "
            GetSQL_IsRecordLockExist &= " RefTypeID = " & typRecordLock.RefTypeID
            GetSQL_IsRecordLockExist &= " AND ReferenceID = " & typRecordLock.ReferenceID
            GetSQL_IsRecordLockExist &= " AND ReferenceID_2 = " & typRecordLock.ReferenceID_2
            GetSQL_IsRecordLockExist &= " AND ReferenceID_3 = " & typRecordLock.ReferenceID_3
            GetSQL_IsRecordLockExist &= " AND ReferenceID_4 = " & typRecordLock.ReferenceID_4
            GetSQL_IsRecordLockExist &= " AND ReferenceID_5 = " & typRecordLock.ReferenceID_5
            If typRecordLock.ReferenceDate.Year > 1900 Then
                GetSQL_IsRecordLockExist &= " AND ReferenceDate = " & typConnection.dbcConnector.Date2SQL(typRecordLock.ReferenceDate)
            Else
                GetSQL_IsRecordLockExist &= " AND ReferenceDate IS NULL "
            End If

            If bCheckExistUserID Then
                GetSQL_IsRecordLockExist = GetSQL_IsRecordLockExist & " AND UserID = " & typRecordLock.UserID
            End If

        Catch ex As Exception
            GetSQL_IsRecordLockExist = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads one lock by its ID column through the clause overload. The result is blank when no row
    ''' has that ID.
    ''' </summary>
    Private Shared Function GetRecordLock(ByVal lRecordLockID As Long, ByVal typConnection As clsConnectionVars) As cls_RecordLock
        GetRecordLock = New cls_RecordLock
        Try
            GetRecordLock = GetRecordLock(" WHERE [ID] = " & lRecordLockID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the full SELECT with sSearchClause and maps only the first row, ignoring any further
    ''' matches.
    ''' </summary>
    Private Shared Function GetRecordLock(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_RecordLock
        GetRecordLock = New cls_RecordLock
        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_RecordLock(typConnection, sSearchClause)
            GetRecordLock = Populate_RecordLock(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

#Region "Lock Private Functions"
    ''' <summary>
    ''' Tries to take a lock in one SQL batch, so the existence test and the insert run together on
    ''' the server. The existence check does not filter on UserID, so a lock already held by anyone,
    ''' the same user included, makes the call fail and shows message RecordLock_1 with the holder's
    ''' name.
    ''' </summary>
    Public Shared Function LockRecord(ByVal typRecordLock As cls_RecordLock, ByVal typConnection As clsConnectionVars) As Boolean

        'this function will check first if record is already locked or not
        'return value is true if lock have been set and false if lock is not set

        Dim bWithinTrans As Boolean = typConnection.dbcConnector.IsInTransaction

        Try
            Dim strSQL As String = ""
            Dim dtsDataset As DataSet
            Dim sUser As String = ""

            ' When a client object exists, its session name always replaces the one on the key,
            ' unlike CheckLock, which only fills a blank one.
            If gwskClient IsNot Nothing Then
                typRecordLock.SessionName = gwskClient.SessionName
            End If

            ' The batch works as follows: if a matching row exists, it sets @RecordExists to Yes
            ' and reads that row's UserID into @ExistUserID; otherwise it sets @RecordExists to No
            ' and inserts. The final SELECT returns one row with both variables, which the Select
            ' Case below reads.
            strSQL &= " DECLARE @RecordExists as int " & vbNewLine
            strSQL &= " DECLARE @ExistUserID as bigint " & vbNewLine
            strSQL &= " IF EXISTS(" & GetSQL_IsRecordLockExist(typRecordLock, typConnection) & ") "
            strSQL &= " BEGIN " & vbNewLine
            ' The Yes and No enum values are written into the batch as their numbers and compared
            ' later with the returned DoesRecordExist column.
            strSQL &= "      SET @RecordExists = " & DBConnector.YesNoType.Yes & vbNewLine
            strSQL &= "      SET @ExistUserID = ( " & GetSQL_IsRecordLockExist(typRecordLock, typConnection) & " ) " & vbNewLine
            strSQL &= "   END " & vbNewLine
            strSQL &= " ELSE BEGIN " & vbNewLine
            strSQL &= "    SET @RecordExists = " & DBConnector.YesNoType.No & vbNewLine
            strSQL &= GetSQL_Insert_RecordLock(typRecordLock, typConnection) & vbNewLine
            strSQL &= " END" & vbNewLine

            strSQL &= " SELECT @RecordExists as DoesRecordExist, @ExistUserID AS ExistUserID " & vbNewLine

            ' A transaction is opened only when the caller has none. Inside a caller's
            ' transaction, this method neither commits nor rolls back on success and leaves that
            ' to the caller.
            If bWithinTrans = False Then
                If typConnection.dbcConnector.BeginTransaction = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
                End If
            End If

            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    If bWithinTrans = False Then typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
                ' No row back from the batch is treated as a failure to lock.
                Case 1
                    If bWithinTrans = False Then typConnection.dbcConnector.RollbackTransaction()
                    Return False
                Case 0
                    ' When a lock already exists, a transaction this method opened is rolled back,
                    ' since nothing was inserted, and then the holder's name is looked up and
                    ' False is returned. Example: a key held by user 42 returns ExistUserID 42,
                    ' whose Name or Username goes into message RecordLock_1.
                    If dtsDataset.Tables(0).Rows(0).Item("DoesRecordExist") = DBConnector.YesNoType.Yes Then
                        If bWithinTrans = False Then typConnection.dbcConnector.RollbackTransaction()
                        sUser = GetUserName(CType(dtsDataset.Tables(0).Rows(0).Item("ExistUserID"), Int64), typConnection)
                        typConnection.chlHandler.MLMsg_Handler("RecordLock_1", MsgBoxStyle.Exclamation, sUser)
                        Return False
                    End If
            End Select

            If bWithinTrans = False Then
                ' A failed commit is followed by a rollback and a logged error, so the inserted
                ' row is discarded and False is returned.
                If typConnection.dbcConnector.CommitTransaction = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
                End If
            Else
                Return True
            End If
            Return True

        Catch ex As Exception
            ' The Catch rolls back only a transaction this method opened.
            If bWithinTrans = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks for a lock matching the key. It returns True when one is found and kept, False when
    ''' none exists or one was just released, and Error when the query fails or an exception occurs.
    ''' With bCheckForSave True, the search is limited to the given user, and to the session when
    ''' known, so True then means that user's own lock is still in place. ClosePop becomes
    ''' bFromListing only when True is returned. It becomes False on the no-lock path and on the
    ''' disconnected-release paths, and the lHowLongAutoRelease release leaves it untouched.
    ''' </summary>
    Public Shared Function CheckLock(ByVal typRecordLock As cls_RecordLock, ByVal bCheckForSave As Boolean, ByVal typConnection As clsConnectionVars, Optional ByRef sExistUser As String = "", Optional ByRef sReferenceCode As String = "", Optional ByRef ClosePop As Boolean = False, Optional ByRef bFromListing As Boolean = False, Optional ByVal lHowLongAutoRelease As Long = 0) As DBConnector.TrueFalseErrorType

        ' bClose is never changed from False and bOpen never from True, so each ClosePop
        ' assignment below reduces to False or to bFromListing.
        Dim bClose As Boolean = False
        Dim bOpen As Boolean = True

        Try
            Dim strTemp As String = ""
            Dim lExistUserID As Long
            Dim dtsDataset As DataSet
            Dim typExistingData As cls_RecordLock

            'returns OK when the record can be modified, Boolean_True when it is locked and Errored on failure
            If gwskClient IsNot Nothing And typRecordLock.SessionName = "" Then
                ' Runs only when a client object exists and the caller left SessionName blank, so
                ' a preset session name is kept.
                typRecordLock.SessionName = gwskClient.SessionName
            End If

            ' bCheckForSave decides whether UserID and SessionName join the match.
            strTemp = GetSQL_RecordLock(typRecordLock, typConnection, bCheckForSave)
            dtsDataset = typConnection.dbcConnector.GetDataSet(strTemp)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return DBConnector.TrueFalseErrorType.Error
                Case 0
                    ' Only the first matching row is read. Its holder's name and ReferenceCode are
                    ' handed back through sExistUser and sReferenceCode, even when the lock is
                    ' released afterwards.
                    typExistingData = Populate_RecordLock(dtsDataset, typConnection)
                    lExistUserID = typExistingData.UserID
                    sExistUser = GetUserName(lExistUserID, typConnection)

                    sReferenceCode = typExistingData.ReferenceCode
                    If typExistingData.IsDisconnected = 1 Then
                        'check if we need to release it after given time
                        Dim iTotalMinutes As Integer = CInt(Int(Now.Subtract(typExistingData.DisconnectedDate).TotalMinutes))
                        If iTotalMinutes < 0 Then iTotalMinutes = 0
                        ' The setting is read on the first disconnected lock seen and cached in
                        ' the shared field, so later calls skip the parameter lookup.
                        If _iDisconnectAutoReleaseTime = -1 Then
                            'check for autounlock time 
                            Dim typRecordLockValue As New clsDefaultValueVar(typConnection, "RECORD_LOCK")
                            _iDisconnectAutoReleaseTime = CType(Val(typRecordLockValue.GetValue("AUTO_RELEASE_TIME", clsDefaultValueVar.EnumReturnValue.DefaultValue)), Integer)
                        End If

                        ' Releases the lock without asking once the wait reaches the configured
                        ' limit. Example: with a limit of 30 and 47 minutes since disconnection,
                        ' 47 >= 30, so the lock is removed and False is returned. With the limit
                        ' at 0, this step is skipped.
                        If _iDisconnectAutoReleaseTime > 0 AndAlso iTotalMinutes >= _iDisconnectAutoReleaseTime Then
                            ' bCheckUserID False lets the existence check match whoever holds the
                            ' lock, while the delete still filters on the owner's UserID taken
                            ' from typExistingData.
                            UnLockRecord(typExistingData, typConnection, False)
                            ClosePop = bClose And bFromListing
                            Return DBConnector.TrueFalseErrorType.False
                        End If

                        'ask user for unlock
                        If typConnection.chlHandler.SuppressMessages Then
                            'messages are suppressed, just unlock it
                            UnLockRecord(typExistingData, typConnection, False)
                            ClosePop = bClose And bFromListing
                            Return DBConnector.TrueFalseErrorType.False
                        End If

                        ' When messages are allowed, the user sees RecordLock_2 with the holder's
                        ' name, the minutes disconnected and the reference code. Yes releases the
                        ' lock, and any other answer falls through so the lock is reported as
                        ' held.
                        If typConnection.chlHandler.MLMsg_Handler("RecordLock_2", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, sExistUser, iTotalMinutes, typExistingData.ReferenceCode) = MsgBoxResult.Yes Then
                            UnLockRecord(typExistingData, typConnection, False)
                            ClosePop = bClose And bFromListing
                            Return DBConnector.TrueFalseErrorType.False
                        End If
                    ElseIf lHowLongAutoRelease <> 0 Then
                        ' Applies only to locks not marked disconnected, and only when the caller
                        ' passes a non-zero limit. Example: with a limit of 60 and WhenSet 75.4
                        ' minutes ago, Int gives 75 and 60 <= 75, so the lock is released and
                        ' False is returned; at 59 minutes it would be kept.
                        If lHowLongAutoRelease <= Int(Now.Subtract(typExistingData.WhenSet).TotalMinutes) Then
                            UnLockRecord(typExistingData, typConnection, False)
                            Return DBConnector.TrueFalseErrorType.False
                        End If
                    End If

                    ' Reaching here means the lock stands: it is either not disconnected and
                    ' within the caller's limit, or disconnected but not auto-released and not
                    ' released by the user.
                    ClosePop = bOpen And bFromListing
                    Return DBConnector.TrueFalseErrorType.True
                ' No matching row means the record is free.
                Case 1
                    ClosePop = bClose And bFromListing
                    Return DBConnector.TrueFalseErrorType.False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        ' Reached after an exception, or when DatasetIsEmpty returns a value other than -1, 0 or
        ' 1.
        Return DBConnector.TrueFalseErrorType.Error
    End Function

    Public Shared Function UnLockRecord(ByVal typRecordLock As cls_RecordLock, ByVal typConnection As clsConnectionVars, Optional ByVal bCheckUserID As Boolean = True) As Boolean

        Dim bWithinTrans As Boolean = typConnection.dbcConnector.IsInTransaction

        Try
            With typConnection.dbcConnector
                Dim strSQL As String = ""
                Dim dtsDataset As DataSet

                strSQL = strSQL & " DECLARE @DoesExist as bigint "
                strSQL = strSQL & " SET @DoesExist = " & DBConnector.YesNoType.No
                strSQL = strSQL & " IF EXISTS ("
                strSQL = strSQL & GetSQL_IsRecordLockExist(typRecordLock, typConnection, bCheckUserID)
                strSQL = strSQL & " ) "
                strSQL = strSQL & " BEGIN "
                strSQL = strSQL & GetSQL_Delete_RecordLock(typRecordLock, typConnection)
                strSQL = strSQL & " SET @DoesExist = " & DBConnector.YesNoType.Yes
                strSQL = strSQL & " END "
                strSQL = strSQL & " SELECT @DoesExist AS DoesExist "

                ' As in LockRecord, a caller's open transaction is reused and left uncommitted.
                ' Otherwise this method owns the begin, commit and rollback.
                If bWithinTrans = False Then
                    If .BeginTransaction = False Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
                        Return False
                    End If
                End If

                dtsDataset = .GetDataSet(strSQL)
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case -1
                        If bWithinTrans = False Then .RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
                        Return False
                    Case 1
                        If bWithinTrans = False Then .RollbackTransaction()
                        Return False
                    Case 0
                        ' When no lock matches, nothing was deleted, so a transaction this method
                        ' opened is rolled back and False is returned without logging.
                        If dtsDataset.Tables(0).Rows(0).Item("DoesExist") = DBConnector.YesNoType.No Then
                            If bWithinTrans = False Then .RollbackTransaction()
                            Return False
                        End If
                End Select


                If bWithinTrans = False Then
                    If .CommitTransaction = False Then
                        .RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
                        Return False
                    End If
                Else
                    Return True
                End If
            End With
            Return True
        Catch ex As Exception
            If bWithinTrans = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the locks of one type for a list of reference IDs in a single DELETE, whichever user
    ''' holds them and whatever their other reference IDs and date. The IDs are joined with commas,
    ''' so {12, 15} gives IN(12,15). Unlike UnLockRecord, this method does not detect an open
    ''' transaction; the caller states it through bWithinTxn.
    ''' </summary>
    Public Shared Function UnLockRecords(ByVal lLockTypeID As Long, ByVal lstReferenceID As List(Of Long), ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim sbSQL As New System.Text.StringBuilder
            Dim bRes As Boolean

            sbSQL.Append("DELETE FROM RecordLock WHERE RefTypeID = " & lLockTypeID)
            sbSQL.Append("AND ReferenceID IN(")
            sbSQL.Append(String.Join(",", lstReferenceID))
            sbSQL.Append(")")

            If Not bWithinTxn Then
                bRes = typConnection.dbcConnector.BeginTransaction()
            Else
                bRes = True
            End If

            ' The DELETE runs only when a transaction is available. If it fails inside a
            ' transaction this method began, that transaction is rolled back and False is returned
            ' without logging the error.
            If bRes Then
                bRes = typConnection.dbcConnector.ExecTransaction(sbSQL.ToString())
                If Not bRes And Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            End If

            ' A commit is attempted only for a transaction this method began. Inside the caller's
            ' transaction, bRes is simply the DELETE result.
            If bRes And Not bWithinTxn Then
                bRes = typConnection.dbcConnector.CommitTransaction()
                If Not bRes Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If

            Return bRes
        Catch ex As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function
#End Region


#End Region

    ''' <summary>
    ''' Returns a user's display name, falling back to Username when Name is blank. It returns an
    ''' empty string when the user is not found or the query fails, and LockRecord and CheckLock
    ''' then pass that empty string into their messages.
    ''' </summary>
    Private Shared Function GetUserName(ByVal lUserID As Long, ByVal typConnection As clsConnectionVars) As String
        GetUserName = ""
        Try
            Dim strSQL As String = ""
            Dim dtsDataset As DataSet

            strSQL = strSQL & " SELECT "
            strSQL = strSQL & " [Name], [Username] "
            strSQL = strSQL & " FROM [User] "
            strSQL = strSQL & " WHERE ID = " & lUserID
            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Exit Function
                Case 0
                    With dtsDataset.Tables(0).Rows(0)
                        GetUserName = CType(.Item("Name"), String)
                        'if the name is empty use the username instead
                        If GetUserName.Trim = "" Then GetUserName = CType(.Item("Username"), String)
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return GetUserName
    End Function

    ''' <summary>
    ''' Looks up the RECORD_LOCK_TYPE parameter by NumField1 using the enum's numeric value and
    ''' returns its Description. On an exception, the result is an empty string.
    ''' </summary>
    Public Shared Function GetRecordLockDescription(ByVal eType As eRecordLockType, ByVal typConnection As clsConnectionVars) As String
        GetRecordLockDescription = ""
        Try
            GetRecordLockDescription = typConnection.prmParameters.GetParamClass("RECORD_LOCK_TYPE", ManageParameters.SearchParam_SortByTypes.NumField1, CStr(Val(eType))).Description
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the key for a lock of type lLockTypeID on lReferenceID, owned by the current user.
    ''' The extra reference IDs and ReferenceDate are not set here, so they keep the values a new
    ''' cls_RecordLock has, and the year-1 default date is matched as NULL.
    ''' </summary>
    Public Shared Function Populate(ByVal lLockTypeID As Long, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal sReferenceCode As String = "") As cls_RecordLock
        Populate = New cls_RecordLock
        Try
            Populate.RefTypeID = lLockTypeID
            Populate.ReferenceID = lReferenceID
            Populate.UserID = typConnection.chlHandler.UserID
            ' WhenSet is filled from the client clock here, but the INSERT writes the server's
            ' GetDate() instead, so this value does not reach the stored row.
            Populate.WhenSet = Now
            Populate.ReferenceCode = sReferenceCode
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Works like the Long overload, except the type arrives as an enum and is resolved by
    ''' GetRecordLockTypeID. The stored RefTypeID is therefore the parameter's ID and not the enum
    ''' number.
    ''' </summary>
    Public Shared Function Populate(ByVal eType As eRecordLockType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal sReferenceCode As String = "") As cls_RecordLock
        Populate = New cls_RecordLock
        Try
            Populate.RefTypeID = GetRecordLockTypeID(eType, typConnection)
            Populate.ReferenceID = lReferenceID
            Populate.UserID = typConnection.chlHandler.UserID
            Populate.WhenSet = Now
            Populate.ReferenceCode = sReferenceCode
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps an enum to the ID of the RECORD_LOCK_TYPE parameter found through NumField1 and the
    ''' enum's value, and this ID is what RefTypeID holds. It returns 0 when the lookup throws. The
    ''' Long overloads of Populate, CheckLock, LockRecord and UnLockRecord expect this ID already
    ''' resolved.
    ''' </summary>
    Public Shared Function GetRecordLockTypeID(ByVal eType As eRecordLockType, ByVal typConnection As clsConnectionVars) As Long
        GetRecordLockTypeID = 0
        Try
            GetRecordLockTypeID = CLng(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(eType), ManageParameters.SearchParam_SortByTypes.ID))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function CheckLock(ByVal lLockTypeID As Long, ByVal lReferenceID As Long, ByVal bCheckForSave As Boolean, ByVal typConnection As clsConnectionVars, Optional ByRef sLockedByUser As String = "", Optional ByRef sReferenceCode As String = "", Optional ByVal lHowLongAutoRelease As Long = 0) As DBConnector.TrueFalseErrorType
        Try
            ' Builds the key for the current user with Populate and forwards it. ClosePop and
            ' bFromListing take their defaults, so the listing behaviour does not apply.
            Return CheckLock(Populate(lLockTypeID, lReferenceID, typConnection), bCheckForSave, typConnection, sLockedByUser, sReferenceCode, , , lHowLongAutoRelease)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function CheckLock(ByVal eLockType As eRecordLockType, ByVal lReferenceID As Long, ByVal bCheckForSave As Boolean, ByVal typConnection As clsConnectionVars, Optional ByRef sLockedByUser As String = "", Optional ByRef sReferenceCode As String = "", Optional ByVal lHowLongAutoRelease As Long = 0) As DBConnector.TrueFalseErrorType
        Try
            ' Enum form of the overload above, with the type resolved through GetRecordLockTypeID
            ' inside Populate.
            Return CheckLock(Populate(eLockType, lReferenceID, typConnection), bCheckForSave, typConnection, sLockedByUser, sReferenceCode, , , lHowLongAutoRelease)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function LockRecord(ByVal lLockTypeID As Long, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal sReferenceCode As String = "") As Boolean
        LockRecord = False
        Try
            ' Builds the key for the current user with the given reference code and tries to lock
            ' it, leaving False as the result if an exception escapes.
            LockRecord = LockRecord(Populate(lLockTypeID, lReferenceID, typConnection, sReferenceCode), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function LockRecord(ByVal eRecordType As eRecordLockType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal sReferenceCode As String = "") As Boolean
        LockRecord = False
        Try
            LockRecord = LockRecord(Populate(eRecordType, lReferenceID, typConnection, sReferenceCode), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function UnLockRecord(ByVal lLockTypeID As Long, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        UnLockRecord = False
        Try
            ' Releases only the current user's lock, because the forwarded call keeps bCheckUserID
            ' at its default True.
            UnLockRecord = UnLockRecord(Populate(lLockTypeID, lReferenceID, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function UnLockRecord(ByVal eUnlockType As eRecordLockType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        UnLockRecord = False
        Try
            ' Enum form of the unlock, with the same owner-only rule.
            UnLockRecord = UnLockRecord(Populate(eUnlockType, lReferenceID, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

End Class
