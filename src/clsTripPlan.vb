' Loads, validates and saves trip plan records in TMS_TripPlan by building SQL text and running it
' through the connector carried in clsConnectionVars. Saves run as one transaction.
' ValidateOverlap first checks the driver for clashing trips. Then the plan row, its estimated
' lines and, where needed, the linked manifests' status are written before a commit, with a
' rollback when any step fails. Reads go through GetSQL_TMS_TripPlan and Populate_TMS_TripPlan,
' and the loaded status is remembered so a later save can detect a status change. A background
' thread re-runs fatigue validation over the driver's proposed trips in the following fourteen
' days, taking its plan from a shared field, and each method catches its exceptions and reports
' them through a handler.
Option Explicit On


''' <summary>
''' All trip plan methods are Shared; an instance is only needed as the iGetDetails provider, whose
''' GetDetails is the one instance member.
''' </summary>
Public Class clsTripPlan
    Implements AdvancedTextBox.iGetDetails

#Region "Public Functions"
    ''' <summary>
    ''' Plan handed from DoOtherTripPlanValidation to the background thread; it is read only when
    ''' that thread runs, so a second call made before then replaces the plan the first thread sees.
    ''' </summary>
    Private Shared _typTripPlan As cls_TMS_TripPlan
    ''' <summary>
    ''' Holds the most recent validation thread; within this class it is only assigned and started,
    ''' never joined, so callers do not wait for the validation.
    ''' </summary>
    Private Shared _thrValidateTrips As Threading.Thread
    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_TMS_TripPlan; lRow defaults to 0. The four
    ''' date columns are assigned only when not DBNull, so they otherwise keep the object's
    ''' defaults. Text columns go through ToString, so DBNull becomes an empty string, while the
    ''' remaining columns are assigned with no DBNull check. Whatever was filled before an error is
    ''' still returned.
    ''' </summary>
    Public Shared Function Populate_TMS_TripPlan(ByVal dtsDataset As DataSet, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal lRow As Long = 0) As cls_TMS_TripPlan
        Dim typTMS_TripPlan As New cls_TMS_TripPlan
        Dim drwDataRow As DataRow
        Dim eErrorType As DBConnector.TrueFalseErrorType
        Try
            ' DatasetIsEmpty returns False when rows exist. For an empty result no case
            ' matches, and the blank object is returned with no message.
            eErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case eErrorType
                Case DBConnector.TrueFalseErrorType.False
                    ' Indexing past the last row throws; the Catch reports it and the blank object
                    ' is returned.
                    drwDataRow = dtsDataset.Tables(0).Rows(lRow)

                    typTMS_TripPlan.ID = drwDataRow.Item("ID")
                    typTMS_TripPlan.TripPlanNo = drwDataRow.Item("TripPlanNo").ToString
                    typTMS_TripPlan.FromManifestID = drwDataRow.Item("FromManifestID")
                    typTMS_TripPlan.ToManifestID = drwDataRow.Item("ToManifestID")
                    typTMS_TripPlan.FromDepotID = drwDataRow.Item("FromDepotID")
                    typTMS_TripPlan.ToDepotID = drwDataRow.Item("ToDepotID")
                    typTMS_TripPlan.FleetID = drwDataRow.Item("FleetID")
                    typTMS_TripPlan.DriverID = drwDataRow.Item("DriverID")
                    typTMS_TripPlan.CasualName = drwDataRow.Item("CasualName").ToString
                    typTMS_TripPlan.CasualApprovedFlag = drwDataRow.Item("CasualApprovedFlag")
                    typTMS_TripPlan.RouteCodeID = drwDataRow.Item("RouteCodeID")
                    typTMS_TripPlan.TotalKM = drwDataRow.Item("TotalKM")
                    typTMS_TripPlan.EstDrivingTime = drwDataRow.Item("EstDrivingTime")
                    typTMS_TripPlan.EstOtherTime = drwDataRow.Item("EstOtherTime")
                    typTMS_TripPlan.EstTotalTripTime = drwDataRow.Item("EstTotalTripTime")
                    typTMS_TripPlan.UseBFMFlag = drwDataRow.Item("UseBFMFlag")
                    typTMS_TripPlan.StatusID = drwDataRow.Item("StatusID")
                    typTMS_TripPlan.TimeZoneID = drwDataRow.Item("TimeZoneID")
                    If Not IsDBNull(drwDataRow.Item("EstStartDateTime")) Then
                        typTMS_TripPlan.EstStartDateTime = drwDataRow.Item("EstStartDateTime")
                    End If
                    If Not IsDBNull(drwDataRow.Item("EstFinishDateTime")) Then
                        typTMS_TripPlan.EstFinishDateTime = drwDataRow.Item("EstFinishDateTime")
                    End If
                    typTMS_TripPlan.Notes = drwDataRow.Item("Notes").ToString
                    typTMS_TripPlan.PrintedFlag = drwDataRow.Item("PrintedFlag")
                    typTMS_TripPlan.CreatedByID = drwDataRow.Item("CreatedByID")
                    If Not IsDBNull(drwDataRow.Item("DateCreated")) Then
                        typTMS_TripPlan.DateCreated = drwDataRow.Item("DateCreated")
                    End If
                    typTMS_TripPlan.LastUserID = drwDataRow.Item("LastUserID")
                    If Not IsDBNull(drwDataRow.Item("LastUpdated")) Then
                        typTMS_TripPlan.LastUpdated = drwDataRow.Item("LastUpdated")
                    End If
                    typTMS_TripPlan.QuestionSetID = drwDataRow.Item("QuestionSetID")
                    typTMS_TripPlan.PlanBreachFlag = drwDataRow.Item("PlanBreachFlag")
                    typTMS_TripPlan.PlanCompBreachFlag = drwDataRow.Item("PlanCompBreachFlag")
                    typTMS_TripPlan.ActualBreachFlag = drwDataRow.Item("ActualBreachFlag")
                    typTMS_TripPlan.ActualCompBreachFlag = drwDataRow.Item("ActualCompBreachFlag")
                    typTMS_TripPlan.FleetRego = drwDataRow.Item("FleetRego").ToString
                    typTMS_TripPlan.FleetSleeperFlag = drwDataRow.Item("FleetSleeperFlag")
                    typTMS_TripPlan.MedLicenceOverrideFlag = drwDataRow.Item("MedLicenceOverrideFlag")
                    typTMS_TripPlan.OverrideUserID = drwDataRow.Item("OverrideUserID")
                    ' Recording the loaded status lets UpdateTMS_TripPlan compare
                    ' _PreviousStatusID with StatusID and touch the manifests only when the status
                    ' was changed after loading.
                    typTMS_TripPlan._PreviousStatusID = typTMS_TripPlan.StatusID
                    drwDataRow = Nothing
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        ' Returned on every path, including after an error, so callers get a blank or partly
        ' filled object rather than Nothing.
        Populate_TMS_TripPlan = typTMS_TripPlan
    End Function

    ''' <summary>
    ''' Saves an existing plan in one transaction. bFoundError holds True while each step succeeds:
    ''' the overlap check, BeginTransaction, the UPDATE, the estimated line save, the manifest
    ''' status change when the status differs from the loaded one, and the commit. The first False
    ''' skips every later step and leads to a rollback, and the method returns True only when the
    ''' commit succeeded.
    ''' </summary>
    Public Shared Function UpdateTMS_TripPlan(ByVal typTMS_TripPlan As cls_TMS_TripPlan, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFoundError As Boolean = False
        Dim sSQL As String = ""
        Try

            bFoundError = ValidateOverlap(typTMS_TripPlan, typConnection)

            If bFoundError Then
                bFoundError = typConnection.dbcConnector.BeginTransaction()
            End If

            ' A clash or a failed BeginTransaction ends the save with nothing written; for a clash
            ' ValidateOverlap has already shown its message.
            If Not bFoundError Then
                Return False
            End If

            If bFoundError Then
                ' If building the UPDATE failed, the text is an EXEC LogCriticalError statement
                ' instead, and that is what gets executed.
                sSQL = GetSQL_Update_TMS_TripPlan(typTMS_TripPlan, typConnection)
                bFoundError = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bFoundError Then
                ' The estimated lines are saved through the same connection while its transaction
                ' is still open, before the commit below.
                bFoundError = clsTripPlanEstLine.SaveTripPlanEstLines(typTMS_TripPlan, typConnection)
            End If

            ' finally update Manifest Status if trip plan status changes
            If bFoundError Then
                ' Example: a plan loaded as Proposed and saved as InTransit differs from
                ' _PreviousStatusID, so UpdateManifestStatus runs and can move both manifests to
                ' InTransit. Saving with the status unchanged leaves the manifests alone.
                If typTMS_TripPlan._PreviousStatusID <> typTMS_TripPlan.StatusID Then
                    bFoundError = UpdateManifestStatus(typTMS_TripPlan, typConnection)
                End If
            End If

            If bFoundError Then
                bFoundError = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Rollback runs after any failed step, including a failed commit. The handler is
            ' called only when the connector holds an exception, so a step that returned False
            ' without setting one gets no extra message here.
            If Not bFoundError Then
                typConnection.dbcConnector.RollbackTransaction()
                If (typConnection.dbcConnector.GetErrorException() IsNot Nothing) Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            ' An exception in any step still rolls back, and the method returns False.
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bFoundError = False
        End Try
        Return bFoundError
    End Function

    ''' <summary>
    ''' Inserts a new plan in one transaction. Its TripPlanNo is generated on the server in the same
    ''' batch as the INSERT, and the new ID and number are read back. The estimated lines are then
    ''' saved and UpdateManifestStatus is called regardless of any earlier status, before the
    ''' commit. The method returns True only when every step and the commit succeed, and the
    ''' object's ID and TripPlanNo are written back into it.
    ''' </summary>
    Public Shared Function InsertTMS_TripPlan(ByVal typTMS_TripPlan As cls_TMS_TripPlan, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFoundError As Boolean = False
        Dim sSQL As String = ""
        Dim dtsTripPlan As DataSet
        Dim etType As DBConnector.TrueFalseErrorType
        Try
            ' Clearing ID makes the overlap query's ID <> 0 filter compare against every existing
            ' plan, including one this object may have been copied from, and marks the object as a
            ' new row.
            If typTMS_TripPlan.ID <> 0 Then
                typTMS_TripPlan.ID = 0
            End If

            bFoundError = ValidateOverlap(typTMS_TripPlan, typConnection)

            If bFoundError Then
                bFoundError = typConnection.dbcConnector.BeginTransaction()
            End If

            If Not bFoundError Then
                Return False
            End If

            ' The batch declares @TripPlanNo and sets it from the SQL expression GenerateNumber
            ' returns for the TRIP_PLAN key. The INSERT text from GetSQL_Insert_TMS_TripPlan then
            ' reads that variable, so the number is produced inside the same transaction as the
            ' row.
            sSQL = "DECLARE @TripPlanNo AS NVarchar(20) " & vbNewLine
            sSQL = sSQL & " SET @TripPlanNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "TRIP_PLAN", "", "", False, "", 0, False) & ")" & vbNewLine
            sSQL = sSQL & GetSQL_Insert_TMS_TripPlan(typTMS_TripPlan, typConnection)

            bFoundError = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bFoundError Then
                ' The number only existed as a server variable, so it is read back by the new
                ' identity. A read error fails the save. An empty result keeps the save going but
                ' leaves TripPlanNo as it was.
                typTMS_TripPlan.ID = typConnection.dbcConnector.Identity
                sSQL = "SELECT TripPlanNo FROM TMS_TripPlan WHERE ID = " & typTMS_TripPlan.ID
                dtsTripPlan = typConnection.dbcConnector.GetDataSet(sSQL)
                etType = typConnection.dbcConnector.DatasetIsEmpty(dtsTripPlan)
                If etType = DBConnector.TrueFalseErrorType.Error Then
                    bFoundError = False
                ElseIf etType = DBConnector.TrueFalseErrorType.False Then
                    typTMS_TripPlan.TripPlanNo = dtsTripPlan.Tables(0).Rows(0).Item("TripPlanNo").ToString
                End If
            End If

            If bFoundError Then
                bFoundError = clsTripPlanEstLine.SaveTripPlanEstLines(typTMS_TripPlan, typConnection)
            End If

            ' finally update Manifest Status to Proposed ...
            If bFoundError Then
                ' Unlike the update path, this runs on every insert; UpdateManifestStatus returns
                ' True without writing when no manifest is linked, the plan is Cancelled, or the
                ' UPDATE_MANIFEST_STATUS setting is not Yes.
                bFoundError = UpdateManifestStatus(typTMS_TripPlan, typConnection)
            End If

            If bFoundError Then
                bFoundError = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bFoundError Then
                typConnection.dbcConnector.RollbackTransaction()
                If (typConnection.dbcConnector.GetErrorException() IsNot Nothing) Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bFoundError = False
        End Try
        Return bFoundError
    End Function


    ''' <summary>
    ''' Sets both linked manifests to the manifest status that matches the plan's status: Proposed
    ''' to Proposed, InTransit to InTransit, and both Completed and Finalised to Completed. It
    ''' writes through ExecTransaction, so it belongs between the caller's BeginTransaction and
    ''' commit. It returns True without writing when no manifest is linked, when the plan is
    ''' Cancelled, or when the setting says not to update.
    ''' </summary>
    Private Shared Function UpdateManifestStatus(ByVal typTripPlan As cls_TMS_TripPlan, ByVal typConnection As clsConnectionVars) As Boolean
        Dim eManifestStatus As e_ManifestStatus
        Dim dtsDefault As clsDefaultValueVar

        Try
            ' if there are no Manifests, then don't do anything.
            If (typTripPlan.FromManifestID = 0) And (typTripPlan.ToManifestID = 0) Then
                Return True
            End If

            Dim sSQL As String = ""
            Dim lManifestStatusID As Long

            ' A plan status outside the cases below leaves eManifestStatus at its enum default of
            ' zero, and that value is then looked up like any other.
            Select Case clsTripPlanStatusVar.GetEnumValue(typTripPlan.StatusID, typConnection)
                Case eTripPlanStatus.Cancelled
                    ' if Cancelled, don't make any changes - it will just be removed
                    Return True

                Case eTripPlanStatus.Proposed
                    eManifestStatus = e_ManifestStatus.Proposed

                Case eTripPlanStatus.InTransit
                    eManifestStatus = e_ManifestStatus.InTransit

                Case eTripPlanStatus.Completed,
                     eTripPlanStatus.Finalised
                    eManifestStatus = e_ManifestStatus.Completed


            End Select

            ' check if we need to update the manifest or not
            dtsDefault = New clsDefaultValueVar(typConnection, "TRIP_PLAN")
            ' The TRIP_PLAN default UPDATE_MANIFEST_STATUS is turned into a number with Val, which
            ' gives 0 for non-numeric text. It is then compared with the value clsYesNoVar returns
            ' for Yes, and any other value means no manifest is changed.
            If CLng(Val(dtsDefault.GetValue("UPDATE_MANIFEST_STATUS", clsDefaultValueVar.EnumReturnValue.DefaultValue))) <> clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, CType(6, ManageParameters.ReturnTypes)) Then
                Return True
            End If

            ' The chosen manifest status enum is used to find the ID of the matching
            ' MANIFEST_STATUS parameter, and that ID is what the UPDATE writes into
            ' TMS_Manifest.StatusID.
            lManifestStatusID = CLng(Val(typConnection.prmParameters.GetParamID("MANIFEST_STATUS", CType(5, ManageParameters.SearchParam_Types), CInt(eManifestStatus), CType(6, ManageParameters.SearchParam_SortByTypes))))

            sSQL = " UPDATE [TMS_Manifest] SET " & vbNewLine
            sSQL = sSQL & "    [StatusID] = " & lManifestStatusID

            sSQL = sSQL & " WHERE " & vbNewLine
            sSQL = sSQL & "   [ID] IN ("
            sSQL = sSQL & typTripPlan.FromManifestID
            sSQL = sSQL & ", " & typTripPlan.ToManifestID
            sSQL = sSQL & " ) "

            Return typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Starts fatigue revalidation of the driver's later proposed trips on a new thread and returns
    ''' at once. The plan travels through the shared _typTripPlan field, and the connection is
    ''' passed as the thread's start argument.
    ''' </summary>
    Public Shared Sub DoOtherTripPlanValidation(ByVal typTripPlan As cls_TMS_TripPlan, ByVal typConnection As clsConnectionVars)
        Try
            _typTripPlan = typTripPlan
            _thrValidateTrips = New Threading.Thread(AddressOf ValidateOtherTripPlans)
            _thrValidateTrips.Start(typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Thread entry point. Casual-driver plans are skipped. For the rest, EstStartDateTime is taken
    ''' as local to the plan's TimeZoneID and converted to UTC before searching, because
    ''' ValidateFutureTripPlans compares it directly with the stored UTC start times.
    ''' </summary>
    Private Shared Sub ValidateOtherTripPlans(typConnection As clsConnectionVars)
        Dim dteStartTime As Date
        Try
            If _typTripPlan._CasualDriver Then Return

            dteStartTime = clsTimeZone.GetDateInUTC(_typTripPlan.EstStartDateTime, _typTripPlan.TimeZoneID, typConnection)

            ValidateFutureTripPlans(_typTripPlan.DriverID, dteStartTime, typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Revalidates each Proposed trip of one driver that starts after dteStartDate and no later
    ''' than 14 days on. Example: a start at 06:00 UTC takes trips starting after 06:00 that day, up
    ''' to and including 06:00 fourteen days later. For each trip the estimated lines are reloaded
    ''' and passed to clsFatigueProcessor. The line and plan breach flags are then rewritten in a
    ''' separate transaction per trip, so one trip's failed write does not undo another's.
    ''' </summary>
    Public Shared Sub ValidateFutureTripPlans(ByVal lDriverID As Long,
                                              ByVal dteStartDate As Date,
                                              typConnection As clsConnectionVars)
        Dim sSQL As String
        Dim dtsTrips As DataSet
        Dim lIndex As Integer
        Dim lTripPlanID As Long
        Dim lTimeZoneID As Long
        Dim lDriverTimeZoneID As Long
        Dim dvwTripPlanLines As DataView
        Dim typResults As clsFatigueProcessor.ValidationResults
        Dim eScheme As eFatigueScheme
        Dim clsFatigue As clsFatigueProcessor = Nothing
        Dim idbDB As DBConnector.iDatabaseInterface = Nothing
        Dim bFoundError As Boolean


        Try
            ' now get all future trips 
            sSQL = ""
            sSQL = "SELECT TMS_TripPlan.ID, TMS_TripPlan.TimeZoneID, TMS_TripPlan.DriverID, TMS_TripPlan.UseBFMFlag"
            sSQL = sSQL & " , TMS_Depot.TimeZoneID AS DriverTimeZoneID "
            sSQL = sSQL & " FROM TMS_TripPlan "
            sSQL = sSQL & " LEFT JOIN TMS_Driver ON TMS_Driver.ID = TMS_TripPlan.DriverID "
            sSQL = sSQL & " LEFT JOIN TMS_Depot ON TMS_Depot.ID = TMS_Driver.DepotID "
            sSQL = sSQL & " WHERE TMS_TripPlan.EstStartDateTime > " & typConnection.dbcConnector.Date2SQL(dteStartDate)
            sSQL = sSQL & " AND TMS_TripPlan.EstStartDateTime <= " & typConnection.dbcConnector.Date2SQL(dteStartDate.AddDays(14))
            sSQL = sSQL & " AND TMS_TripPlan.DriverID = " & lDriverID
            ' StatusID stores a parameter value, so the Proposed enum is first turned into that
            ' stored value.
            sSQL = sSQL & " AND TMS_TripPlan.StatusID = " & clsTripPlanStatusVar.GetValue(eTripPlanStatus.Proposed, typConnection, CType(6, ManageParameters.ReturnTypes))

            dtsTrips = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty reports an empty result as True. That branch does nothing,
            ' and Case Else handles the rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTrips)
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub

                Case Else
                    ' now we know we have some other trips for the driver.
                    ' so for each trip plan, do a validation and (if needed) update the breaches and mark all lines as compliant.
                    For lIndex = 0 To dtsTrips.Tables(0).Rows.Count - 1
                        lTripPlanID = dtsTrips.Tables(0).Rows(lIndex).Item("ID")
                        lTimeZoneID = dtsTrips.Tables(0).Rows(lIndex).Item("TimeZoneID")
                        ' DriverTimeZoneID comes from a LEFT JOIN to the driver's depot. When the
                        ' driver has no depot it is DBNull, which cannot convert to Long, and the
                        ' exception ends the whole loop through the outer Catch.
                        lDriverTimeZoneID = dtsTrips.Tables(0).Rows(lIndex).Item("DriverTimeZoneID")

                        ' now get all the lines for this trip plan
                        sSQL = "SELECT "
                        ' Line times are converted from UTC into the driver's depot time zone,
                        ' using that zone's Offset and DSTUsedFlag, so the fatigue processor works
                        ' in local time. If no TimeZone row has that ID, the inner join returns no
                        ' lines.
                        sSQL = sSQL & "  dbo.ConvertFromUTCDate([LineTime], " & lDriverTimeZoneID & ", TimeZone.Offset, TimeZone.DSTUsedFlag) AS [LineTime] "
                        sSQL = sSQL & ", [TMS_TripPlanEstLine].[BreakLength] "
                        sSQL = sSQL & " FROM [TMS_TripPlanEstLine] "
                        sSQL = sSQL & " INNER JOIN [TimeZone] ON TimeZone.ID = " & lDriverTimeZoneID
                        sSQL = sSQL & " WHERE TMS_TripPlanEstLine.TripPlanID = " & lTripPlanID

                        dvwTripPlanLines = typConnection.dbcConnector.GetDataView(sSQL)
                        ' A failed query is reported and skips only this trip; the remaining trips
                        ' are still checked.
                        If dvwTripPlanLines Is Nothing OrElse dvwTripPlanLines.Table Is Nothing Then
                            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Continue For
                        End If

                        ' Trips flagged Yes for UseBFMFlag are validated under the BFM scheme, all
                        ' others under STD.
                        If dtsTrips.Tables(0).Rows(lIndex).Item("UseBFMFlag") = DBConnector.YesNoType.Yes Then
                            eScheme = eFatigueScheme.BFM
                        Else
                            eScheme = eFatigueScheme.STD
                        End If

                        ' One processor is created on first use and reused for every trip in the
                        ' loop.
                        If clsFatigue Is Nothing Then
                            clsFatigue = New clsFatigueProcessor
                        End If

                        typResults = clsFatigue.ValidateTripPlanLines(dtsTrips.Tables(0).Rows(lIndex).Item("DriverID"), False,
                                                                      dvwTripPlanLines, eScheme, lTimeZoneID,
                                                                      lDriverTimeZoneID, lTripPlanID, typConnection)

                        ' An aborted validation leaves this trip's stored line and plan flags
                        ' exactly as they were.
                        If typResults.Aborted = True Then
                            Continue For
                        End If

                        ' mark all lines as compliant
                        sSQL = "UPDATE TMS_TripPlanEstLine SET CompCompliesFlag = " & DBConnector.YesNoType.Yes
                        sSQL = sSQL & ", ReasonID = 0 "
                        sSQL = sSQL & ", CompliesFlag = " & DBConnector.YesNoType.Yes
                        ' Every line is first reset to compliant with ReasonID 0, so a trip that
                        ' now validates loses breach marks from an earlier run. The statement ends
                        ' with a newline so the breach statements can follow in the same batch.
                        sSQL = sSQL & " WHERE TripPlanID = " & lTripPlanID & vbNewLine

                        ' mark the breaches (if any)
                        If typResults.ValidResult = False Then
                            ' Only one line carries the breach: the first line of this trip whose
                            ' LineTime is later than the breach time, converted back to UTC with
                            ' the trip's time zone. Example: with lines at 08:00, 10:00 and 12:00
                            ' UTC and a breach at 09:30 UTC, the 10:00 line is marked. When no
                            ' line is later, the subquery yields NULL and no line is marked. An
                            ' industry breach clears CompliesFlag, and any other breach clears
                            ' CompCompliesFlag.
                            sSQL = sSQL & "UPDATE TMS_TripPlanEstLine SET "
                            sSQL = sSQL & "  ReasonID =" & Val(clsFatigueReasonVar.GetValue(typResults.BreachReason, typConnection, CType(6, ManageParameters.ReturnTypes)))
                            sSQL = sSQL & ", RuleID = " & typResults.RuleID
                            If typResults.IsIndustryBreach Then
                                sSQL = sSQL & ", CompliesFlag = " & DBConnector.YesNoType.No
                            Else
                                sSQL = sSQL & ", CompCompliesFlag = " & DBConnector.YesNoType.No
                            End If
                            sSQL = sSQL & " WHERE ID = (SELECT TOP 1 ID FROM TMS_TripPlanEstLine "
                            sSQL = sSQL & " WHERE TripPlanID = " & lTripPlanID
                            sSQL = sSQL & " AND LineTime > " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typResults.BreachTime, lTimeZoneID, typConnection))
                            sSQL = sSQL & " ORDER BY LineTime) " & vbNewLine
                            ' and finally update the breaches for Plan and Actual
                            sSQL = sSQL & "UPDATE TMS_TripPlan SET PlanCompBreachFlag = "
                            ' The plan flags are set as a pair: an industry breach gives
                            ' PlanBreachFlag Yes and PlanCompBreachFlag No, and any other breach
                            ' gives the reverse. A trip that validates cleanly keeps its existing
                            ' plan flags, because only its lines were reset above.
                            If typResults.IsIndustryBreach Then
                                sSQL = sSQL & DBConnector.YesNoType.No
                            Else
                                sSQL = sSQL & DBConnector.YesNoType.Yes
                            End If
                            sSQL = sSQL & ", PlanBreachFlag = "
                            If typResults.IsIndustryBreach Then
                                sSQL = sSQL & DBConnector.YesNoType.Yes
                            Else
                                sSQL = sSQL & DBConnector.YesNoType.No
                            End If
                            sSQL = sSQL & " WHERE ID = " & lTripPlanID
                        End If

                        ' Each trip is written on a fresh connection from OpenDBConnection rather
                        ' than on typConnection's connector, and that connection is closed after
                        ' the trip. A connection that cannot be opened skips the trip.
                        idbDB = clsCommonFunctions.OpenDBConnection(typConnection)
                        If idbDB Is Nothing Then Continue For

                        ' When BeginTransaction returns False the batch is not run, and the loop
                        ' moves on after closing the connection.
                        If idbDB.BeginTransaction Then
                            bFoundError = idbDB.ExecTransaction(sSQL)
                            If bFoundError Then
                                bFoundError = idbDB.CommitTransaction
                            End If
                            If Not bFoundError Then
                                idbDB.RollbackTransaction()
                                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, idbDB.GetErrorException, MsgBoxStyle.Critical)
                            End If
                        End If
                        idbDB.CloseDatabase
                        idbDB = Nothing

                    Next

            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Only a connection still open from the trip that threw is rolled back and closed;
            ' earlier trips' connections were already closed and set to Nothing.
            If idbDB IsNot Nothing Then
                idbDB.RollbackTransaction()
                idbDB.CloseDatabase
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the plan may be saved: either the driver is casual, or no other Proposed
    ''' or InTransit plan of the same driver overlaps it. A clash means an existing plan covers the
    ''' new start, or an existing plan starts between the new start and finish. Example: a new plan
    ''' from 10:00 to 14:00 clashes with 08:00–12:00 by the first test and with 13:00–16:00 by the
    ''' second. Touching ends count as a clash, so a plan finishing exactly at the new start also
    ''' clashes.
    ''' </summary>
    Private Shared Function ValidateOverlap(typTMS_TripPlan As cls_TMS_TripPlan, typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""
        Dim dtsTripPlan As DataSet
        Try
            If typTMS_TripPlan._CasualDriver Then
                Return True
            End If

            sSQL = "SELECT TOP 1 TMS_TripPlan.TripPlanNo "
            sSQL = sSQL & "FROM "
            sSQL = sSQL & " TMS_TripPlan "
            sSQL = sSQL & " WHERE DriverID = " & typTMS_TripPlan.DriverID
            ' Excluding the plan's own ID keeps an update from clashing with its own stored row;
            ' for inserts the ID is already 0.
            sSQL = sSQL & " AND TMS_TripPlan.ID <> " & typTMS_TripPlan.ID
            sSQL = sSQL & " AND ( "
            ' Both the new start and the new finish are converted to UTC with the plan's
            ' TimeZoneID before being compared with the stored values.
            sSQL = sSQL & "(  TMS_TripPlan.EstStartDateTime <= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTMS_TripPlan.EstStartDateTime, typTMS_TripPlan.TimeZoneID, typConnection))
            sSQL = sSQL & " AND TMS_TripPlan.EstFinishDateTime >= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTMS_TripPlan.EstStartDateTime, typTMS_TripPlan.TimeZoneID, typConnection))
            sSQL = sSQL & ") OR ( "
            sSQL = sSQL & " TMS_TripPlan.EstStartDateTime >= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTMS_TripPlan.EstStartDateTime, typTMS_TripPlan.TimeZoneID, typConnection))
            sSQL = sSQL & " AND TMS_TripPlan.EstStartDateTime <= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTMS_TripPlan.EstFinishDateTime, typTMS_TripPlan.TimeZoneID, typConnection))
            sSQL = sSQL & " ) ) "
            sSQL = sSQL & " AND StatusID IN (" & clsTripPlanStatusVar.GetValue(eTripPlanStatus.Proposed, typConnection, CType(6, ManageParameters.ReturnTypes))
            sSQL = sSQL & ", " & clsTripPlanStatusVar.GetValue(eTripPlanStatus.InTransit, typConnection, CType(6, ManageParameters.ReturnTypes))
            sSQL = sSQL & " )"

            dtsTripPlan = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty returns True for an empty result, which means no clash.
            ' False means a clashing row was found.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTripPlan)
                Case DBConnector.TrueFalseErrorType.True
                    Return True

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    ' The user is shown the TripPlanNo of the first clashing plan found.
                    typConnection.chlHandler.MLMsg_Handler("clsTripPlan_1", MsgBoxStyle.Exclamation, dtsTripPlan.Tables(0).Rows(0).Item("TripPlanNo").ToString)
                    Return False

            End Select
            ' Reached only if DatasetIsEmpty gives a value outside its three cases; that is
            ' treated as a clash.
            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks a plan as printed with ExecSQL, outside any transaction, and reports the connector's
    ''' error when that fails; the result is returned through the function name.
    ''' </summary>
    Public Shared Function UpdatePrintedFlag(lTripPlanID As Long, typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = "UPDATE TMS_TripPlan SET PrintedFlag = " & DBConnector.YesNoType.Yes & " WHERE ID = " & lTripPlanID
            UpdatePrintedFlag = typConnection.dbcConnector.ExecSQL(sSQL)
            If UpdatePrintedFlag = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the new status without checking the current one and without touching the manifests;
    ''' UpdateTripPlanStatus is the variant that does check.
    ''' </summary>
    Public Shared Function UpdateStatus(lTripPlanID As Long, eStatus As eTripPlanStatus, typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = "UPDATE TMS_TripPlan SET StatusID = " & clsTripPlanStatusVar.GetValue(eStatus, typConnection, CType(6, ManageParameters.ReturnTypes))
            sSQL = sSQL & " WHERE ID = " & lTripPlanID
            UpdateStatus = typConnection.dbcConnector.ExecSQL(sSQL)
            If UpdateStatus = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds another trip plan that uses lManifestID as its From or To manifest, skipping plan
    ''' lExceptID. Only ID, TripPlanNo and EstStartDateTime are filled, the last converted from UTC
    ''' with that plan's time zone. With no match, or after an error, the object comes back exactly
    ''' as created.
    ''' </summary>
    Public Shared Function GetManifestTripDetails(lManifestID As Long, lExceptID As Long, typConnection As clsConnectionVars) As cls_TMS_TripPlan
        Dim sSQL As String = ""
        Dim dtsTrip As DataSet
        Dim drwTrip As DataRow

        GetManifestTripDetails = New cls_TMS_TripPlan

        Try
            sSQL = ""
            ' TOP 1 with no ORDER BY returns one of the matching rows, not a particular one, when
            ' several plans share the manifest.
            sSQL = "SELECT TOP 1 ID, TripPlanNo, EstStartDateTime, TimeZoneID FROM TMS_TripPlan"
            sSQL = sSQL & " WHERE (FromManifestID = " & lManifestID
            sSQL = sSQL & " OR ToManifestID = " & lManifestID & " ) "
            sSQL = sSQL & " AND ID <> " & lExceptID

            dtsTrip = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTrip)
                Case DBConnector.TrueFalseErrorType.False
                    drwTrip = dtsTrip.Tables(0).Rows(0)
                    GetManifestTripDetails.ID = drwTrip("ID")
                    GetManifestTripDetails.TripPlanNo = drwTrip("TripPlanNo").ToString
                    GetManifestTripDetails.EstStartDateTime = clsTimeZone.GetFromUTCDate(drwTrip("EstStartDateTime"),
                                                                                          drwTrip("TimeZoneID"),
                                                                                          typConnection)
                    drwTrip = Nothing

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_TMS_TripPlan(ByVal typTMS_TripPlan As cls_TMS_TripPlan, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Dim typTripPlan As cls_TMS_TripPlan = typTMS_TripPlan

        Try
            sSQL = " INSERT INTO [TMS_TripPlan] "
            sSQL = sSQL & " ( "
            sSQL = sSQL & "  [TripPlanNo] "
            sSQL = sSQL & ", [FromManifestID] "
            sSQL = sSQL & ", [ToManifestID] "
            sSQL = sSQL & ", [FromDepotID] "
            sSQL = sSQL & ", [ToDepotID] "
            sSQL = sSQL & ", [FleetID] "
            sSQL = sSQL & ", [DriverID] "
            sSQL = sSQL & ", [CasualName] "
            sSQL = sSQL & ", [CasualApprovedFlag] "
            sSQL = sSQL & ", [RouteCodeID] "
            sSQL = sSQL & ", [TotalKM] "
            sSQL = sSQL & ", [EstDrivingTime] "
            sSQL = sSQL & ", [EstOtherTime] "
            sSQL = sSQL & ", [EstTotalTripTime] "
            sSQL = sSQL & ", [UseBFMFlag] "
            sSQL = sSQL & ", [StatusID] "
            sSQL = sSQL & ", [TimeZoneID] "
            sSQL = sSQL & ", [EstStartDateTime] "
            sSQL = sSQL & ", [EstFinishDateTime] "
            sSQL = sSQL & ", [Notes] "
            sSQL = sSQL & ", [PrintedFlag] "
            sSQL = sSQL & ", [CreatedByID] "
            sSQL = sSQL & ", [DateCreated] "
            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [QuestionSetID] "
            sSQL = sSQL & ", [PlanBreachFlag] "
            sSQL = sSQL & ", [PlanCompBreachFlag] "
            sSQL = sSQL & ", [ActualBreachFlag] "
            sSQL = sSQL & ", [ActualCompBreachFlag] "
            sSQL = sSQL & ", [FleetRego] "
            sSQL = sSQL & ", [FleetSleeperFlag] "
            sSQL = sSQL & ", [MedLicenceOverrideFlag] "
            sSQL = sSQL & ", [OverrideUserID] "
            sSQL = sSQL & " ) "
            sSQL = sSQL & " VALUES "
            sSQL = sSQL & " ( "
            sSQL = sSQL & "  @TripPlanNo "
            sSQL = sSQL & ", " & typTripPlan.FromManifestID
            sSQL = sSQL & ", " & typTripPlan.ToManifestID
            sSQL = sSQL & ", " & typTripPlan.FromDepotID
            sSQL = sSQL & ", " & typTripPlan.ToDepotID
            sSQL = sSQL & ", " & typTripPlan.FleetID
            sSQL = sSQL & ", " & typTripPlan.DriverID
            sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(typTripPlan.CasualName)
            sSQL = sSQL & ", " & CInt(typTripPlan.CasualApprovedFlag)
            sSQL = sSQL & ", " & typTripPlan.RouteCodeID
            sSQL = sSQL & ", " & typTripPlan.TotalKM
            sSQL = sSQL & ", " & typTripPlan.EstDrivingTime
            sSQL = sSQL & ", " & typTripPlan.EstOtherTime
            sSQL = sSQL & ", " & typTripPlan.EstTotalTripTime
            sSQL = sSQL & ", " & CInt(typTripPlan.UseBFMFlag)
            sSQL = sSQL & ", " & typTripPlan.StatusID
            sSQL = sSQL & ", " & typTripPlan.TimeZoneID
            ' The start is converted to UTC with the plan's TimeZoneID and the finish with
            ' _DestTimeZoneID; GetSQL_TMS_TripPlan reads the finish back through the ToDepot's
            ' time zone.
            sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTripPlan.EstStartDateTime, typTripPlan.TimeZoneID, typConnection))
            sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTripPlan.EstFinishDateTime, typTripPlan._DestTimeZoneID, typConnection))
            sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(typTripPlan.Notes)
            sSQL = sSQL & ", " & CInt(typTripPlan.PrintedFlag)
            sSQL = sSQL & ", " & typConnection.chlHandler.UserID
            sSQL = sSQL & ", GetDate() "
            sSQL = sSQL & ", " & typConnection.chlHandler.UserID
            sSQL = sSQL & ", getdate() "
            sSQL = sSQL & ", " & typTripPlan.QuestionSetID
            sSQL = sSQL & ", " & CInt(typTripPlan.PlanBreachFlag)
            sSQL = sSQL & ", " & CInt(typTripPlan.PlanCompBreachFlag)
            sSQL = sSQL & ", " & CInt(typTripPlan.ActualBreachFlag)
            sSQL = sSQL & ", " & CInt(typTripPlan.ActualCompBreachFlag)
            sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(typTripPlan.FleetRego)
            sSQL = sSQL & ", " & CInt(typTripPlan.FleetSleeperFlag)
            sSQL = sSQL & ", " & CInt(typTripPlan.MedLicenceOverrideFlag)
            sSQL = sSQL & ", " & typTripPlan.OverrideUserID
            sSQL = sSQL & " ) "

        Catch ex As Exception
            ' On failure the returned text becomes an EXEC LogCriticalError call naming this
            ' method, so the caller runs that call instead of a partial INSERT.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row with this ID from the object.
    ''' CreatedByID, DateCreated and LastUserID are written back as held by the object, so it must
    ''' be fully loaded, for example through Populate_TMS_TripPlan, or those stored values are
    ''' overwritten. Only LastUpdated takes the server time.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_TripPlan(ByVal typTMS_TripPlan As cls_TMS_TripPlan, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Dim typTripPlan As cls_TMS_TripPlan = typTMS_TripPlan

        Try
            sSQL = " UPDATE [TMS_TripPlan] "
            sSQL = sSQL & " SET "
            ' TripPlanNo is written here as a quoted string taken from the object, whereas an
            ' insert takes it from @TripPlanNo.
            sSQL = sSQL & "  [TripPlanNo] = " & typConnection.dbcConnector.Str2SQL(typTripPlan.TripPlanNo)
            sSQL = sSQL & ", [FromManifestID] = " & typTripPlan.FromManifestID
            sSQL = sSQL & ", [ToManifestID] = " & typTripPlan.ToManifestID
            sSQL = sSQL & ", [FromDepotID] = " & typTripPlan.FromDepotID
            sSQL = sSQL & ", [ToDepotID] = " & typTripPlan.ToDepotID
            sSQL = sSQL & ", [FleetID] = " & typTripPlan.FleetID
            sSQL = sSQL & ", [DriverID] = " & typTripPlan.DriverID
            sSQL = sSQL & ", [CasualName] = " & typConnection.dbcConnector.Str2SQL(typTripPlan.CasualName)
            sSQL = sSQL & ", [CasualApprovedFlag] = " & CInt(typTripPlan.CasualApprovedFlag)
            sSQL = sSQL & ", [RouteCodeID] = " & typTripPlan.RouteCodeID
            sSQL = sSQL & ", [TotalKM] = " & typTripPlan.TotalKM
            sSQL = sSQL & ", [EstDrivingTime] = " & typTripPlan.EstDrivingTime
            sSQL = sSQL & ", [EstOtherTime] = " & typTripPlan.EstOtherTime
            sSQL = sSQL & ", [EstTotalTripTime] = " & typTripPlan.EstTotalTripTime
            sSQL = sSQL & ", [UseBFMFlag] = " & CInt(typTripPlan.UseBFMFlag)
            sSQL = sSQL & ", [StatusID] = " & typTripPlan.StatusID
            sSQL = sSQL & ", [TimeZoneID] = " & typTripPlan.TimeZoneID
            sSQL = sSQL & ", [EstStartDateTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTripPlan.EstStartDateTime, typTripPlan.TimeZoneID, typConnection))
            sSQL = sSQL & ", [EstFinishDateTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typTripPlan.EstFinishDateTime, typTripPlan._DestTimeZoneID, typConnection))
            sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(typTripPlan.Notes)
            sSQL = sSQL & ", [PrintedFlag] = " & CInt(typTripPlan.PrintedFlag)
            sSQL = sSQL & ", [CreatedByID] = " & typTripPlan.CreatedByID
            sSQL = sSQL & ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(typTripPlan.DateCreated)
            sSQL = sSQL & ", [LastUserID] = " & typTripPlan.LastUserID
            sSQL = sSQL & ", [LastUpdated] = getdate() "
            sSQL = sSQL & ", [QuestionSetID] = " & typTripPlan.QuestionSetID
            sSQL = sSQL & ", [PlanBreachFlag] = " & CInt(typTripPlan.PlanBreachFlag)
            sSQL = sSQL & ", [PlanCompBreachFlag] = " & CInt(typTripPlan.PlanCompBreachFlag)
            sSQL = sSQL & ", [ActualBreachFlag] = " & CInt(typTripPlan.ActualBreachFlag)
            sSQL = sSQL & ", [ActualCompBreachFlag] = " & CInt(typTripPlan.ActualCompBreachFlag)
            sSQL = sSQL & ", [FleetRego] = " & typConnection.dbcConnector.Str2SQL(typTripPlan.FleetRego)
            sSQL = sSQL & ", [FleetSleeperFlag] = " & CInt(typTripPlan.FleetSleeperFlag)
            sSQL = sSQL & ", [MedLicenceOverrideFlag] = " & CInt(typTripPlan.MedLicenceOverrideFlag)
            sSQL = sSQL & ", [OverrideUserID] = " & typTripPlan.OverrideUserID
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] "
            sSQL = sSQL & " = "
            sSQL = sSQL & typTripPlan.ID

        Catch ex As Exception
            ' Same fallback as in the insert builder: the caller runs the LogCriticalError call
            ' rather than a partial UPDATE.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the TMS_TripPlan row alone; no statement for other tables such as
    ''' TMS_TripPlanEstLine is included.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_TripPlan(ByVal typTMS_TripPlan As cls_TMS_TripPlan, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [TMS_TripPlan] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typTMS_TripPlan.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT that Populate_TMS_TripPlan reads, so the column names and aliases must
    ''' match the names it reads. sCondition is appended as is, so it must begin with WHERE or be
    ''' empty. By default the start is converted from UTC with the plan's time zone and the finish
    ''' with the ToDepot's time zone. When bDoNotConvertTime is True, the stored UTC values are
    ''' returned instead.
    ''' </summary>
    Public Shared Function GetSQL_TMS_TripPlan(ByVal sCondition As String, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotConvertTime As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [TMS_TripPlan].[ID] "
            sSQL = sSQL & ", [TMS_TripPlan].[TripPlanNo] "
            sSQL = sSQL & ", [TMS_TripPlan].[FromManifestID] "
            sSQL = sSQL & ", [TMS_TripPlan].[ToManifestID] "
            sSQL = sSQL & ", [TMS_TripPlan].[FromDepotID] "
            sSQL = sSQL & ", [TMS_TripPlan].[ToDepotID] "
            sSQL = sSQL & ", [TMS_TripPlan].[FleetID] "
            sSQL = sSQL & ", [TMS_TripPlan].[DriverID] "
            sSQL = sSQL & ", [TMS_TripPlan].[CasualName] "
            sSQL = sSQL & ", [TMS_TripPlan].[CasualApprovedFlag] "
            sSQL = sSQL & ", [TMS_TripPlan].[RouteCodeID] "
            sSQL = sSQL & ", [TMS_TripPlan].[TotalKM] "
            sSQL = sSQL & ", [TMS_TripPlan].[EstDrivingTime] "
            sSQL = sSQL & ", [TMS_TripPlan].[EstOtherTime] "
            sSQL = sSQL & ", [TMS_TripPlan].[EstTotalTripTime] "
            sSQL = sSQL & ", [TMS_TripPlan].[UseBFMFlag] "
            sSQL = sSQL & ", [TMS_TripPlan].[StatusID] "
            sSQL = sSQL & ", [TMS_TripPlan].[TimeZoneID] "
            If bDoNotConvertTime Then
                sSQL = sSQL & ", [EstStartDateTime] "
                sSQL = sSQL & ", [EstFinishDateTime] "
            Else
                sSQL = sSQL & ", dbo.ConvertFromUTCDate([EstStartDateTime], TMS_TripPlan.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS EstStartDateTime "
                sSQL = sSQL & ", dbo.ConvertFromUTCDate([EstFinishDateTime], TMS_Depot.TimeZoneID, DestTimeZone.Offset, DestTimeZone.DSTUsedFlag) AS EstFinishDateTime "
            End If
            sSQL = sSQL & ", [TMS_TripPlan].[Notes] "
            sSQL = sSQL & ", [TMS_TripPlan].[PrintedFlag] "
            sSQL = sSQL & ", [TMS_TripPlan].[CreatedByID] "
            sSQL = sSQL & ", [TMS_TripPlan].[DateCreated] "
            sSQL = sSQL & ", [TMS_TripPlan].[LastUserID] "
            sSQL = sSQL & ", [TMS_TripPlan].[LastUpdated] "
            sSQL = sSQL & ", [TMS_TripPlan].[QuestionSetID] "
            sSQL = sSQL & ", [TMS_TripPlan].[PlanBreachFlag] "
            sSQL = sSQL & ", [TMS_TripPlan].[PlanCompBreachFlag] "
            sSQL = sSQL & ", [TMS_TripPlan].[ActualBreachFlag] "
            sSQL = sSQL & ", [TMS_TripPlan].[ActualCompBreachFlag] "
            sSQL = sSQL & ", [TMS_TripPlan].[FleetRego] "
            sSQL = sSQL & ", [TMS_TripPlan].[FleetSleeperFlag] "
            sSQL = sSQL & ", [TMS_TripPlan].[MedLicenceOverrideFlag] "
            sSQL = sSQL & ", [TMS_TripPlan].[OverrideUserID] "
            sSQL = sSQL & " FROM [TMS_TripPlan] "
            ' TimeZone is joined twice, once as DestTimeZone for the ToDepot and once for the plan
            ' itself. LEFT JOINs keep plans lacking a depot or time zone row, and such plans pass
            ' NULL zone data to ConvertFromUTCDate.
            sSQL = sSQL & " LEFT JOIN TMS_Depot ON TMS_Depot.ID = TMS_TripPlan.ToDepotID "
            sSQL = sSQL & " LEFT JOIN TimeZone AS DestTimeZone ON DestTimeZone.ID = TMS_Depot.TimeZoneID "
            sSQL = sSQL & " LEFT JOIN TimeZone ON TimeZone.ID = TMS_TripPlan.TimeZoneID "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Uses the same pairing as the plan flags in ValidateFutureTripPlans, but for actual results.
    ''' An industry breach gives ActualBreachFlag Yes and ActualCompBreachFlag No, and any other
    ''' breach gives the reverse. It returns SQL text only, and the caller chooses how to run it.
    ''' </summary>
    Public Shared Function GetSQL_UpdateTripActualBreachFlags(lTripPlanID As Long, bIsIndustryBreach As Boolean, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = "UPDATE TMS_TripPlan SET "
            sSQL = sSQL & " [ActualBreachFlag] = "
            If bIsIndustryBreach Then
                sSQL = sSQL & DBConnector.YesNoType.Yes
            Else
                sSQL = sSQL & DBConnector.YesNoType.No
            End If
            sSQL = sSQL & ", [ActualCompBreachFlag] = "
            If bIsIndustryBreach Then
                sSQL = sSQL & DBConnector.YesNoType.No
            Else
                sSQL = sSQL & DBConnector.YesNoType.Yes
            End If
            sSQL = sSQL & " WHERE ID = " & lTripPlanID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' The ID is turned into a WHERE clause string, which makes the call below resolve to the
    ''' String overload rather than back to this one.
    ''' </summary>
    Public Shared Function GetTMS_TripPlan(ByVal lTMS_TripPlanID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotConvertTime As Boolean = False) As cls_TMS_TripPlan
        Dim typTMS_TripPlan As New cls_TMS_TripPlan
        Try
            typTMS_TripPlan = GetTMS_TripPlan(" WHERE [TMS_TripPlan].[ID] = " & lTMS_TripPlanID, typConnection, bDoNotConvertTime)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typTMS_TripPlan
    End Function

    ''' <summary>
    ''' Only row 0 is used: a clause matching several plans yields whichever the query lists first,
    ''' and no match yields a blank object.
    ''' </summary>
    Public Shared Function GetTMS_TripPlan(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotConvertTime As Boolean = False) As cls_TMS_TripPlan
        Dim typTMS_TripPlan As New cls_TMS_TripPlan
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_TripPlan(sSearchClause, typConnection, bDoNotConvertTime)
            typTMS_TripPlan = Populate_TMS_TripPlan(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typTMS_TripPlan
    End Function


    ''' <summary>
    ''' Changes the status only while the stored status still equals lExistStatusID, and shows a
    ''' message otherwise. Cancelling is refused once any actual line exists. Moving a plan out of
    ''' Cancelled reruns the overlap check. The final UPDATE repeats the StatusID condition, so a
    ''' change made between these checks and the write is not overwritten, and no manifest status is
    ''' changed here.
    ''' </summary>
    Public Shared Function UpdateTripPlanStatus(ByVal lTripPlanID As Long, ByVal lExistStatusID As Long, ByVal eNewStatus As eTripPlanStatus, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""
        Dim dtsTripPlan As DataSet
        Dim etType As DBConnector.TrueFalseErrorType
        Dim typTMSTripPlan As cls_TMS_TripPlan

        Try
            sSQL = "SELECT StatusID FROM TMS_TripPlan WHERE ID = " & lTripPlanID
            dtsTripPlan = typConnection.dbcConnector.GetDataSet(sSQL)
            etType = typConnection.dbcConnector.DatasetIsEmpty(dtsTripPlan)
            Select Case etType
                Case DBConnector.TrueFalseErrorType.False
                    If dtsTripPlan.Tables(0).Rows(0).Item("StatusID") <> lExistStatusID Then
                        typConnection.chlHandler.MLMsg_Handler("clsTripPlan_3", MsgBoxStyle.Exclamation)
                        Return False
                    End If

                ' A read error is reported but does not stop the method, and a missing row passes
                ' silently; the checks below still run.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

            ' if user wants to cancel the trip plan,
            ' make sure there is no actual trips started
            If eNewStatus = eTripPlanStatus.Cancelled Then
                ' Any row in TMS_TripPlanActLine for this plan blocks cancelling, and so does an
                ' error while reading it.
                sSQL = "SELECT TOP 1 * FROM TMS_TripPlanActLine WHERE TripPlanID = " & lTripPlanID
                dtsTripPlan = typConnection.dbcConnector.GetDataSet(sSQL)
                etType = typConnection.dbcConnector.DatasetIsEmpty(dtsTripPlan)
                Select Case etType
                    Case DBConnector.TrueFalseErrorType.False
                        typConnection.chlHandler.MLMsg_Handler("clsTripPlan_2", MsgBoxStyle.Exclamation)
                        Return False

                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                End Select

            Else
                ' if user wants to change the status from cancelled to anything else,
                ' make sure there is no other trip plans clashing with this ones time.
                If lExistStatusID = clsTripPlanStatusVar.GetValue(eTripPlanStatus.Cancelled, typConnection, CType(6, ManageParameters.ReturnTypes)) Then
                    ' The plan is loaded with local times because ValidateOverlap converts them to
                    ' UTC itself.
                    typTMSTripPlan = GetTMS_TripPlan(lTripPlanID, typConnection, False)
                    If ValidateOverlap(typTMSTripPlan, typConnection) = False Then
                        Return False
                    End If
                End If

            End If


            sSQL = "UPDATE TMS_TripPlan SET StatusID = " & clsTripPlanStatusVar.GetValue(eNewStatus, typConnection, CType(6, ManageParameters.ReturnTypes))
            sSQL = sSQL & " WHERE ID = " & lTripPlanID
            ' Example: moving a Proposed plan to InTransit writes SET StatusID to the InTransit
            ' value only where ID matches and StatusID still holds the Proposed value passed in.
            sSQL = sSQL & " AND StatusID = " & lExistStatusID

            Return typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
#End Region

#Region "Interface Functions"
    ''' <summary>
    ''' Lookup for AdvancedTextBox: finds exactly one plan by ID or by TripPlanNo and returns its ID
    ''' and number through the ByRef arguments, always clearing sDescription. TOP 2 tells a unique
    ''' match from an ambiguous one, and two rows return False with the arguments unchanged. Queries
    ''' go through the handler's DatabaseObject, not through a clsConnectionVars.
    ''' </summary>
    Function GetDetails(ByRef lID As Long,
                        ByRef sCode As String,
                        ByRef sDescription As String,
                        sSearch1 As String,
                        sSearch2 As String,
                        ByVal eSearch As AdvancedTextBox.eSearchField,
                        ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Dim sSQL As String
        Dim dtsRsVehType As DataSet

        Try
            sSQL = ""

            sSQL = sSQL & " SELECT TOP 2"
            sSQL = sSQL & "  [TMS_TripPlan].[ID] "
            sSQL = sSQL & ", [TMS_TripPlan].TripPlanNo "
            sSQL = sSQL & " FROM [TMS_TripPlan] "

            ' Does the user want to search by code or description?
            Select Case eSearch
                Case AdvancedTextBox.eSearchField.ID
                    ' An ID search ignores sSearch1 and sSearch2.
                    sSQL = sSQL & " WHERE [TMS_TripPlan].[ID] = " & lID
                Case Else
                    sSQL = sSQL & " WHERE "
                    Select Case eSearch
                        Case AdvancedTextBox.eSearchField.Code
                            sSQL = sSQL & " TripPlanNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    End Select
                    ' sSearch1 narrows the search to one driver when it parses to a positive
                    ' number, so "42" adds AND DriverID = 42; a non-empty sSearch2 narrows it to
                    ' that exact casual name.
                    If Val(sSearch1) > 0 Then
                        sSQL = sSQL & " AND DriverID = " & CLng(Val(sSearch1))
                    End If
                    If sSearch2 <> "" Then
                        sSQL = sSQL & " AND CasualName = " & chlHandler.DatabaseObject.Str2SQL(sSearch2)
                    End If
            End Select

            dtsRsVehType = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsRsVehType)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    ' Record not found ...
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    ' return code and description to calling function ...
                    ' only populate this object IF only 1 record is found
                    If dtsRsVehType.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    sCode = dtsRsVehType.Tables(0).Rows(0).Item("TripPlanNo").ToString
                    sDescription = ""
                    lID = dtsRsVehType.Tables(0).Rows(0).Item("ID")
                    Return True

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Reached after a caught exception or when DatasetIsEmpty gives a value outside its three
        ' cases.
        Return False
    End Function
#End Region

End Class
