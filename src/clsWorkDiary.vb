' Reads, writes and revalidates work diary records in the TMS_WorkDiary table. Loading goes
' through GetTMS_WorkDiary, which builds a SELECT with GetSQL_TMS_WorkDiary and maps the first row
' onto a cls_TMS_WorkDiary in Populate_TMS_WorkDiary. Saving builds an INSERT or UPDATE string and
' runs it with the diary's pre-trip answers and lines in one transaction, unless the caller
' already holds one. DoRevalidate starts a background thread that stores a diary in the shared
' fields under a shared lock. That thread then rechecks the same driver's diaries for the next
' fourteen days with the fatigue processor and rewrites breach flags on diaries, diary lines, trip
' plans and trip plan action lines. All SQL is built as text through the connector's Str2SQL and
' Date2SQL helpers.
Option Explicit On

Imports System.Data

Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports System.Threading
Imports DBStructure.clsFatigueProcessor.eFatigueScheme

''' <summary>
''' Every member is Shared; the only state lives in the shared fields used by the revalidation path,
''' and every other method works only on the diary and connection passed to it.
''' </summary>
Public Class clsWorkDiary

    ''' <summary>
    ''' These shared fields hold one diary and connection for the whole class. Each revalidation
    ''' thread replaces them under a lock before it runs.
    ''' </summary>
    Private Shared ReadOnly _objReValidateLock As New Object
    ''' <summary>
    ''' Holds the most recently started revalidation thread; each DoRevalidate call replaces it with
    ''' a new one.
    ''' </summary>
    Private Shared _thrReValidate As Thread
    ''' <summary>
    ''' Read by ReValidateOtherWorkDiary for the driver, date, time zone and casual flag of the
    ''' diary whose later diaries are being rechecked.
    ''' </summary>
    Private Shared _typWorkDiary As cls_TMS_WorkDiary
    Private Shared _typConnection As clsConnectionVars

#Region "Standard Access Functions"

    'Function:          Populate_TMS_WorkDiary
    'Description:       Populates cls_TMS_WorkDiary from ds at lRow
    '                       lRow is the row number in the data set to read data values from
    '                       If lRow not supplied, the first row is read
    Public Shared Function Populate_TMS_WorkDiary(ByVal dtsDataset As DataSet,
                                                  ByVal typConnection As clsConnectionVars,
                                                  Optional ByVal lRow As Long = 0
                                                 ) As cls_TMS_WorkDiary
        ' Created up front so that an empty dataset, an error result or an exception all return a
        ' fresh unpopulated object rather than Nothing.
        Dim typTMS_WorkDiary As New cls_TMS_WorkDiary

        Try
            ' DatasetIsEmpty gives a three-way result; the True case (no rows) has no branch here,
            ' so the blank object is returned without any report.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' lRow is zero-based; the default 0 reads the first row, and an index past the
                    ' last row throws and is reported by the Catch below.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_WorkDiary.ID = CLng(.Item("ID"))
                        typTMS_WorkDiary.DriverID = CLng(.Item("DriverID"))
                        typTMS_WorkDiary.CasualName = .Item("CasualName").ToString
                        ' Only the four date columns are tested for DBNull; a null in any other
                        ' column makes its CLng, CInt or CDbl conversion throw, which abandons the
                        ' rest of the mapping and returns a partly filled object.
                        If Not IsDBNull(.Item("DiaryDate")) Then typTMS_WorkDiary.DiaryDate = CDate(.Item("DiaryDate"))
                        typTMS_WorkDiary.SecurityNo = .Item("SecurityNo").ToString
                        typTMS_WorkDiary.BookStateID = CLng(.Item("BookStateID"))
                        typTMS_WorkDiary.TimeZoneID = CLng(.Item("TimeZoneID"))
                        typTMS_WorkDiary.DepotID = CLng(.Item("DepotID"))
                        ' BFMFlag is later compared with YesNoType.Yes during revalidation to
                        ' choose between the BFM and STD fatigue schemes.
                        typTMS_WorkDiary.BFMFlag = CInt(.Item("BFMFlag"))
                        typTMS_WorkDiary.PreTripCheckFlag = CInt(.Item("PreTripCheckFlag"))
                        If Not IsDBNull(.Item("CheckTime")) Then typTMS_WorkDiary.CheckTime = CDate(.Item("CheckTime"))
                        typTMS_WorkDiary.Notes = .Item("Notes").ToString
                        typTMS_WorkDiary.TotalWorkHours = CDbl(.Item("TotalWorkHours"))
                        typTMS_WorkDiary.TotalRestHours = CDbl(.Item("TotalRestHours"))
                        typTMS_WorkDiary.TotalNightHours = CDbl(.Item("TotalNightHours"))
                        If Not IsDBNull(.Item("DateCreated")) Then typTMS_WorkDiary.DateCreated = CDate(.Item("DateCreated"))
                        typTMS_WorkDiary.CreatedByID = CLng(.Item("CreatedByID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_WorkDiary.LastUpdated = CDate(.Item("LastUpdated"))
                        typTMS_WorkDiary.LastUserID = CLng(.Item("LastUserID"))
                        typTMS_WorkDiary.BreachFlag = CInt(.Item("BreachFlag"))
                        typTMS_WorkDiary.CompBreachFlag = CInt(.Item("CompBreachFlag"))
                        typTMS_WorkDiary.HasValidated = CInt(.Item("HasValidated"))
                        typTMS_WorkDiary.StatusID = CLng(.Item("StatusID"))
                        ' Keeps a copy of the date and time zone as loaded, alongside the editable
                        ' DiaryDate and TimeZoneID.
                        typTMS_WorkDiary._OrigDiaryDate = typTMS_WorkDiary.DiaryDate
                        typTMS_WorkDiary._OrigTimeZoneID = typTMS_WorkDiary.TimeZoneID
                    End With

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
            End Select


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)

        End Try

        Return typTMS_WorkDiary

    End Function

    'Function:          UpdateTMS_WorkDiary
    'Description:       Updates record in database table from cls_TMS_WorkDiary

    Public Shared Function UpdateTMS_WorkDiary(ByVal typTMS_WorkDiary As cls_TMS_WorkDiary,
                                               ByVal typConnection As clsConnectionVars,
                                               Optional ByVal bWithinTxn As Boolean = False
                                              ) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bResult As Boolean

            ' Builds the statement first; if building fails, the string returned is an EXEC
            ' LogCriticalError call, and that call is executed in place of the update.
            sSQL = GetSQL_Update_TMS_WorkDiary(typTMS_WorkDiary, typConnection)

            ' When bWithinTxn is True the caller owns the transaction: this method neither begins,
            ' commits nor rolls back, and a failed step returns False without a report, leaving
            ' the rollback to the caller.
            If Not bWithinTxn Then bResult = typConnection.dbcConnector.BeginTransaction Else bResult = True

            'Do the update
            If bResult Then bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The children are saved only after the diary row succeeds, and each step runs only if
            ' every earlier one returned True, so the first failure skips the rest.
            If bResult Then bResult = clsPreTripAnswer.SavePreTripAnswers(typTMS_WorkDiary, typConnection)

            If bResult Then bResult = clsWorkDiaryLine.SaveWorkDiaryLines(typTMS_WorkDiary, typConnection)

            If Not bWithinTxn Then
                ' A commit is tried only after all three saves succeed; a failed commit also falls
                ' into the rollback and report below.
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                End If
            End If


            Return bResult

        Catch ex As Exception

            ' An exception rolls back only a transaction that this method began.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)

            Return False

        End Try

    End Function

    'Function:          InsertTMS_WorkDiary
    'Description:       Inserts a new record into database table from cls_TMS_WorkDiary

    Public Shared Function InsertTMS_WorkDiary(ByVal typTMS_WorkDiary As cls_TMS_WorkDiary,
                                               ByVal typConnection As clsConnectionVars,
                                               Optional ByVal bWithinTxn As Boolean = False
                                              ) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bResult As Boolean

            sSQL = GetSQL_Insert_TMS_WorkDiary(typTMS_WorkDiary, typConnection)

            If Not bWithinTxn Then bResult = typConnection.dbcConnector.BeginTransaction Else bResult = True

            'Do the insert
            If bResult Then bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            'Get the new insert id
            If bResult Then
                ' The connector's Identity is read straight after the insert and before any child
                ' save, so the pre-trip answers and diary lines are saved against the new diary
                ' ID.
                typTMS_WorkDiary.ID = typConnection.dbcConnector.Identity
                bResult = clsPreTripAnswer.SavePreTripAnswers(typTMS_WorkDiary, typConnection)
            End If

            If bResult Then bResult = clsWorkDiaryLine.SaveWorkDiaryLines(typTMS_WorkDiary, typConnection)

            ' The same transaction rules apply as in UpdateTMS_WorkDiary: only a transaction begun
            ' here is committed or rolled back here.
            If Not bWithinTxn Then
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                End If
            End If

            Return bResult

        Catch ex As Exception

            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)

            Return False

        End Try

    End Function
    ''' <summary>
    ''' Returns as soon as the thread starts. Failures during revalidation are reported by
    ''' ReValidateOtherWorkDiary's own handler on that thread, so this Catch sees only errors in
    ''' creating or starting the thread.
    ''' </summary>
    Public Shared Sub DoRevalidate(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal typConnection As clsConnectionVars)
        Try
            ' The diary and connection are stored in the shared fields by the thread itself,
            ' under a lock, since ReValidateOtherWorkDiary reads the diary from the shared field.
            _thrReValidate = New Thread(Sub() RunReValidate(typWorkDiary, typConnection))
            ' Runs on a foreground thread, so the process does not exit until revalidation
            ' finishes. Each thread holds the lock while it runs, so every call revalidates
            ' its own diary.
            _thrReValidate.Start()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' The lock is held across both the field writes and the whole revalidation, so no other thread
    ''' can swap _typWorkDiary mid-run; concurrent calls therefore run one at a time, each waiting
    ''' in its own thread.
    ''' </summary>
    Private Shared Sub RunReValidate(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal typConnection As clsConnectionVars)
        SyncLock _objReValidateLock
            _typWorkDiary = typWorkDiary
            _typConnection = typConnection
            ReValidateOtherWorkDiary(typConnection)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Precondition: _typWorkDiary must already hold the source diary, as RunReValidate arranges.
    ''' Called directly, it rechecks around whichever diary was stored last; if none was ever
    ''' stored, the first field access throws and is reported by the Catch. The typConnection passed
    ''' in serves the reads, while the saves go through a separate connection opened for each diary.
    ''' </summary>
    Public Shared Sub ReValidateOtherWorkDiary(ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = ""
        Dim dtsFuture As DataSet
        Dim intFuture As Integer

        Dim iDBInt As iDatabaseInterface = Nothing
        Dim bResult As Boolean

        Dim typValResult As clsFatigueProcessor.ValidationResults

        Dim lTMS_WorkDiaryID As Long
        Dim typWorkDiary As cls_TMS_WorkDiary
        Dim dtvWorkDiaryLines As DataView
        Dim eScheme As eFatigueScheme

        Dim typFatigueProcessor As clsFatigueProcessor = Nothing

        Try

            sSQL = ""
            ' Casual drivers skip revalidation entirely, including the future trip plan check at
            ' the end.
            If _typWorkDiary._DriverCasual Then Return

            'Get all Active Future TripPlans.
            sSQL = "SELECT ID FROM TMS_WorkDiary WHERE DiaryDate > " & typConnection.dbcConnector.Date2SQL(_typWorkDiary.DiaryDate)
            sSQL &= " AND DiaryDate <= " & typConnection.dbcConnector.Date2SQL(_typWorkDiary.DiaryDate.AddDays(14))
            sSQL &= " AND DriverID = " & _typWorkDiary.DriverID
            dtsFuture = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result means there is nothing later to recheck, so the method returns
            ' before ValidateFutureTripPlans; a query error also returns early, after being
            ' reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFuture)
                Case TrueFalseErrorType.True
                    Return
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                    Return
                Case TrueFalseErrorType.False
            End Select

            'Loop for each of the found trip plans
            For intFuture = 0 To dtsFuture.Tables(0).Rows.Count - 1

                'Get the Data from the DB.
                lTMS_WorkDiaryID = CLng(dtsFuture.Tables(0).Rows(intFuture).Item("ID"))
                'No Need to Reset *typConnection* here
                typWorkDiary = clsWorkDiary.GetTMS_WorkDiary(lTMS_WorkDiaryID, typConnection)

                'Now start the validation process.
                sSQL = "SELECT "
                ' Line times are stored in UTC, and this database function converts each one to
                ' the diary's local time using the zone's offset and daylight flag. The fatigue
                ' processor therefore works on local times, and any breach time it returns is
                ' converted back with GetDateInUTC before it is matched.
                sSQL &= "  dbo.ConvertFromUTCDate([LineTime], TMS_WorkDiary.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS [LineTime] "
                sSQL &= ", TMS_WorkDiaryLine.WorkingFlag "
                sSQL &= ", TMS_WorkDiaryLine.TripPlanID "
                sSQL &= "FROM TMS_WorkDiaryLine "
                sSQL &= "INNER JOIN TMS_WorkDiary ON TMS_WorkDiary.ID = TMS_WorkDiaryLine.WorkDiaryID "
                sSQL &= "INNER JOIN TimeZone ON TimeZone.ID = TMS_WorkDiary.TimeZoneID "
                ' typWorkDiary was reloaded by ID for this loop pass, so this filter selects the
                ' future diary's lines, not the source diary's.
                sSQL &= "WHERE TMS_WorkDiaryLine.WorkDiaryID  = " & typWorkDiary.ID
                dtvWorkDiaryLines = typConnection.dbcConnector.GetDataView(sSQL)

                ' A missing view or table means the query failed; that diary is reported and
                ' skipped, and the remaining diaries are still processed.
                If dtvWorkDiaryLines Is Nothing OrElse dtvWorkDiaryLines.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                    Continue For
                End If

                ' Only BFMFlag equal to YesNoType.Yes selects the BFM scheme; any other value
                ' selects STD.
                If typWorkDiary.BFMFlag = DBConnector.YesNoType.Yes Then
                    eScheme = eFatigueScheme.BFM
                Else
                    eScheme = eFatigueScheme.STD
                End If

                'Do the Validation.
                If typFatigueProcessor Is Nothing Then typFatigueProcessor = New clsFatigueProcessor()
                ' One fatigue processor is created on the first diary that gets this far and is
                ' reused for every later diary in the loop.
                With typWorkDiary
                    'Changing timezone will not effect prior diary
                    typValResult = typFatigueProcessor.ValidateWorkDiaryLines(.DriverID,
                                                                              False,
                                                                              dtvWorkDiaryLines,
                                                                              eScheme,
                                                                              .TimeZoneID,
                                                                              typWorkDiary.DiaryDate, typConnection)
                End With

                ' An aborted validation leaves the diary's stored breach flags untouched, because
                ' none of the reset or save statements have been built yet.
                If typValResult.Aborted Then Continue For

                'If We get here then we have all the results we need.
                'Now we need to save the results to the db
                Dim aryTripPlanIDs As New List(Of Long)
                Dim x As Integer
                Dim strTripPlanIDs As String = ""

                ' Collects the distinct trip plan IDs above zero from the diary lines. For lines
                ' carrying 12, 12, 0 and 7, the list becomes 12 and 7, and it is joined below as
                ' "12, 7".
                aryTripPlanIDs.Clear()
                For x = 0 To dtvWorkDiaryLines.Count - 1
                    With dtvWorkDiaryLines(x)
                        If CLng(.Item("TripPlanID")) > 0 AndAlso Not aryTripPlanIDs.Contains(CLng(.Item("TripPlanID"))) Then aryTripPlanIDs.Add(CLng(.Item("TripPlanID")))
                    End With

                Next

                strTripPlanIDs = ""
                sSQL = ""
                ' With no trip plans, only the diary and its lines are reset and flagged, and
                ' every trip plan statement is skipped.
                If aryTripPlanIDs.Count > 0 Then
                    For x = 0 To aryTripPlanIDs.Count - 1
                        If x > 0 Then strTripPlanIDs &= ", "
                        strTripPlanIDs &= aryTripPlanIDs(x)
                    Next

                    'Reset the Breach values on every driver.

                    sSQL &= " UPDATE TMS_TripPlan SET ActualBreachFlag = 0, ActualCompBreachFlag = 0 "
                    ' The trip plan flags are zeroed here and rebuilt from all of each plan's
                    ' action lines by the IF EXISTS statements at the end of the batch.
                    sSQL &= " WHERE ID IN (" & strTripPlanIDs & " ) " & vbNewLine

                    sSQL &= " UPDATE TMS_TripPlanActLine SET CompliesFlag = 1, CompCompliesFlag = 1, BreachTime = NULL, ReasonID = 0, RuleID = 0 "
                    sSQL &= " WHERE TripPlanID IN (" & strTripPlanIDs & ")"
                    ' Clears trip plan action lines for this diary's day only, from DiaryDate up to
                    ' the start of the next day, both converted to UTC. The start bound is
                    ' inclusive and the end bound exclusive.
                    sSQL &= " AND LineTime >= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typWorkDiary.DiaryDate, typWorkDiary.TimeZoneID, typConnection))
                    With typWorkDiary.DiaryDate
                        ' The end bound is midnight after the diary date, built from year, month
                        ' and day so that any time part is dropped, while the start bound above
                        ' uses DiaryDate unchanged.
                        sSQL &= " AND LineTime < " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(New DateTime(.Year, .Month, .Day).AddDays(1), typWorkDiary.TimeZoneID, typConnection))
                    End With
                    sSQL &= vbNewLine
                End If

                ' Every line and the diary itself are cleared first; the breach statements come
                ' later in the same batch, so they overwrite these zeros where a breach was found.
                sSQL &= "UPDATE TMS_WorkDiaryLine SET CompBreachFlag = " & 0
                sSQL &= ", ReasonID = 0 "
                sSQL &= ", RuleID = 0 "
                sSQL &= ", BreachFlag = " & 0

                sSQL &= " WHERE WorkDiaryID = " & typWorkDiary.ID & vbNewLine

                sSQL &= "UPDATE TMS_WorkDiary SET CompBreachFlag = 0, BreachFlag = 0 WHERE ID = " & typWorkDiary.ID & vbNewLine

                ' The processor returns one reason, rule and breach time per diary, so only lines
                ' whose time equals that breach time are flagged.
                If Not typValResult.ValidResult Then

                    sSQL &= "UPDATE TMS_WorkDiaryLine SET "
                    'With ManageParameters Return Values Changes, moved to CodeID
                    sSQL &= "  ReasonID =" & Val(clsFatigueReasonVar.GetValue(typValResult.BreachReason, typConnection, ManageParameters.ReturnTypes.ID))
                    sSQL &= ", RuleID = " & typValResult.RuleID
                    ' An industry breach sets BreachFlag and any other breach sets CompBreachFlag,
                    ' so a flagged line carries one kind or the other.
                    If CBool(typValResult.IsIndustryBreach) Then
                        sSQL &= ", BreachFlag = " & 1
                    Else
                        sSQL &= ", CompBreachFlag = " & 1
                    End If

                    sSQL &= " WHERE WorkDiaryID = " & typWorkDiary.ID
                    ' The processor's breach time is local, so it is converted back to UTC to
                    ' match the stored LineTime exactly.
                    sSQL &= " AND LineTime = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typValResult.BreachTime, typWorkDiary.TimeZoneID, typConnection))
                    sSQL &= vbNewLine

                    ' The diary's two flags are set as a pair: an industry breach gives BreachFlag
                    ' 1 and CompBreachFlag 0, and any other breach gives the reverse.
                    sSQL &= "UPDATE TMS_WorkDiary SET CompBreachFlag = "
                    If CBool(typValResult.IsIndustryBreach) Then
                        sSQL &= 0
                    Else
                        sSQL &= 1
                    End If
                    sSQL &= ", BreachFlag = "
                    If CBool(typValResult.IsIndustryBreach) Then
                        sSQL &= 1
                    Else
                        sSQL &= 0
                    End If
                    sSQL &= " WHERE ID = " & typWorkDiary.ID & vbNewLine

                    'Setting the Breach for each TripPlanActLines in TripPlanIDs.
                    If aryTripPlanIDs.Count > 0 Then

                        sSQL &= "UPDATE TMS_TripPlanActLine SET "
                        'With ManageParameters Return Values Changes, moved to CodeID
                        sSQL &= "  ReasonID =" & Val(clsFatigueReasonVar.GetValue(typValResult.BreachReason, typConnection, ManageParameters.ReturnTypes.ID))
                        sSQL &= ", RuleID = " & typValResult.RuleID
                        If CBool(typValResult.IsIndustryBreach) Then
                            sSQL &= ", CompliesFlag = " & 0
                        Else
                            sSQL &= ", CompCompliesFlag = " & 0
                        End If
                        sSQL &= ", BreachTime = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typValResult.BreachTime, typWorkDiary.TimeZoneID, typConnection))


                        ' Flags a single action line: the earliest one among this diary's trip
                        ' plans that falls strictly after the breach time and before the end of
                        ' the diary day. If no action line comes later that day, the subquery
                        ' finds no ID and no action line is flagged.
                        sSQL &= " WHERE ID = (SELECT TOP 1 ID FROM TMS_TripPlanActLine "
                        sSQL &= " WHERE TripPlanID IN (" & strTripPlanIDs & ") "
                        sSQL &= " AND LineTime > " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typValResult.BreachTime, typWorkDiary.TimeZoneID, typConnection))
                        With typWorkDiary.DiaryDate
                            sSQL &= " AND LineTime < " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(New DateTime(.Year, .Month, .Day).AddDays(1), typWorkDiary.TimeZoneID, typConnection))
                        End With

                        sSQL &= " ORDER BY LineTime) " & vbNewLine
                    End If
                End If

                ' Rebuilds each trip plan's flags from all of its action lines on every day, so a
                ' breach recorded on another day sets the flag again after the reset above.
                If aryTripPlanIDs.Count > 0 Then
                        For x = 0 To aryTripPlanIDs.Count - 1
                            'Only need to change flag if records complies flag has been switched off.
                            sSQL &= "IF EXISTS(SELECT TOP 1 ID FROM TMS_TripPlanActLine WHERE CompliesFlag = 0 AND TripPlanID = "
                            sSQL &= aryTripPlanIDs(x) & " )" & vbNewLine
                            sSQL &= "   UPDATE TMS_TripPlan SET ActualBreachFlag = 1 WHERE ID = " & aryTripPlanIDs(x) & vbNewLine

                            sSQL &= " IF EXISTS(SELECT TOP 1 ID FROM TMS_TripPlanActLine WHERE CompCompliesFlag = 0 AND TripPlanID = "
                            sSQL &= aryTripPlanIDs(x) & " )" & vbNewLine
                            sSQL &= "   UPDATE TMS_TripPlan SET ActualCompBreachFlag = 1 WHERE ID = " & aryTripPlanIDs(x) & vbNewLine
                        Next
                End If

                'Open the DB Connection
                iDBInt = clsCommonFunctions.OpenDBConnection(typConnection)

                ' Saves go through a connection opened for this diary alone and closed afterwards;
                ' if it cannot be opened, nothing is saved or reported for this diary, and the
                ' loop moves on.
                If Not iDBInt Is Nothing Then

                    'And save the results
                    If iDBInt.BeginTransaction Then

                        ' The batch for one diary, with the resets followed by the breaches, is
                        ' committed only if it runs and the commit succeeds; otherwise it is
                        ' rolled back and reported.
                        bResult = iDBInt.ExecTransaction(sSQL)

                        If bResult Then bResult = iDBInt.CommitTransaction()

                        If Not bResult Then
                            iDBInt.RollbackTransaction()
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                                            iDBInt.GetErrorException,
                                                                            MsgBoxStyle.Critical)

                        End If
                    End If

                    ' Closed and cleared on every path that opened it, including a failed
                    ' BeginTransaction, so the Catch below only cleans up a connection that an
                    ' exception left open.
                    iDBInt.CloseDatabase()
                    iDBInt = Nothing

                End If
            Next

            'Revalidate all future Trip plans for this driver.
            Dim dteDiaryTimeInUtc As DateTime
            ' After the loop, trip plans are revalidated once from the source diary's date in UTC,
            ' even if some future diaries were skipped.
            dteDiaryTimeInUtc = clsTimeZone.GetDateInUTC(_typWorkDiary.DiaryDate, _typWorkDiary.TimeZoneID, typConnection)
            clsTripPlan.ValidateFutureTripPlans(_typWorkDiary.DriverID, dteDiaryTimeInUtc, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
            ' An exception ends the whole loop: any open connection for the current diary is
            ' rolled back and closed here, and the remaining diaries and the trip plan
            ' revalidation are skipped.
            If Not iDBInt Is Nothing Then
                iDBInt.RollbackTransaction()
                iDBInt.CloseDatabase()
            End If
        End Try

    End Sub

    Private Shared Sub UpdateValidatedFlags(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = ""

        Try

            'Record has been modified
            sSQL = "UPDATE TMS_WorkDiary SET HasValidated = " & 0
            sSQL &= " WHERE DiaryDate > " & CStr(typWorkDiary.DiaryDate)
            sSQL &= " AND DriverID = " & CStr(typWorkDiary.DriverID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
        End Try
    End Sub

    'Validate before checkin Warning
    Public Shared Function IsExist_WorkDiary(ByVal lDriverID As Long,
                                              ByVal sCasualName As String,
                                              ByVal dteDiaryDate As Date,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""
        Dim dtsExists As DataSet

        Try

            sSQL = ""
            sSQL = " SELECT ID FROM TMS_WorkDiary "

            sSQL &= " WHERE DriverID = " & lDriverID
            ' The time of day passed in is dropped, so only the date part is compared, together
            ' with the driver and the casual name.
            sSQL &= " AND DiaryDate = " & typConnection.dbcConnector.Date2SQL(dteDiaryDate.Date)
            sSQL &= " AND CasualName = " & typConnection.dbcConnector.Str2SQL(sCasualName)

            dtsExists = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsExists)
                Case TrueFalseErrorType.True
                    Return False
                ' On a query error or an exception the method reports the problem and still
                ' returns True, so callers treat an unknown result as an existing diary.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical)
            Return True
        End Try

        ' Reached only if DatasetIsEmpty returns a value outside the three cases; it also answers
        ' True.
        Return True

    End Function
#End Region

#Region "SQL Create Functions"

    'Function:          GetSQL_Insert_TMS_WorkDiary
    'Description:       Inserts a new record into database table from cls_TMS_WorkDiary

    Public Shared Function GetSQL_Insert_TMS_WorkDiary(ByVal typTMS_WorkDiary As cls_TMS_WorkDiary,
                                                       ByVal typConnection As clsConnectionVars
                                                      ) As String
        Dim sSQL As String = ""

        Try

            With typTMS_WorkDiary
                ' ID is left out because the database assigns it, and InsertTMS_WorkDiary reads it
                ' back through the connector's Identity.
                sSQL = " INSERT INTO [TMS_WorkDiary] "
                sSQL &= " ( "
                sSQL &= "  [DriverID] "
                sSQL &= ", [CasualName] "
                sSQL &= ", [DiaryDate] "
                sSQL &= ", [SecurityNo] "
                sSQL &= ", [BookStateID] "
                sSQL &= ", [TimeZoneID] "
                sSQL &= ", [DepotID] "
                sSQL &= ", [BFMFlag] "
                sSQL &= ", [PreTripCheckFlag] "
                sSQL &= ", [CheckTime] "
                sSQL &= ", [Notes] "

                sSQL &= ", [TotalWorkHours] "
                sSQL &= ", [TotalRestHours] "
                sSQL &= ", [TotalNightHours] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [BreachFlag] "
                sSQL &= ", [CompBreachFlag] "
                sSQL &= ", [HasValidated] "
                sSQL &= ", [StatusID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & CStr(.DriverID)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CasualName)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DiaryDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SecurityNo)
                sSQL &= ", " & CStr(.BookStateID)
                sSQL &= ", " & CStr(.TimeZoneID)
                sSQL &= ", " & CStr(.DepotID)
                sSQL &= ", " & CStr(.BFMFlag)
                sSQL &= ", " & CStr(.PreTripCheckFlag)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CheckTime)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & CStr(.TotalWorkHours)
                sSQL &= ", " & CStr(.TotalRestHours)
                sSQL &= ", " & CStr(.TotalNightHours)
                ' DateCreated and LastUpdated take the server clock, so the object's own values
                ' for them are never written.
                sSQL &= ", getDate()"
                sSQL &= ", " & CStr(.CreatedByID)
                sSQL &= ", getdate() "
                sSQL &= ", " & CStr(.LastUserID)
                sSQL &= ", " & CStr(.BreachFlag)
                sSQL &= ", " & CStr(.CompBreachFlag)
                sSQL &= ", " & CStr(.HasValidated)
                sSQL &= ", " & CStr(.StatusID)
                sSQL &= " ) "
            End With

        Catch ex As Exception

            ' On failure the returned text is a call to LogCriticalError naming this method, so a
            ' caller that executes it logs the failure instead of running a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical
                                                )

        End Try

        Return sSQL

    End Function

    'Function:          GetSQL_Update_TMS_WorkDiary
    'Description:       Updates record in database table from cls_TMS_WorkDiary

    Public Shared Function GetSQL_Update_TMS_WorkDiary(ByVal typTMS_WorkDiary As cls_TMS_WorkDiary,
                                                       ByVal typConnection As clsConnectionVars
                                                      ) As String
        Dim sSQL As String = ""

        Try

            With typTMS_WorkDiary

                ' Writes every column except ID, DateCreated and CreatedByID, so the creation
                ' details stay as inserted; LastUpdated comes from the server clock.
                sSQL = " UPDATE [TMS_WorkDiary] "
                sSQL &= " SET "
                sSQL &= "  [DriverID] = " & CStr(.DriverID)
                sSQL &= ", [CasualName] = " & typConnection.dbcConnector.Str2SQL(.CasualName)
                sSQL &= ", [DiaryDate] = " & typConnection.dbcConnector.Date2SQL(.DiaryDate)
                sSQL &= ", [SecurityNo] = " & typConnection.dbcConnector.Str2SQL(.SecurityNo)
                sSQL &= ", [BookStateID] = " & CStr(.BookStateID)
                sSQL &= ", [TimeZoneID] = " & CStr(.TimeZoneID)
                sSQL &= ", [DepotID] = " & CStr(.DepotID)
                sSQL &= ", [BFMFlag] = " & CStr(.BFMFlag)
                sSQL &= ", [PreTripCheckFlag] = " & CStr(.PreTripCheckFlag)
                sSQL &= ", [CheckTime] = " & typConnection.dbcConnector.Date2SQL(.CheckTime)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [TotalWorkHours] = " & CStr(.TotalWorkHours)
                sSQL &= ", [TotalRestHours] = " & CStr(.TotalRestHours)
                sSQL &= ", [TotalNightHours] = " & CStr(.TotalNightHours)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & CStr(.LastUserID)
                sSQL &= ", [BreachFlag] = " & CStr(.BreachFlag)
                sSQL &= ", [CompBreachFlag] = " & CStr(.CompBreachFlag)
                sSQL &= ", [HasValidated] = " & CStr(.HasValidated)
                sSQL &= ", [StatusID] = " & CStr(.StatusID)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' Targets the row by ID, so the object must carry the ID loaded from the database
                ' or assigned on insert.
                sSQL &= CStr(.ID)

            End With

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical
                                                )

        End Try

        Return sSQL

    End Function

    'Function:          GetSQL_Delete_TMS_WorkDiary
    'Description:       Deletes record in database table from cls_TMS_WorkDiary

    Public Shared Function GetSQL_Delete_TMS_WorkDiary(ByVal typTMS_WorkDiary As cls_TMS_WorkDiary,
                                                       ByVal typConnection As clsConnectionVars
                                                      ) As String
        Dim sSQL As String = ""

        Try

            ' Only the ID of the passed diary is used to build this statement.
            sSQL = " DELETE [TMS_WorkDiary] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & CStr(typTMS_WorkDiary.ID)

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical
                                                )

        End Try

        Return sSQL

    End Function


    'Function:          GetSQL_TMS_WorkDiary
    'Description:       Generates the SELECT statement SQL

    Public Shared Function GetSQL_TMS_WorkDiary(ByVal sCondition As String,
                                                ByVal typConnection As clsConnectionVars
                                               ) As String
        Dim sSQL As String = ""

        Try

            ' This column list must match the names Populate_TMS_WorkDiary reads; a column added
            ' to one needs adding to the other.
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [DriverID] "
            sSQL &= ", [CasualName] "
            sSQL &= ", [DiaryDate] "
            sSQL &= ", [SecurityNo] "
            sSQL &= ", [BookStateID] "
            sSQL &= ", [TimeZoneID] "
            sSQL &= ", [DepotID] "
            sSQL &= ", [BFMFlag] "
            sSQL &= ", [PreTripCheckFlag] "
            sSQL &= ", [CheckTime] "
            sSQL &= ", [Notes] "
            sSQL &= ", [TotalWorkHours] "
            sSQL &= ", [TotalRestHours] "
            sSQL &= ", [TotalNightHours] "
            sSQL &= ", [DateCreated] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [BreachFlag] "
            sSQL &= ", [CompBreachFlag] "
            sSQL &= ", [HasValidated] "
            sSQL &= ", [StatusID] "
            sSQL &= " FROM [TMS_WorkDiary] "

            ' The condition is appended verbatim, so it must start with a space and its own
            ' keyword, as in " WHERE [ID] = 5"; an empty condition selects every diary.
            sSQL &= sCondition

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical
                                                )

        End Try

        Return sSQL

    End Function

    'Function:          GetTMS_WorkDiary
    'Description:       Returns the populated object from the database with id as supplied

    Public Shared Function GetTMS_WorkDiary(ByVal lTMS_WorkDiaryID As Long,
                                            ByVal typConnection As clsConnectionVars
                                           ) As cls_TMS_WorkDiary
        Dim typTMS_WorkDiary As New cls_TMS_WorkDiary

        Try

            ' The clause is a String, so this call binds to the search-clause overload rather than
            ' back to this one.
            typTMS_WorkDiary = GetTMS_WorkDiary(" WHERE [ID] = " & CStr(lTMS_WorkDiaryID), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical
                                                )

        End Try

        Return typTMS_WorkDiary

    End Function


    Public Shared Function GetTMS_WorkDiary(ByVal lDriverID As Long,
                                            ByVal sCasualName As String,
                                            ByVal dteDiaryDate As Date,
                                            ByVal typConnection As clsConnectionVars) As cls_TMS_WorkDiary
        Dim typTMS_WorkDiary As New cls_TMS_WorkDiary

        Try

            ' Unlike IsExist_WorkDiary, this passes dteDiaryDate to Date2SQL without first
            ' dropping its time part.
            typTMS_WorkDiary = GetTMS_WorkDiary(" WHERE [DriverID] = " & CStr(lDriverID) & " AND [CasualName] = " & typConnection.dbcConnector.Str2SQL(sCasualName) & " AND [DiaryDate] = " & typConnection.dbcConnector.Date2SQL(dteDiaryDate), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical
                                                )

        End Try

        Return typTMS_WorkDiary

    End Function


    'Function:          GetTMS_WorkDiary
    'Description:       Returns the populated object from the database matching the supplied search clause

    Public Shared Function GetTMS_WorkDiary(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_WorkDiary
        Dim typTMS_WorkDiary As New cls_TMS_WorkDiary
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_TMS_WorkDiary(sSearchClause, typConnection)
            ' Populate_TMS_WorkDiary reads row 0, so when the clause matches several diaries the
            ' first row returned wins, and a clause with no match gives an unpopulated object.
            typTMS_WorkDiary = Populate_TMS_WorkDiary(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex,
                                                 MsgBoxStyle.Critical
                                                )

        End Try

        Return typTMS_WorkDiary

    End Function

#End Region


End Class
